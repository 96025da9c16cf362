Option Compare Text

Imports Foxtable

Public Module UserCode
    Public Sub DataColChanged(ByVal e As DataColEventArgs)
        Select Case e.DataCol.Name
            Case "合同名称0", "合同名称1", "合同名称2"
                e.DataRow("合同名称") = e.DataRow("合同名称0") & "\" & e.DataRow("合同名称1") & "\" & e.DataRow("合同名称2")
        End Select


        ' A level change sets 合同名称, whose own change checks the changed row.
        If e.DataCol.Name <> "合同名称" Then Return
        Dim curRow As DataRow = e.DataRow

        '统计符合要求的记录数
        Dim i As Integer = GlobalProperties.Tables("合同名称").Compute("count(合同名称)", "合同名称='" & Replace(curRow("合同名称") & "", "'", "''") & "'and " & GlobalProperties.Vars.Var("filter") & "")

        ' Count includes this row, so above 1 means another row shares its name.
        If i > 1 Then curRow.Delete() '删除该行

    End Sub
End Module
