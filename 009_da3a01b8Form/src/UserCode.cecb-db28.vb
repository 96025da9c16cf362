' Form event handlers for a Foxtable application that share state through Vars.Var entries, such
' as the 父表t and 子表t tables, the filter text and the 外部数据源 connection name, which must hold values
' before these handlers run. Search boxes select tree nodes or filter rows. Query handlers build a
' WHERE clause from Vars and fill 临时表 or a cross table. Other handlers check and save parent and
' child tables and print settings. Option Compare Text makes the VB = and <> string comparisons
' here case-insensitive.
Option Compare Text
Imports Foxtable
Imports Foxtable.GlobalProperties

Partial Public Module UserCode

    Public Sub TextChanged_cecb2950(ByVal e As Foxtable.ControlEventArgs)
        Dim Tree As Foxtable.WinForm.TreeView, MyNode As Foxtable.WinForm.TreeNode
        Tree = e.Form.Controls("TreeView1")
        Tree.CollapseAll()
        ' An empty text box compares equal to Nothing in VB, so clearing the box just leaves the
        ' tree collapsed.
        If e.Form.Controls("textbox1").text = Nothing Then
            Tree.CollapseAll()
        Else
            ' The loop never exits early, so every matching node is selected in turn and the last
            ' match in AllNodes order stays selected.
            For Each myNode In Tree.allnodes
                ' IndexOf = 0 is a prefix match, and String.IndexOf stays case-sensitive despite
                ' Option Compare Text; with "ab", a node "abc" matches but "xab" does not.
                If myNode.Text.IndexOf(e.Form.Controls("textbox1").text) = 0 Then
                    Tree.SelectedNode = MyNode
                End If
            Next
        End If
    End Sub
    Public Sub Click_d0c2b6e2(ByVal e As Foxtable.ControlEventArgs)

    End Sub
    Public Sub TextChanged_d153b0ac(ByVal e As Foxtable.ControlEventArgs)
        Dim Tree As Foxtable.WinForm.TreeView, MyNode As Foxtable.WinForm.TreeNode
        Tree = e.Form.Controls("TreeView1")
        Tree.CollapseAll()

        If e.Form.Controls("textbox1").text = Nothing Then
            Tree.CollapseAll()
        Else
            For Each myNode In Tree.allnodes
                ' Unlike the prefix search above, >= 0 matches the text anywhere in the node, so
                ' with "ab" both "abc" and "xab" match.
                If myNode.Text.IndexOf(e.Form.Controls("textbox1").text) >= 0 Then
                    Tree.SelectedNode = MyNode
                End If
            Next
        End If
    End Sub
    Public Sub Click_d17c142d(ByVal e As Foxtable.ControlEventArgs)
        GlobalProperties.Forms("帮助").Open()
    End Sub
    Public Sub Click_d2e846b8(ByVal e As Foxtable.ControlEventArgs)

    End Sub
    Public Sub Click_d3018819(ByVal e As Foxtable.ControlEventArgs)
        Dim row As Foxtable.Row
        ' Both a current parent row and at least one child row are required; otherwise nothing is
        ' changed.
        If Vars.Var("父表t").current IsNot Nothing AndAlso Vars.Var("子表t").Rows.count > 0 Then
            ' Clears 作废 on the parent row and on every child row, and hides the 作废 control on the
            ' form.
            Vars.Var("父表t").current("作废") = Nothing
            e.Form.Controls("作废").visible = False
            For Each row In Vars.Var("子表t").Rows
                row.Item("作废") = Nothing
            Next
        Else
            MessageBox.Show("没有单据!")
        End If

    End Sub
    Public Sub Click_d3d15be8(ByVal e As Foxtable.ControlEventArgs)
        Dim Tree As Foxtable.WinForm.TreeView, MyNode As Foxtable.WinForm.TreeNode, tabname As String, row As Foxtable.Row
        Tree = e.Form.Controls("TreeView1")
        ' The new node is added at root level, so its FullPath is just its own text.
        MyNode = Tree.Nodes.Add("新名称")
        Tree.SelectedNode = MyNode
        Tree.Select()

        Tree.BeginEdit()
        tabname = e.Form.Name

        ' The table, and the column that receives the node path, are both named after the form.
        row = Tables(tabname).AddNew
        row(tabname) = MyNode.FullPath
    End Sub
    Public Sub Click_d4c9b80b(ByVal e As Foxtable.ControlEventArgs)
        DataTables("临时表").DataRows.Clear(True)
        Dim dt As Foxtable.DataTable
        Dim f As Foxtable.Filler
        Dim filter As String
        Dim t = tables("" & e.Form.Name & "_table1")
        If Vars.Var("起始日期") = Nothing Then
            MessageBox.Show("输入起始日期!") : Exit Sub
        End If
        If Vars.Var("截止日期") = Nothing Then
            MessageBox.Show("输入截止日期!") : Exit Sub
        End If

        ' Single quotes are doubled so the values stay inside SQL string literals.
        If Vars.Var("合同编号") <> Nothing Then filter = " 合同编号='" & Replace(CStr(Vars.Var("合同编号")), "'", "''") & "'"
        ' With only 业务员 set, filter starts " and 业务员=..."; after it is joined below, the
        ' double-space and "and and" replacements fold "and  and" into one "and".
        If Vars.Var("业务员") <> Nothing Then filter = filter & " and 业务员='" & Replace(CStr(Vars.Var("业务员")), "'", "''") & "'"
        If filter = Nothing Then
            ' The shared filter text comes first and the inclusive date range is always added,
            ' with any contract or salesperson conditions appended last.
            filter = "" & Vars.Var("filter") & " and 日期>='" & Replace(CStr(Vars.Var("起始日期")), "'", "''") & "' and 日期<='" & Replace(CStr(Vars.Var("截止日期")), "'", "''") & "'"
        Else
            filter = "" & Vars.Var("filter") & " and 日期>='" & Replace(CStr(Vars.Var("起始日期")), "'", "''") & "' and 日期<='" & Replace(CStr(Vars.Var("截止日期")), "'", "''") & "' and " & filter & ""
        End If
        filter = filter.Replace("  ", " ")
        filter = filter.Replace("and and", "and")
        Dim mycommand As New Foxtable.SQLCommand
        ' The connection name is set only when 外部数据源 matches an existing connection; otherwise the
        ' command keeps its default connection.
        For Each mycn As Foxtable.Connection In Connections
            If Vars.Var("外部数据源") = mycn.Name Then
                mycommand.ConnectionName = Vars.Var("外部数据源")
            End If
        Next
        mycommand.CommandText = "Select DISTINCT 日期,公司名称,合同编号,存货代码,单价,项目名称,规格型号,单位名称,业务员,数量,金额 " & "FROM {发票} WHERE  " & filter & ""
        dt = mycommand.ExecuteReader()

        ' The Filler copies the query result into 临时表, which was emptied at the start so repeated
        ' clicks do not stack rows.
        f = New Foxtable.Filler
        f.SourceTable = dt
        f.DataTable = DataTables("临时表")
        f.Fill()

    End Sub
    Public Sub Click_d4f05a39(ByVal e As Foxtable.ControlEventArgs)
        GlobalProperties.Forms("帮助").Open()
    End Sub
    Public Sub Click_d5487c84(ByVal e As Foxtable.ControlEventArgs)
        GlobalProperties.Forms("打印设置").Open()
    End Sub
    Public Sub Click_d556dd60(ByVal e As Foxtable.ControlEventArgs)
        Dim row As Foxtable.Row = Vars.Var("编辑表").current
        If row Is Nothing Then Exit Sub
        Dim result As DialogResult
        result = MessageBox.Show("确认是否删除!", "提示", MessageBoxButtons.YesNo)
        ' Locked rows are checked only after the user confirms, and they are never deleted.
        If result = vbNo Then
            Exit Sub
        Else
            If row.Locked Then MessageBox.Show("该存货类别已使用,不能删除!") : Exit Sub
            row.Delete()
        End If
    End Sub
    Public Sub Click_d5c6c404(ByVal e As Foxtable.ControlEventArgs)

        Dim row As Foxtable.Row
        Dim r As Foxtable.Row
        Dim c As Foxtable.Col
        row = Vars.Var("父表t").current
        ' 打印 starts as "N" and becomes "Y" only when the check below finds an empty required cell.
        Vars.Var("打印") = "N"
        For Each r In Vars.Var("录入表").rows
            For Each c In vars.Var("录入表").cols
                ' A cell blocks saving only if its column is visible, editable and null in that
                ' row; the first such cell found stops the whole save.
                If c.visible = True Then
                    If r.IsNull(c.Name) Then
                        If c.AllowEdit = True Then
                            MessageBox.Show(c.Name & "为空,先保存!")
                            Vars.Var("打印") = "Y"
                            Exit Sub
                        End If
                    End If
                End If
            Next
        Next
        ' Parent rows with an empty or null 单据类型 are dropped before the parent and child tables
        ' are saved.
        Vars.Var("父表dt").deletefor("单据类型='' Or 单据类型 Is Null")
        Vars.Var("父表dt").Save()
        Vars.Var("子表dt").save()

    End Sub
    Public Sub BeforeClose_d5f1b4d0(ByVal e As Foxtable.FormEventArgs)
        DataTables("用户管理").Save()
    End Sub
    Public Sub AfterLoad_d689ec6c(ByVal e As Foxtable.FormEventArgs)
        Dim t = Tables("" & e.Form.Name & "_table1")
        vars.Var("录入窗口") = e.Form.Name
        Dim mastertab As Foxtable.Table = vars.Var("录入表")
        ' All of the form's grid columns are hidden first, then only those visible in 录入表 are
        ' shown again, so the two grids show the same columns.
        For Each mycol As Foxtable.Col In t.Cols
            mycol.Visible = False
        Next
        MessageBox.Show(3)
        For Each col In mastertab.Cols
            If col.Visible Then
                t.cols(col.Name).visible = True
            End If
        Next
        MessageBox.Show(2)
        ' 金额 is shown even when 录入表 hides it.
        t.cols("金额").visible = true
        MessageBox.Show(1)
        Dim printerList As String
        For Each printerName In GlobalProperties.InstalledPrinters
            ' Each printer name is preceded by "|", the separator ComboList uses; printers P1 and
            ' P2 give "|P1|P2".
            printerList = printerList & "|" & printerName
        Next printerName
        MessageBox.Show(printerList)
        Dim cd As Foxtable.WinForm.ComboBox
        cd = e.Form.Controls("ComboBox1")
        cd.ComboList = printerList
        Vars.var("录入表").AutoSizeCols()
    End Sub
    Public Sub BeforeClose_d689ec6c(ByVal e As Foxtable.FormEventArgs)
        Dim MyRow As Foxtable.Row
        ' Print settings go into the first row of 打印设置, so that table needs at least one row
        ' before the form closes.
        MyRow = Tables("打印设置").Rows(0)
        MyRow.Item("左边距") = vars.Var("左边距")
        MyRow.Item("右边距") = vars.Var("右边距")
        MyRow.Item("上边距") = vars.Var("上边距")
        MyRow.Item("行高") = vars.Var("行高")
        MyRow.Item("纵向打印") = vars.Var("纵向打印")
        MyRow.Item("横向打印") = vars.Var("横向打印")
        MyRow.Item("每页行数") = vars.Var("每页行数")
        MyRow.Item("打印机") = vars.Var("打印机")
        DataTables("打印设置").Save()
    End Sub
    Public Sub TopicLinkClick_d6911752(ByVal e As Foxtable.TopicLinkEventArgs)
        Dim MyDt As Foxtable.DataTable
        MyDt = DataTables("帮助")
        ' Reloads 帮助 with only the rows whose 帮助名称 equals the clicked link text.
        MyDt.LoadFilter = "[帮助名称] ='" & Replace(e.Link.Text, "'", "''") & "'"
        MyDt.Load(True)
        MyDt = Nothing
    End Sub
    Public Sub Click_d76f0723(ByVal e As Foxtable.ControlEventArgs)

    End Sub
    Public Sub Click_d8a4cb0a(ByVal e As Foxtable.ControlEventArgs)
        GlobalProperties.Forms(vars.Var("编辑名称")).Open()
    End Sub
    Public Sub Click_d944873f(ByVal e As Foxtable.ControlEventArgs)
        Dim t = Tables("" & e.Form.Name & "_table1")

        ' Builds 统计表1 from the erp connection: one row per group of contract, salesperson, unit,
        ' project and spec, with 公司名称 values as columns summing 数量 and 金额, plus row and column
        ' totals.
        Dim MyBuilder As New Foxtable.SQLCrossTableBuilder("统计表1", "数据库")

        MyBuilder.ConnectionName = "erp"
        MyBuilder.HGroups.AddDef("合同编号")
        MyBuilder.HGroups.AddDef("业务员")
        MyBuilder.HGroups.AddDef("单位名称")

        MyBuilder.HGroups.AddDef("项目名称")
        MyBuilder.HGroups.AddDef("规格")
        MyBuilder.VGroups.AddDef("公司名称")

        MyBuilder.Totals.AddDef("数量", False)
        MyBuilder.Totals.AddDef("金额", False)
        ' Only sales-outbound records dated up to 截止日期 are counted; there is no lower date bound
        ' here.
        MyBuilder.Filter = "" & Vars.Var("filter") & "  and 单据类型 like '%销售出库%' and 日期<='" & Replace(CStr(Vars.Var("截止日期")), "'", "''") & "'"

        MyBuilder.HorizontalTotal = True
        MyBuilder.VerticalTotal = True
        MyBuilder.Build()

        ' The grid is rebound to the rebuilt 统计表1 on every click.
        t.DataSource = DataTables("统计表1")

    End Sub

    Public Sub TextChanged_da75eb1a(ByVal e As Foxtable.ControlEventArgs)
        Dim strText As String = e.Form.Controls("TextBox1").Text
        Dim t = Tables("" & e.Form.Name & "_table1")

        If strText = "" Then
            t.Filter = ""
        Else
            ' Typing "abc" gives the filter 单位名称 Like '*abc*', a match anywhere in the name.
            strText = "'*" & strText & "*'"
            t.Filter = "单位名称 Like " & strText
        End If
    End Sub
    Public Sub AfterLoad_db11d4fe(ByVal e As Foxtable.FormEventArgs)
        Dim t = Tables("" & e.Form.Name & "_table1")
        Dim c As Foxtable.Col
        Dim FormName As String

        Dim crow As Foxtable.Row
        crow = Vars.Var("父表t").current
        ' 窗口名称 names both the only visible column and the source table queried below, so it must
        ' be set before those steps.
        Vars.Var("窗口名称") = "地块名称"
        DataTables("临时表").DeleteFor("")

        ' Stores the grid and form name in Vars so other handlers can reach this query window.
        Vars.Var("查询表") = Tables("" & e.Form.Name & "_table1")
        Vars.Var("查询窗口") = e.Form.Name
        For Each c In t.Cols
            c.Visible = False
        Next
        t.Cols.Item(Vars.Var("窗口名称")).visible = True
        Dim Mysqlcmd As New Foxtable.SQLCommand

        For Each mycn As Foxtable.Connection In Connections
            If Vars.Var("外部数据源") = mycn.Name Then
                Mysqlcmd.ConnectionName = Vars.Var("外部数据源")
            End If
        Next
        Mysqlcmd.CommandText = "Select * From {" & Vars.Var("窗口名称") & "} where " & Vars.Var("filter") & ""
        Dim dt As Foxtable.DataTable = Mysqlcmd.ExecuteReader()
        FormName = Vars.Var("窗口名称")

        Dim fl As New Foxtable.Filler
        fl.SourceTable = dt
        ' Only the 窗口名称 column is copied from the query result into the same column of 临时表.
        fl.SourceCols = FormName
        fl.DataTable = DataTables("临时表")
        fl.DataCols = FormName
        fl.Fill()
        t.AutoSizeCols(2)
    End Sub
    Public Sub BeforeClose_db11d4fe(ByVal e As Foxtable.FormEventArgs)
        ' Emptying 临时表 on close means the next window that opens starts with no leftover rows.
        DataTables("临时表").DataRows.Clear(True)
    End Sub
    Public Sub AfterLoad_db28cf23(ByVal e As Foxtable.FormEventArgs)
        ' Clears these shared values each time the form loads, so values from an earlier use do
        ' not carry over.
        vars.Var("合同名称") = Nothing
        Vars.Var("单位名称") = Nothing
        vars.Var("员工姓名") = Nothing
    End Sub
End Module
