' Jobs D1-D6 and B11's search window: the document forms opened as the host opens them (a ribbon
' click), their controls clicked, on documents typed in the main window's 主表/数据库 grids.
Imports SWF = System.Windows.Forms

''' <summary>
''' Each test types documents through Typed, which saves headers to 主表 and lines to 数据库. Open then
''' clears the loaded headers, clicks a ribbon item and sets the year and month, so the form loads
''' that month's documents. The tests go on to click the form's buttons and compare the document
''' numbers given by Nos, the ordered Ui.Messages and SQL counts. Ui.Answer and Ui.WhenOpen are
''' called before the click that asks a question or opens a dialog.
''' </summary>
Public Class DocumentTests

    ''' <summary>Types a document as a user does in the main window: its header and its lines.</summary>
    Private Shared Sub Typed(no As String, kind As String, day As Date, ParamArray houses As String())
        ' The header goes in through the grid table's AddNew, as in the main window; each house
        ' then adds one line with the same number, kind and plot L1.
        Dim h = Tables("主表").AddNew()
        h("单据编号") = no
        h("单据类型") = kind
        h("行业") = "房产"
        h("单位名称") = "甲公司"
        h("录入日期") = day
        ' The month key is built from the date, so a November 2011 date gives "201111".
        h("录入年月") = day.ToString("yyyyMM")
        ' With no houses passed, only the header is saved, which is how D3 makes a document
        ' without lines.
        For Each house In houses
            Dim r = Tables("数据库").AddNew()
            r("单据编号") = no
            r("单据类型") = kind
            r("地块名称") = "L1"
            r("房产名称") = house
            Fill(r, day)
        Next
        DataTables("主表").Save()
        DataTables("数据库").Save()
    End Sub

    ''' <summary>Fills a line's cells as the user does (the name cells through their pickers).</summary>
    Private Shared Sub Fill(r As Row, day As Date)
        r("行业") = "房产"
        r("录入日期") = day
        r("发生日期") = day
        r("科目名称") = "房款"
        r("单位名称") = "甲公司"
        r("合同名称") = "合同1"
        r("计量单位") = "平方米"
        ' The amount agrees with quantity × price (100 × 2 = 200); D6 clears 金额 to trigger the
        ' line check.
        r("数量") = 100
        r("单价") = 2
        r("金额") = 200
    End Sub

    Private Shared Function Open(ribbonItem As String, form As String, year As String, month As String) As Foxtable.WinForm.Form
        ' This filter clears the loaded headers, since saved rows carry an _Identify value, so the
        ' headers seen afterwards are the ones the form loads itself.
        DataTables("主表").LoadFilter = "[_Identify] Is Null"
        DataTables("主表").Load()
        Click(ribbonItem)
        Dim f = Forms(form)
        Assert.True(f.Opened)
        ' 工业单据 names its boxes 录入年 and 录入月, and the other document forms use 年 and 月.
        Ctl(f, If(form = "工业单据", "录入年", "年")).Text = year
        ' The month is blanked first because WinForms raises no TextChanged when Text is set to
        ' the value it already has; clearing it makes sure the month reload runs.
        Ctl(f, If(form = "工业单据", "录入月", "月")).Text = ""
        Ctl(f, If(form = "工业单据", "录入月", "月")).Text = month
        Return f
    End Function

    Private Shared Function Nos(t As String) As String()
        ' Returns the document numbers of the table's shown rows, in row order.
        Return Tables(t).Rows.Cast(Of Row).Select(Function(r) CStr(r("单据编号"))).ToArray()
    End Function

    <Fact>
    Public Sub D1_MonthLoadsOnlyItsDocuments()
        Ui.Run(Sub()
                   Typed("销售合同1", "销售合同", #11/5/2011#, "1号楼")
                   Typed("销售合同2", "销售合同", #11/9/2011#, "2号楼")
                   Typed("销售合同3", "销售合同", #10/9/2011#, "3号楼")
                   Typed("销售预定1", "销售预定", #11/9/2011#, "4号楼")
                   Dim f = Open("销售合同", "房产单据", "2011", "11")
                   ' Month 11 of 销售合同 shows 销售合同1 and 2; the October contract and the 销售预定
                   ' document are left out.
                   Assert.Equal({"销售合同1", "销售合同2"}, Nos("主表"))
                   Ctl(f, "月").Text = "10"
                   Assert.Equal({"销售合同3"}, Nos("主表"))
                   Ctl(f, "月").Text = "11"
                   f.Close()
                   ' The 销售预定 ribbon item reopens the same form for another kind and is expected
                   ' to keep month 11, showing only 销售预定1.
                   Click("销售预定")
                   Assert.Equal({"销售预定1"}, Nos("主表"))
                   f.Close()
                   Typed("收款1", "收款", #11/5/2011#, "1号楼")
                   Click("资金收款")
                   Dim m = Forms("资金")
                   Ctl(m, "月").Text = "11"
                   Assert.Equal({"收款1"}, Nos("主表"))
                   ' Year 2010 empties the list, and going back to 2011 reloads 收款1.
                   Ctl(m, "年").Text = "2010"
                   Assert.Empty(Nos("主表"))
                   Ctl(m, "年").Text = "2011"
                   Assert.Equal({"收款1"}, Nos("主表"))
               End Sub)
    End Sub

    <Fact>
    Public Sub D2_SaveChecksTheLinesAndMovesBetweenDocuments()
        Ui.Run(Sub()
                   Typed("销售合同1", "销售合同", #11/5/2011#, "1号楼")
                   Typed("销售合同2", "销售合同", #11/9/2011#, "2号楼")
                   Typed("销售合同3", "销售合同", #11/19/2011#, "3号楼")
                   Dim f = Open("销售合同", "房产单据", "2011", "11")
                   Dim lines = Tables("房产单据_Table1")
                   ' 末张 moves to the last of the three contracts, and the line grid follows the
                   ' current header.
                   Ctl(f, "末张").PerformClick()
                   Assert.Equal("销售合同3", Tables("主表").Current("单据编号"))
                   Assert.Equal({"销售合同3"}, Nos("房产单据_Table1"))
                   Ctl(f, "上张").PerformClick()
                   Assert.Equal("2号楼", lines.Rows(0)("房产名称"))
                   ' The new line takes the current document's number, and its 单位名称 matches the
                   ' header's 甲公司.
                   Ctl(f, "增加行").PerformClick()
                   Assert.Equal({"销售合同2", "销售合同2"}, Nos("房产单据_Table1"))
                   Assert.Equal("甲公司", lines.Rows(1)("单位名称"))
                   ' The new line has no 发生日期, so both the save and the move to the next document
                   ' are refused, and the current document stays 销售合同2.
                   Ctl(f, "保存").PerformClick()
                   Ctl(f, "下张").PerformClick()
                   Assert.Equal({"发生日期为空,保存失败!", "发生日期为空"}, Ui.Messages)
                   Assert.Equal("销售合同2", Tables("主表").Current("单据编号"))
                   lines.Rows(1)("房产名称") = "5号楼"
                   Fill(lines.Rows(1), #11/9/2011#)
                   Ctl(f, "保存").PerformClick()
                   Assert.Equal("保存成功!", Ui.Messages.Last())
                   ' Moving away and back reloads the lines, which shows that both houses of 销售合同2
                   ' were saved.
                   Ctl(f, "首张").PerformClick()
                   Assert.Equal({"销售合同1"}, Nos("房产单据_Table1"))
                   Ctl(f, "下张").PerformClick()
                   Assert.Equal({"2号楼", "5号楼"}, lines.Rows.Cast(Of Row).Select(Function(r) CStr(r("房产名称"))).ToArray())
                   ' 日期 more than 增减天数 (45) days back is refused when the box is left; today's is not.
                   Ctl(f, "单据信息").PerformClick()
                   Dim info = Forms("房产合同信息")
                   ' Today minus 46 days is one day beyond the 45-day limit, so validation is
                   ' cancelled and ValidateChildren returns False.
                   Ctl(info, "日期").Value = Date.Today.AddDays(-46)
                   Assert.False(info.BaseForm.ValidateChildren())
                   Assert.Equal("只能输入最近45天的数据,修改日期!", Ui.Messages.Last())
                   Ctl(info, "日期").Value = Date.Today
                   Assert.True(info.BaseForm.ValidateChildren())
               End Sub)
    End Sub

    <Fact>
    Public Sub D2_HandoverSaveDropsLinesWithoutUnitAndKeepsTheNewLine()
        Ui.Run(Sub()
                   Typed("销售交房1", "销售交房", #11/5/2011#, "1号楼")
                   Dim f = Open("销售交房", "房产交房", "2011", "11")
                   Ctl(f, "首张").PerformClick()
                   ' Two lines are added but only the first is filled; after the save and reload,
                   ' the document is expected to hold two lines, the original and 2号楼.
                   Ctl(f, "增加行").PerformClick()
                   Ctl(f, "增加行").PerformClick()
                   Dim lines = Tables("房产交房_Table1")
                   lines.Rows(1)("房产名称") = "2号楼"
                   Fill(lines.Rows(1), #11/5/2011#)
                   Ctl(f, "保存").PerformClick()
                   Assert.Equal("保存成功!", Ui.Messages.Last())
                   Ctl(f, "首张").PerformClick()
                   Assert.Equal({"销售交房1", "销售交房1"}, Nos("房产交房_Table1"))
                   Assert.Equal("2号楼", lines.Rows(1)("房产名称"))
                   ' A header added in the main window and left without 单据类型 is dropped by the save.
                   Tables("主表").AddNew()
                   Ctl(f, "保存").PerformClick()
                   ' A count of 1 means only 销售交房1 is left in 主表.
                   Assert.Equal(1L, Database.Scalar("Select Count(*) From 主表"))
               End Sub)
    End Sub

    <Fact>
    Public Sub D3_LinesAndDocumentsAreDeletedOnlyAfterYes()
        Ui.Run(Sub()
                   Typed("销售合同1", "销售合同", #11/5/2011#, "1号楼", "2号楼")
                   Typed("销售合同2", "销售合同", #11/9/2011#, "3号楼")
                   Dim f = Open("销售合同", "房产单据", "2011", "11")
                   Dim lines = Tables("房产单据_Table1")
                   Ctl(f, "首张").PerformClick()
                   Ui.Answer(SWF.DialogResult.No)
                   ' With the answer No, both lines stay; the first Yes deletes one line, and the
                   ' second Yes is refused because only one line is left.
                   Ctl(f, "删除行").PerformClick()
                   Assert.Equal(2, lines.Rows.Count)
                   Ui.Answer(SWF.DialogResult.Yes)
                   Ctl(f, "删除行").PerformClick()
                   Ui.Answer(SWF.DialogResult.Yes)
                   Ctl(f, "删除行").PerformClick()
                   Assert.Equal(1, lines.Rows.Count)
                   Assert.Equal("本单据只有一行,不能删除本行", Ui.Messages.Last())
                   Ui.Answer(SWF.DialogResult.No)
                   Ctl(f, "删除单据").PerformClick()
                   Assert.Equal({"销售合同1", "销售合同2"}, Nos("主表"))
                   Ui.Answer(SWF.DialogResult.Yes)
                   Ctl(f, "删除单据").PerformClick()
                   Assert.Equal({"销售合同2"}, Nos("主表"))
                   Assert.Equal({"销售合同2"}, Nos("房产单据_Table1"))
                   ' The lines are reloaded with the filter the form put in Vars("filter"), which
                   ' shows that the deleted document's lines are gone from the database as well.
                   DataTables("数据库").LoadFilter = Vars("filter")
                   DataTables("数据库").Load()
                   Assert.Equal({"销售合同2"}, Nos("数据库"))
                   ' A document typed without lines: 删除行 finds none to delete; Insert in the line grid adds its first line, with its key.
                   Typed("销售合同3", "销售合同", #11/19/2011#)
                   Ctl(f, "末张").PerformClick()
                   Ctl(f, "删除行").PerformClick()
                   ' OnKeyDown is protected, so it is called through reflection to pass Insert to
                   ' the grid the way a key press does.
                   GetType(SWF.Control).GetMethod("OnKeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(lines.DataGrid, {New SWF.KeyEventArgs(SWF.Keys.Insert)})
                   Assert.Equal({"销售合同3"}, Nos("房产单据_Table1"))
                   ' A number typed with an apostrophe: the document and its lines are deleted.
                   Typed("销售合同9'", "销售合同", #11/20/2011#, "9号楼")
                   Ctl(f, "末张").PerformClick()
                   Assert.Equal({"销售合同9'"}, Nos("房产单据_Table1"))
                   Ui.Answer(SWF.DialogResult.Yes)
                   Ctl(f, "删除单据").PerformClick()
                   ' Inside the SQL literal, '' stands for one apostrophe, so the pattern matches
                   ' numbers that contain 9'.
                   Assert.Equal(0L, Database.Scalar("Select Count(*) From 数据库 Where 单据编号 Like '%9''%'"))
                   Assert.Equal(0L, Database.Scalar("Select Count(*) From 主表 Where 单据编号 Like '%9''%'"))
               End Sub)
    End Sub

    <Fact>
    Public Sub D4_VoidShowsTheLabelAndUnvoidHidesIt()
        Ui.Run(Sub()
                   Typed("销售合同1", "销售合同", #11/5/2011#, "1号楼")
                   Dim f = Open("销售合同", "房产单据", "2011", "11")
                   Ctl(f, "首张").PerformClick()
                   ' Voiding shows the red 作废 label and marks the line's 作废 as 是; unvoiding hides
                   ' the label and clears the header's 作废.
                   Ctl(f, "作废单据").PerformClick()
                   Assert.True(Ctl(f, "作废").Visible)
                   Assert.Equal(System.Drawing.Color.Red, Ctl(f, "作废").BackColor)
                   Assert.Equal("是", Tables("数据库").Rows(0)("作废"))
                   Ctl(f, "取消作废").PerformClick()
                   Assert.False(Ctl(f, "作废").Visible)
                   Assert.Equal("", Tables("主表").Current("作废"))
                   ' The second 转售 is refused; the label text shows 转售, and a reload of 主表 shows
                   ' that 房产状态 was saved.
                   Ctl(f, "转售").PerformClick()
                   Ctl(f, "转售").PerformClick()
                   Assert.Equal("转售", Ctl(f, "作废").Text)
                   Assert.Equal("已转售,不能再次转售!", Ui.Messages.Last())
                   DataTables("主表").Load()
                   Assert.Equal("转售", Tables("主表").Rows(0)("房产状态"))
               End Sub)
    End Sub

    <Fact>
    Public Sub D5_PricingVoucherListsTheUnsoldProperties()
        Ui.Run(Sub()
                   ' The October delivery has three houses on plot L1 and 1号楼 is sold in November,
                   ' so the pricing voucher is expected to list only 2号楼 and 3号楼.
                   Typed("开发交房1", "开发交房", #10/5/2011#, "1号楼", "2号楼", "3号楼")
                   Typed("销售合同1", "销售合同", #11/5/2011#, "1号楼")
                   Dim f = Open("销售定价", "房产单据", "2011", "11")
                   Ctl(f, "单据信息").PerformClick()
                   Dim p = Forms("房产定价")
                   Assert.True(p.Opened)
                   Ctl(p, "生成定价单").PerformClick()
                   ' Single checks that the missing date gives exactly one message and nothing
                   ' else.
                   Assert.Equal("录入日期不能为空!", Ui.Messages.Single())
                   ' Days of this month: 日期 takes only the last 增减天数 days.
                   Dim d = New Date(Today.Year, Today.Month, 1), no = "销售定价" & d.ToString("yyyyMM")
                   Ctl(p, "日期").Value = d
                   Ctl(p, "地块名称").Text = "L1"
                   Ctl(p, "生成定价单").PerformClick()
                   Assert.False(p.Opened)
                   DataTables("数据库").LoadFilter = "单据类型 = '销售定价'"
                   DataTables("数据库").Load()
                   Assert.Equal({"2号楼", "3号楼"}, Tables("数据库").Rows.Cast(Of Row).Select(Function(r) CStr(r("房产名称"))).OrderBy(Function(s) s).ToArray())
                   Assert.Equal(no & "00001", Tables("数据库").Rows(0)("单据编号"))
                   ' Both unsold houses are expected to appear in 统计表1 with the state 待售.
                   Assert.Equal({"待售", "待售"}, DataTables("统计表1").DataRows.Select(Function(r) CStr(r("状态"))))
                   Ctl(f, "单据信息").PerformClick()
                   Assert.Equal("发生日期为空,单据信息失败!", Ui.Messages.Last())
                   Ctl(f, "月").Text = "12"
                   Ctl(f, "单据信息").PerformClick()
                   Ctl(p, "日期").Value = d.AddDays(1)
                   Ctl(p, "生成定价单").PerformClick()
                   Assert.Equal(no & "00002", Tables("数据库").Rows(0)("单据编号"))
                   ' The same plot and day again: asked, and Yes replaces that day's voucher.
                   Ctl(f, "月").Text = "11"
                   Ctl(f, "单据信息").PerformClick()
                   Ui.Answer(SWF.DialogResult.Yes)
                   ' Totals of 2 vouchers and 4 lines, two per voucher, show that the voucher for
                   ' that day was replaced and not added; otherwise there would be 3 and 6.
                   Ctl(p, "生成定价单").PerformClick()
                   Assert.Equal("确认是否删除!", Ui.Messages.Last())
                   Assert.Equal(2L, Database.Scalar("Select Count(*) From 主表 Where 单据类型 = '销售定价'"))
                   Assert.Equal(4L, Database.Scalar("Select Count(*) From 数据库 Where 单据类型 = '销售定价'"))
                   ' The other documents are untouched: 3 delivery lines plus 1 contract line make
                   ' 4.
                   DataTables("数据库").LoadFilter = "单据类型 <> '销售定价'"
                   DataTables("数据库").Load()
                   Assert.Equal(4, Tables("数据库").Rows.Count)
               End Sub)
    End Sub

    <Fact>
    Public Sub D6_InfoFormOpensAfterTheLineCheck()
        Ui.Run(Sub()
                   Typed("销售合同1", "销售合同", #11/5/2011#, "1号楼")
                   Dim f = Open("销售合同", "房产单据", "2011", "11")
                   Ctl(f, "首张").PerformClick()
                   ' With 金额 empty, 单据信息 is refused and the info form stays closed.
                   Tables("房产单据_Table1").Rows(0)("金额") = Nothing
                   Ctl(f, "单据信息").PerformClick()
                   Assert.False(Forms("房产合同信息").Opened)
                   Tables("房产单据_Table1").Rows(0)("金额") = 200
                   Ctl(f, "单据信息").PerformClick()
                   Dim info = Forms("房产合同信息")
                   Assert.True(info.Opened)
                   ' The click on the info form itself is expected to fill its labels with the
                   ' document number and unit name.
                   info.PerformClick()
                   Assert.Equal("单据编号:销售合同1", Ctl(info, "单据编号").Text)
                   Assert.Equal("单位名称:甲公司", Ctl(info, "单位名称").Text)
                   Ctl(info, "选择单位").PerformClick()
                   ' The first message comes from 首张 when the month holds one document, the second
                   ' from the empty 金额, and the third from 选择单位 clicked before a date is set.
                   Assert.Equal({"本月只有一张单据", "金额为空,单据信息失败!", "先输入日期!"}, Ui.Messages)
                   f.Close()
                   Typed("采购入库1", "采购入库", #11/5/2011#, "1号楼")
                   Dim g = Open("采购入库", "工业单据", "2011", "11")
                   Ctl(g, "首张").PerformClick()
                   ' The reply for the 更改_合同名称 dialog is set before 更改合同 opens it; the change also
                   ' sets the line's 币种 to 人民币.
                   Ui.WhenOpen("更改_合同名称", Sub(c) Ctl(c, "合同名称").Text = "合同2")
                   Ctl(g, "更改合同").PerformClick()
                   Assert.Equal("合同2", Tables("工业单据_Table1").Rows(0)("合同名称"))
                   Assert.Equal("人民币", Tables("工业单据_Table1").Rows(0)("币种"))
                   ' Once the header has an auditor in 审核, a second 更改合同 is refused.
                   Tables("主表").Current("审核") = "张三"
                   Ctl(g, "更改合同").PerformClick()
                   Assert.Equal("已审核,不能更改!", Ui.Messages.Last())
               End Sub)
    End Sub

    <Fact>
    Public Sub B11_SearchRowOpensItsDocumentWithTheVoidLabel()
        Ui.Run(Sub()
                   Typed("销售合同1", "销售合同", #11/5/2011#, "1号楼")
                   Typed("销售合同2", "销售合同", #11/9/2011#, "2号楼")
                   Dim f = Open("销售合同", "房产单据", "2011", "11")
                   Ctl(f, "末张").PerformClick()
                   ' Document 2 is voided, and the form then moves to document 1, so the void
                   ' label seen at the end can only come from opening document 2 through the
                   ' search.
                   Ctl(f, "作废单据").PerformClick()
                   Ctl(f, "首张").PerformClick()
                   Ctl(f, "查找").PerformClick()
                   Dim q = Tables("查找_Table1")
                   q.AddNew()
                   q.DataGrid.EditCell(0, "查询项目", "房产名称")
                   q.DataGrid.EditCell(0, "比较", "=")
                   q.DataGrid.EditCell(0, "查询内容", "2号楼")
                   Ctl(Forms("查找"), "查找").PerformClick()
                   Assert.False(Forms("查找").Opened)
                   Dim found = Tables("单据查找_Table1")
                   Assert.Equal({"销售合同2"}, Nos("单据查找_Table1"))
                   ' Double-clicking the found row closes the 单据查找 form, loads only 销售合同2 into 主表,
                   ' and shows the void label again.
                   found.DataGrid.DoubleClickCell(0, found.Cols("单据编号"))
                   Assert.False(Forms("单据查找").Opened)
                   Assert.Equal({"销售合同2"}, Nos("主表"))
                   Assert.True(Ctl(f, "作废").Visible)
               End Sub)
    End Sub

End Class
