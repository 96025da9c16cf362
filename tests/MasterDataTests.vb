' Jobs G1-G3, B10 and B12: the master-data pickers, tree forms and list-edit forms, opened where
' the program opens them (ribbon, field buttons, cell buttons), answered as a user answers them.
Imports SWF = System.Windows.Forms

Public Class MasterDataTests

    ''' <summary>
    ''' Every tree form used here keeps its tree in a control named TreeView1.
    ''' </summary>
    Private Shared Function Tree(f As Foxtable.WinForm.Form) As Foxtable.WinForm.TreeView
        Return CType(f.Controls("TreeView1"), Foxtable.WinForm.TreeView)
    End Function

    <Fact>
    Public Sub G1_FieldButtonPicksIntoVarsAndTrimsThePath()
        Ui.Run(Sub()
                   ' Each Seed call names a table, then gives one flat array of column/value pairs
                   ' per row. Both stored 科目名称 paths end with a backslash, and the chosen one must
                   ' come back without it.
                   Seed("科目名称", {"科目名称", "收入\房产\"}, {"科目名称", "成本\"})
                   Click("房产付款报表")
                   Dim report = Forms("房产开发报表")
                   ' The handler runs once the picker opens during the button click below. Its two
                   ' rows must be listed, and a double-click on row 0 must pick and close the
                   ' picker.
                   Ui.WhenOpen("变量_窗口名称", Sub(p)
                                                  Dim t = Grid(p)
                                                  Assert.Equal(2, t.Rows.Count)
                                                  t.DataGrid.DoubleClickCell(0, t.Cols("科目名称"))
                                                  Assert.False(p.Opened)
                                              End Sub)
                   Click(report, "选择科目")
                   ' The pick lands both in Vars and in the report's 科目名称 box. Afterwards 临时表 must
                   ' hold no rows.
                   Assert.Equal("收入\房产", Vars("科目名称"))
                   Assert.Equal("收入\房产", report.Controls("科目名称").Text)
                   Assert.Equal(0, DataTables("临时表").DataRows.Count)
               End Sub)
    End Sub

    <Fact>
    Public Sub B10_PickListsWriteTheEntryRowAndClose()
        Ui.Run(Sub()
                   Seed("单位名称", {"单位名称0", "甲公司"}, {"单位名称0", "乙公司"})
                   Seed("手册名称", {"手册名称", "手册一"})
                   Seed("房产名称", {"地块名称", "东区", "房产名称0", "1号楼", "客户", "张三", "数量", "90", "计量单位", "平方米"})
                   Seed("数据库", {"单据类型", "销售合同", "合同名称", "合同A", "单位名称", "甲公司", "合同编号", "HT01"})
                   Click("销售合同")
                   Dim doc = Forms("房产单据")
                   Dim t = Grid(doc)
                   Tables("主表").AddNew()("单据编号") = "X1"
                   t.AddNew()
                   ' Row 1 of the 单位名称 picker is 乙公司, so the new entry line's cell button must
                   ' receive 乙公司.
                   Ui.WhenOpen("主表_单位名称", Sub(p) Grid(p).DataGrid.DoubleClickCell(1, Grid(p).Cols("单位名称")))
                   t.DataGrid.ClickCellButton(0, t.Cols("单位名称"))
                   Assert.Equal("乙公司", t.Current("单位名称"))
                   ' The main window's 手册名称 button: the picker names itself 查询窗口 as its sisters do.
                   Ui.WhenOpen("主表_手册名称", Sub(p)
                                                  Grid(p).DataGrid.DoubleClickCell(0, Grid(p).Cols("手册名称"))
                                                  Assert.False(p.Opened)
                                              End Sub)
                   ' The button sits in 主表's grid, yet the pick is read back from the current line
                   ' of the document grid.
                   Tables("主表").DataGrid.ClickCellButton(0, Tables("主表").Cols("手册名称"))
                   Assert.Equal("手册一", t.Current("手册名称"))
                   Ui.WhenOpen("变量_合同名称", Sub(p) Grid(p).DataGrid.DoubleClickCell(0, Grid(p).Cols("合同名称")))
                   Click(doc, "选合同")
                   ' Picking a contract fills three variables at once from the chosen 数据库 row:
                   ' contract name, unit name and contract number.
                   Assert.Equal({"合同A", "甲公司", "HT01"}, {Vars("合同名称"), Vars("单位名称"), Vars("合同编号")})
                   Ui.WhenOpen("变量_房产名称", Sub(p)
                                                  Grid(p).DataGrid.DoubleClickCell(0, Grid(p).Cols("房产名称"))
                                                  Assert.False(p.Opened)
                                              End Sub)
                   Click(doc, "选房产")
                   ' The property pick copies customer, unit and quantity into the current line.
                   ' The seeded text "90" comes back as the number 90.0.
                   Assert.Equal({"张三", "平方米"}, {t.Current("客户"), t.Current("计量单位")})
                   Assert.Equal(90.0, t.Current("数量"))
               End Sub)
    End Sub

    <Fact>
    Public Sub B10_SoldPropertyIsRefusedAndThePickerStays()
        Ui.Run(Sub()
                   ' This property already has a 销售合同 row with a customer, which makes it count as
                   ' sold.
                   Seed("房产名称", {"地块名称", "东区", "房产名称0", "1号楼", "单据类型", "销售合同", "客户", "张三"})
                   Click("销售合同")
                   Dim t = Grid(Forms("房产单据"))
                   Tables("主表").AddNew()("单据编号") = "X1"
                   t.AddNew()
                   Ui.WhenOpen("变量_房产名称", Sub(p)
                                                  Grid(p).DataGrid.DoubleClickCell(0, Grid(p).Cols("房产名称"))
                                                  ' On a refused pick the picker stays open and
                                                  ' exactly one message is shown. The line's 客户 stays
                                                  ' an empty string.
                                                  Assert.True(p.Opened)
                                              End Sub)
                   Click(Forms("房产单据"), "选房产")
                   Assert.Equal({"已销售,不能再次销售!"}, Ui.Messages)
                   Assert.Equal("", t.Current("客户"))
               End Sub)
    End Sub

    <Fact>
    Public Sub G2_TreeFormAddsRenamesAndDeletesNodes()
        Ui.Run(Sub()
                   Click("地块名称")
                   Dim f = Forms("地块名称")
                   Dim tv = Tree(f)
                   Dim rows = Tables("地块名称")
                   ' No node chosen (the trees are still empty): 删除, 重命名 and 增加下级 do nothing.
                   For Each form In {f, Forms("科目名称"), Forms("地区名称")}
                       If Not form.Opened Then form.Open()
                       For Each button In {"删除", "重命名", "增加下级"}
                           Click(form, button)
                       Next
                   Next
                   Assert.Empty(Ui.Messages)
                   Assert.Equal(0, rows.Rows.Count)
                   Forms("科目名称").Close() : Forms("地区名称").Close()
                   Click(f, "增加")
                   ' 增加 adds a node that the test then names 东区. 增加下级 adds a child under the
                   ' selected node, so the paths read 东区 and 东区\一期, and the current row stores the
                   ' full path.
                   tv.EditNode(tv.SelectedNode, "东区")
                   Click(f, "增加下级")
                   tv.EditNode(tv.SelectedNode, "一期")
                   Assert.Equal({"东区", "东区\一期"}, tv.AllNodes.Select(Function(n) n.FullPath))
                   Assert.Equal("东区\一期", rows.Current("地块名称"))
                   ' A rename changes the stored path and also 标题, which holds only the last part
                   ' of the path.
                   Click(f, "重命名")
                   tv.EditNode(tv.SelectedNode, "二期")
                   Assert.Equal("东区\二期", rows.Current("地块名称"))
                   Assert.Equal("二期", rows.Current("标题"))
                   ' The Yes answer is queued before 删除 so the confirmation is accepted. Only the
                   ' child row is removed, leaving 东区 as the single node.
                   Ui.Answer(SWF.DialogResult.Yes)
                   Click(f, "删除")
                   Assert.Equal({"东区"}, DataTables("地块名称").DataRows.Select(Function(r) CStr(r("地块名称"))))
                   Assert.Equal(1, tv.AllNodes.Count)
                   ' A tree picker: the double-clicked path lands in the calling 单位名称 row.
                   Seed("地区名称", {"地区名称0", "华东", "地区名称1", "上海", "标题", "上海"})
                   Seed("单位名称", {"单位名称0", "甲公司"})
                   Dim u = Forms("单位名称")
                   u.Open()
                   ' The last node of the tree is 上海 under 华东. Its full path must be written to
                   ' the current 单位名称 row.
                   Ui.WhenOpen("变量_地区名称", Sub(p) Tree(p).DoubleClickNode(Tree(p).AllNodes.Last()))
                   Click(u, "选地区")
                   Assert.Equal("华东\上海", Grid(u).Current("地区名称"))
               End Sub)
    End Sub

    <Fact>
    Public Sub G2_UsedNamesStayAndRenamesMustBeUnique()
        Ui.Run(Sub()
                   ' Each row gives its path as levels 地块名称0 and 地块名称1. The top level holds 东区, 西区
                   ' and 东; 一期 sits under 西区 and 二期 under 东区.
                   Seed("地块名称", {"地块名称0", "东区", "标题", "东区", "公司名称", "总公司"},
                        {"地块名称0", "西区", "标题", "西区", "公司名称", "总公司"},
                        {"地块名称0", "西区", "地块名称1", "一期", "标题", "一期", "公司名称", "总公司"},
                        {"地块名称0", "东区", "地块名称1", "二期", "标题", "二期", "公司名称", "总公司"},
                        {"地块名称0", "东", "标题", "东", "公司名称", "总公司"})
                   Seed("地区名称", {"地区名称0", "华北", "标题", "华北", "公司名称", "总公司"})
                   ' This 数据库 row uses 东区 and 华北, which makes both count as used.
                   Seed("数据库", {"地块名称", "东区", "地区名称", "华北"})
                   Click("地块名称")
                   Dim f = Forms("地块名称")
                   Dim tv = Tree(f)
                   Dim node = Function(path As String) tv.AllNodes.First(Function(n) n.FullPath = path)
                   ' Three refusals follow in order. 东区 is used, so it cannot be deleted. 西区 has a
                   ' sub-item, so it cannot be renamed. Renaming 东区 to the existing 西区 is a
                   ' duplicate. No row is removed.
                   tv.ClickNode(node("东区"))
                   Click(f, "删除")
                   tv.ClickNode(node("西区"))
                   Click(f, "重命名")
                   tv.ClickNode(node("东区"))
                   tv.EditNode(node("东区"), "西区")
                   Assert.Equal({"已使用,不能删除!", "有下级名称,不能重命名!", "名称不能重复!"}, Ui.Messages)
                   Assert.Equal(5, DataTables("地块名称").DataRows.Count)
                   ' A name found inside another path is no sub-item and no duplicate: 东 becomes 一, then goes.
                   tv.ClickNode(node("东"))
                   Click(f, "重命名")
                   tv.EditNode(node("东"), "一")
                   tv.ClickNode(node("一"))
                   Ui.Answer(SWF.DialogResult.Yes)
                   Click(f, "删除")
                   Assert.Equal({"名称不能重复!", "确认是否删除?"}, Ui.Messages.Skip(2))
                   Assert.Equal(4, DataTables("地块名称").DataRows.Count)
                   ' A click on a sub-item folds the other sub-items, not its own branch.
                   tv.ClickNode(node("西区"))
                   tv.ClickNode(node("西区\一期"))
                   Assert.True(CType(tv.BaseControl, SWF.TreeView).Nodes.Cast(Of SWF.TreeNode)().First(Function(n) n.Text = "西区").IsExpanded)
                   ' 地区名称's 删除 counts the uses: the document line naming the node stays.
                   Dim area = Forms("地区名称")
                   area.Open()
                   ' The first 地区名称 node is 华北, which the 数据库 row uses, so the delete is refused.
                   ' Reloading 数据库 filtered on 华北 still finds that one row.
                   Tree(area).ClickNode(Tree(area).AllNodes.First())
                   Click(area, "删除")
                   Assert.Equal("已使用,不能删除!", Ui.Messages.Last())
                   DataTables("数据库").LoadFilter = "[地区名称] = '华北'"
                   DataTables("数据库").Load()
                   Assert.Equal(1, DataTables("数据库").DataRows.Count)
               End Sub)
    End Sub

    <Fact>
    Public Sub G3_ListWindowsAddCleanSaveAndCheckOnClose()
        Ui.Run(Sub()
                   Seed("单位名称", {"单位名称0", "甲公司"})
                   Click("单位名称")
                   ' The ribbon's 单位名称 button opens the list form 窗口名称, which already shows the
                   ' seeded row.
                   Dim w = Forms("窗口名称")
                   Dim t = Grid(w)
                   Assert.Equal(1, t.Rows.Count)
                   Click(w, "增加")
                   ' 乙 公司 is typed with a space. After the save and a reload of the table, it
                   ' reads 乙公司.
                   t.DataGrid.EditCell(1, "单位名称", "乙 公司")
                   Click(w, "保存")
                   DataTables("单位名称").LoadFilter = "[单位名称] Is Not Null"
                   DataTables("单位名称").Load()
                   Assert.Equal({"甲公司", "乙公司"}, DataTables("单位名称").DataRows.Select(Function(r) CStr(r("单位名称"))))
                   Click(w, "编辑")
                   Dim u = Forms("单位名称")
                   ' A save drops a blank new row, so 增加 followed by 保存 leaves 2 rows. The next 增加
                   ' makes 3.
                   Click(u, "增加")
                   Click(u, "保存")
                   Assert.Equal(2, Grid(u).Rows.Count)
                   Click(u, "增加")
                   Assert.Equal(3, Grid(u).Rows.Count)
                   ' Closing with a blank name is refused with 单位名称有空. The form stays open and
                   ' keeps its blank row.
                   u.Close()
                   Assert.True(u.Opened)
                   Assert.Equal("单位名称有空", Ui.Messages.Last())
                   ' The refused close keeps the blank row for the user to fill.
                   Assert.Equal(3, Grid(u).Rows.Count)
                   Grid(u).DataGrid.EditCell(2, "单位名称0", "丙公司")
                   u.Close()
                   Assert.False(u.Opened)
                   ' Vars("窗口名称") is set to each list's name before its form opens. Each list
                   ' refuses to close with one blank row, showing its name plus 有空, and closes
                   ' once that row is filled.
                   For Each n In {"币种", "业务类型", "员工姓名", "合同名称"}
                       Vars("窗口名称") = n
                       Dim g = Forms(n)
                       g.Open()
                       Click(g, "增加")
                       g.Close()
                       Assert.Equal({n & "有空", "1"}, {Ui.Messages.Last(), CStr(Grid(g).Rows.Count)})
                       Grid(g).Rows(0)(n) = "甲"
                       g.Close()
                       Assert.False(g.Opened)
                   Next
               End Sub)
    End Sub

    <Fact>
    Public Sub G3_DuplicatesAndUsedValuesAreRefused()
        Ui.Run(Sub()
                   Seed("单位性质", {"单位性质", "企业"})
                   Seed("单位名称", {"单位名称0", "甲公司", "单位性质", "企业"})
                   Click("单位性质")
                   Dim f = Forms("单位性质")
                   Dim t = Grid(f)
                   ' The seeded 单位名称 row uses 企业, so 企业's row is locked.
                   Assert.True(t.Rows(0).Locked)
                   Click(f, "增加")
                   t.DataGrid.EditCell(1, "单位性质", "企业")
                   ' The second 增加 finds the typed 企业 already present and refuses, so the count
                   ' stays at 2.
                   Click(f, "增加")
                   Assert.Equal(2, t.Rows.Count)
                   t.Position = 0
                   ' Deleting row 0 asks first. Even after Yes, the delete is refused because 企业
                   ' is used.
                   Ui.Answer(SWF.DialogResult.Yes)
                   Click(f, "删除")
                   Assert.Equal({"单位性质重复,不能增加!", "确认是否删除!", "该单位性质已使用,不能删除!"}, Ui.Messages)
                   Assert.Equal(2, t.Rows.Count)
                   ' A save counts names as it stores them: blank rows (dropped) not at all, spaces left out.
                   Dim u = Forms("单位名称")
                   u.Open()
                   ' The save drops both blank rows, leaving only the 甲公司 row.
                   Click(u, "增加") : Click(u, "增加")
                   Click(u, "保存")
                   Assert.Equal(1, Grid(u).Rows.Count)
                   Click(u, "增加")
                   ' 甲 公司 without its space equals the stored 甲公司, so the save is refused as a
                   ' duplicate.
                   Grid(u).DataGrid.EditCell(1, "单位名称0", "甲 公司")
                   Click(u, "保存")
                   Assert.Equal("单位名称重复,不能保存!", Ui.Messages.Last())
                   ' 币种's save takes a rate of 0 as a value.
                   Dim c = Forms("币种")
                   c.Open()
                   Click(c, "增加")
                   ' A rate of 0 is not treated as missing, so the save succeeds.
                   Grid(c).Rows(0)("币种") = "美元" : Grid(c).Rows(0)("汇率") = 0
                   Click(c, "保存")
                   Assert.Equal("保存成功!", Ui.Messages.Last())
               End Sub)
    End Sub

    <Fact>
    Public Sub G3_DeleteOnAnEmptyListDoesNothing()
        Ui.Run(Sub()
                   ' With no current row 删除 has nothing to delete, and asks nothing.
                   Click("员工姓名")
                   Click("存货类别")
                   Forms("币种").Open()
                   Forms("业务类型").Open()
                   Grid(Forms("业务类型")).DataGrid.Focus()
                   For Each name In {"窗口名称", "存货类别", "币种", "业务类型"}
                       Click(Forms(name), "删除")
                   Next
                   Assert.Empty(Ui.Messages)
               End Sub)
    End Sub

    <Fact>
    Public Sub B12_EditGridAutosizesAndWarnsOnALockedRow()
        Ui.Run(Sub()
                   Seed("公司名称", {"公司名称", "总公司"}, {"公司名称", "分公司"})
                   Seed("数据库", {"公司名称", "总公司"})
                   Click("公司名称")
                   Dim t = Grid(Forms("公司名称"))
                   Dim col = t.DataGrid.Columns("公司名称")
                   ' Moving to another row must widen the column past the 5 it was set to.
                   col.Width = 5
                   t.Position = 1
                   Assert.True(col.Width > 5)
                   ' A key on 分公司, which is unused, is allowed without a message. On 总公司, which
                   ' 数据库 uses, it is refused with a message naming the value.
                   t.DataGrid.PressKey(SWF.Keys.A)
                   Assert.Empty(Ui.Messages)
                   t.Position = 0
                   t.DataGrid.PressKey(SWF.Keys.A)
                   Assert.Equal({"总公司已使用,不能修改!"}, Ui.Messages)
                   ' The other lists on this grid: each names its own row (list, table using it, column).
                   For Each x In {({"单位性质", "单位名称", "单位性质"}), ({"计量单位", "存货名称", "单位"}), ({"部门名称", "业务员", "部门名称"}), ({"事业部", "主表", "事业部"}), ({"存货类别", "存货名称", "存货类别"})}
                       Seed(x(0), {x(0), "甲"})
                       Seed(x(1), {x(2), "甲"})
                       Dim g = Forms(x(0))
                       g.Open()
                       Grid(g).Position = 0
                       Grid(g).DataGrid.PressKey(SWF.Keys.A)
                       Assert.Equal("甲已使用,不能修改!", Ui.Messages.Last())
                       g.Close()
                   Next
               End Sub)
    End Sub

End Class
