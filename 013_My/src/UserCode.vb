' Handles a double-click on a row of the lookup table: checks the chosen row's document type
' against the document being entered, and only if allowed copies customer, quantity and unit into
' the entry table's current row and closes the lookup form.
Option Compare Text
Imports Foxtable.GlobalProperties

Public Module UserCode
    Public Sub DoubleClick(ByVal e As Foxtable.RowColEventArgs)
        Dim t As Foxtable.Table = Vars("查询表")
        Dim dr As Foxtable.Row = t.Current
        ' A new contract is refused for rows already contracted or reserved.
        If Vars("单据名称") = "销售合同" Then
            If dr("单据类型") = "销售合同" Then
                MessageBox.Show("已销售,不能再次销售!")
                Exit Sub
            ElseIf dr("单据类型") = "销售预定" Then
                MessageBox.Show("已预定,先转售!")
                Exit Sub
            End If
        End If

        If Vars("单据名称") = "销售预定" Then
            If dr("单据类型") = "销售预定" Then
                MessageBox.Show("已预定,不能再次预定!")
                Exit Sub
            ElseIf dr("单据类型") = "销售合同" Then
                MessageBox.Show("已销售,不能预定!")
                Exit Sub
            End If
        End If

        ' An invoice needs a contracted row, so any other type stops here.
        If Vars("单据名称") = "销售发票" AndAlso dr("单据类型") <> "销售合同" Then
            MessageBox.Show("未签定合同,不能开票!")
            Exit Sub
        End If
        Vars("录入表").Current("客户") = t.Current("客户")
        Vars("录入表").Current("数量") = t.Current("数量")
        Vars("录入表").Current("计量单位") = t.Current("计量单位")
        ' The form is closed only after the copy, so every refused case keeps it open.
        Forms("" & Vars("查询窗口") & "").Close()
    End Sub
End Module
