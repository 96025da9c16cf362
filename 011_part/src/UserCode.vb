' On a double-click, copies fields from the current row of the table held in Vars("查询表") into
' shared Vars entries, then closes the query form.
Option Compare Text
Imports Foxtable

Public Module UserCode


    Public Sub DoubleClick(ByVal e As RowColEventArgs)
        Dim view As Foxtable.Table = Vars("查询表")
        ' The column name stored in Vars("窗口名称") is used as both the key written and the column
        ' read.
        Vars(Vars("窗口名称")) = view.Current.Item(Vars("窗口名称"))
        Vars("单位名称") = view.Current("单位名称")
        If Vars("行业") = "房产" Then
            Vars("合同名称") = view.Current("合同名称")
            Vars("合同编号") = view.Current("合同编号")
        End If
        Forms("" & Vars("查询窗口") & "").Close()
    End Sub

End Module
