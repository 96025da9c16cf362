' Stands in for the host program, which is not here: its main window, with the ribbon menu on
' top, the project's tables as grids (a tab each) and the host's output below.
Imports System.Linq
Imports SWF = System.Windows.Forms

Namespace Foxtable

    Public NotInheritable Class MainWindow
        Private Sub New()
        End Sub

        Public Shared Property Window As SWF.Form
        Private Shared pages As SWF.TabControl

        ''' <summary>Builds the main window.</summary>
        Public Shared Function Build() As SWF.Form
            Window = New SWF.Form With {.Text = "项目 - " & GlobalProperties.User.Name, .Width = 1100, .Height = 720}
            pages = New SWF.TabControl With {.Dock = SWF.DockStyle.Fill}
            Dim output As New SWF.ListBox With {.Dock = SWF.DockStyle.Bottom, .Height = 90}
            output.Items.AddRange(Host.Log.ToArray())
            Dim show As Host.TracedEventHandler = Sub(line) output.TopIndex = output.Items.Add(line)
            AddHandler Host.Traced, show
            AddHandler Window.FormClosed, Sub() RemoveHandler Host.Traced, show
            ' The host's shortcut Ctrl+Shift+F12 (the code sends it with SendKeys) is not rebuilt: it leaves a line.
            Window.KeyPreview = True
            AddHandler Window.KeyDown, Sub(s, a)
                                           If a.KeyData = (SWF.Keys.Control Or SWF.Keys.Shift Or SWF.Keys.F12) Then Host.Trace("快捷键 Ctrl+Shift+F12")
                                       End Sub
            Window.Controls.Add(pages)
            Window.Controls.Add(output)
            Window.Controls.Add(RibbonMenu.Ribbon.Build())
            For Each x In Host.TablesXml.Elements("table")
                ShowTable(GlobalProperties.Tables(x.@name))
            Next
            Return Window
        End Function

        ''' <summary>Shows or hides a table's grid, as its Visible says.</summary>
        Friend Shared Sub ShowTable(t As Table)
            Dim names = Host.TablesXml.Elements("table").Select(Function(x) x.@name).ToList()
            If Not names.Contains(t.Name) Then
                ' A form's table: its grid on the form.
                If t.Grid IsNot Nothing Then t.Grid.Visible = t.Visible
                Return
            End If
            If pages Is Nothing OrElse pages.IsDisposed Then Return
            Dim page = pages.TabPages.Cast(Of SWF.TabPage)().FirstOrDefault(Function(p) p.Text = t.Name)
            If t.Visible AndAlso page Is Nothing Then
                page = New SWF.TabPage(t.Name)
                Dim g = t.DataGrid
                g.Dock = SWF.DockStyle.Fill
                page.Controls.Add(g)
                pages.TabPages.Insert(pages.TabPages.Cast(Of SWF.TabPage)().Count(Function(p) names.IndexOf(p.Text) < names.IndexOf(t.Name)), page)
            ElseIf Not t.Visible AndAlso page IsNot Nothing Then
                pages.TabPages.Remove(page)
            End If
        End Sub
    End Class

End Namespace
