' A double-click reloads the stored parent and child tables for the current row's document and
' month, then opens the document form.
Option Compare Text
Imports Foxtable
Public Module UserCode

    Public Sub DoubleClick(ByVal e As Foxtable.RowColEventArgs)
        '在下面添加你的代码
        'e.Cancel=True可以取消默认动作
        '备注：此事件是从Cells表的DoubleClick事件中引发的，适用于单元格与明细行的编辑及选择
        Dim dr As Row
        dr = CurrentTable.Current
        ' Quotes are doubled so each value stays inside its quoted filter literal.
        Vars("父表dt").LoadFilter = "" & Vars("filter") & " and 单据编号='" & Replace(Convert.ToString(dr("单据编号")), "'", "''") & "' and 录入年月='" & Replace(Convert.ToString(dr("录入年月")), "'", "''") & "'"
        Vars("父表dt").load()

        Vars("子表dt").LoadFilter = "" & Vars("filter") & " and 单据编号='" & Replace(Convert.ToString(dr("单据编号")), "'", "''") & "' and 录入年月='" & Replace(Convert.ToString(dr("录入年月")), "'", "''") & "'"
        Vars("子表dt").load()
        ' Opens only after both tables have loaded.
        Forms("房产明细账_单据").open()
    End Sub

End Module
