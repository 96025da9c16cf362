' Jobs B1-B9 and B13: the table events, raised as the host raises them (a value set in a row by
' code or by the grid, a key on the grid).
Imports SWF = System.Windows.Forms

Public Class TableEventTests

    <Fact>
    Public Sub B1_PathSplitsIntoLevelsAndShorterPathClearsThem()
        Ui.Run(Sub()
                   Dim r = DataTables("数据库").AddNew()
                   r("科目名称") = "收入\房产\住宅"
                   ' Each path level goes to its own column, so 收入, 房产 and 住宅 fill 科目名称0 to 科目名称2.
                   Assert.Equal("住宅", r("科目名称2"))
                   r("科目名称") = "成本"
                   Assert.Equal("成本", r("科目名称0"))
                   ' A shorter path clears the deeper levels the longer one left.
                   Assert.True(r.IsNull("科目名称1"))
                   r("发生日期") = #11/20/2011#
                   Assert.Equal("11", r("发生月"))
                   ' November is in quarter 4, giving "2011" followed by "4".
                   Assert.Equal("20114", r("发生季度"))
                   r("发生日期") = Nothing
                   ' Clearing the date clears its period columns too.
                   Assert.True(r.IsNull("发生年月"))
               End Sub)
    End Sub

    <Fact>
    Public Sub B2_LevelsComposeTheName()
        Ui.Run(Sub()
                   Dim r = Tables("地块名称").AddNew()
                   r("地块名称0") = "东区"
                   r("地块名称1") = "一期"
                   ' The levels join with a backslash.
                   Assert.Equal("东区\一期", r("地块名称"))
                   Dim t = Tables("税费名称").AddNew()
                   t("税费名称0") = "税"
                   t("税费名称2") = "营业税"
                   ' An empty middle level still takes its place, so two backslashes sit side by
                   ' side.
                   Assert.Equal("税\\营业税", t("税费名称"))
               End Sub)
    End Sub

    <Fact>
    Public Sub B3_OnlyARealDuplicateIsDeleted()
        Ui.Run(Sub()
                   Dim t = Tables("合同名称")
                   Dim first = t.AddNew()
                   first("合同名称0") = "甲"
                   Dim other = t.AddNew()
                   other("合同名称0") = "乙"
                   Assert.Equal(2, t.Rows.Count)
                   Dim copy = t.AddNew()
                   copy("合同名称0") = "甲"
                   ' The copy repeats 甲 and is deleted at once, so the count stays at 2.
                   Assert.Equal(2, t.Rows.Count)
                   ' A duplicate typed in the grid (its cell editor, or EditCell): the row goes, the grid goes on.
                   Dim g = t.DataGrid
                   Using f As New SWF.Form
                       f.Controls.Add(g)
                       ' The grid is put in a shown form so that BeginEdit and EditingControl work
                       ' on a created control.
                       f.Show()
                       t.AddNew()
                       g.CurrentCell = g.Rows(2).Cells("合同名称0")
                       CType(g, SWF.DataGridView).BeginEdit(True)
                       ' Typed into the editor, 乙 duplicates the second row.
                       g.EditingControl.Text = "乙"
                       g.EndEdit()
                       t.AddNew()
                       g.EditCell(2, "合同名称0", "甲")
                   End Using
                   ' Both duplicates made in the grid were removed, leaving two rows.
                   Assert.Equal(2, t.Rows.Count)
                   Assert.Equal(1, t.Compute("count(合同名称)", "合同名称 = '甲\\'"))
                   ' A duplicate made in a row that is not the current one: that row goes, the current one stays.
                   For Each n In {"合同名称", "员工姓名", "单位名称", "地区名称", "公司名称"}
                       Dim lt = Tables(n)
                       ' 公司名称 has no level columns, so the name column itself is edited.
                       Dim col = If(n = "公司名称", n, n & "0")
                       Dim keep = lt.AddNew()
                       keep(col) = "丙"
                       Dim dup = lt.AddNew()
                       dup(col) = "丁"
                       ' keep is made current before dup changes, so the duplicate is the row that
                       ' is not current.
                       lt.Position = keep.Index
                       dup(col) = "丙"
                       Assert.Equal("丙", keep(col))
                       Assert.Equal(1, lt.Compute("count(" & n & ")", col & " = '丙'"))
                   Next
               End Sub)
    End Sub

    <Fact>
    Public Sub B4_PropertyRenameAndQuantityReachTheDetailRows()
        Ui.Run(Sub()
                   Dim d = DataTables("数据库").AddNew()
                   d("地块名称") = "L1"
                   d("房产名称") = "1号楼"
                   d("数量") = 100
                   DataTables("数据库").Save()
                   Dim p = Tables("房产名称").AddNew()
                   p("地块名称") = "L1"
                   p("房产名称") = "1号楼"
                   ' The rename comes after the plot and old name are set, so it reaches detail
                   ' rows with L1 and 1号楼.
                   p("房产名称") = "2号楼"
                   p("数量") = 120
                   p("计量单位") = "平方米"
                   DataTables("数据库").LoadFilter = "[地块名称] = 'L1'"
                   DataTables("数据库").Load()
                   ' After a reload from the store, the saved detail row shows the new name,
                   ' quantity and unit.
                   Assert.Equal("2号楼", DataTables("数据库").DataRows(0)("房产名称"))
                   Assert.Equal(120.0, DataTables("数据库").DataRows(0)("数量"))
                   Assert.Equal("平方米", DataTables("数据库").DataRows(0)("计量单位"))
               End Sub)
    End Sub

    <Fact>
    Public Sub B5_LookupColumnsRefuseTyping()
        Ui.Run(Sub()
                   Dim t = Tables("主表")
                   t.AddNew()
                   Dim g = t.DataGrid
                   ' True means the key was refused, and 合同名称 takes no typing.
                   Assert.True(g.TypeEdit(0, t.Cols("合同名称"), "a"c))
                   ' In 单位名称, Backspace is refused at KeyDown while a letter is not.
                   Assert.True(g.KeyDownEdit(0, t.Cols("单位名称"), SWF.Keys.Back))
                   Assert.False(g.KeyDownEdit(0, t.Cols("单位名称"), SWF.Keys.A))
                   ' 单据编号 accepts typing.
                   Assert.False(g.TypeEdit(0, t.Cols("单据编号"), "a"c))
                   g.SelectCells(0, t.Cols("科目名称").Index, 0, t.Cols("科目名称").Index)
                   ' Delete over a selected 科目名称 cell is refused too.
                   Assert.True(g.PressKey(SWF.Keys.Delete))
               End Sub)
    End Sub

    <Fact>
    Public Sub B6_CellButtonOpensTheColumnsPicker()
        Ui.Run(Sub()
                   Dim t = Tables("主表")
                   t.AddNew()
                   ' The picker form is named by a table prefix and the column: 主表_单位名称 here, and
                   ' 单位_地区名称 from 单位名称.
                   t.DataGrid.ClickCellButton(0, t.Cols("单位名称"))
                   Assert.Equal("单位名称", Vars("窗口名称"))
                   Assert.Contains("打开窗口 主表_单位名称", Host.Log)
                   Dim u = Tables("单位名称")
                   u.AddNew()
                   u.DataGrid.ClickCellButton(0, u.Cols("地区名称"))
                   Assert.Contains("打开窗口 单位_地区名称", Host.Log)
               End Sub)
    End Sub

    <Fact>
    Public Sub B7_EditRulesRefuseBadPriceAndDates()
        Ui.Run(Sub()
                   Dim d = DataTables("数据库").AddNew()
                   d("地块名称") = "L1"
                   d("房产名称") = "1号楼"
                   d("单据类型") = "销售合同"
                   ' This saved 销售合同 for L1 / 1号楼, dated 5/1, is the later transaction the date
                   ' check compares with.
                   d("发生日期") = #5/1/2011#
                   DataTables("数据库").Save()
                   Dim r = DataTables("主表").AddNew()
                   r("行业") = "房产"
                   r("单据类型") = "销售收款"
                   r("地块名称") = "L1"
                   r("房产名称") = "1号楼"
                   r("单价") = -1
                   ' A negative price is cleared, raising the first message.
                   Assert.True(r.IsNull("单价"))
                   r("发生日期") = #4/1/2011#
                   ' 4/1 is before the 5/1 contract, so the date is cleared.
                   Assert.True(r.IsNull("发生日期"))
                   r("发生日期") = #6/1/2011#
                   Assert.Equal(#6/1/2011#, r("发生日期"))
                   r("房产名称") = "2号楼"
                   ' Once the row has a date, its property cannot change and keeps 1号楼.
                   Assert.Equal("1号楼", r("房产名称"))
                   Assert.Equal(3, Ui.Messages.Count)
                   Assert.Equal("单价必须大于或等于零!", Ui.Messages(0))
                   Assert.EndsWith("之后有交易记录,不能修改!", Ui.Messages(1))
                   Assert.Equal("发生日期为空才能修改!", Ui.Messages(2))
                   ' A saved contract moved earlier: its own lines do not count as a later contract.
                   Seed("数据库", {"单据编号", "HT1", "地块名称", "L1", "房产名称", "2号楼", "单据类型", "销售合同", "发生日期", #5/1/2011#})
                   Dim c = DataTables("主表").AddNew()
                   c("行业") = "房产"
                   c("单据类型") = "销售合同"
                   c("单据编号") = "HT1"
                   c("地块名称") = "L1"
                   c("房产名称") = "2号楼"
                   c("发生日期") = #4/1/2011#
                   ' The date is kept with no new message, because the only saved 2号楼 line is
                   ' HT1's own.
                   Assert.Equal(#4/1/2011#, c("发生日期"))
                   Assert.Equal(3, Ui.Messages.Count)
               End Sub)
    End Sub

    <Fact>
    Public Sub B8_QueryRowsBecomeAFilter()
        Ui.Run(Sub()
                   Dim t = Tables("查询")
                   t.AddNew(2)
                   Dim g = t.DataGrid
                   g.EditCell(0, "查询项目", "单据编号")
                   g.EditCell(0, "比较", "Like")
                   g.EditCell(0, "查询内容", "X'1")
                   ' The column name is bracketed, Like wraps the text in %, and a quote inside it
                   ' is doubled, so X'1 becomes X''1.
                   Assert.Equal("[单据编号] Like '%X''1%'", t.Rows(0)("公式"))
                   g.EditCell(1, "查询项目", "单位名称")
                   ' A second condition gets And by default once its item is set.
                   Assert.Equal("And", t.Rows(1)("逻辑"))
                   ' True means the edit is refused: the first row's 逻辑 cannot be edited.
                   Assert.True(g.BeginEdit(t.Rows(0), t.Cols("逻辑")))
                   g.EditCell(1, "查询项目", "发生日期")
                   g.BeginEdit(t.Rows(1), t.Cols("查询内容"))
                   ' A date item switches 查询内容 to the 万年历 drop-down form.
                   Assert.Equal("万年历", t.Cols("查询内容").DropForm)
               End Sub)
    End Sub

    <Fact>
    Public Sub B9_AmountsRoundHalfAwayFromZero()
        Ui.Run(Sub()
                   Dim r = DataTables("数据库").AddNew()
                   r("金额") = 2.345
                   r("原币金额") = -2.345
                   r("收入") = 2.3441
                   ' The part is called as the host calls it, with an object array whose one
                   ' argument is the row array.
                   Host.CallPart("015_My", "ASSWR", New Object() {New Object() {r}})
                   ' 2.345 rounds up to 2.35, −2.345 rounds away from zero to −2.35, and 2.3441
                   ' drops to 2.34.
                   Assert.Equal(2.35, r("金额"))
                   Assert.Equal(-2.35, r("原币金额"))
                   Assert.Equal(2.34, r("收入"))
               End Sub)
    End Sub

    <Fact>
    Public Sub B13_KeyUnlocksAnUnauditedRowAndAnAuditedRowStaysLocked()
        Ui.Run(Sub()
                   Dim t = Tables("数据库")
                   ' A key pressed and released on the empty grid must pass without error.
                   t.DataGrid.PressKey(SWF.Keys.Down)
                   t.DataGrid.ReleaseKey(SWF.Keys.Down)
                   Dim r = t.AddNew()
                   r.Locked = True
                   t.DataGrid.PressKey(SWF.Keys.A)
                   ' Pressing a key over an unaudited row unlocks it for editing.
                   Assert.False(r.Locked)
                   r("审核") = "张三"
                   t.DataGrid.ReleaseKey(SWF.Keys.A)
                   ' Releasing the key locks the row again now that 审核 is set.
                   Assert.True(r.Locked)
                   t.DataGrid.PressKey(SWF.Keys.A)
                   ' An audited row stays locked on the next key press.
                   Assert.True(r.Locked)
               End Sub)
    End Sub

End Class
