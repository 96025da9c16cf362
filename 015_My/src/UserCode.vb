Option Compare Text
Imports Foxtable

Public Module UserCode

    Public Function ASSWR(ByVal Args As Object()) As Object
        ' Args(0) must be the record's DataRow.
        Dim dr As Foxtable.DataRow = Args(0)
        ' Math.Round defaults to banker's rounding, so adding 0.001 makes halves round away from
        ' zero: 2.345 becomes 2.346, then 2.35.
        If dr("金额") > 0 Then
            dr("金额") = Math.Round(dr("金额") + 0.001, 2)
        Else
            dr("金额") = Math.Round(dr("金额") - 0.001, 2)
        End If
        If dr("原币金额") > 0 Then
            dr("原币金额") = Math.Round(dr("原币金额") + 0.001, 2)
        Else
            dr("原币金额") = Math.Round(dr("原币金额") - 0.001, 2)
        End If
        If dr("收入") > 0 Then
            dr("收入") = Math.Round(dr("收入") + 0.001, 2)
        Else
            dr("收入") = Math.Round(dr("收入") - 0.001, 2)
        End If
        If dr("成本") > 0 Then
            dr("成本") = Math.Round(dr("成本") + 0.001, 2)
        Else
            dr("成本") = Math.Round(dr("成本") - 0.001, 2)
        End If
    End Function
End Module
