Option Compare Text
Imports Foxtable

Public Module UserCode

    Public Sub CellButtonClick(ByVal e As RowColEventArgs)
        Select Case e.Col.Name
            Case "地区名称"
                e.Cancel = True
                GlobalProperties.Forms("单位_地区名称").Open(Integer.MaxValue, Integer.MaxValue)
        End Select
    End Sub

    Public Sub DataColChanged(ByVal e As DataColEventArgs)
        Select Case e.DataCol.Name
            Case "单位名称0", "单位名称1", "单位名称2"
                e.DataRow.Item("单位名称") = e.DataRow.Item("单位名称0") & "\" & e.DataRow.Item("单位名称1") & "\" & e.DataRow.Item("单位名称2")
                ' Drops separators left by empty lower levels, so "A\B\" becomes "A\B".
                e.DataRow.Item("单位名称") = e.DataRow.Item("单位名称").Trimend("\")
        End Select


        ' A level change sets 单位名称, whose own change checks the changed row.
        If e.DataCol.Name <> "单位名称" Then Return
        Dim r As DataRow = e.DataRow
        ' Doubling apostrophes keeps the name intact inside the quoted filter.
        Dim n As Integer = GlobalProperties.Tables("单位名称").Compute("count(单位名称)", "单位名称='" & CStr(r.Item("单位名称") & "").Replace("'", "''") & "'and " & GlobalProperties.Vars.Var("filter") & "")
        ' The count includes this row, so above one means a duplicate.
        If n > 1 Then
            r.Delete()
        End If

    End Sub

End Module
