' On double-click, reloads parent and child records for the current row's document number, marks
' the form when that document is voided, then closes the entry window.
Option Compare Text

Imports Foxtable.GlobalProperties

Module UserCode

    Public Sub DoubleClick(ByVal e As Foxtable.RowColEventArgs)
        '获取当前行
        Dim Row As Foxtable.Row = CurrentTable.Current
        ' Doubling single quotes keeps the number one string literal; both tables share this
        ' filter so their rows match.
        Vars("父表dt").LoadFilter = "[单据编号] = '" & Replace(Row("单据编号") & "", "'", "''") & "' and " & Vars("filter") & ""
        Vars("父表dt").Load()
        Vars("子表dt").LoadFilter = "[单据编号] = '" & Replace(Row("单据编号") & "", "'", "''") & "' and " & Vars("filter") & ""
        Vars("子表dt").Load()
        ' Rows(0) needs the load to return at least one row.
        Row = Vars("父表t").Rows(0)
        If Row("作废") = "是" Then
            Forms("房产单据").Controls("作废").visible = True
            Forms("房产单据").Controls("作废").text = "作废"
            Forms("房产单据").Controls("作废").BackColor = Color.Red
        Else
            Forms("房产单据").Controls("作废").visible = False
        End If

        Forms("" & Vars("录入窗口") & "").Close()
    End Sub

End Module
