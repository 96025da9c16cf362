' Keeps the combined 税费名称 column in sync, rebuilding it whenever one of its three part columns
' changes.
Option Compare Text
Imports Foxtable

Public Module UserCode

    Public Sub DataColChanged(ByVal e As Foxtable.DataColEventArgs)
        Select Case e.DataCol.Name
            Case "税费名称0", "税费名称1", "税费名称2"
                ' Parts are joined in order with backslashes, e.g. A, B, C gives A\B\C.
                e.DataRow("税费名称") = e.DataRow("税费名称0") & "\" & e.DataRow("税费名称1") & "\" & e.DataRow("税费名称2")
        End Select

    End Sub

End Module
