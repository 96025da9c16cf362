' Jobs C1-C7: the ribbon's handlers (017), each run from its button as the host joins it
' (the item found by its Name in project/ribbon.xml, then clicked or hovered).
Imports Foxtable.RibbonMenu

Public Class RibbonTests

    Private Shared Function Opened(form As String) As Boolean
        ' Both conditions must hold: the host logged an 打开窗口 entry for this form, and the form is
        ' open now.
        Return Host.Log.Contains("打开窗口 " & form) AndAlso Forms(form).Opened
    End Function

    <Fact>
    Public Sub C1_DocumentButtonSetsVarsAddsPrintRowAndOpensForm()
        Ui.Run(Sub()
                   Click("销售合同")
                   ' One click sets five Vars, and 单据名称 and 单据类型 both take the item's name.
                   Assert.Equal({"房产", "销售", "合同", "销售合同", "销售合同"},
                                {Vars("行业"), Vars("业务类型"), Vars("业务性质"), Vars("单据名称"), Vars("单据类型")})
                   Dim ps = DataTables("打印设置")
                   Assert.Equal(1, ps.DataRows.Count)
                   Assert.Equal("销售合同", ps.DataRows(0)("项目名称"))
                   ' The click adds a 打印设置 row keyed by 项目名称 and leaves it unsaved.
                   Assert.Equal(System.Data.DataRowState.Added, ps.DataRows(0).RowState)
                   Assert.True(Opened("房产单据"))
                   Click("销售合同")
                   ' A second click finds that row and adds no other.
                   Assert.Equal(1, ps.DataRows.Count)
               End Sub)
    End Sub

    <Fact>
    Public Sub C1_IndustryLedgerForecastAndFundsButtons()
        Ui.Run(Sub()
                   Click("科目明细账")
                   Assert.Equal("科目明细账", Vars("单据类型"))
                   Assert.True(Opened("房产明细账"))
                   ' 工业单据: 单据类型 is the item's Name and 行业 keeps the last value.
                   Click("生产领料出库")
                   Assert.Equal({"房产", "生产领料", "生产领料出库"}, {Vars("行业"), Vars("单据名称"), Vars("单据类型")})
                   Assert.True(Opened("工业单据"))
                   ' Forecasts key their 打印设置 row on 单据类型.
                   Click("开发付款预测")
                   Assert.Equal("开发付款预测", Vars("单据类型"))
                   Assert.Equal(1, DataTables("打印设置").Select("项目名称 = '开发付款预测'").Count)
                   Assert.True(Opened("房产预测"))
                   Click("资金付款")
                   ' 单据类型 becomes 付款, not the item's Name 资金付款.
                   Assert.Equal("付款", Vars("单据类型"))
                   Assert.True(Opened("资金"))
                   ' 交房 closes an open 房产交房 and opens it anew for the other side.
                   Click("销售交房")
                   Dim first = Forms("房产交房").BaseForm
                   Click("开发交房")
                   Assert.Equal("开发交房", Vars("单据类型"))
                   ' A different BaseForm shows that the first 房产交房 was closed and a new one
                   ' opened.
                   Assert.NotSame(first, Forms("房产交房").BaseForm)
                   Assert.True(Opened("房产交房"))
               End Sub)
    End Sub

    <Fact>
    Public Sub C2_MasterDataButtonOpensWindowNamedByText()
        Ui.Run(Sub()
                   Dim units = DataTables("计量单位")
                   units.AddNew()("计量单位") = "吨"
                   units.Save()
                   ' Loading with 1 = 0 empties the table in memory, while the saved 吨 row stays
                   ' in the store.
                   units.LoadFilter = "1 = 0"
                   units.Load()
                   Click("计量单位")
                   Assert.Equal("计量单位", Vars("窗口名称"))
                   ' Master-data items open the shared form 窗口名称, with Vars 窗口名称 holding the
                   ' item's text.
                   Assert.True(Opened("窗口名称"))
                   ' The click reloads 计量单位, so the saved row is back.
                   Assert.Equal(1, units.DataRows.Count)
                   Click("存货类别")
                   Assert.True(Opened("存货类别"))
               End Sub)
    End Sub

    <Fact>
    Public Sub C3_OtherWindowsAndUserCommands()
        Ui.Run(Sub()
                   Click("登录用户")
                   Assert.True(Opened("登录用户"))
                   Click("切换用户")
                   Click("用户管理")
                   Assert.Contains("切换用户", Host.Log)
                   Assert.Contains("用户管理", Host.Log)
               End Sub, user:="张三")
    End Sub

    <Fact>
    Public Sub C4_DeveloperCommandsRun()
        Ui.Run(Sub()
                   DataTables("事业部").AddNew()("事业部") = "一部"
                   Click("保存项目")
                   DataTables("事业部").Load()
                   ' 保存项目 saved the unsaved 事业部 row, so reloading keeps it.
                   Assert.Equal(1, DataTables("事业部").DataRows.Count)
                   Click("菜单设计")
                   Click("增加数据列")
                   Assert.Contains("保存项目", Host.Log)
                   Assert.Contains("菜单设计", Host.Log)
                   Assert.Contains("增加列", Host.Log)
                   Click("表结构")
                   Assert.True(Opened("表结构"))
                   ' The form designer lists the project's forms and opens the chosen one.
                   Click("窗口设计")
                   ' The designer is a plain Windows Forms window found by its title, and it holds
                   ' exactly one list and one button.
                   Dim designer = System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form)().Single(Function(w) w.Text = "窗口设计")
                   designer.Controls.OfType(Of System.Windows.Forms.ListBox)().Single().SelectedItem = "币种"
                   designer.Controls.OfType(Of System.Windows.Forms.Button)().Single().PerformClick()
                   Assert.True(Opened("币种"))
                   Assert.Empty(Ui.Messages)
               End Sub)
    End Sub

    <Fact>
    Public Sub C4_C5_OthersAreRefusedOrGetNothing()
        Ui.Run(Sub()
                   DataTables("事业部").AddNew()("事业部") = "一部"
                   DataTables("事业部").Save()
                   Dim before = Host.Log.Count
                   Click("保存项目")
                   Click("授权计算机")
                   Click("公司名称")
                   Click("清空所有数据")
                   Click("隐藏所有表")
                   Click("窗口设计")
                   ' Six refusals, in click order, one per command.
                   Assert.Equal({"你无权使用!", "你不是开发者,无权使用!", "你不是开发,不能增加公司名称!", "你无权使用!", "你无权使用!", "你无权使用!"}, Ui.Messages)
                   Click("表结构")
                   Click("导出到Excel")
                   Click("更新项目")
                   ' 表结构, 导出到Excel and 更新项目 add no message, and only 更新项目 leaves a log entry.
                   Assert.Equal(6, Ui.Messages.Count)
                   Assert.Equal({"项目更新"}, Host.Log.Skip(before))
                   ' 清空所有数据 and 隐藏所有表 were refused, so the saved row and the table's visibility
                   ' stay.
                   Assert.Equal(1, DataTables("事业部").DataRows.Count)
                   Assert.True(Tables("事业部").Visible)
               End Sub, user:="张三")
    End Sub

    <Fact>
    Public Sub C5_TidyTrimsCodesRelocksAuditedRowsAndSaves()
        Ui.Run(Sub()
                   Dim db = DataTables("数据库")
                   Dim audited = db.AddNew()
                   audited("存货代码") = " A 1 "
                   audited("审核") = "王五"
                   Dim open = db.AddNew()
                   open("规格型号") = "10 x 20"
                   ' Both rows are locked, but only the one with 审核 counts as audited.
                   audited.Locked = True
                   open.Locked = True
                   db.Save()
                   DataTables("存货名称").AddNew()("型号") = "X 9"
                   DataTables("存货名称").Save()
                   Click("整理数据")
                   Assert.Contains("输出: 数据库", Host.Log)
                   db.Load()
                   Dim rows = db.Select("", "规格型号")
                   ' Sorted on 规格型号, the row with none, the audited one, comes first. Spaces are
                   ' removed, so " A 1 " becomes "A1".
                   Assert.Equal({"A1", ""}, {rows(0)("存货代码"), rows(1)("存货代码")})
                   Assert.Equal("10x20", rows(1)("规格型号"))
                   ' Tidying locks the audited row again and leaves the unaudited one unlocked.
                   Assert.Equal({True, False}, {rows(0).Locked, rows(1).Locked})
                   DataTables("存货名称").Load()
                   ' The same space removal reaches 存货名称: "X 9" becomes "X9".
                   Assert.Equal("X9", DataTables("存货名称").DataRows(0)("型号"))
               End Sub)
    End Sub

    <Fact>
    Public Sub C5_DeveloperEmptiesEveryTableAndShowsTables()
        Ui.Run(Sub()
                   Dim db = DataTables("数据库")
                   Dim r = db.AddNew()
                   r("审核") = "王五"
                   r.Locked = True
                   db.Save()
                   DataTables("日志").AddNew()("日志状态") = "x"
                   DataTables("日志").Save()
                   ' The developer's clear empties both tables, even the audited, locked row.
                   Click("清空所有数据")
                   db.LoadFilter = ""
                   db.Load()
                   DataTables("日志").Load()
                   Assert.Equal(0, db.DataRows.Count + DataTables("日志").DataRows.Count)
                   Click("隐藏所有表")
                   Assert.False(Tables("数据库").Visible)
                   Click("显示所有表")
                   Assert.True(Tables("数据库").Visible)
                   Click("发送快捷键")
                   ' 发送快捷键 raises no message for the developer.
                   Assert.Empty(Ui.Messages)
               End Sub)
    End Sub

    <Fact>
    Public Sub C6_LogoutClearsOnlineFlagAndLogsExit()
        Ui.Run(Sub()
                   Dim log = DataTables("日志")
                   Dim r = log.AddNew()
                   r("在线用户") = "李四"
                   r("计算机名称") = SysInfo.ComputerName
                   log.Save()
                   Click("退出登录")
                   log.LoadFilter = ""
                   log.Load()
                   ' Two rows remain: the old one with its online user cleared, and a new exit
                   ' entry.
                   Assert.Equal(2, log.DataRows.Count)
                   Assert.Equal(0, log.Select("在线用户 = '李四'").Count)
                   Dim exit1 = log.Find("日志状态 = '李四退出'")
                   Assert.Equal(SysInfo.ComputerName, exit1("计算机名称"))
                   ' The exit entry carries this computer's name and a time.
                   Assert.NotNull(exit1("时间"))
               End Sub, user:="李四")
    End Sub

    <Fact>
    Public Sub C7_MenusEnabledByUserAndByLimits()
        Ui.Run(Sub()
                   Dim limits = DataTables("限制").DataRows(0)
                   Assert.Equal("是", limits("房产"))
                   limits("房产") = "否"
                   Dim house = Ribbon.Find("房产菜单"), industry = Ribbon.Find("工业菜单"), dev = Ribbon.Find("开发菜单")
                   ' Enabled is worked out when the pointer enters a menu, so each menu is entered
                   ' before it is read.
                   Ribbon.MouseEnter(house)
                   Ribbon.MouseEnter(industry)
                   Ribbon.MouseEnter(dev)
                   ' 房产 is off by the limit, 工业 is on, and the developer menu is off for 张三.
                   Assert.Equal({False, True, False}, {house.Enabled, industry.Enabled, dev.Enabled})
                   Click("销售合同")
                   ' With 房产 limited, its button opens nothing.
                   Assert.False(Forms("房产单据").Opened)
                   limits("房产") = "是"
                   User.Name = "开发者"
                   Ribbon.MouseEnter(house)
                   Ribbon.MouseEnter(dev)
                   ' With the limit back on 是 and the developer's name, both menus enable.
                   Assert.Equal({True, True}, {house.Enabled, dev.Enabled})
               End Sub, user:="张三")
    End Sub

End Class
