' Event handlers for Foxtable forms that share state through Vars entries such as 年, 月, 父表t, 子表dt,
' 录入表 and filter. The save-and-navigate buttons check the entry rows, save the parent and child
' tables, then reload the child rows for the current parent's 单据编号 combined with the shared
' filter. Another button builds a cross-tab summary from 数据库, with date limits written to suit the
' source type, and then adds a 合计 column. The AfterLoad handlers load a table named after the form
' and turn its backslash-separated values into a tree. Option Compare Text makes string
' comparisons in this module case-insensitive.
Option Compare Text
Imports Foxtable
Imports Foxtable.GlobalProperties

Partial Public Module UserCode

    Public Sub Click_00651af8(ByVal e As Foxtable.ControlEventArgs)
        Vars.Var("窗口名称") = "科目名称"
        Forms("变量_窗口名称").Open
        ' Strips trailing backslashes from the chosen path, so "A\B\" becomes "A\B".
        Vars.Var("科目名称") = Vars.Var("科目名称").Trimend("\")
    End Sub

    Public Sub Click_00736b85(ByVal e As Foxtable.ControlEventArgs)
        Dim r,row As Row
        Dim col As Col
        If Vars.Var ("年") = Nothing Then
        MessageBox.Show("选择年!")
        ElseIf Vars.Var ("月") = Nothing Then
        MessageBox.Show("选择月!")
        Else
        ' This is only a warning; the save and navigation still go ahead.
        If Vars.Var("父表t").Rows.count = 1 Then
        MessageBox.Show("本月只有一张单据")
        End If
        '计算前检验表不能为空
        For Each row In Vars.Var ("录入表")
         For Each col In Vars.Var ("录入表").cols
            ' Plain And evaluates both sides. A visible, editable column that is null in any row
            ' stops the whole handler before anything is saved. Hidden or read-only columns may
            ' stay empty.
            If col.Visible = True And row.IsNull (col.Name) = True AndAlso col.AllowEdit = True Then
            MessageBox.Show(col.Name & "为空")
            Exit Sub
            End If
        Next
        Next
        ' The parent table is saved before the child table.
        Vars.Var("父表dt").Save
        Vars.Var("子表dt").Save
'保存后刷新当期表格
        r = Vars.Var("父表t").current
    If  r IsNot Nothing Then
        ' Jumps to the last parent row before reloading, so the refreshed child rows belong to
        ' that row.
        Vars.Var("父表t").Position = Vars.Var("父表t").Rows.Count -1
        r = Vars.Var("父表t").current
        With Vars.Var("子表dt")
        ' Single quotes in the number are doubled, so O'1 becomes O''1 and stays inside the string
        ' literal. The result is joined to the shared filter with "and".
        .LoadFilter = "[单据编号] = '"&Replace(r.Item("单据编号")&"","'","''")&"' and "&Vars.Var("filter")&""
        .Load
        End With
        Else
            MessageBox.Show("本期无数据可查")
        End If
    End If
    End Sub

    Public Sub Click_00edccef(ByVal e As Foxtable.ControlEventArgs)
         Dim tab As Table
         Dim filter As String
         Dim dbTable As Foxtable.DataTable = GlobalProperties.DataTables("数据库")
         Dim tablebuilder As SQLCrossTableBuilder
         Vars.Var("filter3") = "先按进度查询!"
         Vars.Var("单据类型") = "开发发票"
         If Vars.Var("截止日期") = Nothing Then
             MessageBox.Show("请设置起始日期和截止日期!")
         ElseIf e.Form.Controls("录入日期").checked = False AndAlso e.Form.Controls("发生日期").checked = False Then
             MessageBox.Show("选择日期类别!")
         Else
             ' Clamps the end date so it never goes past 测试截止日期.
             If Vars.Var("截止日期") > Vars.Var("测试截止日期") Then
                 Vars.Var("截止日期") = Vars.Var("测试截止日期")
             End If
             If Vars.Var("起始日期") IsNot Nothing Then
                 ' Access date literals take # delimiters and SQL ones take quotes. For any other
                 ' SourceType this part adds no date condition.
                 If dbTable.SourceType = 1 Then    'Access数据库
                     filter = " and " & Vars.Var("统计日期") & " >= #" & Vars.Var("起始日期") & "#"
                 ElseIf dbTable.SourceType = 2 Then    'SQL数据库
                     filter = " and " & Vars.Var("统计日期") & " >= '" & Vars.Var("起始日期") & "'"
                 End If
             End If

             If Vars.Var("截止日期") IsNot Nothing Then
                 If dbTable.SourceType = 1 Then    'Access数据库
                     filter = filter & " and " & Vars.Var("统计日期") & " <= #" & Vars.Var("截止日期") & "#"
                 ElseIf dbTable.SourceType = 2 Then    'SQL数据库
                     filter = filter & " and " & Vars.Var("统计日期") & " <= '" & Vars.Var("截止日期") & "'"
                 End If
             End If
            If Vars.Var("科目名称") = Nothing Then
             ' The shared filter comes first, and every date condition follows with its own
             ' leading " and ".
             filter = Vars.Var("filter")&filter
            Else
             filter = Vars.Var("filter")&filter & "And 科目名称 like '%"&CStr(Vars.Var("科目名称")).Replace("'", "''")&"%'"
            End If


             ' 生成SQL需要的表
             tab = GlobalProperties.Tables(""&e.form.Name & "_table1")
             '创建专用于SQL数据库的对象，设置源表名为"数据库"
             tablebuilder = New SQLCrossTableBuilder("统计表1", "数据库")
             '设置外部数据连接
             For Each conn1 As Connection In GlobalProperties.Connections
                 ' The connection name is set only if it matches a defined connection; otherwise
                 ' the builder keeps its default source.
                 If Vars.Var("外部数据源") = conn1.Name Then
                     tablebuilder.ConnectionName = Vars.Var("外部数据源")
                 End If
             Next
             '设置横向分组
             Dim j As Integer
             ' The loop bound is inclusive, so 级数 = 2 adds 科目名称0, 科目名称1 and 科目名称2 as horizontal
             ' groups.
             For j = 0 To Vars.Var("级数") Step 1
                 tablebuilder.HGroups.AddDef(("科目名称" & j & ""))
             Next
             '设置纵向分组
             tablebuilder.VGroups.AddDef("地块名称")
             '设置汇总项
             tablebuilder.Totals.AddDef("金额")
             '设置过滤器
             tablebuilder.Filter = "" & filter & " And 单据类型='开发发票'"
             ' 把表生成出来
             tablebuilder.Build()
             '把生成的统计表设为数据表的数据源
             tab.DataSource = GlobalProperties.DataTables("统计表1")

             ' Edits in code below still go through. This setting only blocks users from editing
             ' the generated table.
             GlobalProperties.DataTables("统计表1").AllowEdit = False
             '自定义项目
             GlobalProperties.DataTables("统计表1").DataCols.Add("合计", GetType(Double))
             For Each r As Foxtable.DataRow In GlobalProperties.DataTables("统计表1").DataRows
                 For Each col As Foxtable.DataCol In GlobalProperties.DataTables("统计表1").DataCols
                     If col.IsNumeric Then
                         ' 合计 is numeric too. When the loop reaches it, the running sum is added
                         ' to itself: 10 and 30 make 40, and if 合计 comes last it becomes 80.
                         r("合计") = r(col.Name) + r("合计")
                     End If
                 Next
                 ' Halving undoes that self-addition when 合计 is the last column visited, so the 80
                 ' goes back to 40.
                 r("合计") = r("合计") / 2
             Next
         End If
    End Sub

    Public Sub Click_01333b31(ByVal e As Foxtable.ControlEventArgs)
          ' Appends a blank row to the shared entry table.
          Vars.Var ("录入表").addnew
    End Sub

    Public Sub Click_02789c84(ByVal e As Foxtable.ControlEventArgs)
        Dim r,row As Row
        Dim col As Col
        If Vars.Var ("年") = Nothing Then
        MessageBox.Show("选择年!")
        ElseIf Vars.Var ("月") = Nothing Then
        MessageBox.Show("选择月!")
        Else
        If Vars.Var("父表t").Rows.count = 1 Then
        MessageBox.Show("本月只有一张单据")
        End If
                    '计算前检验表不能为空
        For Each row In Vars.Var ("录入表")
         For Each col In Vars.Var ("录入表").cols
            If col.Visible = True And row.IsNull (col.Name) = True AndAlso col.AllowEdit = True Then
            MessageBox.Show(col.Name & "为空")
            Exit Sub
            End If
        Next
        Next
        Vars.Var("父表dt").Save
        Vars.Var("子表dt").Save
'保存后刷新当期表格
        r = Vars.Var("父表t").current
    If  r IsNot Nothing Then
        ' Moves one row forward instead of to the end. Apart from that, this handler matches the
        ' save-and-last-row button above.
        Vars.Var("父表t").Position = Vars.Var("父表t").Position + 1
        r = Vars.Var("父表t").current
        With Vars.Var("子表dt")
        .LoadFilter = "[单据编号] = '"&Replace(r.Item("单据编号")&"","'","''")&"' and "&Vars.Var("filter")&""
        .Load
        End With
        Else
            MessageBox.Show("本期无数据可查")
        End If
    End If
    End Sub

    Public Sub AfterLoad_0430ff49(ByVal e As Foxtable.FormEventArgs)
        Dim dt As Foxtable.DataTable
        Dim tbName As String = e.Form.Name
        ' The table name is the form's own name, and it is loaded with the shared filter.
        GlobalProperties.DataTables(tbName).LoadFilter = Vars.Var("filter")
        GlobalProperties.DataTables(tbName).Load
        Dim treeview1 As Foxtable.WinForm.TreeView = e.Form.Controls("TreeView1")
        dt = GlobalProperties.DataTables(tbName)
        ' Splits each value of the column on "\" to build nested nodes.
        treeview1.CreateTree(tbName, tbName, "\")
        '显示名称加入显示值
        For Each tn As Foxtable.WinForm.TreeNode In treeview1.AllNodes
            ' Matches each node's full path against the column and stores the stored value in the
            ' node's Name.
            Dim r As Foxtable.DataRow = dt.Find("" & tbName & " = '" & tn.FullPath & "'")
            If r IsNot Nothing Then
                tn.Name = r.Item(tbName)
            End If
        Next
        '设置相同节点文本
        For Each tn As Foxtable.WinForm.TreeNode In treeview1.AllNodes
            ' Looks up each node by that Name and shows the row's 标题 as its text. Nodes without a
            ' matching row keep their path segment.
            Dim r As Foxtable.DataRow = dt.Find("" & tbName & "= '" & tn.Name & "'")
            If r IsNot Nothing Then
                tn.Text = r.Item("标题")
            End If
        Next
    End Sub

    Public Sub BeforeClose_0430ff49(ByVal e As Foxtable.FormEventArgs)
        ' Empties 临时表 whenever this form closes.
        GlobalProperties.DataTables("临时表").DataRows.Clear(True)
    End Sub

    Public Sub AfterLoad_0440b3cc(ByVal e As Foxtable.FormEventArgs)
        Dim dt As Foxtable.DataTable
        ' Drops the first three characters of the form name, so "abcXYZ" loads table XYZ.
        Dim tbName As String = e.Form.Name.Remove(0,3)
        GlobalProperties.DataTables(tbName).LoadFilter = Vars.Var("filter")
        GlobalProperties.DataTables(tbName).Load
        Dim treeview1 As Foxtable.WinForm.TreeView = e.Form.Controls("TreeView1")
        dt = GlobalProperties.DataTables(tbName)
        treeview1.CreateTree(tbName, tbName, "\")
        '显示名称加入显示值
        For Each tn As Foxtable.WinForm.TreeNode In treeview1.AllNodes
            Dim r As Foxtable.DataRow = dt.Find("" & tbName & " = '" & tn.FullPath & "'")
            If r IsNot Nothing Then
                tn.Name = r.Item(tbName)
            End If
        Next
        '设置相同节点文本
        For Each tn As Foxtable.WinForm.TreeNode In treeview1.AllNodes
            Dim r As Foxtable.DataRow = dt.Find("" & tbName & "= '" & tn.Name & "'")
            If r IsNot Nothing Then
                tn.Text = r.Item("标题")
            End If
        Next
    End Sub

    Public Sub Validating_0470a41c(ByVal e As Foxtable.ControlEventArgs)
        ' Checks only once the text reaches ten characters, meaning a full date has been typed.
        ' The comparison reads the Vars 日期 value, not the control text.
        If e.Form.Controls("日期").text.length = 10 Then
            ' With 增减天数 = 3, a date on day 10 against current day 13 gives 13 ≤ 13, so it is
            ' rejected. A date on day 11 gives 14, which is accepted.
            If Vars.Var("日期").AddDays(Vars.Var("增减天数")) <= Vars.Var("当前日期") Then
                MessageBox.Show("只能输入最近" & Vars.Var("增减天数") & "天的数据,修改日期!")
                e.Cancel = True
            End If
        End If
    End Sub

    Public Sub Click_05857ddc(ByVal e As Foxtable.ControlEventArgs)
        Forms("查找").Open
    End Sub

    Public Sub Click_05bbe742(ByVal e As Foxtable.ControlEventArgs)
        If Vars.Var("父表t").current IsNot Nothing Then
        ' Clears the void mark on the current parent row and hides the button that triggered this.
        Vars.Var("父表t").current("作废") = Nothing
        e.Form.Controls("作废").visible = False
        End If
    End Sub

    Public Sub Click_0600dc39(ByVal e As Foxtable.ControlEventArgs)
       If e.Form.Controls(e.Sender.name).checked = True Then
       ' The checked control's name becomes the date column used by the date limits in the
       ' cross-tab filter.
       Vars.Var ("统计日期") = e.Sender.name
       End If
    End Sub

    Public Sub Click_06473982(ByVal e As Foxtable.ControlEventArgs)
    ' Resizes every column of the shared edit table to fit its content.
    Vars.Var("编辑表").autosizecols
    End Sub

End Module
