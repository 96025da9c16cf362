' Rebuilds the combined 地块名称 column whenever one of its three part columns changes, joining the
' parts with backslashes.
Option Compare Text
Imports Foxtable

Public Module UserCode

    Public Sub DataColChanged(ByVal e As DataColEventArgs)
        Select Case e.DataCol.Name
            Case "地块名称0", "地块名称1", "地块名称2"
                e.DataRow("地块名称") = e.DataRow("地块名称0") & "\" & e.DataRow("地块名称1") & "\" & e.DataRow("地块名称2")
                ' TrimEnd drops backslashes left by empty trailing parts, so "A\B\" becomes "A\B".
                e.DataRow("地块名称") = e.DataRow("地块名称").Trimend("\")
        End Select
    End Sub
End Module
