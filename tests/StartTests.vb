' A1 and the table events of 001: the project opened as the start opens it.
Public Class StartTests

    <Fact>
    Public Sub A1_StartDeclaresVarsAndOpensTablesEmpty()
        Ui.Run(Sub()
                   Assert.Equal("erp", Vars("外部数据源"))
                   ' This is the end date that reports pull a later typed end back to.
                   Assert.Equal(#12/31/2011#, Vars("测试截止日期"))
                   Assert.Equal(14, Vars("字体大小"))
                   Assert.Same(Tables("主表"), Vars("父表t"))
                   Assert.Equal(0, DataTables("数据库").DataRows.Count)
               End Sub)
    End Sub

    <Fact>
    Public Sub B1_DateFillsPeriodColumns()
        Ui.Run(Sub()
                   Dim r = DataTables("数据库").AddNew()
                   r("录入日期") = #2/5/2011#
                   Assert.Equal("201102", r("录入年月"))
                   ' The quarter is the year followed by the quarter number, and February is in
                   ' quarter 1, giving "20111". The year is stored as a number.
                   Assert.Equal("20111", r("录入季度"))
                   Assert.Equal(2011, r("录入年"))
               End Sub)
    End Sub

End Class
