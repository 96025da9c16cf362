Option Compare Text
Option Explicit On
Imports Foxtable

Public Module UserCode

    ''' <summary>
    ''' The column name in Vars("窗口名称") is used both as the row field to read and as the Vars key it
    ''' is stored under.
    ''' </summary>
    Public Sub DoubleClick(ByVal e As RowColEventArgs)
        Dim t As Table = Vars("查询表")
        ''为在另一个窗体中使用的的变量赋值
        Vars(Vars("窗口名称")) = t.Current(Vars("窗口名称"))
        ' Only a 科目名称 lookup also carries the row's 计量单位 back.
        If Vars("窗口名称") = "科目名称" Then
            Vars("计量单位") = t.Current("计量单位")
        End If
        ''关闭查询窗体
        Forms("" & Vars("查询窗口") & "").Close()
    End Sub

End Module
