' Event handlers for forms that report on and edit the data tables, sharing state through
' GlobalProperties.Vars. Two click handlers read the date range, plot name, optional property name
' and base filter from those variables, together with the checked progress option. They then build
' a grouped cross table named 统计表 from 数据库, add a row total, and bind it to the form's _table1
' grid. The other handlers check and open forms, add tree nodes with matching rows, filter a grid
' by typed text, delete the current entry row, and repeat-fill a column.
Option Compare Text
Imports Foxtable

Partial Module UserCode

    Public Sub Click_1a8ac761(ByVal e As Foxtable.ControlEventArgs)
        Dim dt As Foxtable.DataTable = Foxtable.GlobalProperties.DataTables("数据库")
        GlobalProperties.Vars.Var("filter3") = Nothing
        GlobalProperties.Vars.Var("单据类型") = "销售收款"
        ' The whole report depends on 截止日期 being set; 起始日期 is optional and only adds a lower bound
        ' when present.
        If Not GlobalProperties.Vars.Var("截止日期") = Nothing Then
            Dim x As String
            x = "n"
            ' Scans the children of the 进度 container. x records whether any option is checked, and
            ' 进度 ends up holding the name of the last checked child.
            For Each ctrl As WinForm.Control In e.Form.Controls("进度").children
                If Not e.Form.Controls(ctrl.Name).checked = True Then
                Else
                    x = "y"
                    GlobalProperties.Vars.Var("进度") = ctrl.Name
                End If
            Next
            If x = "n" Then
                MessageBox.Show("选择进度!")
            Else
                If e.Form.Controls("录入日期").checked = False AndAlso e.Form.Controls("发生日期").checked = False Then
                    MessageBox.Show("选择日期类别!")
                    Exit Sub
                ElseIf GlobalProperties.Vars.Var("地块名称") = Nothing Then
                    MessageBox.Show("选择地块名称!")
                    Exit Sub
                End If
                ' The progress name is prefixed with the first two characters of 统计日期. For
                ' example, 统计日期 "发生日期" with the checked control "月" makes the column grouped on
                ' become "发生月".
                GlobalProperties.Vars.Var("进度") = GlobalProperties.Vars.Var("统计日期").SubString(0, 2) & GlobalProperties.Vars.Var("进度")
                Dim filter As String
                filter = Nothing
                ' Clamps the end date so the report never runs past 测试截止日期.
                If GlobalProperties.Vars.Var("截止日期") > GlobalProperties.Vars.Var("测试截止日期") Then
                    GlobalProperties.Vars.Var("截止日期") = GlobalProperties.Vars.Var("测试截止日期")
                End If
                If GlobalProperties.Vars.Var("起始日期") Is Nothing = False Then
                    ' Date literals are quoted with # for SourceType 1 and with single quotes for
                    ' SourceType 2. With any other source type, no date condition is added.
                    If dt.SourceType = 1 Then
                        ' Each fragment starts with " and ", so the result is only valid when
                        ' appended after the base condition held in the "filter" variable.
                        filter = " and " & GlobalProperties.Vars.Var("统计日期") & " >= " & "#" & GlobalProperties.Vars.Var("起始日期") & "#"
                    ElseIf dt.SourceType = 2 Then
                        filter = " and " & GlobalProperties.Vars.Var("统计日期") & " >= " & "'" & GlobalProperties.Vars.Var("起始日期") & "'"
                    End If
                End If
                If GlobalProperties.Vars.Var("截止日期") Is Nothing = False Then
                    If dt.SourceType = 1 Then
                        filter = filter & " And " & GlobalProperties.Vars.Var("统计日期") & " <= " & "#" & GlobalProperties.Vars.Var("截止日期") & "#"
                    ElseIf dt.SourceType = 2 Then
                        filter = filter & " and " & GlobalProperties.Vars.Var("统计日期") & " <= " & "'" & GlobalProperties.Vars.Var("截止日期") & "'"
                    End If
                End If
                ' When a property name is given, it is matched as a substring. Single quotes are
                ' doubled so the name stays inside the string literal.
                If GlobalProperties.Vars.Var("房产名称") = Nothing Then
                    filter = GlobalProperties.Vars.Var("filter") & filter
                Else
                    filter = GlobalProperties.Vars.Var("filter") & filter & "And 房产名称 like '%" & Replace(CStr(GlobalProperties.Vars.Var("房产名称")), "'", "''") & "%'"
                End If
                Dim tb As Foxtable.Table
                tb = Foxtable.GlobalProperties.Tables(e.Form.Name & "_table1")
                Dim cr = New SQLCrossTableBuilder("统计表", "数据库")
                ' The builder is pointed at an external connection only when 外部数据源 exactly matches
                ' a configured connection name; otherwise the builder's default source is used.
                For Each Conn In GlobalProperties.Connections
                    If GlobalProperties.Vars.Var("外部数据源") = Conn.Name Then
                        cr.ConnectionName = GlobalProperties.Vars.Var("外部数据源")
                    End If
                Next

                ' The loop bound is inclusive, so 级数 = 2 adds three row groups: 房产名称0, 房产名称1 and
                ' 房产名称2.
                For i As Integer = 0 To CInt(GlobalProperties.Vars.Var("级数"))
                    cr.HGroups.AddDef("房产名称" & i)
                Next
                cr.VGroups.AddDef(GlobalProperties.Vars.Var("进度"))
                cr.Totals.AddDef("金额")
                ' The final condition limits rows to the selected plot and to the 销售收款 document
                ' type, which matches the 单据类型 variable set at the top.
                cr.Filter = filter & " And 地块名称='" & Replace(CStr(GlobalProperties.Vars.Var("地块名称")), "'", "''") & "' and 单据类型='销售收款'"
                cr.Build()
                ' 统计表 only exists after Build, so binding, sorting and adding the total column
                ' must all follow it.
                tb.DataSource = GlobalProperties.DataTables("统计表")
                GlobalProperties.Tables("统计表").Sort = "房产名称0  DESC"
                GlobalProperties.DataTables("统计表").AllowEdit = False
                GlobalProperties.DataTables("统计表").DataCols.Add("合计", GetType(Double))
                Dim row As Foxtable.DataRow
                ' 合计 is added last and is itself numeric, so the loop adds it to itself once it is
                ' reached. With value columns 10 and 20, the running total becomes 30, then
                ' doubles to 60, and the division by 2 restores 30.
                For Each row In GlobalProperties.DataTables("统计表").DataRows
                    Dim col As Foxtable.DataCol
                    For Each col In GlobalProperties.DataTables("统计表").DataCols
                        If col.IsNumeric Then
                            row("合计") = row(col.Name) + row("合计")
                        End If
                    Next
                    row("合计") = row("合计") / 2
                Next
                tb.AutoSizeCols(2)
                ' Freezes the 级数 + 1 row-group columns built above, so they stay visible while
                ' scrolling across the progress columns.
                tb.Cols.Frozen = GlobalProperties.Vars.Var("级数") + 1
            End If
        Else
            MessageBox.Show("请设置起始日期和截止日期!")
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Every visible, editable cell of the entry table held in 录入表 must be filled. The first empty
    ''' one stops the handler with a message naming the column and the button's caption, and the
    ''' form 预测单据信息 is opened only when none are empty.
    ''' </summary>
    Public Sub Click_1c1068d7(ByVal e As Foxtable.ControlEventArgs)
        Dim row As Foxtable.Row
        Dim col As Foxtable.Col
        For Each row In GlobalProperties.Vars.Var("录入表").rows
            For Each col In GlobalProperties.Vars.Var("录入表").cols
                If col.Visible = True AndAlso row.IsNull(col.Name) = True AndAlso col.AllowEdit Then
                    MessageBox.Show(col.Name & "为空," & e.Sender.text & "失败!")
                    Exit Sub
                End If
            Next

        Next

        GlobalProperties.Forms("预测单据信息").Open(Integer.MaxValue, Integer.MaxValue)
    End Sub

    ''' <summary>
    ''' Adds a top-level node named 新名称 and starts editing its label. It then adds a row to the
    ''' table named after the form, storing the node path in the column of the same name; for a
    ''' top-level node that path is just 新名称.
    ''' </summary>
    Public Sub Click_1c3bc405(ByVal e As Foxtable.ControlEventArgs)
        Dim tv As Foxtable.WinForm.TreeView = e.Form.Controls("TreeView1")
        Dim node1 As Foxtable.WinForm.TreeNode = tv.Nodes.Add("新名称")
        tv.SelectedNode = node1
        tv.Select()
        tv.BeginEdit()
        Dim tbName As String = e.Form.Name
        Dim row1 As Foxtable.Row = Foxtable.GlobalProperties.Tables(tbName).AddNew
        row1.Item(tbName) = node1.FullPath
    End Sub

    ''' <summary>
    ''' Filters the form's grid on the column named after the form. An empty box clears the filter;
    ''' otherwise the text is wrapped in wildcards with quotes doubled, so ab'c becomes Like
    ''' '*ab''c*'.
    ''' </summary>
    Public Sub TextChanged_1d82b137(ByVal e As Foxtable.ControlEventArgs)
        Dim tagfilter As String = e.Form.Controls("TextBox1").Text

        '2.转到要过滤的表格的Table对象,并设置过滤
        Dim t As Foxtable.Table = Foxtable.GlobalProperties.Tables(e.Form.Name & "_table1")
        If tagfilter = "" Then
            t.Filter = ""
        Else
            tagfilter = "'*" & tagfilter.Replace("'", "''") & "*'"
            t.Filter = e.Form.Name & " Like " & tagfilter
        End If
    End Sub

    Public Sub Click_1d9ed28b(ByVal e As Foxtable.ControlEventArgs)
        GlobalProperties.Forms("打印设置").Open(Integer.MaxValue, Integer.MaxValue)
    End Sub

    Public Sub Click_1fb75e92(ByVal e As Foxtable.ControlEventArgs)
    End Sub

    ''' <summary>
    ''' Same report as the 销售收款 handler but for 销售收款预测 rows. Here the end date is clamped before the
    ''' progress check, and a missing progress choice exits explicitly.
    ''' </summary>
    Public Sub Click_1ffb6bf1(ByVal e As Foxtable.ControlEventArgs)
        Dim dt As Foxtable.DataTable = Foxtable.GlobalProperties.DataTables("数据库")
        GlobalProperties.Vars.Var("filter3") = Nothing
        GlobalProperties.Vars.Var("单据类型") = "销售收款预测"
        If GlobalProperties.Vars.Var("截止日期") = Nothing Then
            MessageBox.Show("请设置起始日期和截止日期!")
            Exit Sub
        Else
            If GlobalProperties.Vars.Var("截止日期") > GlobalProperties.Vars.Var("测试截止日期") Then
                GlobalProperties.Vars.Var("截止日期") = GlobalProperties.Vars.Var("测试截止日期")
            End If
            Dim x As String
            x = "n"
            For Each ctrl As WinForm.Control In e.Form.Controls("进度").children
                If Not e.Form.Controls(ctrl.Name).checked = True Then
                Else
                    x = "y"
                    GlobalProperties.Vars.Var("进度") = ctrl.Name
                End If
            Next
            If x = "n" Then
                MessageBox.Show("选择进度!")
                Exit Sub
            Else
                If e.Form.Controls("录入日期").checked = False AndAlso e.Form.Controls("发生日期").checked = False Then
                    MessageBox.Show("选择日期类别!")
                    Exit Sub
                ElseIf GlobalProperties.Vars.Var("地块名称") = Nothing Then
                    MessageBox.Show("选择地块名称!")
                    Exit Sub
                End If
                GlobalProperties.Vars.Var("进度") = GlobalProperties.Vars.Var("统计日期").SubString(0, 2) & GlobalProperties.Vars.Var("进度")
                Dim filter As String
                filter = Nothing
                If GlobalProperties.Vars.Var("起始日期") Is Nothing = False Then
                    If dt.SourceType = 1 Then
                        filter = " and " & GlobalProperties.Vars.Var("统计日期") & " >= " & "#" & GlobalProperties.Vars.Var("起始日期") & "#"
                    ElseIf dt.SourceType = 2 Then
                        filter = " and " & GlobalProperties.Vars.Var("统计日期") & " >= " & "'" & GlobalProperties.Vars.Var("起始日期") & "'"
                    End If
                End If
                If GlobalProperties.Vars.Var("截止日期") Is Nothing = False Then
                    If dt.SourceType = 1 Then
                        filter = filter & " And " & GlobalProperties.Vars.Var("统计日期") & " <= " & "#" & GlobalProperties.Vars.Var("截止日期") & "#"
                    ElseIf dt.SourceType = 2 Then
                        filter = filter & " and " & GlobalProperties.Vars.Var("统计日期") & " " & "<=" & " '" & GlobalProperties.Vars.Var("截止日期") & "'"
                    End If
                End If
                If GlobalProperties.Vars.Var("房产名称") = Nothing Then
                    filter = GlobalProperties.Vars.Var("filter") & filter
                Else
                    filter = GlobalProperties.Vars.Var("filter") & filter & "And 房产名称 like '%" & Replace(CStr(GlobalProperties.Vars.Var("房产名称")), "'", "''") & "%'"
                End If
                Dim tb As Foxtable.Table
                tb = Foxtable.GlobalProperties.Tables(e.Form.Name & "_table1")
                Dim cr = New SQLCrossTableBuilder("统计表", "数据库")
                For Each Conn In GlobalProperties.Connections
                    If GlobalProperties.Vars.Var("外部数据源") = Conn.Name Then
                        cr.ConnectionName = GlobalProperties.Vars.Var("外部数据源")
                    End If
                Next
                ' As in the other report, an inclusive loop gives 级数 + 1 row-group columns, which
                ' the Frozen setting below relies on.
                For i As Integer = 0 To CInt(GlobalProperties.Vars.Var("级数"))
                    cr.HGroups.AddDef("房产名称" & i)
                Next
                cr.VGroups.AddDef(GlobalProperties.Vars.Var("进度"))
                cr.Totals.AddDef("金额")
                cr.Filter = filter & " And 地块名称='" & Replace(CStr(GlobalProperties.Vars.Var("地块名称")), "'", "''") & "' and 单据类型='销售收款预测'"
                cr.Build()
                tb.DataSource = GlobalProperties.DataTables("统计表")
                GlobalProperties.Tables("统计表").Sort = "房产名称0  DESC"
                GlobalProperties.DataTables("统计表").AllowEdit = False
                GlobalProperties.DataTables("统计表").DataCols.Add("合计", GetType(Double))
                Dim row As Foxtable.DataRow
                ' The same doubling applies here: 合计 is summed into itself as the last numeric
                ' column, so halving leaves the sum of the other numeric columns.
                For Each row In GlobalProperties.DataTables("统计表").DataRows
                    Dim col As Foxtable.DataCol
                    For Each col In GlobalProperties.DataTables("统计表").DataCols
                        If col.IsNumeric Then
                            row("合计") = row(col.Name) + row("合计")
                        End If
                    Next
                    row("合计") = row("合计") / 2
                Next
                tb.AutoSizeCols(2)
                tb.Cols.Frozen = GlobalProperties.Vars.Var("级数") + 1
            End If
        End If

    End Sub

    ''' <summary>
    ''' Identical text filter for another form. With an empty box, all rows are shown again.
    ''' </summary>
    Public Sub TextChanged_202965ba(ByVal e As Foxtable.ControlEventArgs)
        Dim tagfilter As String = e.Form.Controls("TextBox1").Text
        '2.转到要过滤的表格的Table对象,并设置过滤
        Dim t As Foxtable.Table = Foxtable.GlobalProperties.Tables(e.Form.Name & "_table1")
        If tagfilter = "" Then
            t.Filter = ""
        Else
            tagfilter = "'*" & tagfilter.Replace("'", "''") & "*'"
            t.Filter = e.Form.Name & " Like " & tagfilter
        End If

    End Sub

    ''' <summary>
    ''' Deletes the current row of the entry table only if it has no 审核 value, the user confirms,
    ''' and it is not the document's only row. Each refusal shows a message and leaves the table
    ''' unchanged.
    ''' </summary>
    Public Sub Click_20c34430(ByVal e As Foxtable.ControlEventArgs)
        Dim r As Foxtable.Row = GlobalProperties.Vars.Var("录入表").Current
        If r Is Nothing Then Exit Sub
        If r.Item("审核") <> Nothing Then
            MessageBox.Show("已审核,不能删除行!")
            Exit Sub
        End If
        Dim Result As DialogResult
        Result = MessageBox.Show("确认是否删除!", "提示", MessageBoxButtons.YesNo)
        If Result = DialogResult.Yes Then
            '删除该行
            If GlobalProperties.Vars.Var("录入表").Rows.count = 1 Then
                MessageBox.Show("本单据只有一行,不能删除本行")
                Exit Sub
            End If
            r.Delete()
        Else
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Runs the built-in repeat fill on the selected column of the current table. The column 存货名称
    ''' is excluded and only accepts values entered one by one.
    ''' </summary>
    Public Sub Click_21ee5029(ByVal e As Foxtable.ControlEventArgs)
        Dim tb1 As Foxtable.Table = Foxtable.GlobalProperties.CurrentTable
        Dim colname As String
        colname = tb1.Cols(tb1.ColSel).Name()
        If colname <> "存货名称" Then
            Foxtable.Syscmd.Edit.RepeatFill()
        Else
            MessageBox.Show("本列只能逐个输入,不能填充!")
        End If

    End Sub
End Module
