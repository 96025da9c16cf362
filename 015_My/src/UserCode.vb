' Rounds four amount columns of the DataRow passed as Args(0) to two decimals in place, each with
' the same sign-based branch pair.
Option Compare Text
Imports Foxtable

Public Module UserCode

    Public Function ASSWR(ByVal Args As Object()) As Object
        ' Args(0) must be a Foxtable DataRow; results are written back into it and the function
        ' returns nothing itself.
        Dim dr As Foxtable.DataRow = Args(0)
        ' Counted in Decimal cents, halves away from zero: 2.345 (held as 2.34499... in a Double)
        ' becomes 2.35, -2.345 becomes -2.35, and 2.3449 stays 2.34.
        If dr("金额") > 0 Then
            dr("金额") = Math.Floor(CDec(dr("金额")) * 100 + 0.5D) / 100
        Else
            ' Zero takes this branch and stays 0, since Ceiling(-0.5) is 0.
            dr("金额") = Math.Ceiling(CDec(dr("金额")) * 100 - 0.5D) / 100
        End If
        If dr("原币金额") > 0 Then
            dr("原币金额") = Math.Floor(CDec(dr("原币金额")) * 100 + 0.5D) / 100
        Else
            dr("原币金额") = Math.Ceiling(CDec(dr("原币金额")) * 100 - 0.5D) / 100
        End If
        If dr("收入") > 0 Then
            dr("收入") = Math.Floor(CDec(dr("收入")) * 100 + 0.5D) / 100
        Else
            dr("收入") = Math.Ceiling(CDec(dr("收入")) * 100 - 0.5D) / 100
        End If
        ' Each column is rounded on its own; none reads another.
        If dr("成本") > 0 Then
            dr("成本") = Math.Floor(CDec(dr("成本")) * 100 + 0.5D) / 100
        Else
            dr("成本") = Math.Ceiling(CDec(dr("成本")) * 100 - 0.5D) / 100
        End If
    End Function
End Module
