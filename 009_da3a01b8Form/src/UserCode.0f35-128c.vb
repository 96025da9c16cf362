' Event handlers for Foxtable forms, sharing state through the global Vars store. They build an
' invoice cross-table report, manage a tree-linked code table (selecting, picking and deleting
' entries), toggle grid columns and font size, and fill a temporary table when a form loads. Form
' names drive the lookups: "<form>_table1" is the form's grid, and the form name without its first
' three characters names the edited table and its key column. Most handlers read Vars("filter")
' and Vars("外部数据源"), which must be set before they run. Option Compare Text makes string "=" and
' Like comparisons case-insensitive.
Option Compare Text
Imports Foxtable

Partial Public Module UserCode

    ''' <summary>
    ''' Validates the date range, date type, period and plot, then builds a SQL cross table of 金额.
    ''' Rows are account levels and columns are periods; the result is bound to this form's grid.
    ''' </summary>
    Public Sub Click_0f35303d(ByVal e As Foxtable.ControlEventArgs)
        Dim dt As Foxtable.DataTable = GlobalProperties.DataTables("数据库")


        Vars("filter3") = Nothing
        Vars("单据类型") = "开发发票"

        ' filter starts as Nothing and each date piece begins with " and ", so Vars("filter") must
        ' supply the leading condition.
        Dim filter As String
        If Vars("截止日期") = Nothing Then
            MessageBox.Show("请设置起始日期和截止日期!")
            Exit Sub
        End If
        If e.Form.Controls("录入日期").checked = False AndAlso e.Form.Controls("发生日期").checked = False Then
            MessageBox.Show("选择日期类别!")
            Exit Sub
        End If

        If e.Form.Controls("jd年").checked = False AndAlso e.Form.Controls("jd年月").checked = False AndAlso e.Form.Controls("jd季度").checked = False Then
            MessageBox.Show("选择进度!")
            Exit Sub
        End If
        If Vars("地块名称") = Nothing Then
            MessageBox.Show("选择地块名称!")
            Exit Sub
        End If
        ' The end date is clamped to Vars("测试截止日期"), and the clamped value is written back to
        ' Vars.
        If Vars("截止日期") > Vars("测试截止日期") Then
            Vars("截止日期") = Vars("测试截止日期")
        End If
        If Vars("起始日期") IsNot Nothing Then
            ' SourceType 1 wraps dates in #...#, SourceType 2 in quotes; any other type adds no
            ' date condition.
            If dt.SourceType = 1 Then
                filter &= " and " & Vars("统计日期") & " >= #" & Vars("起始日期") & "#"
            ElseIf dt.SourceType = 2 Then
                filter &= " and " & Vars("统计日期") & " >= '" & Vars("起始日期") & "'"
            End If
        End If
        If Vars("截止日期") IsNot Nothing Then
            If dt.SourceType = 1 Then
                filter &= " and " & Vars("统计日期") & " <= #" & Vars("截止日期") & "#"
            ElseIf dt.SourceType = 2 Then
                filter &= " and " & Vars("统计日期") & " <= '" & Vars("截止日期") & "'"
            End If
        End If
        If Vars("科目名称") = Nothing Then
            filter = Vars("filter") & filter
        Else
            filter = Vars("filter") & filter & "And 科目名称 like '%" & Replace(Vars("科目名称") & "", "'", "''") & "%'"
        End If
        ' The period column comes from the first two characters of Vars("统计日期") plus the checked
        ' jd radio button's name without "jd". For example, "录入日期" with "jd年月" gives "录入年月".
        For Each c As Foxtable.WinForm.Control In e.Form.Controls
            If TypeOf c Is Foxtable.WinForm.RadioButton Then
                Dim rc As Foxtable.WinForm.RadioButton = CType(c, Foxtable.WinForm.RadioButton)
                If rc.Checked Then
                    If c.Name Like "jd*" Then
                        Vars("进度") = Vars("统计日期").SubString(0, 2) & c.Name.Substring(2)
                    End If
                End If
            End If
        Next
        Dim t As Foxtable.Table
        t = GlobalProperties.Tables(e.Form.Name & "_table1")
        Dim cb As New Foxtable.SQLCrossTableBuilder("统计表1", "数据库")
        ' The builder uses the external connection only when Vars("外部数据源") names an existing
        ' connection; otherwise it keeps its default.
        For Each conn As Foxtable.Connection In GlobalProperties.Connections
            If Vars("外部数据源") = conn.Name Then
                cb.ConnectionName = Vars("外部数据源")
            End If
        Next
        ' The loop is inclusive, so 级数 = 2 groups rows by 科目名称0, 科目名称1 and 科目名称2.
        For i As Integer = 0 To Vars("级数")
            cb.HGroups.AddDef("科目名称" & i & "")
        Next
        cb.VGroups.AddDef("" & Vars("进度") & "")
        cb.Totals.AddDef("金额", False)
        cb.Filter = "" & filter & " And 地块名称='" & Replace(Vars("地块名称") & "", "'", "''") & "'" & " and 单据类型='开发发票'"
        cb.Build()
        t.DataSource = GlobalProperties.DataTables("统计表1")

        GlobalProperties.Tables("统计表1").Sort = "科目名称0  DESC"
        GlobalProperties.DataTables("统计表1").AllowEdit = False
        ' 合计 is added after Build. Being numeric and last, it is also visited by the inner loop,
        ' which doubles it. With amounts 10 and 20 it reaches 30, then 60 at 合计 itself, and the
        ' halving restores 30.
        GlobalProperties.DataTables("统计表1").DataCols.Add("合计", GetType(System.Double))
        For Each r As Foxtable.DataRow In GlobalProperties.DataTables("统计表1").DataRows
            For Each c As Foxtable.DataCol In GlobalProperties.DataTables("统计表1").DataCols
                If c.IsNumeric Then
                    r("合计") = r(c.Name) + r("合计")
                End If
            Next
            r("合计") = r("合计") / 2
        Next
        t.AutoSizeCols(2)
        ' Freezes one column per account level, which is 级数 + 1 columns.
        t.Cols.Frozen = Vars("级数") + 1
    End Sub

    ''' <summary>
    ''' Deletes the grid's current row and its tree node. It refuses when 数据库 rows under
    ''' Vars("filter") still use the value, or when entries exist below the node's path.
    ''' </summary>
    Public Sub Click_106f2ff9(ByVal e As Foxtable.ControlEventArgs)
        Dim 表名 As String
        Dim myint As Integer
        Dim myint1 As Integer
        表名 = e.Form.Name
        ' The current row follows the tree selection through AfterSelectNode_11934877, so it is
        ' the row matching the selected node.
        Dim r As Foxtable.Row = GlobalProperties.Tables(表名).Current
        ' Nothing is deleted while no node is chosen in the tree (an empty tree has none).
        If e.Form.Controls("TreeView1").SelectedNode Is Nothing Then Exit Sub

        Dim myCommand1 As New Foxtable.SQLCommand
        For Each conn As Foxtable.Connection In GlobalProperties.Connections
            If Vars("外部数据源") = conn.Name Then
                myCommand1.ConnectionName = Vars("外部数据源")
            End If
        Next
        ' The form name is also the column name in 数据库. Quotes in the value are doubled.
        myCommand1.CommandText = "SELECT COUNT(*) FROM {数据库} WHERE " & Vars("filter") & " and " & 表名 & "='" & Replace(r.Item(表名) & "", "'", "''") & "'"
        myint = CInt(myCommand1.ExecuteScalar())
        If myint <> 0 Then
            MessageBox.Show("已使用,不能删除!")
            Exit Sub
        End If
        Dim tv As Foxtable.WinForm.TreeView = CType(e.Form.Controls("TreeView1"), Foxtable.WinForm.TreeView)
        Dim node As Foxtable.WinForm.TreeNode = tv.SelectedNode
        ' The selected entry matches its own path once, so a count above one means another entry
        ' sits under this path.
        myint1 = GlobalProperties.Tables(表名).Compute("count(公司名称)", "" & 表名 & " = '" & node.FullPath & "' or " & 表名 & " like '" & node.FullPath & "\*'")
        If myint1 > 1 Then
            MessageBox.Show("有下级名称,不能删除!")
            Exit Sub
        End If

        Dim result As DialogResult
        result = MessageBox.Show("确认是否删除?", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If result = DialogResult.Yes Then
            Dim tv1 As Foxtable.WinForm.TreeView = CType(e.Form.Controls("TreeView1"), Foxtable.WinForm.TreeView)
            Dim node1 As Foxtable.WinForm.TreeNode = tv1.SelectedNode
            If node1 Is Nothing Then
            Else
                node1.delete
            End If
            ' The node is removed from the tree before the row itself is deleted.
            tv1.Select()
            r.delete
        End If
    End Sub

    ''' <summary>
    ''' Shows the currency, rate and original-amount columns only while 外币结算 is checked.
    ''' </summary>
    Public Sub CheckedChanged_109b0e1e(ByVal e As Foxtable.ControlEventArgs)
        Dim t As Foxtable.Table = GlobalProperties.Tables(e.Form.Name & "_table1")
        If e.Form.Controls("外币结算").Checked = True Then
            t.Cols("币种").Visible = True
            t.Cols("汇率").Visible = True
            t.Cols("原币金额").Visible = True
        Else
            t.Cols("币种").Visible = False
            t.Cols("汇率").Visible = False
            t.Cols("原币金额").Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Empties 临时表 and records this form in Vars. It copies the edited table's column from an
    ''' external query under Vars("filter") into 临时表. It then binds the grid and chooses which
    ''' columns are visible.
    ''' </summary>
    Public Sub AfterLoad_10c7b274(ByVal e As Foxtable.FormEventArgs)
        Dim t As Foxtable.Table = GlobalProperties.Tables(e.Form.Name & "_table1")
        GlobalProperties.DataTables("临时表").DeleteFor("")
        Vars("查询表") = t
        Vars("查询窗口") = e.Form.Name
        ' Drops the first three characters of the form name; the rest names both the source table
        ' and the copied column.
        Vars("编辑名称") = e.Form.Name.Remove(0, 3)
        Dim t1 As Foxtable.Table = GlobalProperties.Tables(e.Form.Name & "_table1")
        Dim r As Foxtable.Row = Vars("父表t").current
        Dim myCommand As New Foxtable.SQLCommand
        For Each conn As Foxtable.Connection In GlobalProperties.Connections
            If Vars("外部数据源") = conn.Name Then
                myCommand.ConnectionName = Vars("外部数据源")
            End If
        Next
        myCommand.CommandText = "Select * From {" & Vars("编辑名称") & "} where " & Vars("filter") & ""
        Dim dt1 As Foxtable.DataTable = myCommand.ExecuteReader
        Dim dataFiller As Foxtable.Filler
        dataFiller = New Foxtable.Filler
        ' SourceCols and DataCols name the same column, so the Filler copies it by name from the
        ' query result into 临时表.
        dataFiller.SourceTable = dt1
        dataFiller.SourceCols = Vars("编辑名称")
        dataFiller.DataTable = GlobalProperties.DataTables("临时表")
        dataFiller.DataCols = Vars("编辑名称")
        dataFiller.Fill()

        t.DataSource = GlobalProperties.DataTables(Vars("编辑名称"))
        For Each c As Foxtable.Col In t1.Cols
            ' Hides derived columns whose names contain the edited name but are longer than it;
            ' the column named exactly so stays visible.
            If c.Name Like "*" & Vars("编辑名称") & "*" AndAlso c.Name.Length > Vars("编辑名称").length Then
                c.Visible = False
            End If
        Next
        ' These checks compare the full form name, not the edited name.
        If e.Form.Name = "单位名称" Then
            t1.Cols("地区名称").Visible = True
        End If
        If e.Form.Name = "合同名称" Then
            t1.Cols("单位名称").Visible = True
        End If
        t1.Cols("公司名称").Visible = False
        t1.Cols("事业部").Visible = False
        t1.AutoSizeCols(2)
    End Sub

    Public Sub BeforeClose_10c7b274(ByVal e As Foxtable.FormEventArgs)
        ' Clears 临时表 on close; AfterLoad also clears it, so each load starts empty.
        GlobalProperties.DataTables("临时表").DataRows.Clear(True)
    End Sub

    ''' <summary>
    ''' Re-asserts on every tick the edited name and query window that AfterLoad set, restoring them
    ''' if another form overwrote them. The title shows both.
    ''' </summary>
    Public Sub TimerTick_10c7b274(ByVal e As Foxtable.FormEventArgs)
        Vars("编辑名称") = e.Form.Name.Remove(0, 3)
        Vars("查询窗口") = e.Form.Name
        e.Form.Text = Vars("编辑名称") & "   " & Vars("查询窗口")
    End Sub

    Public Sub TextChanged_114e29da(ByVal e As Foxtable.ControlEventArgs)
        ' An empty box, a text that is not a number or 0 is no size: the font stays as it is.
        If Not IsNumeric(e.Form.Controls("字体大小").text) OrElse Val(e.Form.Controls("字体大小").text) <= 0 Then Exit Sub
        ' The size is kept in Vars as text; Vars("编辑表") must hold the Table to restyle.
        Vars("字体大小") = e.Form.Controls("字体大小").text
        Dim t As Foxtable.Table = Vars("编辑表")
        ' Only the size changes; name and style are kept.
        Dim fo As New System.Drawing.Font(t.Font.Name, Vars("字体大小"), t.Font.Style)
        t.Font = fo
    End Sub

    Public Sub AfterLoad_117cd96f(ByVal e As Foxtable.FormEventArgs)
        ' Resets the unit and contract picks, then reloads 地块名称 under the shared filter.
        Vars("单位名称") = ""
        Vars("合同名称") = ""
        GlobalProperties.DataTables("地块名称").LoadFilter = Vars("filter")
        GlobalProperties.DataTables("地块名称").Load(True)
    End Sub

    Public Sub Click_118a16b6(ByVal e As Foxtable.ControlEventArgs)

    End Sub

    ''' <summary>
    ''' Keeps the table's current row in step with the tree. The node's full path is matched against
    ''' the column named like the table, and the position moves only if the row is found and
    ''' visible.
    ''' </summary>
    Public Sub AfterSelectNode_11934877(ByVal e As Foxtable.TreeViewEventArgs)
        Dim s As String
        s = e.Form.Name.Remove(0, 3)
        Dim dr As Foxtable.DataRow
        dr = GlobalProperties.DataTables(s).Find("[" & s & "] = '" & e.Node.FullPath() & "'")
        If dr IsNot Nothing Then
            Dim pos As Integer = GlobalProperties.Tables(s).FindRow(dr)
            If pos >= 0 Then
                GlobalProperties.Tables(s).Position = pos
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the picked entry's full path through Vars, under the table's name, and closes the
    ''' picker.
    ''' </summary>
    Public Sub NodeMouseDoubleClick_11934877(ByVal e As Foxtable.TreeViewEventArgs)
        Dim tbname As String
        tbname = e.Form.Name.Remove(0, 3)
        Vars("" & tbname & "") = e.Node.FullPath()
        e.Form.Close()
    End Sub

    ''' <summary>
    ''' Same steps as AfterLoad_10c7b274, for this form.
    ''' </summary>
    Public Sub AfterLoad_128c9d99(ByVal e As Foxtable.FormEventArgs)
        Dim t As Foxtable.Table = GlobalProperties.Tables(e.Form.Name & "_table1")
        GlobalProperties.DataTables("临时表").DeleteFor("")
        Vars("查询表") = t
        Vars("查询窗口") = e.Form.Name
        Vars("编辑名称") = e.Form.Name.Remove(0, 3)
        Dim t1 As Foxtable.Table = GlobalProperties.Tables(e.Form.Name & "_table1")
        Dim r As Foxtable.Row = Vars("父表t").current
        Dim myCommand As New Foxtable.SQLCommand
        For Each conn As Foxtable.Connection In GlobalProperties.Connections
            If Vars("外部数据源") = conn.Name Then
                myCommand.ConnectionName = Vars("外部数据源")
            End If
        Next
        myCommand.CommandText = "Select * From {" & Vars("编辑名称") & "} where " & Vars("filter") & ""
        Dim dt1 As Foxtable.DataTable = myCommand.ExecuteReader
        Dim dataFiller As Foxtable.Filler
        dataFiller = New Foxtable.Filler
        dataFiller.SourceTable = dt1
        dataFiller.SourceCols = Vars("编辑名称")
        dataFiller.DataTable = GlobalProperties.DataTables("临时表")
        dataFiller.DataCols = Vars("编辑名称")
        dataFiller.Fill()

        t.DataSource = GlobalProperties.DataTables(Vars("编辑名称"))
        For Each c As Foxtable.Col In t1.Cols
            If c.Name Like "*" & Vars("编辑名称") & "*" AndAlso c.Name.Length > Vars("编辑名称").length Then
                c.Visible = False
            End If
        Next
        If e.Form.Name = "单位名称" Then
            t1.Cols("地区名称").Visible = True
        End If
        If e.Form.Name = "合同名称" Then
            t1.Cols("单位名称").Visible = True
        End If
        t1.Cols("公司名称").Visible = False
        t1.Cols("事业部").Visible = False
        t1.AutoSizeCols(2)
    End Sub

    ''' <summary>
    ''' Same as BeforeClose_10c7b274: 临时表 is emptied when this form closes.
    ''' </summary>
    Public Sub BeforeClose_128c9d99(ByVal e As Foxtable.FormEventArgs)
        GlobalProperties.DataTables("临时表").DataRows.Clear(True)
    End Sub

End Module
