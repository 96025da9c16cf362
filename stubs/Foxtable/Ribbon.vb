' Stands in for the host program, which is not here: the ribbon menu of the main window, built
' from project/ribbon.xml; its buttons and menus call the 017 handlers bound to them.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Xml.Linq
Imports SWF = System.Windows.Forms

Namespace Foxtable.RibbonMenu

    Public Class RibbonItem
        Friend Item As SWF.ToolStripItem
        Friend Def As XElement

        Public ReadOnly Property Name As String
            Get
                Return Def.@name
            End Get
        End Property

        Public Property Text As String
            Get
                Return Def.@text
            End Get
            Set(value As String)
                Def.@text = value
                If Item IsNot Nothing Then Item.Text = value
            End Set
        End Property

        Private _enabled As Boolean = True

        ''' <summary>False greys the item out (for a menu: every entry it opens).</summary>
        Public Property Enabled As Boolean
            Get
                Return _enabled
            End Get
            Set(value As Boolean)
                _enabled = value
                Dim menu = TryCast(Item, SWF.ToolStripDropDownItem)
                If menu IsNot Nothing Then
                    For Each i As SWF.ToolStripItem In menu.DropDownItems
                        i.Enabled = value
                    Next
                ElseIf Item IsNot Nothing Then
                    Item.Enabled = value
                End If
            End Set
        End Property
    End Class

    Public Class RibbonButton
        Inherits RibbonItem
    End Class

    Public Class RibbonMenuButton
        Inherits RibbonItem
    End Class

    Public Class RibbonButtonEventArgs
        Inherits EventArgs
        Public Property Button As RibbonButton
    End Class

    Public Class RibbonMenuButtonEventArgs
        Inherits EventArgs
        Public Property MenuButton As RibbonMenuButton
    End Class

    ''' <summary>The ribbon: its tabs, groups, buttons and menus as the project defines them.</summary>
    Public NotInheritable Class Ribbon
        Private Sub New()
        End Sub

        Private Shared ReadOnly Property Part As String()
            Get
                Return {CStr(Host.RibbonXml.@part)}
            End Get
        End Property

        ' The items of ribbon.xml's elements (emptied when Host.Open reads ribbon.xml anew).
        Friend Shared ReadOnly Items As New Dictionary(Of XElement, RibbonItem)

        ''' <summary>The button or menu with this Name.</summary>
        Public Shared Function Find(name As String) As RibbonItem
            Dim x = Host.RibbonXml.Descendants().FirstOrDefault(Function(e) e.@name = name)
            If x Is Nothing Then Throw New ArgumentException("菜单项 " & name & " 不存在")
            Return ItemOf(x)
        End Function

        Private Shared Function ItemOf(x As XElement) As RibbonItem
            Dim i As RibbonItem = Nothing
            If Not Items.TryGetValue(x, i) Then
                i = If(x.Name.LocalName = "menu", CType(New RibbonMenuButton With {.Def = x}, RibbonItem), New RibbonButton With {.Def = x})
                Items(x) = i
            End If
            Return i
        End Function

        ''' <summary>A click on a button: its Click handler gets e.Button.</summary>
        Public Shared Sub Click(item As RibbonItem)
            ' The entries of a disabled menu are greyed out: they take no click.
            If item.Def.Parent.Name.LocalName = "menu" AndAlso Not ItemOf(item.Def.Parent).Enabled Then Return
            If item.Enabled AndAlso item.Def.@Click IsNot Nothing Then Host.Raise(Part, item.Def.@Click, New RibbonButtonEventArgs With {.Button = CType(item, RibbonButton)})
        End Sub

        ''' <summary>The pointer entering a menu: its MouseEnter handler gets e.MenuButton.</summary>
        Public Shared Sub MouseEnter(item As RibbonItem)
            If item.Def.@MouseEnter IsNot Nothing Then Host.Raise(Part, item.Def.@MouseEnter, New RibbonMenuButtonEventArgs With {.MenuButton = CType(item, RibbonMenuButton)})
        End Sub

        ''' <summary>The ribbon as real tool strips, one tab page per ribbon tab.</summary>
        Friend Shared Function Build() As SWF.TabControl
            Dim tabs As New SWF.TabControl With {.Dock = SWF.DockStyle.Top, .Height = 64}
            For Each tb In Host.RibbonXml.Elements("tab")
                Dim page As New SWF.TabPage(tb.@text)
                Dim strip As New SWF.ToolStrip With {.Dock = SWF.DockStyle.Fill, .GripStyle = SWF.ToolStripGripStyle.Hidden}
                For Each g In tb.Elements("group")
                    If strip.Items.Count > 0 Then strip.Items.Add(New SWF.ToolStripSeparator())
                    strip.Items.Add(New SWF.ToolStripLabel("[" & g.@text & "]"))
                    For Each x In g.Elements()
                        strip.Items.Add(Make(x))
                    Next
                Next
                page.Controls.Add(strip)
                tabs.TabPages.Add(page)
            Next
            Return tabs
        End Function

        Private Shared Function Make(x As XElement) As SWF.ToolStripItem
            Dim ri = ItemOf(x)
            If x.Name.LocalName = "menu" Then
                Dim m As New SWF.ToolStripDropDownButton(x.@text)
                ri.Item = m
                AddHandler m.MouseEnter, Sub() MouseEnter(ri)
                AddHandler m.DropDownOpening, Sub() MouseEnter(ri)
                For Each c In x.Elements()
                    If c.Name.LocalName = "section" Then
                        m.DropDownItems.Add(New SWF.ToolStripLabel("[" & c.@text & "]"))
                        Continue For
                    End If
                    Dim sub1 = ItemOf(c)
                    Dim mi As New SWF.ToolStripMenuItem(c.@text)
                    sub1.Item = mi
                    AddHandler mi.Click, Sub() Click(sub1)
                    m.DropDownItems.Add(mi)
                Next
                Return m
            End If
            Dim b As New SWF.ToolStripButton(x.@text)
            ri.Item = b
            AddHandler b.Click, Sub() Click(ri)
            Return b
        End Function
    End Class

End Namespace
