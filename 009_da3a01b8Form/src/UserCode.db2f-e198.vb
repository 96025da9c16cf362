' Holds event handlers for several Foxtable forms, each reaching its form's grid as Tables(form
' name & "_table1"). Handlers share state only through Vars: 父表t, 父表dt, 子表dt and 录入表 are read by
' the save and next-document handlers, filter scopes every load, and the AfterLoad and timer
' handlers store 查询表, 查询窗口, 编辑名称 and 录入窗口. Option Compare Text makes every = and Like string test
' here case-insensitive.
Option Compare Text
Imports Foxtable

Partial Public Module UserCode
#Region "UserCode"
    ''' <summary>
    ''' Loads the DataTable named after the form with the shared filter, then builds TreeView1 from
    ''' the column of the same name, splitting values on backslashes. The second loop depends on the
    ''' first: it can only match rows through the Name the first loop assigned. For example, a row
    ''' holding "A\B" gives nodes A and B. Node B's FullPath "A\B" matches that row, so its Name
    ''' becomes "A\B" and its Text becomes that row's 标题. Node A changes only if some row holds
    ''' exactly "A".
    ''' </summary>
    Public Sub AfterLoad_db2f5b5b(ByVal e As Foxtable.FormEventArgs)
        Dim name As String = e.Form.Name
        Foxtable.GlobalProperties.DataTables(name).LoadFilter = Foxtable.GlobalProperties.Vars.Var("filter")
        Foxtable.GlobalProperties.DataTables(name).Load(True)


        Dim tv As Foxtable.WinForm.TreeView = CType(e.Form.Controls("TreeView1"), Foxtable.WinForm.TreeView)
        Dim dt As Foxtable.DataTable = Foxtable.GlobalProperties.DataTables(name)

        tv.CreateTree(name, name, "\", "", "")
        Dim row, row1 As Foxtable.DataRow
        For Each node As Foxtable.WinForm.TreeNode In tv.AllNodes
            ' Single quotes are doubled so a path containing an apostrophe stays inside the filter
            ' literal.
            row = dt.Find("" & name & " = '" & Replace("" & node.FullPath, "'", "''") & "'")
            If Not row Is Nothing Then
                node.Name = row.Item(name)

            End If
        Next

        '改写节点文本为节点标题
        For Each node As Foxtable.WinForm.TreeNode In tv.AllNodes
            row1 = dt.Find("" & name & "= '" & Replace("" & node.Name, "'", "''") & "'")
            If Not row1 Is Nothing Then
                node.Text = row1("标题")
            End If
        Next


    End Sub

    Public Sub Click_db5f2fe0(ByVal e As Foxtable.ControlEventArgs)
        ' Several controls can share this handler; only a sender whose name contains 确定 continues.
        If e.Sender.name Like "*确定*" = False Then Exit Sub
        If Not Foxtable.GlobalProperties.Vars.Var("统计日期") = Nothing Then
            Dim t As Table = Foxtable.GlobalProperties.Tables(e.Form.Name & "_table1")
            ' Existing groups are cleared first so repeated clicks rebuild one total instead of
            ' stacking them.
            t.SubtotalGroups.Clear()
            t.GroupAboveData = False
            t.TreeVisible = False
            t.SpillNode = True
            Dim sg As New SubtotalGroup
            sg.Aggregate = AggregateEnum.Sum
            sg.GroupOn = "*"
            ' Collects every numeric column into a comma-joined list; starting from Nothing,
            ' columns 数量 and 金额 give ",数量,金额".
            Dim totalCols As String = Nothing
            For Each c As Col In t.Cols
                If c.IsNumeric = True Then
                    totalCols = totalCols & "," & c.Name

                End If
            Next
            sg.TotalOn = totalCols
            sg.Caption = "总计"
            t.SubtotalGroups.Add(sg)
            t.Subtotal(False)
            ' Column widths are refit after the total row is added.
            t.AutoSizeCols()
        End If
    End Sub

    Public Sub Enter_db5f2fe0(ByVal e As Foxtable.ControlEventArgs)
        ' Caps 截止日期 at 测试截止日期 each time the control is entered; a later date is replaced, an
        ' earlier one is kept.
        If Foxtable.GlobalProperties.Vars.Var("截止日期") > Foxtable.GlobalProperties.Vars.Var("测试截止日期") Then
            Foxtable.GlobalProperties.Vars.Var("截止日期") = Foxtable.GlobalProperties.Vars.Var("测试截止日期")
        End If
    End Sub

    Public Sub Click_db80d3e6(ByVal e As Foxtable.ControlEventArgs)
        Dim total As Double
        Dim tb As Object
        tb = Foxtable.GlobalProperties.Vars.Var("录入表")
        ' Sums every cell between the top-left and bottom-right of 录入表's current range, late-bound
        ' through Object.
        total = tb.Aggregate(AggregateEnum.Sum, tb.TopRow, tb.LeftCol, tb.BottomRow, tb.RightCol)
        tb = Nothing
        MessageBox.Show(total)

    End Sub

    Public Sub Click_dc1f9326(ByVal e As Foxtable.ControlEventArgs)
        Dim row As Row
        Dim col As Col
        ' A year and a month must both be chosen before any validation or saving happens.
        If Foxtable.GlobalProperties.Vars.Var("年") = Nothing Then MessageBox.Show("选择年!") : Exit Sub
        If Foxtable.GlobalProperties.Vars.Var("月") = Nothing Then MessageBox.Show("选择月!") : Exit Sub

        ' Only a warning; the handler carries on.
        If Foxtable.GlobalProperties.Vars.Var("父表t").Rows.count = 1 Then MessageBox.Show("本月只有一张单据")
        For Each row In Foxtable.GlobalProperties.Vars.Var("录入表")
            For Each col In Foxtable.GlobalProperties.Vars.Var("录入表").cols
                ' Any null cell in a visible, editable column blocks the save; the first such
                ' column is named and nothing is saved.
                If col.Visible = True And row.IsNull(col.Name) = True Then
                    If col.AllowEdit = True Then
                        MessageBox.Show(col.Name & "为空")
                        Exit Sub
                    End If
                End If
            Next
        Next
        ' The parent table is saved before the child table.
        Foxtable.GlobalProperties.Vars.Var("父表dt").Save()
        Foxtable.GlobalProperties.Vars.Var("子表dt").Save()
        row = Foxtable.GlobalProperties.Vars.Var("父表t").current
        If Not row Is Nothing Then
            ' After saving, moves the parent grid one row forward and re-reads the current row.
            ' 子表dt is then reloaded with only that document's 单据编号 lines, further limited by the
            ' shared filter.
            Foxtable.GlobalProperties.Vars.Var("父表t").Position = Foxtable.GlobalProperties.Vars.Var("父表t").Position + 1
            row = Foxtable.GlobalProperties.Vars.Var("父表t").current
            With Foxtable.GlobalProperties.Vars.Var("子表dt")
                .LoadFilter = "[单据编号] = '" & Replace("" & row.Item("单据编号"), "'", "''") & "' and " & Foxtable.GlobalProperties.Vars.Var("filter") & ""
                .Load()
            End With
        Else
            MessageBox.Show("本期无数据可查")
        End If
    End Sub

    Public Sub Click_dc451125(ByVal e As Foxtable.ControlEventArgs)
        Dim tb As Foxtable.Table
        tb = Foxtable.GlobalProperties.Tables(e.Form.Name & "_table1")
        ' The checkbox shows or hides both 辅助 columns together.
        If e.Form.Controls("辅助核算").checked = True Then
            tb.Cols("辅助单位").Visible = True
            tb.Cols("辅助数量").Visible = True
        Else
            tb.Cols("辅助单位").Visible = False
            tb.Cols("辅助数量").Visible = False
        End If
    End Sub

    Public Sub Click_dcafaaf4(ByVal e As Foxtable.ControlEventArgs)
    End Sub

    Public Sub AfterLoad_dd2c4936(ByVal e As Foxtable.FormEventArgs)
        ' Records this form in 录入窗口, hides every column, then shows the fixed working set;
        ' AutoSizeCols runs last so widths fit only the visible columns.
        e.Form.BaseForm.WindowState = FormWindowState.Maximized
        Dim tb As Foxtable.Table
        tb = Foxtable.GlobalProperties.Tables(e.Form.Name & "_table1")
        Foxtable.GlobalProperties.Vars.Var("录入窗口") = e.Form.Name

        For Each col As Col In tb.Cols
            tb.Cols(col.Name).Visible = False

        Next
        tb.Cols("单据类型").Visible = True
        tb.Cols("科目名称").Visible = True
        tb.Cols("单据编号").Visible = True
        tb.Cols("数量").Visible = True
        tb.Cols("金额").Visible = True
        tb.Cols("录入日期").Visible = True
        tb.Cols("发生日期").Visible = True
        tb.Cols("单位名称").Visible = True
        tb.Cols("项目名称").Visible = True
        tb.Cols("员工姓名").Visible = True
        tb.Cols("房产名称").Visible = True

        tb.AutoSizeCols()
    End Sub

    Public Sub Click_df0c5c37(ByVal e As Foxtable.ControlEventArgs)
        Dim tablename As String = e.Form.Name
        Dim tv As Foxtable.WinForm.TreeView = CType(e.Form.Controls("TreeView1"), Foxtable.WinForm.TreeView)

        Dim changeNode As Foxtable.WinForm.TreeNode
        Dim newRow As Row
        changeNode = tv.SelectedNode
        ' With a node selected, adds a child labelled 新名称 and opens it for editing. It also adds a
        ' table row whose column named after the table holds the new full path, e.g. "A\新名称" under
        ' A. With nothing selected, nothing happens.
        If Not changeNode Is Nothing Then
            changeNode = changeNode.Nodes.Add("新名称")
            tv.SelectedNode = changeNode
            tv.Select()
            tv.BeginEdit()
            newRow = Foxtable.GlobalProperties.Tables(tablename).AddNew
            newRow.Item(tablename) = changeNode.FullPath
        End If
        '改写DataTable中的节点数据
    End Sub


    Public Sub SelectedIndexChanged_df177ff6(ByVal e As Foxtable.ControlEventArgs)
        Dim dt As Foxtable.DataTable = Foxtable.GlobalProperties.DataTables("日志")
        ' Reloads 日志 with only the rows for the user picked in listbox1 and the chosen 公司名称,
        ' quotes doubled; the Click handler below runs the same reload.
        dt.LoadFilter = "[在线用户]='" & Replace("" & e.Form.Controls("listbox1").Value, "'", "''") & "' and [公司名称]='" & Replace("" & e.Form.Controls("公司名称").value, "'", "''") & "'"
        dt.Load(True)
        dt = Nothing
    End Sub

    Public Sub Click_df177ff6(ByVal e As Foxtable.ControlEventArgs)
        Dim dt As Foxtable.DataTable = Foxtable.GlobalProperties.DataTables("日志")
        dt.LoadFilter = "[在线用户]='" & Replace("" & e.Form.Controls("listbox1").Value, "'", "''") & "' and [公司名称]='" & Replace("" & e.Form.Controls("公司名称").value, "'", "''") & "'"
        dt.Load(True)
        dt = Nothing
    End Sub

    Public Sub AfterLoad_df454626(ByVal e As Foxtable.FormEventArgs)
        Dim dt As Foxtable.DataTable
        Dim filler As Filler
        Dim sqlcmd As SQLCommand
        Dim dr As Row
        Dim tb1 As Foxtable.Table
        tb1 = Foxtable.GlobalProperties.Tables(e.Form.Name & "_table1")
        ' Empties 临时表 and publishes this grid and form name through Vars. 编辑名称 is the form name
        ' minus its first three characters, so a form named "ABCxyz" gives "xyz"; String.Remove
        ' throws on a name shorter than three characters.
        Foxtable.GlobalProperties.DataTables("临时表").DeleteFor("")
        Foxtable.GlobalProperties.Vars.Var("查询表") = tb1
        Foxtable.GlobalProperties.Vars.Var("查询窗口") = e.Form.Name
        Foxtable.GlobalProperties.Vars.Var("编辑名称") = e.Form.Name.Remove(0, 3)

        Dim tb As Table = Foxtable.GlobalProperties.Tables(e.Form.Name & "_table1")
        dr = Foxtable.GlobalProperties.Vars.Var("父表t").current
        sqlcmd = New SQLCommand()
        ' A connection is set only when 外部数据源 names one that exists; otherwise the command keeps
        ' its default connection.
        For Each connection As Foxtable.Connection In Foxtable.GlobalProperties.Connections
            If Foxtable.GlobalProperties.Vars.Var("外部数据源") = connection.Name Then sqlcmd.ConnectionName = Foxtable.GlobalProperties.Vars.Var("外部数据源")
        Next
        ' Selects all rows of the table named by 编辑名称 that satisfy the shared filter.
        sqlcmd.CommandText = "Select * From {" & Foxtable.GlobalProperties.Vars.Var("编辑名称") & "} where " & Foxtable.GlobalProperties.Vars.Var("filter") & ""
        dt = sqlcmd.ExecuteReader
        ' Copies the 编辑名称 column from the query result into the same-named column of 临时表.
        filler = New Filler()
        filler.SourceTable = dt
        filler.SourceCols = Foxtable.GlobalProperties.Vars.Var("编辑名称")
        filler.DataTable = Foxtable.GlobalProperties.DataTables("临时表")
        filler.DataCols = Foxtable.GlobalProperties.Vars.Var("编辑名称")
        filler.Fill()

        ' The grid is bound to the DataTable named by 编辑名称, not to 临时表.
        tb1.DataSource = Foxtable.GlobalProperties.DataTables.Item(Foxtable.GlobalProperties.Vars.Var("编辑名称"))
        For Each col As Col In tb.Cols
            ' Hides columns whose names contain 编辑名称 and are longer than it. With 编辑名称 = 单位名称, a
            ' column 单位名称代码 is hidden, while 单位名称 itself stays visible.
            If col.Name Like "*" & Foxtable.GlobalProperties.Vars.Var("编辑名称") & "*" AndAlso col.Name.Length > Foxtable.GlobalProperties.Vars.Var("编辑名称").length Then
                col.Visible = False
            End If
        Next
        If e.Form.Name = "单位名称" Then tb.Cols("地区名称").Visible = True
        If e.Form.Name = "合同名称" Then tb.Cols("单位名称").Visible = True

        tb.Cols("公司名称").Visible = False
        tb.Cols("事业部").Visible = False
        tb.AutoSizeCols()
    End Sub


    Public Sub BeforeClose_df454626(ByVal e As Foxtable.FormEventArgs)
        ' Clears 临时表 on close, matching the DeleteFor done when the form loads.
        Foxtable.GlobalProperties.DataTables("临时表").DataRows.Clear(True)
    End Sub


    Public Sub TimerTick_df454626(ByVal e As Foxtable.FormEventArgs)

        ' Each tick rewrites 编辑名称 and 查询窗口 from this form, so the form whose timer fired last owns
        ' these shared values; the title shows both.
        Foxtable.GlobalProperties.Vars.Var("编辑名称") = e.Form.Name.Remove(0, 3)
        Foxtable.GlobalProperties.Vars.Var("查询窗口") = e.Form.Name
        e.Form.Text = Foxtable.GlobalProperties.Vars.Var("编辑名称") & "   " & Foxtable.GlobalProperties.Vars.Var("查询窗口")
    End Sub

    Public Sub Click_e0bea5b1(ByVal e As Foxtable.ControlEventArgs)
        Dim lr, r As Row
        Dim c As Col
        '检查录入表是否为空
        If Foxtable.GlobalProperties.Vars.Var("父表t").current Is Nothing Then Exit Sub
        lr = Foxtable.GlobalProperties.Vars.Var("父表t").current
        For Each r In Foxtable.GlobalProperties.Vars.Var("录入表").rows
            For Each c In Foxtable.GlobalProperties.Vars.Var("录入表").cols
                If c.Visible = True Then
                    If (r.IsNull(c.Name) = True) AndAlso (c.AllowEdit = True) Then
                        MessageBox.Show(c.Name & "为空,保存失败!")
                        Exit Sub
                    End If
                End If

            Next
        Next
        ' Parent rows with an empty or null 单据类型 are deleted before saving so they are never
        ' stored; parent then child are saved.
        Foxtable.GlobalProperties.Vars.Var("父表dt").deletefor("单据类型='' Or 单据类型 Is Null")
        Foxtable.GlobalProperties.Vars.Var("父表dt").save()
        Foxtable.GlobalProperties.Vars.Var("子表dt").save()
        MessageBox.Show("保存成功!")
    End Sub

    Public Sub Click_e17e9577(ByVal e As Foxtable.ControlEventArgs)
        Foxtable.GlobalProperties.Forms("打印设置").Open(Integer.MaxValue, Integer.MaxValue)
    End Sub

    Public Sub BeforeClose_e19817aa(ByVal e As Foxtable.FormEventArgs)
    End Sub

    Public Sub MouseEnter_e19817aa(ByVal e As Foxtable.ControlEventArgs)
        ' The prompt appears only when the 事业部 control is visible, no 事业部 is chosen, and the
        ' pointer enters a control other than 事业部 itself.
        If e.Form.Controls("事业部").visible = True AndAlso Foxtable.GlobalProperties.Vars.Var("事业部") = Nothing AndAlso e.Sender.name <> "事业部" Then
            MessageBox.Show("选择事业部!")
        End If
    End Sub

#End Region

End Module
