' Copies the chosen lookup row's value into the entry table's current row, then closes the lookup
' window; text comparisons ignore case.
Option Compare Text
Imports Foxtable

Public Module UserCode

    Public Sub DoubleClick(ByVal e As Foxtable.RowColEventArgs)
        Dim t As Table = Vars("查询表")
        Dim f As Object = Vars("录入表")
        ' Vars must already hold 查询表, 录入表 and 编辑名称, which names the column copied.
        f.Current(Vars("编辑名称")) = t.Current.Item(Vars("编辑名称"))
        If Vars("编辑名称") = "科目名称" Then
            f.Current("计量单位") = t.Current("计量单位")
        End If
        Forms("" & Vars("查询窗口") & "").Close()
    End Sub

End Module
