' Jobs H1-H8: users and permissions, password, log, help, find, table structure, registration,
' close and maximise; opened as the program opens them (ribbon, buttons) over rows saved first.
Imports Foxtable.WinForm
Imports SWF = System.Windows.Forms

''' <summary>
''' Each test runs inside Ui.Run and works the way a user does. It seeds rows, opens a form directly
''' or through a ribbon Click, sets control texts and clicks buttons. It then checks the form's
''' tables, the Vars values, the ordered list of messages in Ui.Messages, and the saved data read
''' back through Database.Scalar or Database.Query. Ui.Answer is always called before the click
''' whose handler asks a question, so the reply is ready when the question comes. Counts read
''' through SQL are compared with Long literals because Database.Scalar returns Count(*) as a Long.
''' </summary>
Public Class AdminTests

    <Fact>
    Public Sub H1_CompanyGroupAndUserLoadTheUsersAndTicksAreSaved()
        Ui.Run(Sub()
                   ' Company 甲 carries 事业部 and the industry 房产, and company 乙 carries 工业; these
                   ' two industries are the permission columns that are ticked and read back at
                   ' the end.
                   Seed("公司名称", {"公司名称", "甲", "事业部", True, "行业", "房产"})
                   Seed("公司名称", {"公司名称", "乙", "行业", "工业"})
                   Seed("用户管理", {"公司名称", "甲", "用户分组", "销售", "用户姓名", "张三"})
                   Seed("用户管理", {"公司名称", "甲", "用户分组", "财务", "用户姓名", "李四"})
                   Seed("用户管理", {"公司名称", "乙", "用户分组", "销售", "用户姓名", "王五"})
                   Dim login = Forms("登录")
                   login.Open()
                   ' A text naming no company (one still being typed) sets nothing.
                   Ctl(login, "公司名称").Text = "丙"
                   Assert.Null(Vars("行业"))
                   Ctl(login, "公司名称").Text = "甲"
                   Assert.Equal("房产", Vars("行业"))
                   Assert.Equal(True, Vars("事业部选项"))
                   Ctl(login, "用户分组").Text = "销售"
                   ' Company 甲 with group 销售 matches only 张三, since 李四 is in group 财务 and 王五
                   ' belongs to company 乙.
                   Assert.Equal("张三", Ctl(login, "ListBox1").Value)

                   Dim f = Forms("用户管理")
                   f.Open()
                   Ctl(f, "公司名称").Text = "甲"
                   ' Choosing company 甲 leaves its two users, 张三 and 李四; narrowing to group 销售 and
                   ' the name 张三 below leaves one row.
                   Assert.Equal(2, Tables("用户管理_Table1").Rows.Count)
                   Ctl(f, "用户分组").Text = "销售"
                   Ctl(f, "用户姓名").Text = "张三"
                   Assert.Equal(1, Tables("用户管理_Table1").Rows.Count)
                   ' Item index 1 of the permission list maps to column 工业 here, as the next
                   ' assertion shows; the tick is written straight into the user's row.
                   CType(f.Controls("权限设置"), CheckedListBox).SetItemChecked(1, True)
                   Assert.Equal(True, Tables("用户管理").Rows(0)("工业"))
                   Ctl(f, "全不选").PerformClick()
                   Assert.Equal(False, Tables("用户管理").Rows(0)("工业"))
                   Ctl(f, "全选").PerformClick()
                   ' Closing the form after 全选 is expected to show exactly the two industry names
                   ' as messages and to store both permission columns as 1 in the database.
                   f.Close()
                   Assert.Equal({"房产", "工业"}, Ui.Messages)
                   Assert.Equal(1L, Database.Scalar("Select Count(*) From 用户管理 Where 用户姓名 = '张三' And 房产 = 1 And 工业 = 1"))
               End Sub)
    End Sub

    <Fact>
    Public Sub H1_SelectAllAndClearAllSetEveryPermissionOfTheUser()
        Ui.Run(Sub()
                   Seed("用户管理", {"公司名称", "甲", "用户分组", "销售", "用户姓名", "张三"})
                   Seed("用户管理", {"公司名称", "甲", "用户分组", "财务", "用户姓名", "李四", "房产", True, "工业", True})
                   Dim f = Forms("用户管理")
                   f.Open()
                   Ctl(f, "公司名称").Text = "甲"
                   Ctl(f, "用户分组").Text = "财务"
                   ' A lambda is used so that each call reads row 0 again: it is 李四 while group 财务
                   ' is shown and 张三 after switching to 销售, which shows the table follows the
                   ' chosen group.
                   Dim user = Function() Tables("用户管理").Rows(0)
                   Ctl(f, "全不选").PerformClick()
                   Assert.Equal(New Object() {"李四", False, False}, {user()("用户姓名"), user()("房产"), user()("工业")})
                   ' This tick is left on 李四's row before the group changes, and only 张三's row is
                   ' checked after 全选.
                   CType(f.Controls("权限设置"), CheckedListBox).SetItemChecked(1, True)
                   Ctl(f, "用户分组").Text = "销售"
                   Ctl(f, "全选").PerformClick()
                   Assert.Equal(New Object() {"张三", True, True}, {user()("用户姓名"), user()("房产"), user()("工业")})
               End Sub)
    End Sub

    <Fact>
    Public Sub H1_GroupsRefuseALockedDeleteAndAnEmptySave()
        Ui.Run(Sub()
                   ' Opening the empty form, clicking 删除 and closing it is expected to add no
                   ' message, because the message list asserted below starts with the confirmation
                   ' question.
                   Forms("用户分组").Open() : Ctl(Forms("用户分组"), "删除").PerformClick() : Forms("用户分组").Close()
                   Seed("用户分组", {"公司名称", "甲", "用户分组", "销售"})
                   ' Because the 销售 row is locked and saved, the confirmed 删除 on the current row
                   ' is refused with "该用户分组已使用,不能删除!".
                   DataTables("用户分组").DataRows(0).Locked = True
                   DataTables("用户分组").Save()
                   Seed("用户分组", {"公司名称", "甲", "用户分组", "财务"})
                   Dim f = Forms("用户分组")
                   f.Open()
                   Dim t = Tables("用户分组_Table1")
                   Ui.Answer(SWF.DialogResult.Yes)
                   Ctl(f, "删除").PerformClick()
                   ' The new row has a company but no group, so the save is refused; the next
                   ' check confirms that no null group reached the database.
                   t.AddNew()("公司名称") = "甲"
                   Ctl(f, "保存").PerformClick()
                   Assert.Equal({"确认是否删除!", "该用户分组已使用,不能删除!", "用户分组为空,保存失败!"}, Ui.Messages)
                   Assert.Equal(0L, Database.Scalar("Select Count(*) From 用户分组 Where 用户分组 Is Null"))
                   ' Rows are 0 销售, 1 财务 and 2 the new row. Deleting position 1 removes 财务, so
                   ' Rows(1) becomes the new row, and naming it 工程 gives 工程 and 销售 in the saved
                   ' table.
                   t.Position = 1
                   Ui.Answer(SWF.DialogResult.Yes)
                   Ctl(f, "删除分组").PerformClick()
                   t.Rows(1)("用户分组") = "工程"
                   Ctl(f, "保存").PerformClick()
                   Assert.Equal("保存成功!", Ui.Messages.Last())
                   Assert.Equal(New Object() {"工程", "销售"}, Database.Query("Select 用户分组 From 用户分组 Order By 用户分组").Rows.Cast(Of System.Data.DataRow).Select(Function(r) r(0)).ToArray())
               End Sub)
    End Sub

    <Fact>
    Public Sub H1_NewCompanyGetsItsAdministrator()
        Ui.Run(Sub()
                   Dim f = Forms("公司名称")
                   f.Open()
                   Ctl(f, "增加").PerformClick()
                   ' The name is typed with spaces around it, and the administrator row is
                   ' expected to hold it trimmed to 丙.
                   Tables("公司名称_Table1").Rows(0)("公司名称") = " 丙 "
                   Ctl(f, "保存").PerformClick()
                   Assert.Equal("保存成功!", Ui.Messages.Last())
                   Assert.Equal("丙", Database.Scalar("Select 公司名称 From 用户管理 Where 用户姓名 = '管理员'"))
               End Sub)
    End Sub

    <Fact>
    Public Sub H2_PasswordChangesOnlyWhenTheOldMatchesAndTheNewAgree()
        Ui.Run(Sub()
                   Seed("用户管理", {"公司名称", "甲", "用户分组", "销售", "用户姓名", "张三", "用户密码", "111"})
                   Click("修改密码")
                   Dim f = Forms("修改密码")
                   Ctl(f, "公司名称").Text = "甲"
                   Ctl(f, "用户分组").Text = "销售"
                   ' The first click has a wrong old password, and the second has the right old
                   ' one but new entries 222 and 333 that disagree; each is refused with its own
                   ' message and the stored 111 stays.
                   Ctl(f, "旧密码").Text = "999"
                   Ctl(f, "新密码1").Text = "222"
                   Ctl(f, "新密码2").Text = "222"
                   Ctl(f, "确定").PerformClick()
                   Ctl(f, "旧密码").Text = "111"
                   Ctl(f, "新密码2").Text = "333"
                   Ctl(f, "确定").PerformClick()
                   Assert.Equal({"旧密码不正确,请重新输入", "新密码不一致,请重新输入密码!"}, Ui.Messages)
                   Assert.Equal("111", Database.Scalar("Select 用户密码 From 用户管理"))
                   Ctl(f, "新密码2").Text = "222"
                   Ctl(f, "确定").PerformClick()
                   Assert.Equal("222", Database.Scalar("Select 用户密码 From 用户管理"))
               End Sub)
    End Sub

    <Fact>
    Public Sub H3_PickingAUserShowsItsLogRows()
        Ui.Run(Sub()
                   Seed("用户管理", {"公司名称", "甲", "用户姓名", "张三"})
                   Seed("日志", {"在线用户", "张三", "公司名称", "甲", "日志状态", "登录"})
                   Seed("日志", {"在线用户", "张三", "公司名称", "乙", "日志状态", "登录"})
                   ' This log row has an empty 在线用户 and the status text 张三退出; it is the first row
                   ' shown before any company is chosen.
                   Seed("日志", {"在线用户", "", "公司名称", "甲", "日志状态", "张三退出"})
                   Click("登录用户")
                   Dim f = Forms("登录用户")
                   Assert.Equal("张三退出", Tables("登录用户_Table1").Rows(0)("日志状态"))
                   Ctl(f, "公司名称").Text = "甲"
                   ' With company 甲, only the 登录 row of 张三 in 甲 is left; the 乙 row and the row
                   ' without 在线用户 drop out.
                   Assert.Equal(1, Tables("登录用户_Table1").Rows.Count)
                   Assert.Equal("登录", Tables("登录用户_Table1").Rows(0)("日志状态"))
               End Sub)
    End Sub

    <Fact>
    Public Sub H4_HelpLinkLoadsTheTopicAndTheEditorSaves()
        Ui.Run(Sub()
                   Seed("帮助", {"帮助名称", "首页", "帮助内容", "见 [[销售]]"})
                   Seed("帮助", {"帮助名称", "销售", "帮助内容", "销售帮助"})
                   Dim f = Forms("帮助")
                   f.Open()
                   Dim box = CType(f.Controls("TopicBox1"), TopicBox)
                   ' The form opens on topic 首页, whose text holds the link [[销售]]; ClickLink("销售")
                   ' then replaces the text with that topic's content.
                   Assert.Equal("见 [[销售]]", box.Text)
                   box.ClickLink("销售")
                   Assert.Equal("销售帮助", box.Text)
                   Ctl(f, "编辑").PerformClick()
                   ' Typed into the grid's cell as the user does.
                   Dim g As SWF.DataGridView = Tables("帮助编辑_Table1").DataGrid
                   ' The cell is found through the column bound to 帮助内容, so the test does not
                   ' depend on the grid's column order.
                   g.CurrentCell = g.Rows(0).Cells(g.Columns.Cast(Of SWF.DataGridViewColumn).First(Function(c) c.DataPropertyName = "帮助内容").Index)
                   ' BeginEdit, then text in the editing control, then EndEdit commits the value
                   ' through the grid's own editing path, as typing does.
                   g.BeginEdit(True)
                   g.EditingControl.Text = "新的帮助"
                   g.EndEdit()
                   Ctl(Forms("帮助编辑"), "保存").PerformClick()
                   Assert.Equal("新的帮助", Database.Scalar("Select 帮助内容 From 帮助 Where 帮助名称 = '销售'"))
               End Sub)
    End Sub

    <Fact>
    Public Sub H5_FindLoadsTheMatchingDocumentLines()
        Ui.Run(Sub()
                   Seed("数据库", {"单据编号", "1", "单据类型", "开发合同", "单位名称", "甲公司"})
                   Seed("数据库", {"单据编号", "2", "单据类型", "开发合同", "单位名称", "乙公司"})
                   Forms("单据查找").Open()
                   Ctl(Forms("单据查找"), "重新查找").PerformClick()
                   Dim f = Forms("查找")
                   Dim q = Tables("查找_Table1")
                   Dim g = q.DataGrid
                   q.AddNew()
                   ' BeginEdit returns True only when the cell can be edited, so these asserts
                   ' check that 逻辑 and 查询内容 accept edits.
                   Assert.True(g.BeginEdit(q.Rows(0), q.Cols("逻辑")))
                   g.EditCell(0, "查询项目", "发生日期")
                   ' The callback is registered before the 查询内容 edit that opens the 万年历 picker, so
                   ' that when the picker opens it sets the date as the user would.
                   Ui.WhenOpen("万年历", Sub(c) c.DropDownBox.Value = #6/10/2011#)
                   Assert.True(g.BeginEdit(q.Rows(0), q.Cols("查询内容")))
                   Assert.Equal(#6/10/2011#, CDate(q.Rows(0)("查询内容")))
                   g.EditCell(0, "比较", "=")
                   ' A date condition is written between # marks, while the text condition below
                   ' is quoted with apostrophes.
                   Assert.Equal("[发生日期] = #" & q.Rows(0)("查询内容") & "#", DataTables("查询").DataRows(0)("公式"))
                   ' Row 0 is edited again, so its formula is replaced and only the 单位名称 condition
                   ' is left; the search therefore returns document 1, the 甲公司 one.
                   g.EditCell(0, "查询项目", "单位名称")
                   g.EditCell(0, "比较", "=")
                   g.EditCell(0, "查询内容", "甲公司")
                   Assert.Equal("[单位名称] = '甲公司'", DataTables("查询").DataRows(0)("公式"))
                   Ctl(f, "查找").PerformClick()
                   Assert.False(f.Opened)
                   Assert.Equal(1, Tables("单据查找_Table1").Rows.Count)
                   Assert.Equal("1", Tables("单据查找_Table1").Rows(0)("单据编号"))
               End Sub)
    End Sub

    <Fact>
    Public Sub H6_StructureDumpAndTableCreation()
        Ui.Run(Sub()
                   Click("表结构")
                   Dim f = Forms("表结构")
                   Ctl(f, "读取表结构").PerformClick()
                   Dim t = Tables("表结构")
                   ' Compute counts the matching dump rows; exactly one row is expected for 用户密码
                   ' of 用户管理 with type String.
                   Assert.Equal(1, t.Compute("Count(列名称)", "表名称 = '用户管理' And 列名称 = '用户密码' And 列类型 = 'String'"))
                   ' Only the rows of table 注册 are kept and renamed to 新表, so 创建数据表 builds one
                   ' table with the three columns of 注册, not counting _Identify.
                   DataTables("表结构").DeleteFor("表名称 <> '注册'")
                   DataTables("表结构").ReplaceFor("表名称", "新表")
                   Ctl(f, "创建数据表").PerformClick()
                   Assert.Equal(3L, Database.Scalar("Select Count(*) From pragma_table_info('新表') Where name <> '_Identify'"))
               End Sub)
    End Sub

    <Fact>
    Public Sub H7_RegistrationColumnsAreReadOnlyAndSavedOnClose()
        Ui.Run(Sub()
                   Click("授权计算机")
                   Dim f = Forms("授权计算机")
                   Dim t = Tables("授权计算机_Table1")
                   Dim r = t.AddNew()
                   ' An edit through the grid leaves 机器码 empty, so that column is read-only there;
                   ' 计算机名称 is set on the row itself and is saved when the form closes.
                   t.DataGrid.EditCell(0, "机器码", "X1")
                   Assert.Equal("", r("机器码"))
                   r("计算机名称") = "PC1"
                   f.Close()
                   Assert.Equal("PC1", Database.Scalar("Select 计算机名称 From 注册"))
               End Sub)
    End Sub

    <Fact>
    Public Sub H8_CloseButtonClosesAndEditorOpensMaximised()
        Ui.Run(Sub()
                   Dim f = Forms("帮助")
                   f.Open()
                   ' Asked for at load (a window manager maximises it; the test display has none).
                   Dim state As SWF.FormWindowState
                   AddHandler Forms("帮助编辑").BaseForm.Load, Sub(s, a) state = CType(s, SWF.Form).WindowState
                   Ctl(f, "编辑").PerformClick()
                   Assert.Equal(SWF.FormWindowState.Maximized, state)
                   ' 关闭 is expected to close the help form, so Opened reads False.
                   Ctl(f, "关闭").PerformClick()
                   Assert.False(f.Opened)
               End Sub)
    End Sub

End Class
