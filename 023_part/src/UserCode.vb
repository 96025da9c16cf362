' Gives negative values in the 期末数量, 期末金额 and 利润 columns the 负数 cell style.
Option Compare Text

Imports Foxtable

Public Module UserCode

    Public Sub DrawCell(ByVal e As Foxtable.DrawCellEventArgs)
        If e.Col.Name = "期末数量" Or e.Col.Name = "期末金额" Or e.Col.Name = "利润" Then
            ' AndAlso keeps null cells from reaching the below-zero comparison.
            If Not e.Row.IsNull(e.Col.Name) AndAlso e.Row(e.Col.Name) < 0 Then
                e.Style = "负数"     '列右键菜单【样式】的名称
            End If
        End If
    End Sub

End Module
