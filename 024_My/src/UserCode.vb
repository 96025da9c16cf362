' Stores the current row's 单据编号 and its prefix in Vars, then opens the 工业明细账_显示单据 form.
Imports Foxtable
Imports Foxtable.GlobalProperties

Public Module UserCode
    Public Sub DoubleClick(ByVal e As Foxtable.RowColEventArgs)
        Vars("单据编号") = CurrentTable.Current("单据编号")

        Dim strValue As String = Right(CurrentTable.Current("单据编号"), 11)

        ' Removing every occurrence of the last 11 characters leaves the prefix; a number of 11
        ' characters or fewer gives an empty string.
        strValue = CurrentTable.Current("单据编号").Replace("" & strValue & "", "")

        Vars("单据类型") = strValue

        Forms("工业明细账_显示单据").Open(Integer.MaxValue, Integer.MaxValue)


    End Sub


End Module
