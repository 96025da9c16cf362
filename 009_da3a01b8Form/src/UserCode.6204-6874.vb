' Event handlers for several Foxtable forms that share state through Vars rather than arguments.
' The date check boxes store the chosen date column in Vars("统计日期"). Click_6204c6bb combines that
' column with the date range, Vars("filter") and the subject name into one filter, then builds a
' SQL cross table into "统计表1" shown in the form's table, and Click_645a9828 can add a grand-total
' row to it. The tree-view handlers keep the nodes tied to rows of the table named after the form:
' selecting a node moves the row position, and renaming it writes the node's new path back to that
' row. Other handlers lock, delete or export rows and open related forms.
Option Compare Text
Imports Foxtable
Imports Foxtable.GlobalProperties

Partial Module UserCode
    '单击数据表按钮
    Public Sub Click_6204c6bb(ByVal e As Foxtable.ControlEventArgs)

        '设置条件
        Dim filter As String

        '获取数据表
        Dim dt As Foxtable.DataTable = Foxtable.GlobalProperties.DataTables("数据库")

        '取消先按进度筛选信息
        Vars("filter3") = "先按进度查询!"
        ' This is set before the checks below, so the shared variable changes even when the
        ' handler stops early.
        Vars("单据类型") = "开发付款"
        ' Without an end date no range can be built, so the handler stops before touching any
        ' table.
        If Vars("截止日期") = Nothing Then
            MessageBox.Show("请设置起始日期和截止日期!")
            Exit Sub
        End If
        ' One of the two date check boxes must be checked; Click_6858f0ac stores the checked box's
        ' name in Vars("统计日期"), which becomes the column compared below.
        If e.Form.Controls("录入日期").checked = False AndAlso e.Form.Controls("发生日期").checked = False Then
            MessageBox.Show("选择日期类别!")
            Exit Sub
        End If

        '时间段要取截止日期和测试截止日期中最小的日期
        If Vars("截止日期") > Vars("测试截止日期") Then
            ' The end date is clamped, so the range never runs past 测试截止日期.
            Vars("截止日期") = Vars("测试截止日期")
        End If
        '起始日期
        If Vars("起始日期") IsNot Nothing Then
            '获取单据时间参数并根据时间生成筛选条件
            If dt.SourceType = 1 Then
                ' SourceType 1 takes #...# date literals and SourceType 2 takes quoted strings;
                ' any other source type adds no start condition. Each piece starts with " and " so
                ' it can follow Vars("filter").
                filter &= " and " & Vars("统计日期") & " >= #" & Vars("起始日期") & "#"
            ElseIf dt.SourceType = 2 Then
                filter &= " and " & Vars("统计日期") & " >= '" & Vars("起始日期") & "'"
            End If
        End If

        '截止日期
        If Vars("截止日期") IsNot Nothing Then
            If dt.SourceType = 1 Then
                ' Same choice of literal style as the start condition, applied to the end date.
                filter &= " and " & Vars("统计日期") & " <= #" & Vars("截止日期") & "#"
            ElseIf dt.SourceType = 2 Then
                filter &= " and " & Vars("统计日期") & " <= '" & Vars("截止日期") & "'"
            End If
        End If


        '处理没有科目的情况
        If Vars("科目名称") = Nothing Then
            ' Vars("filter") supplies the leading condition and the date pieces follow it.
            filter = Vars("filter") & filter
        Else
            ' Single quotes in the subject name are doubled, so a name containing ' stays inside
            ' the like literal.
            filter = Vars("filter") & filter & "And 科目名称 like '%" & CStr(Vars("科目名称")).Replace("'", "''") & "%'"
        End If


        '获取统计表
        Dim dt1 As Foxtable.Table = Foxtable.GlobalProperties.Tables(e.Form.Name & "_table1")
        '创建交叉表生成器对象
        Dim cb As New Foxtable.SQLCrossTableBuilder("统计表1", "数据库")

        '设置交叉表连接（外部交叉表语句要求找到外部连接才能执行）
        For Each cn As Foxtable.Connection In GlobalProperties.Connections
            ' The builder's connection is set only when Vars("外部数据源") matches an existing
            ' connection name; otherwise it keeps its default.
            If Vars("外部数据源") = cn.Name Then
                cb.ConnectionName = Vars("外部数据源")
            End If
        Next


        '设置纵行分组
        For n As Integer = 0 To Vars("级数")
            ' The loop is inclusive, so a 级数 of 2 adds three row groups: 科目名称0, 科目名称1 and 科目名称2.
            cb.HGroups.AddDef("科目名称" & n & "")
        Next

        '设置横行分组（不一定有横行分组）
        cb.VGroups.AddDef("地块名称")
        '设置统计
        cb.Totals.AddDef("金额", False) '金额可能是字符串型,这里设置不汇总本列
        '设置筛选
        cb.Filter = filter & " And 单据类型='开发付款'"
        '生成交叉表
        cb.Build()
        '设置交叉表的数据源
        dt1.DataSource = GlobalProperties.DataTables("统计表1")
        ' The result is read-only, and the 合计 column is added only after Build.
        GlobalProperties.DataTables("统计表1").AllowEdit = False
        GlobalProperties.DataTables("统计表1").DataCols.Add("合计", GetType(Double))
        For Each r As Foxtable.DataRow In Foxtable.GlobalProperties.DataTables("统计表1").DataRows
            For Each c As Foxtable.DataCol In Foxtable.GlobalProperties.DataTables("统计表1").DataCols
                If c.IsNumeric Then
                    ' 合计 is itself numeric, so when the loop reaches it the running sum is added
                    ' to itself. With numeric cells 10 and 20, 合计 becomes 30, then 60, and the
                    ' division below brings it back to 30.
                    r("合计") = r(c.Name) + r("合计")
                End If
            Next
            r("合计") = r("合计") / 2
        Next
    End Sub

    Public Sub Click_621a3a74(ByVal e As Foxtable.ControlEventArgs)


        Dim tv As Foxtable.WinForm.TreeView = e.Form.Controls("TreeView1")
        '将选择的节点
        Dim sNode As Foxtable.WinForm.TreeNode = tv.SelectedNode
        ' Without a selected node there is nothing to rename.
        If sNode Is Nothing Then Exit Sub


        Dim tableName As String
        ' Both the table and its path column carry the form's name.
        tableName = e.Form.Name

        ' The node's own row matches its path once, so a count above 1 means other rows sit under
        ' the path.
        Dim c As Integer = GlobalProperties.Tables(tableName).Compute("count(公司名称)", tableName & " = '" & sNode.FullPath & "' or " & tableName & " like '" & sNode.FullPath & "\*'")


        ' For example, a node "A\B" with a row "A\B\C" under it gives a count of 2, and the rename
        ' is refused.
        If c > 1 Then
            MessageBox.Show("有下级名称,不能重命名!")
            Exit Sub
        End If


        ' The tree takes focus before BeginEdit; the edited text is checked and saved in
        ' AfterEditNode_65f738af.
        tv.Select()
        tv.BeginEdit()




    End Sub

    '按钮click
    Public Sub Click_645a9828(ByVal e As Foxtable.ControlEventArgs)

        ' Only a button whose name contains 确定 goes on, and with Option Compare Text the Like test
        ' ignores case. A date column must also have been chosen.
        If e.Sender.name Like "*确定*" = False Then
            Exit Sub
        End If
        If Vars("统计日期") = Nothing Then
            Exit Sub
        End If


        '取得编辑表
        Dim tb As Foxtable.Table = Foxtable.GlobalProperties.Tables(e.Form.Name & "_table1")
        ' Old groups are cleared so repeated clicks do not stack extra total rows.
        tb.SubtotalGroups.Clear()
        tb.GroupAboveData = False
        tb.TreeVisible = False

        tb.SpillNode = True


        Dim g As New Foxtable.SubtotalGroup
        g.Aggregate = Foxtable.AggregateEnum.Sum
        ' Grouping on "*" gives a single group over all rows, which yields one grand-total row
        ' captioned 总计.
        g.GroupOn = "*"
        Dim totaloncol As String = Nothing

        '合计列
        For Each c As Foxtable.Col In tb.Cols
            If c.IsNumeric Then
                ' totaloncol starts as Nothing, so the list is built as ",金额,合计" with a leading
                ' comma.
                totaloncol = totaloncol & "," & c.Name
            End If
        Next
        g.TotalOn = totaloncol
        '标题
        g.Caption = "总计"


        '添加分组到表格
        tb.SubtotalGroups.Add(g)

        tb.Subtotal(False)
        tb.AutoSizeCols(2)
    End Sub

    '进入焦点
    Public Sub Enter_645a9828(ByVal e As Foxtable.ControlEventArgs)
        ' The same clamp as in Click_6204c6bb, run when the control gains focus.
        If Vars("截止日期") > Vars("测试截止日期") Then
            Vars("截止日期") = Vars("测试截止日期")
        End If
    End Sub

    '单击按钮"统计按钮"
    Public Sub Click_64eb25f9(ByVal e As Foxtable.ControlEventArgs)

    End Sub

    Public Sub TextChanged_65209d1f(ByVal e As Foxtable.ControlEventArgs)
        ' Filters the form's table on the column named by Vars("窗口名称") using Like '*text*'; an
        ' empty box clears the filter. TextChanged_6561c9a0 repeats this logic.
        Dim gjz As String = e.Form.Controls("TextBox1").Text
        Dim t As Foxtable.Table = Foxtable.GlobalProperties.Tables(e.Form.Name & "_table1")
        If gjz = "" Then
            t.Filter = ""
        Else
            gjz = "'*" & gjz & "*'"
            t.Filter = "" & Vars("窗口名称") & " Like " & gjz
        End If

    End Sub

    Public Sub Click_6543e8e0(ByVal e As Foxtable.ControlEventArgs)
        Vars("编辑表").autosizecols
    End Sub


    Public Sub TextChanged_6561c9a0(ByVal e As Foxtable.ControlEventArgs)
        Dim gjz As String = e.Form.Controls("TextBox1").Text
        Dim t As Foxtable.Table = Foxtable.GlobalProperties.Tables(e.Form.Name & "_table1")
        If gjz = "" Then
            t.Filter = ""
        Else
            gjz = "'*" & gjz & "*'"
            t.Filter = "" & Vars("窗口名称") & " Like " & gjz
        End If

    End Sub

    Public Sub AfterSelectNode_65f738af(ByVal e As Foxtable.TreeViewEventArgs)

        Dim tableName As String = e.Form.Name
        Dim dr As Foxtable.DataRow
        ' Looks up the row whose form-named column equals the node's full path, and moves the
        ' table's position only when FindRow returns a non-negative index. AfterEditNode_65f738af
        ' relies on this position as the current row.
        dr = GlobalProperties.DataTables(tableName).Find("[" & tableName & "] = '" & e.Node.FullPath & "'", "", 0)
        If Not dr Is Nothing Then
            Dim index As Integer = GlobalProperties.Tables(tableName).FindRow(dr)
            If index >= 0 Then
                GlobalProperties.Tables(tableName).Position = index
            End If
        End If

    End Sub

    Public Sub NodeMouseClick_65f738af(ByVal e As Foxtable.TreeViewEventArgs)

        Dim tv As Foxtable.WinForm.TreeView = e.Form.Controls("TreeView1")
        ' The outer loop repeats one pass per top-level node. Each pass collapses every other node
        ' at the clicked node's level and expands the clicked node, so every pass has the same
        ' effect.
        For i As Integer = tv.Nodes.Count - 1 To 0 Step -1
            For Each n As Foxtable.WinForm.TreeNode In tv.AllNodes
                If n.Level = e.Node.Level AndAlso n.FullPath <> e.Node.FullPath Then
                    n.CollapseAll() '关闭其他节点下的全部子节点
                End If
            Next
            e.Node.Expand() '展开所选节点
        Next


    End Sub

    Public Sub AfterEditNode_65f738af(ByVal e As Foxtable.TreeNodeEditEventArgs)
        Dim tableName As String = e.Form.Name
        ' The node takes the new text before the duplicate check, so FullPath below already holds
        ' the new path. Renaming "B" under "A" to "C" checks "A\C".
        If Not e.NewText = Nothing Then
            e.Node.Name = e.NewText
            e.Node.Text = e.NewText

        End If

        ' Any row that already has the new path counts, so a value above 0 rejects the rename.
        Dim c As Integer = GlobalProperties.Tables(tableName).Compute("count(公司名称)", tableName & " = '" & e.Node.FullPath & "'")

        If c > 0 Then
            MessageBox.Show("名称不能重复!")
            e.Cancel = True
        Else
            ' The current row is the one chosen in AfterSelectNode_65f738af; it gets the new path
            ' and title and is saved at once.
            GlobalProperties.Tables(tableName).Current(tableName) = e.Node.FullPath
            GlobalProperties.Tables(tableName).Current("标题") = e.NewText
            GlobalProperties.DataTables(tableName).Save()
        End If
        Dim tv As Foxtable.WinForm.TreeView = e.Form.Controls("TreeView1")
        '将选择的节点
        Dim sNode As Foxtable.WinForm.TreeNode = tv.SelectedNode
        ' The text is reloaded from the row's 标题, so after a rejected rename the node shows the
        ' stored title again.
        sNode.Text = GlobalProperties.Tables(tableName).Current("标题")


    End Sub
    '窗体加载完成后
    Public Sub AfterLoad_663ec390(ByVal e As Foxtable.FormEventArgs)
        Vars("合同名称") = Nothing
    End Sub
    '窗体关闭之前
    Public Sub BeforeClose_66c05d86(ByVal e As Foxtable.FormEventArgs)

    End Sub
    '窗体加载完成后
    Public Sub AfterLoad_66d48e3c(ByVal e As Foxtable.FormEventArgs)
        '编辑表
        Vars("编辑表") = GlobalProperties.Tables(e.Form.Name & "_table1")
        ' The table and form name are kept in Vars for the autosize, delete and open-editor
        ' buttons.
        Vars("编辑名称") = e.Form.Name
        '将所有服装分类添加到弹出编辑下拉多选列表中
        GlobalProperties.DataTables("存货类别").LoadFilter = Vars("filter")
        ' Both lookup tables load with the same Vars("filter") as the statistics filter.
        GlobalProperties.DataTables("存货类别").Load(True)
        '将所有事业部添加到弹出编辑下拉多选列表中
        GlobalProperties.DataTables("事业部").LoadFilter = Vars("filter")
        GlobalProperties.DataTables("事业部").Load(True)
        '事业部列根据'事业部选项'变量的值确定是否可见
        If Vars("事业部选项") = True Then
            Vars("编辑表").cols("事业部").visible = True
        Else
            Vars("编辑表").cols("事业部").visible = False
        End If

        '本系统中存货类别是直接使用的'存货编码'表中的'存货类别'列，所以不建议用户手动添加登记的'服装分类'，
        '为了解决一些用户不规范操作问题，通过代码锁定了自动获取的数据对应的行，从而在一定程度上保证了存货的统一规范。
        Dim com As New Foxtable.SQLCommand
        For Each cn As Foxtable.Connection In GlobalProperties.Connections
            If Vars("外部数据源") = cn.Name Then
                com.ConnectionName = Vars("外部数据源")
            End If
        Next
        '把查询SQL语句放入SQLcommand的CommandText属性中
        com.CommandText = "SELECT DISTINCT 存货类别 From {存货名称}"
        '执行查询并将结果放入数据表对象
        Dim dt As Foxtable.DataTable = com.ExecuteReader
        Dim dr As Foxtable.DataRow
        For Each r As Foxtable.Row In Vars("编辑表").Rows
            ' A row is locked when its category is found in the source; Click_685dbd3d then
            ' refuses to delete it.
            dr = dt.Find("存货类别= '" & r("存货类别") & "'", "", 0)
            If Not dr Is Nothing Then
                r.Locked = True
            Else
                r.Locked = False
            End If
        Next

        '自动调整各列到数据将表格填充为止

        Vars("编辑表").autosizecols

    End Sub
    '单击按钮"1"
    Public Sub Click_66d48e3c(ByVal e As Foxtable.ControlEventArgs)
        Vars("编辑表").autosizecols
    End Sub

    Public Sub Click_66f993cc(ByVal e As Foxtable.ControlEventArgs)

        Dim tb As Foxtable.Table = Vars("录入表")
        Dim headerrow As Integer = tb.HeaderRows

        ' 创建一个新的 Excel 书对象
        Dim book As Foxtable.XLS.Book = New Foxtable.XLS.Book()

        ' 获取第一个 Sheet 对象
        Dim sheet As Foxtable.XLS.Sheet = book.Sheets(0)

        ' 输出表头
        tb.CreateSheetHeader(sheet, 0, 0, True)

        ' 输出数据
        Dim index As Integer
        ' index counts only visible columns, so hidden ones leave no gaps. With A visible, B
        ' hidden and C visible, A goes to sheet column 0 and C to column 1. Data starts at row
        ' headerrow, below the header that CreateSheetHeader wrote.
        Dim i, j As Integer
        For i = 0 To tb.Cols.Count - 1
            If tb.Cols(i).Visible Then
                For j = 0 To tb.Rows.Count(True) - 1
                    sheet(j + headerrow, index).Value = tb(j, i, True)
                Next
                index += 1
            End If
        Next


        '保存到 c:\reports\test.xls 中（如果文件已存在，将被覆盖）
        book.Save("c:\reports\test.xls")

        ' 使用 Process 对象自动打开 Excel 文件
        Dim p As New Foxtable.Process
        p.File = "c:\reports\test.xls"
        p.Start()
    End Sub
    '发生变化后
    Public Sub TextChanged_67124f19(ByVal e As Foxtable.ControlEventArgs)
        ' Each text change copies Vars("地区名称") into the current row of the form's table.
        Foxtable.GlobalProperties.Tables(e.Form.Name & "_Table1").Current("地区名称") = Vars("地区名称")
    End Sub
    '单击按钮"更改合同名称"
    Public Sub Click_674f5434(ByVal e As Foxtable.ControlEventArgs)

        Dim r As Foxtable.Row = Foxtable.GlobalProperties.Vars("父表t").current
        Dim t As Foxtable.Table = Foxtable.GlobalProperties.Tables(e.Form.Name & "_table1")

        ' An audited parent row cannot be changed.
        If r("审核") <> Nothing Then
            MessageBox.Show("已审核,不能更改!")
            Exit Sub
        End If
        ' After the form opens, every row of this form's table takes 单位名称 and 合同名称 from the parent
        ' row and is reset to 人民币 with a rate of 1.
        Foxtable.GlobalProperties.Forms("更改_合同名称").Open(Int32.MaxValue, Int32.MaxValue)
        Dim cols() As String
        cols = {"单位名称", "合同名称"}
        Dim c As String
        For Each editRow As Foxtable.Row In t.Rows
            For Each c In cols
                editRow.Item(c) = r.Item(c)
                editRow("币种") = "人民币"
                editRow("汇率") = 1
            Next
        Next

    End Sub

    '按钮的单击事件
    Public Sub Click_67700caf(ByVal e As Foxtable.ControlEventArgs)
        '强制保存
        Foxtable.GlobalProperties.DataTables("业务类型").Save()
    End Sub

    Public Sub Click_67b66900(ByVal e As Foxtable.ControlEventArgs)
        '按钮的单击事件

        Dim r As Foxtable.Row = Vars("录入表").Current
        If r Is Nothing Then Exit Sub
        If r("审核") <> Nothing Then
            MessageBox.Show("已审核,不能删除行!")
            Exit Sub
        End If

        Dim result As DialogResult = MessageBox.Show("确认是否删除!", "提示", MessageBoxButtons.YesNo)

        If result = DialogResult.Yes Then
            ' A document keeps at least one line, so deleting its only row is refused even after
            ' confirmation.
            If Vars("录入表").Rows.count = 1 Then
                MessageBox.Show("本单据只有一行,不能删除本行")
            Else
                r.Delete()
            End If
        End If
    End Sub

    Public Sub Click_67dba8ff(ByVal e As Foxtable.ControlEventArgs)
        '打开编辑窗体
        Foxtable.GlobalProperties.Forms(Vars("编辑名称")).Open(Int32.MaxValue, Int32.MaxValue)
    End Sub

    Public Sub Click_6812a7b8(ByVal e As Foxtable.ControlEventArgs)
        '打开设置打印方式窗体
        Foxtable.GlobalProperties.Forms("打印设置").Open(Int32.MaxValue, Int32.MaxValue)
    End Sub

    Public Sub Click_6858f0ac(ByVal e As Foxtable.ControlEventArgs)
        '设置日期选择
        If e.Form.Controls(e.Sender.name).checked = True Then
            ' The checked control's name becomes the date column used by the filter in
            ' Click_6204c6bb and checked in Click_645a9828.
            Vars("统计日期") = e.Sender.name
        End If
    End Sub



    Public Sub Click_685dbd3d(ByVal e As Foxtable.ControlEventArgs)

        '记录

        Dim r As Foxtable.Row = Vars("编辑表").current
        If r Is Nothing Then Exit Sub

        Dim result As DialogResult = MessageBox.Show("确认是否删除!", "提示", MessageBoxButtons.YesNo)

        ' The confirmation is asked before the lock check, so a locked row is refused only after
        ' the user agrees.
        If result = DialogResult.No Then
            Exit Sub
        End If

        If r.locked = True Then

            MessageBox.Show("该单位性质已使用,不能删除!")
            Exit Sub
        End If
        r.delete
    End Sub
    Public Sub Click_68744cd2(ByVal e As Foxtable.ControlEventArgs)
        '地块名称清除
        Vars("地块名称") = Nothing
    End Sub

End Module
