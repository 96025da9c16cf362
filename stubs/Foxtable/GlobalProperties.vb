' Stands in for the host program, which is not here: what the host offers every part's code
' (Tables, DataTables, Vars, Forms, Connections, CurrentTable, User, …), and its small services.
Imports System.Collections.Generic
Imports System.Linq
Imports SWF = System.Windows.Forms

Namespace Foxtable

    Public Module GlobalProperties
        Public ReadOnly Property Vars As New VarCollection
        Public ReadOnly Property Tables As New TableCollection
        Public ReadOnly Property DataTables As New DataTableCollection
        Public ReadOnly Property Forms As New WinForm.FormCollection
        Public ReadOnly Property Connections As New ConnectionCollection
        Public ReadOnly Property User As New UserInfo

        ''' <summary>The table whose grid has the focus (or raised the event being handled).</summary>
        Public Property CurrentTable As Table

        ''' <summary>The printers of this machine.</summary>
        Public ReadOnly Property InstalledPrinters As List(Of String)
            Get
                Dim list As New List(Of String)
                Try
                    For Each p As String In System.Drawing.Printing.PrinterSettings.InstalledPrinters
                        list.Add(p)
                    Next
                Catch ex As Exception
                End Try
                Return list
            End Get
        End Property

        ''' <summary>Asks the user for a value; False when the user cancels.</summary>
        Public Function InputValue(ByRef value As Object, title As String, prompt As String) As Boolean
            Dim s = Microsoft.VisualBasic.Interaction.InputBox(prompt, title, CStr(value & ""))
            If s = "" Then Return False
            value = s
            Return True
        End Function
    End Module

    ''' <summary>The signed-in user (sign-in itself is not rebuilt: the name is a start setting).</summary>
    Public Class UserInfo
        Public Property Name As String = ""
    End Class

    ''' <summary>The project's session variables, each of the type it was declared with.</summary>
    Public Class VarCollection
        Private ReadOnly types As New Dictionary(Of String, Type)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>Raised when a variable takes a value (bound controls show it).</summary>
        Public Event Changed(name As String)

        Public Sub Add(name As String, type As Type, Optional initial As Object = Nothing)
            types(name) = type
            values(name) = Nothing
            If initial IsNot Nothing Then Item(name) = initial
        End Sub

        Public Function Contains(name As String) As Boolean
            Return types.ContainsKey(name)
        End Function

        Friend Sub Clear()
            types.Clear()
            values.Clear()
        End Sub

        Default Public Property Item(name As String) As Object
            Get
                Dim v As Object = Nothing
                values.TryGetValue(If(name, ""), v)
                Return v
            End Get
            Set(value As Object)
                Dim t As Type = Nothing
                If types.TryGetValue(name, t) Then value = Fit(value, t)
                values(name) = value
                RaiseEvent Changed(name)
            End Set
        End Property

        Public Property Var(name As String) As Object
            Get
                Return Item(name)
            End Get
            Set(value As Object)
                Item(name) = value
            End Set
        End Property

        Private Shared Function Fit(value As Object, t As Type) As Object
            If value Is Nothing OrElse value Is DBNull.Value OrElse t Is GetType(Object) OrElse t.IsInstanceOfType(value) Then Return value
            If TypeOf value Is String AndAlso CStr(value).Trim() = "" AndAlso t IsNot GetType(String) Then Return Nothing
            If t Is GetType(String) Then Return CStr(value)
            If t Is GetType(Date) Then Return CDate(value)
            If t Is GetType(Boolean) Then Return CBool(value)
            If t.IsPrimitive OrElse t Is GetType(Decimal) Then Return Convert.ChangeType(value, t)
            Return value
        End Function
    End Class

    ''' <summary>The host's commands; plain stand-ins that leave a line in the host's trace.</summary>
    Public NotInheritable Class Syscmd
        Private Sub New()
        End Sub

        Public NotInheritable Class Project
            Private Sub New()
            End Sub

            ''' <summary>Saves the project, and with it the data of every table.</summary>
            Public Shared Sub Save()
                For Each t In DataTables
                    t.Save()
                Next
                Host.Trace("保存项目")
            End Sub

            Public Shared Sub ExportToExcel()
                Host.Trace("导出项目到Excel")
            End Sub

            Public Shared Sub CommandWindow()
                Host.Trace("命令窗口")
            End Sub

            Public Shared Sub SwitchUser()
                Host.Trace("切换用户")
            End Sub

            Public Shared Sub Users()
                Host.Trace("用户管理")
            End Sub

            Public Shared Sub DesignRibbonMenu()
                Host.Trace("菜单设计")
            End Sub

            Public Shared Sub Update()
                Host.Trace("项目更新")
            End Sub

            Public Shared Sub ModifyProperty()
                Host.Trace("项目属性")
            End Sub

            ''' <summary>The form designer is not rebuilt: a plain list of the project's forms; the chosen one is opened as the code opens forms.</summary>
            Public Shared Sub FormDesigner()
                Host.Trace("窗口设计")
                Dim f As New SWF.Form With {.Text = "窗口设计", .Width = 300, .Height = 500}
                Dim list As New SWF.ListBox With {.Dock = SWF.DockStyle.Fill}
                list.Items.AddRange(Host.FormsXml.Elements("form").Select(Function(x) CObj(x.@name)).ToArray())
                Dim open As New SWF.Button With {.Text = "打开", .Dock = SWF.DockStyle.Bottom}
                Dim opener As EventHandler = Sub() If list.SelectedItem IsNot Nothing Then Forms(CStr(list.SelectedItem)).Open()
                AddHandler open.Click, opener
                AddHandler list.DoubleClick, opener
                f.Controls.Add(list)
                f.Controls.Add(open)
                f.Show()
            End Sub

            Public Shared Sub Redirect()
                Host.Trace("重定向数据源")
            End Sub
        End Class

        Public NotInheritable Class Column
            Private Sub New()
            End Sub

            Public Shared Sub AddDataColumn()
                Host.Trace("增加列")
            End Sub
        End Class

        Public NotInheritable Class Filter
            Private Sub New()
            End Sub

            Public Shared Sub Advanced()
                Host.Trace("高级筛选")
            End Sub
        End Class

        Public NotInheritable Class Table
            Private Sub New()
            End Sub

            Public Shared Sub ModifyProperty()
                Host.Trace("表属性")
            End Sub
        End Class

        ''' <summary>Editing commands on the grid with the focus.</summary>
        Public NotInheritable Class Edit
            Private Sub New()
            End Sub

            Public Shared Sub Undo()
                Host.Undo(True)
            End Sub

            Public Shared Sub Redo()
                Host.Undo(False)
            End Sub

            ''' <summary>Fills the selected cells of a column with the value of the first of them.</summary>
            Public Shared Sub RepeatFill()
                Dim t = GlobalProperties.CurrentTable
                If t Is Nothing OrElse t.ColSel < 0 Then Return
                Dim col = t.Cols(t.ColSel).Name
                Dim top = Math.Min(t.TopRow, t.BottomRow), bottom = Math.Max(t.TopRow, t.BottomRow)
                If top < 0 OrElse top >= t.Rows.Count Then Return
                Dim v = t.Rows(top)(col)
                For r = top + 1 To Math.Min(bottom, t.Rows.Count - 1)
                    t.Rows(r)(col) = v
                Next
            End Sub
        End Class
    End Class

    ''' <summary>The host's output window.</summary>
    Public NotInheritable Class Output
        Private Sub New()
        End Sub

        Public Shared Sub Show(value As Object)
            Host.Trace("输出: " & CStr(value & ""))
        End Sub
    End Class

    Public NotInheritable Class SysInfo
        Private Sub New()
        End Sub

        Public Shared ReadOnly Property ComputerName As String
            Get
                Return Environment.MachineName
            End Get
        End Property
    End Class

    ''' <summary>Opens a file with the program this machine has for it (none here: it leaves a trace).</summary>
    Public Class Process
        Public Property File As String

        Public Sub Start()
            Host.Trace("打开文件 " & Host.MapPath(File))
        End Sub
    End Class

    Public NotInheritable Class ChineseFunctions
        Private Sub New()
        End Sub

        ''' <summary>An amount in Chinese capital figures: 1234.5 gives 壹仟贰佰叁拾肆元伍角.</summary>
        Public Shared Function CUMoney(value As Object) As String
            Dim digits = "零壹贰叁肆伍陆柒捌玖"
            Dim units = {"", "拾", "佰", "仟"}
            Dim groups = {"", "万", "亿", "万亿"}
            Dim cents = CLng(Math.Round(Math.Abs(CDbl(If(value, 0))) * 100, MidpointRounding.AwayFromZero))
            Dim whole = (cents \ 100).ToString(), fen = CInt(cents Mod 100)
            Dim s = "", zero = False
            ' Digits from the highest: a run of zeros inside the number is read as one 零, and a
            ' group (万, 亿) is named when any of its four digits is not zero.
            For i = 0 To whole.Length - 1
                Dim d = AscW(whole(i)) - AscW("0"c), pos = whole.Length - 1 - i
                If d = 0 Then
                    zero = True
                Else
                    If zero AndAlso s <> "" Then s &= "零"
                    zero = False
                    s &= digits(d) & units(pos Mod 4)
                End If
                If pos Mod 4 = 0 AndAlso pos > 0 AndAlso whole.Substring(Math.Max(0, i - 3), Math.Min(4, i + 1)).Trim("0"c) <> "" Then s &= groups(pos \ 4)
            Next
            If s <> "" Then s &= "元"
            If fen = 0 Then
                s = If(s = "", "零元", s) & "整"
            Else
                If fen \ 10 > 0 Then
                    s &= digits(fen \ 10) & "角"
                ElseIf s <> "" Then
                    s &= "零"
                End If
                If fen Mod 10 > 0 Then s &= digits(fen Mod 10) & "分"
            End If
            Return If(CDbl(If(value, 0)) < 0, "负", "") & s
        End Function
    End Class

End Namespace
