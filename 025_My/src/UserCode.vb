' Derives 地区名称 from three level columns, then deletes the changed row if that name already exists
' under a filter held in a global variable.
Option Compare Text
Imports Foxtable

Public Module UserCode
    Public Sub DataColChanged(ByVal e As Foxtable.DataColEventArgs)
        Select Case e.DataCol.Name
            Case "地区名称0", "地区名称1", "地区名称2"
                e.DataRow("地区名称") = e.DataRow("地区名称0") & "\" & e.DataRow("地区名称1") & "\" & e.DataRow("地区名称2")
                ' Empty trailing levels leave separators, so "A","B","" gives "A\B\", trimmed to
                ' "A\B".
                e.DataRow("地区名称") = e.DataRow("地区名称").Trimend("\")
        End Select
        ' A level change sets 地区名称, whose own change checks the changed row.
        If e.DataCol.Name <> "地区名称" Then Return
        Dim r = e.DataRow
        Dim intc As Integer = Tables("地区名称").Compute("count(地区名称)", "地区名称='" & Replace(r("地区名称") & "", "'", "''") & "' and " & GlobalProperties.Vars.Var("filter") & "")
        ' The count includes this row itself, so only a second match means a duplicate.
        If intc > 1 Then
            r.Delete()
        End If

    End Sub

End Module
