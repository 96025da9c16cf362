' Jobs E1-E7, B11 and B14: the report forms, opened and clicked as the host does, on rows the
' test writes into 数据库; the built tables' figures are checked against sums counted by hand.
Imports Foxtable.WinForm

Public Class ReportTests

    ' A 数据库 row: document kind, a path in 科目名称 (or another name column), plot, its dates, amount.
    Private Shared Function Add(kind As String, name As String, plot As String, day As Date, amount As Double, Optional col As String = "科目名称", Optional nature As String = Nothing) As Foxtable.DataRow
        ' Every date column gets the same day, so whichever date kind a report is told to use
        ' (录入日期, 发生日期 or 日期) sees this row; 业务性质 is written even when no nature is passed.
        Dim r = DataTables("数据库").AddNew()
        r("单据类型") = kind
        r("业务性质") = nature
        r(col) = name
        r("地块名称") = plot
        r("录入日期") = day
        r("发生日期") = day
        r("日期") = day
        r("金额") = amount
        Return r
    End Function

    ' An inventory movement of 原料\钢材 (or another item) with its document number.
    Private Shared Sub Stock(kind As String, day As Date, qty As Double, amount As Double, no As String, Optional item As String = "原料\钢材")
        ' An inventory row has an empty plot, and its number and quantity are filled in after the
        ' shared fields.
        Dim r = Add(kind, item, "", day, amount)
        r("数量") = qty
        r("单据编号") = no
    End Sub

    Private Shared Function Last(t As Table) As Row
        ' Both the count and the index pass True, the flag the tests also use to reach subtotal
        ' rows such as "3月 小计". The row returned is therefore the last of those, which the tests
        ' expect to be the grand total.
        Return t.Rows(t.Rows.Count(True) - 1, True)
    End Function

    ' Opens a report form with the date range typed in.
    Private Shared Function Report(name As String, Optional upTo As Date = #12/31/2011#) As Form
        ' The start is always 3/1/2011. The default end, 12/31/2011, equals the 测试截止日期 declared at
        ' start, and tests that pass a later end check that the report pulls it back to that date.
        Dim f = Forms(name)
        f.Open()
        f.Controls("起始日期").Value = #3/1/2011#
        f.Controls("截止日期").Value = upTo
        Return f
    End Function

    <Fact>
    Public Sub E1_CrossTableSumsPerLevelAndPlotWithinTheClamp()
        Ui.Run(Sub()
                   Add("开发付款", "成本\土地", "A", #3/1/2011#, 100)
                   Add("开发付款", "成本\土地", "A", #4/1/2011#, 50)
                   Add("开发付款", "成本\建安", "B", #5/1/2011#, 70)
                   ' Dated 2/1, before the 3/1 start, so its 999 must not reach the table.
                   Add("开发付款", "成本\建安", "A", #2/1/2011#, 999)
                   ' A receipt, not a payment, so 付款统计 leaves it out.
                   Add("销售收款", "成本\土地", "A", #5/1/2011#, 5)
                   DataTables("数据库").Save()
                   Dim f = Report("房产开发报表", #6/30/2012#)
                   f.Controls("级数").Text = "1"
                   Click(f, "录入日期")
                   Click(f, "付款统计")
                   ' The typed end of 6/30/2012 comes back as the 12/31/2011 limit.
                   Assert.Equal(#12/31/2011#, Vars("截止日期"))
                   Dim t = Grid(f)
                   Assert.Equal("A", t.Cols("金额_1").Caption)
                   ' 土地 for plot A is 100 + 50 = 150, from the 3/1 and 4/1 payments. With no other
                   ' plot on that row, 150 is also its total.
                   Dim land = t.DataTable.Find("科目名称1 = '土地'")
                   Assert.Equal(150.0, land("金额_1"))
                   Assert.Equal(150.0, land("合计"))
                   Dim build = t.DataTable.Find("科目名称1 = '建安'")
                   ' 建安 keeps only plot B's 70, in the second plot column.
                   Assert.Equal(70.0, build("金额_2"))
                   Assert.Equal(70.0, build("合计"))
                   ' Two rows, one per value of 科目名称1, the level that 级数 1 selects.
                   Assert.Equal(2, t.Rows.Count)
               End Sub)
    End Sub

    <Fact>
    Public Sub E1_ForecastByPeriodAddsTheNetProfitRow()
        Ui.Run(Sub()
                   Add("预测", "销售收入\住宅", "A", #5/1/2011#, 300, nature:="销售收入预测")
                   Add("预测", "销售收入\商铺", "A", #5/9/2011#, 40, nature:="销售收入预测")
                   Add("预测", "开发成本\土地", "A", #7/1/2011#, 120, nature:="开发成本预测")
                   DataTables("数据库").Save()
                   Dim f = Report("资金报表")
                   f.Controls("地块名称").Text = "A"
                   Click(f, "发生年月")
                   Click(f, "利润预测")
                   Dim t = Grid(f)
                   ' Periods come from 发生年月, so May 2011 is the first column and the July cost
                   ' falls in 金额_2.
                   Assert.Equal("201105", t.Cols("金额_1").Caption)
                   Dim net = t.DataTable.Find("科目名称0 = '净利润'")
                   ' Net profit is revenue minus cost per period: 300 + 40 = 340 in 201105, 0 −
                   ' 120 = −120 in 201107, and 340 − 120 = 220 overall.
                   Assert.Equal(340.0, net("金额_1"))
                   Assert.Equal(-120.0, net("金额_2"))
                   Assert.Equal(220.0, net("合计"))
               End Sub)
    End Sub

    <Fact>
    Public Sub E1_MissingDateKindOrPeriodBuildsNothing()
        Ui.Run(Sub()
                   Add("开发发票", "成本\土地", "A", #3/1/2011#, 100)
                   DataTables("数据库").Save()
                   ' Opened with Forms rather than Report, so no dates are typed in and the first
                   ' click must stop at the date check.
                   Dim f = Forms("房产开发报表")
                   f.Open()
                   Click(f, "发票统计")
                   Dim s = Report("房产销售报表")
                   Click(s, "年")
                   Click(s, "收款进度")
                   Click(f, "发票统计")
                   Click(f, "发生日期")
                   f.Controls("地块名称").Text = "A"
                   Click(f, "发票进度")
                   ' One message per refused click, in click order: no dates; no date kind for the
                   ' yearly 收款进度; no date kind again for 发票统计; then no progress period once the
                   ' date kind and plot are set.
                   Assert.Equal({"请设置起始日期和截止日期!", "选择日期类别!", "选择日期类别!", "选择进度!"}, Ui.Messages)
                   Assert.Equal(0, Grid(f).Rows.Count + Grid(s).Rows.Count)
                   Click(f, "jd季度")
                   Click(f, "发票进度")
                   ' The quarter of 3/1/2011 is labelled year then quarter, "20111", the same form
                   ' as 录入季度.
                   Assert.Equal("20111", Grid(f).Cols("金额_1").Caption)
                   ' Only the 100 invoice exists, so the single row totals 100.
                   Assert.Equal(100.0, Grid(f).Rows(0)("合计"))
               End Sub)
    End Sub

    <Fact>
    Public Sub E2_DetailListAndProgressSubtotalsByMonth()
        Ui.Run(Sub()
                   Add("销售收款", "收入", "A", #2/10/2011#, 1000)
                   Add("销售收款", "收入", "A", #3/5/2011#, 220)
                   Add("销售收款", "收入", "A", #3/25/2011#, 80)
                   Add("销售收款", "收入", "A", #4/5/2011#, 520)
                   DataTables("数据库").Save()
                   ' These two forms get no typed range here, so the Vars set below are all they
                   ' are given.
                   Vars("统计日期") = "录入日期"
                   Vars("进度") = "录入年月"
                   Vars("起始日期") = #3/1/2011#
                   Vars("截止日期") = #12/31/2011#
                   Dim f = Forms("统计明细")
                   f.Open()
                   ' Three rows: 3/5, 3/25 and 4/5 fall in the range, while the 2/10 receipt does
                   ' not.
                   Assert.Equal(3, Grid(f).Rows.Count)
                   Click(f, "确定")
                   ' 确定 appends a total row of 220 + 80 + 520 = 820.
                   Assert.Equal(820.0, Last(Grid(f))("金额"))
                   Dim g = Forms("进度统计")
                   g.Open()
                   Dim t = Grid(g)
                   ' Rows counted with True include subtotals. After the March rows comes "3月 小计"
                   ' with 220 + 80 = 300, then April's single 520.
                   Assert.Equal("3月 小计", t.Rows(3, True)("录入日期"))
                   Assert.Equal(300.0, t.Rows(3, True)("金额"))
                   Assert.Equal(520.0, t.Rows(4, True)("金额"))
                   Assert.Equal(820.0, Last(t)("金额"))
                   Dim s = Forms("统计分组")
                   s.Open()
                   ' The new row is not saved here. Closing the form must store it, as the
                   ' filtered reload that finds one row shows.
                   Grid(s).AddNew()("统计分组") = "按月"
                   s.Close()
                   DataTables("统计分组").LoadFilter = "统计分组 = '按月'"
                   DataTables("统计分组").Load()
                   Assert.Equal(1, DataTables("统计分组").DataRows.Count)
               End Sub)
    End Sub

    ' 钢材: before 3/1 in 100 (1000) and out 30 (300); then in 20 (220), out 50 (520), out 60 (600).
    Private Shared Sub Movements()
        Stock("工业入库", #1/10/2011#, 100, 1000, "入库1")
        Stock("工业出库", #1/20/2011#, 30, 300, "出库1")
        Stock("工业入库", #3/5/2011#, 20, 220, "工业入库20110300001")
        Stock("工业出库", #4/5/2011#, 50, 520, "出库2")
        Stock("工业出库", #4/20/2011#, 60, 600, "出库3")
        Stock("工业出库", #4/6/2011#, 5, 50, "出库4", "原料\水泥")
        DataTables("数据库").Save()
    End Sub

    Private Shared Function Ledger() As Form
        Movements()
        Dim f = Report("工业存货明细账")
        ' Only 钢材 is asked for, so the 水泥 issue of 4/6 stays out.
        f.Controls("科目名称").Text = "钢材"
        Click(f, "录入日期")
        Click(f, "查询")
        Return f
    End Function

    <Fact>
    Public Sub E3_LedgerCarriesForwardAndRunsTheBalance()
        Ui.Run(Sub()
                   Dim t = Grid(Ledger())
                   ' Four rows: the carry-forward line and the three 钢材 movements from 3/1 on.
                   Assert.Equal(4, t.Rows.Count)
                   Assert.Equal("上期结转", t.Rows(0)("摘要"))
                   ' The carry-forward sums the movements before 3/1: 100 − 30 = 70 and 1000 − 300
                   ' = 700, with no unit price.
                   Assert.Equal(70.0, t.Rows(0)("期末数量"))
                   Assert.Equal(700.0, t.Rows(0)("期末金额"))
                   Assert.True(t.Rows(0).IsNull("单价"))
                   Assert.Equal(90.0, t.Rows(1)("期末数量"))
                   ' After the 3/5 receipt the balance is 70 + 20 = 90. The price is that
                   ' movement's 220 / 20 = 11.
                   Assert.Equal(11.0, t.Rows(1)("单价"))
                   Assert.Equal(-20.0, t.Rows(3)("期末数量"))
                   ' Issues may take the balance below zero: 90 − 50 − 60 = −20 and 700 + 220 −
                   ' 520 − 600 = −200.
                   Assert.Equal(-200.0, t.Rows(3)("期末金额"))
                   Assert.Equal("4月 小计", t.Rows(6, True)("录入日期"))
                   ' The April subtotal adds its issues, 50 + 60 = 110.
                   Assert.Equal(110.0, t.Rows(6, True)("出库数量"))
                   Assert.Equal("总计", Last(t)("录入日期"))
                   ' The grand total counts only movements in the range: receipts of 220 and
                   ' issues of 520 + 600 = 1120. The carried 1000 and 300 are not part of it.
                   Assert.Equal(220.0, Last(t)("入库金额"))
                   Assert.Equal(1120.0, Last(t)("出库金额"))
               End Sub)
    End Sub

    <Fact>
    Public Sub E3_BalanceGroupsOpeningInOutAndClosing()
        Ui.Run(Sub()
                   Movements()
                   Dim f = Report("工业存货余额表", #6/30/2012#)
                   f.Controls("科目名称").Text = "原料"
                   Click(f, "发生日期")
                   Click(f, "统计")
                   ' With no 统计范围 chosen, the click builds nothing and only warns.
                   Assert.Equal({"至少选择一个统计范围!"}, Ui.Messages)
                   f.Controls("tjcb1").Text = "科目名称"
                   Click(f, "统计")
                   Assert.Equal(#12/31/2011#, Vars("测试截止日期"))
                   Assert.Equal(#12/31/2011#, Vars("截止日期"))
                   Dim t = Grid(f)
                   ' The opening quantity is the first figure column, straight after the single
                   ' grouping column.
                   Assert.Equal(1, t.Cols("期初_数量").Index)
                   Dim steel = t.DataTable.Find("科目名称 = '原料\钢材'")
                   ' 原料 matches both items. 钢材 repeats the ledger's figures, closing at 70 + 20 −
                   ' 110 = −20 and 700 + 220 − 1120 = −200.
                   Assert.Equal({70.0, 700.0, 20.0, 220.0, 110.0, 1120.0, -20.0, -200.0},
                                {"期初_数量", "期初_金额", "入库_数量", "入库_金额", "出库_数量", "出库_金额", "期末_数量", "期末_金额"}.Select(Function(c) CDbl(steel(c))))
                   ' 水泥 has no opening and one issue of 50, so it closes at −50.
                   Assert.Equal(-50.0, t.DataTable.Find("科目名称 = '原料\水泥'")("期末_金额"))
               End Sub)
    End Sub

    <Fact>
    Public Sub E4_TaxForecastPutsTheDeclaredTotalOnTheLatestRow()
        Ui.Run(Sub()
                   ' Three forecast receipts, two of them on the same day: 1,000,000 + 400,000 +
                   ' 400,000 = 1,800,000.
                   Add("销售收款预测", "收入", "A", #6/1/2011#, 1000000)
                   Add("销售收款预测", "收入", "A", #10/10/2011#, 400000)
                   Add("销售收款预测", "收入", "A", #10/10/2011#, 400000)
                   DataTables("数据库").Save()
                   For Each x In {({"税费\土地增值税", "0.03"}), ({"税费\企业所得税", "0.25"})}
                       Dim r = DataTables("税费名称").AddNew()
                       r("税费名称") = x(0)
                       r("税率") = CDbl(x(1))
                       r("地块名称") = "A"
                   Next
                   DataTables("税费名称").Save()
                   Dim f = Forms("开发成本预测表")
                   f.Open()
                   f.Controls("地块名称").Text = "A"
                   Click(f, "成本税费预测")
                   ' Without the land-tax amount, the click stops with this message.
                   Assert.Equal({"先计算应交土地增值税!"}, Ui.Messages)
                   f.Controls("土地增值税").Text = "50000"
                   f.Controls("企业所得税").Text = "200000"
                   Click(f, "成本税费预测")
                   DataTables("数据库").LoadFilter = "单据类型 = '应交税费预测'"
                   DataTables("数据库").Load()
                   ' One row per tax and receipt, each with its receipt; the latest row takes the remainder.
                   Dim land = DataTables("数据库").Find("科目名称 = '税费\土地增值税' And 日期 = #6/1/2011#")
                   ' The receipt goes in 数量 and the tax's rate in 单价.
                   Assert.Equal(1000000.0, land("数量"))
                   Assert.Equal(0.03, land("单价"))
                   Assert.Equal("开发成本预测", land("业务性质"))
                   ' The land-tax quantities add back to the three receipts, and the amounts add
                   ' up to each typed total.
                   Assert.Equal(1800000.0, DataTables("数据库").Compute("Sum(数量)", "科目名称 = '税费\土地增值税'"))
                   Assert.Equal(50000.0, DataTables("数据库").Compute("Sum(金额)", "科目名称 = '税费\土地增值税'"))
                   Assert.Equal(200000.0, DataTables("数据库").Compute("Sum(金额)", "科目名称 = '税费\企业所得税'"))
                   ' Three receipts × two taxes = 6 rows.
                   Assert.Equal(6, DataTables("数据库").DataRows.Count)
                   ' The payment button must not add land-tax rows again, so the quantity sum
                   ' stays 1,800,000 and the 开发成本预测 rows stay at six.
                   Click(f, "付款税费预测")
                   Assert.Equal(1800000.0, DataTables("数据库").Compute("Sum(数量)", "科目名称 = '税费\土地增值税'"))
                   DataTables("数据库").LoadFilter = "业务性质 = '开发成本预测'"
                   DataTables("数据库").Load()
                   Assert.Equal(6, DataTables("数据库").DataRows.Count)
               End Sub)
    End Sub

    <Fact>
    Public Sub E5_PeriodLabelDateKindAndClearedNames()
        Ui.Run(Sub()
                   Vars("合同名称") = "旧合同"
                   Dim f = Report("房产销售报表")
                   ' Opening the report clears a 合同名称 left from before. Appending "" turns a null
                   ' into an empty string for the compare.
                   Assert.Equal("", Vars("合同名称") & "")
                   ' The 期间 label joins the two dates with 至, each formatted as CStr formats it.
                   Assert.Equal(CStr(#3/1/2011#) & "至" & CStr(#12/31/2011#), f.Controls("期间").Text)
                   Click(f, "发生日期")
                   Assert.Equal("发生日期", Vars("统计日期"))
                   f.Controls("地块名称").Text = "A"
                   ' Typing a plot writes it to Vars at once, with no button.
                   Assert.Equal("A", Vars("地块名称"))
                   Click(f, "清除地块")
                   ' 清除地块 clears both the Vars value and the box.
                   Assert.Equal("", Vars("地块名称") & "")
                   Assert.Equal("", f.Controls("地块名称").Text)
               End Sub)
    End Sub

    <Fact>
    Public Sub E6_InvoiceQueryAndSoldAgainstInvoicedRegister()
        Ui.Run(Sub()
                   For Each x In {({"C1", "张三", "150", "1500"}), ({"C2", "李四", "10", "200"})}
                       Dim r = DataTables("数据库").AddNew()
                       r("单据类型") = "工业销售出库"
                       r("合同编号") = x(0) : r("业务员") = x(1) : r("单位名称") = "甲" : r("项目名称") = "P" : r("规格") = "C30"
                       r("数量") = CDbl(x(2)) : r("金额") = CDbl(x(3)) : r("日期") = #5/1/2011# : r("公司名称") = "本公司"
                   Next
                   DataTables("数据库").Save()
                   ' One invoice, for C1 only, covering 120 of its 150.
                   Dim i = DataTables("发票").AddNew()
                   i("合同编号") = "C1" : i("业务员") = "张三" : i("单位名称") = "甲" : i("项目名称") = "P" : i("规格") = "C30"
                   i("数量") = 120.0 : i("金额") = 1200.0 : i("日期") = #6/1/2011# : i("公司名称") = "本公司"
                   DataTables("发票").Save()
                   Dim f = Report("混凝土产量月报表")
                   Click(f, "统计")
                   Dim t = Grid(f)
                   Dim c1 = t.DataTable.Find("合同编号 = 'C1'")
                   ' C1 sold 150 for 1500 and was invoiced 120 for 1200, leaving 150 − 120 = 30
                   ' and 1500 − 1200 = 300 uninvoiced.
                   Assert.Equal(New Object() {150.0, 120.0, 30.0, 300.0}, {c1("销售_数量"), c1("开票_数量"), c1("未开票_数量"), c1("未开票_金额")})
                   Assert.Equal("总计", Last(t)("业务员"))
                   ' C2 has no invoice, so all of its 200 is uninvoiced: 300 + 200 = 500.
                   Assert.Equal(500.0, Last(t)("未开票_金额"))
                   Dim q = Report("发票查询")
                   q.Controls("业务员").Text = "李四"
                   Click(q, "查询")
                   ' Only 张三 has an invoice, so 李四's query returns no rows.
                   Assert.Equal(0, Grid(q).Rows.Count)
                   q.Controls("业务员").Text = "张三"
                   Click(q, "查询")
                   Assert.Equal(1200.0, Grid(q).Rows(0)("金额"))
                   Assert.Equal("C1", Grid(q).Rows(0)("合同编号"))
               End Sub)
    End Sub

    <Fact>
    Public Sub E7_TotalRowSumsEveryNumericColumn()
        Ui.Run(Sub()
                   Add("销售收款", "住宅\1号楼", "A", #3/1/2011#, 100, "房产名称")
                   Add("销售收款", "住宅\2号楼", "A", #4/1/2011#, 30, "房产名称")
                   Add("销售收款", "商铺\3号楼", "B", #4/1/2011#, 7, "房产名称")
                   DataTables("数据库").Save()
                   Dim f = Report("房产销售报表")
                   f.Controls("级数").Text = "1"
                   f.Controls("地块名称").Text = "A"
                   Click(f, "录入日期")
                   Click(f, "收款统计")
                   ' 确定 adds the total row.
                   Click(f, "确定")
                   Dim total = Last(Grid(f))
                   Assert.Equal("总计", total("房产名称0"))
                   ' Plot A's two receipts, 100 + 30 = 130, fill 金额_1, plot B's 7 fills 金额_2, and
                   ' 合计 is 137.
                   Assert.Equal(New Object() {130.0, 7.0, 137.0}, {total("金额_1"), total("金额_2"), total("合计")})
               End Sub)
    End Sub

    <Fact>
    Public Sub B11_LedgerDoubleClicksOpenTheDocument()
        Ui.Run(Sub()
                   Dim t = Grid(Ledger())
                   ' Grid row 1 is the 3/5 receipt, the first movement after the carry-forward.
                   t.DataGrid.DoubleClickCell(1, t.Cols("单据编号"))
                   Assert.Equal("工业入库20110300001", Vars("单据编号"))
                   Assert.Equal("工业入库", Vars("单据类型"))
                   Assert.True(Forms("工业明细账_显示单据").Opened)
                   Dim doc = DataTables("主表").AddNew()
                   doc("单据编号") = "D9"
                   doc("录入年月") = "201105"
                   ' Two detail lines share 单据编号 D9 but fall in different months.
                   Add("销售收款", "收入", "A", #5/2/2011#, 10)("单据编号") = "D9"
                   Add("销售收款", "收入", "A", #6/2/2011#, 20)("单据编号") = "D9"
                   DataTables("主表").Save()
                   DataTables("数据库").Save()
                   Dim f = Forms("房产明细账")
                   f.Open()
                   Grid(f).DataGrid.DoubleClickCell(Grid(f).FindRow(DataTables("数据库").Find("金额 = 10")), Grid(f).Cols("金额"))
                   Assert.True(Forms("房产明细账_单据").Opened)
                   ' After the double-click, 数据库 holds only the 5/2 line and 主表 holds just the one
                   ' document.
                   Assert.Equal(1, DataTables("数据库").DataRows.Count)
                   Assert.Equal(10.0, DataTables("数据库").DataRows(0)("金额"))
                   Assert.Equal(1, DataTables("主表").DataRows.Count)
               End Sub)
    End Sub

    <Fact>
    Public Sub B14_NegativeClosingFiguresDrawnInStyle负数()
        Ui.Run(Sub()
                   Dim t = Grid(Ledger())
                   ' Row 3 is the last issue, where 期末金额 is −200, and it takes style 负数.
                   Assert.Equal("负数", t.DataGrid.CellStyle(3, t.Cols("期末金额")))
                   ' Row 2 closes at 90 − 50 = 40, so it gets no style.
                   Assert.Null(t.DataGrid.CellStyle(2, t.Cols("期末数量")))
                   ' 出库数量 holds a positive 60 here and gets no style.
                   Assert.Null(t.DataGrid.CellStyle(3, t.Cols("出库数量")))
               End Sub)
    End Sub

End Class
