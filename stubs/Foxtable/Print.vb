' Stands in for the host program, which is not here: its print engine (PrintDoc and the render
' objects of C1.C1Preview) is a renderer, so this is a plain stand-in. A document keeps what the
' code puts in it, which can be read back (Text); Preview shows that text in a window, Print
' leaves a trace.
Imports System.Collections.Generic
Imports System.Linq
Imports SWF = System.Windows.Forms

Namespace Foxtable

    Public Class PrintDoc
        Public ReadOnly Property PageSetting As New PageSetting
        Public ReadOnly Property Body As New C1.C1Preview.RenderArea
        Public Property PageHeader As C1.C1Preview.RenderObject
        Public Property PageFooter As C1.C1Preview.RenderObject
        Public Property PrinterName As String
        ''' <summary>The last document previewed or printed.</summary>
        Public Shared Property Last As PrintDoc

        ''' <summary>The document's content as lines of text (cells separated by tabs).</summary>
        Public ReadOnly Property Text As String
            Get
                Dim parts As New List(Of String)
                If PageHeader IsNot Nothing Then parts.Add(PageHeader.Content)
                parts.AddRange(Body.Children.Select(Function(c) c.Content))
                If PageFooter IsNot Nothing Then parts.Add(PageFooter.Content)
                Return String.Join(vbLf, parts)
            End Get
        End Property

        Public Sub Preview()
            Last = Me
            Host.Trace("打印预览")
            Dim f As New SWF.Form With {.Text = "打印预览", .Width = 800, .Height = 600}
            Dim box As New SWF.TextBox With {.Multiline = True, .ReadOnly = True, .Dock = SWF.DockStyle.Fill, .ScrollBars = SWF.ScrollBars.Both, .Text = Text.Replace(vbLf, vbCrLf), .Font = New System.Drawing.Font(System.Drawing.FontFamily.GenericMonospace, 10)}
            f.Controls.Add(box)
            f.Show()
            box.Select(0, 0)
        End Sub

        Public Sub Print()
            Last = Me
            Host.Trace("打印到 " & PrinterName)
        End Sub
    End Class

    ''' <summary>
    ''' Nothing in this stub reads these margins or the orientation. Text and Preview lay out no
    ''' pages, so changing them changes none of the output, as a real print engine's page settings
    ''' would.
    ''' </summary>
    Public Class PageSetting
        Public Property Landscape As Boolean
        Public Property LeftMargin As Integer
        Public Property RightMargin As Integer
        Public Property TopMargin As Integer
        Public Property BottomMargin As Integer
    End Class

End Namespace

Namespace C1.C1Preview

    Public Enum AlignHorzEnum
        Left
        Center
        Right
        Justify
    End Enum

    Public Enum AlignVertEnum
        Top
        Center
        Bottom
    End Enum

    Public Enum BreakEnum
        None
        Page
        Column
    End Enum

    Public Class LineDef
        Public Property Color As System.Drawing.Color

        Public Sub New(Optional color As System.Drawing.Color = Nothing)
            Me.Color = color
        End Sub
    End Class

    Public Class Spacing
        Public Property All As Double
        Public Property Top As Double
        Public Property Bottom As Double
        Public Property Left As Double
        Public Property Right As Double
    End Class

    Public Class GridLines
        Public Property All As LineDef
    End Class

    Public Class Style
        Public Property TextAlignHorz As AlignHorzEnum
        Public Property TextAlignVert As AlignVertEnum
        Public Property FontSize As Double
        Public Property FontBold As Boolean
        Public Property FontName As String
        Public ReadOnly Property Spacing As New Spacing
        Public ReadOnly Property GridLines As New GridLines
    End Class

    ''' <summary>
    ''' Style, X, Y and BreakAfter are only kept here. Content ignores them, so no position, font or
    ''' page break reaches the text that a preview shows.
    ''' </summary>
    Public MustInherit Class RenderObject
        Public ReadOnly Property Style As New Style
        ' Where the object stands: a number, or an expression such as "prev.top+15".
        Public Property Y As Object
        Public Property X As Object
        Public Property BreakAfter As BreakEnum
        ' What the object shows, as text.
        Public MustOverride ReadOnly Property Content As String
    End Class

    Public Class RenderArea
        Inherits RenderObject
        Public ReadOnly Property Children As New List(Of RenderObject)

        Public Overrides ReadOnly Property Content As String
            Get
                Return String.Join(vbLf, Children.Select(Function(c) c.Content))
            End Get
        End Property
    End Class

    Public Class RenderText
        Inherits RenderObject
        Public Property Text As String = ""

        Public Sub New(Optional text As String = "")
            Me.Text = text
        End Sub

        Public Overrides ReadOnly Property Content As String
            Get
                Return Text
            End Get
        End Property
    End Class

    Public Class TableCell
        Public Property Text As String = ""
        Public Property SpanRows As Integer = 1
        Public Property SpanCols As Integer = 1
        Public ReadOnly Property Style As New Style
    End Class

    Public Class TableVector
        Public Property Width As Object
        Public Property Height As Object
        Public ReadOnly Property Style As New Style
    End Class

    Public Class TableVectors
        Private ReadOnly items As New Dictionary(Of Integer, TableVector)

        Default Public ReadOnly Property Item(index As Integer) As TableVector
            Get
                If Not items.ContainsKey(index) Then items(index) = New TableVector
                Return items(index)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return If(items.Count = 0, 0, items.Keys.Max() + 1)
            End Get
        End Property
    End Class

    Public Class TableCells
        Friend ReadOnly Items As New Dictionary(Of Tuple(Of Integer, Integer), TableCell)

        Default Public ReadOnly Property Item(row As Integer, col As Integer) As TableCell
            Get
                Dim k = Tuple.Create(row, col)
                If Not Items.ContainsKey(k) Then Items(k) = New TableCell
                Return Items(k)
            End Get
        End Property
    End Class

    Public Class RenderTable
        Inherits RenderObject
        Public ReadOnly Property Cells As New TableCells
        Public ReadOnly Property Cols As New TableVectors
        Public ReadOnly Property Rows As New TableVectors
        Public ReadOnly Property CellStyle As New Style

        ''' <summary>The cells row by row, separated by tabs.</summary>
        Public Overrides ReadOnly Property Content As String
            Get
                ' Rows and columns come from the highest cell indexes set. Cells (0,0) and (1,2)
                ' give two lines of three tab-separated fields, and the fields never set stay
                ' empty.
                If Cells.Items.Count = 0 Then Return ""
                Dim rowCount = Cells.Items.Keys.Max(Function(k) k.Item1), colCount = Cells.Items.Keys.Max(Function(k) k.Item2)
                Return String.Join(vbLf, Enumerable.Range(0, rowCount + 1).Select(Function(r) String.Join(vbTab, Enumerable.Range(0, colCount + 1).Select(Function(c) If(Cells.Items.ContainsKey(Tuple.Create(r, c)), Cells.Items(Tuple.Create(r, c)).Text, "")))))
            End Get
        End Property
    End Class

End Namespace
