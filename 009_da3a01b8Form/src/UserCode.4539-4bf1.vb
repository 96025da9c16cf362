' Event handlers for several Foxtable forms that share state through Vars.var entries such as
' "filter", the date range, "级数" and the parent/child tables. They check required cells before
' saving, build a tree from path values, and switch auxiliary columns on or off. They also build a
' cross-tab report with a total column and a net-profit row, reload documents by period and step
' back to the previous document after saving. Option Compare Text makes the = and Like string
' tests below case-insensitive.
Option Compare Text
Imports Foxtable
Imports Foxtable.GlobalProperties

Partial Public Module UserCode


    ''' <summary>
    ''' Checks the table in Vars.var("编辑表") row by row. The first empty visible cell stops the save
    ''' and names its column; only a fully filled table reaches the save of DataTables("单位性质").
    ''' </summary>
    Public Sub Click_4539c9e1(ByVal e As Foxtable.ControlEventArgs)
        '“保存”按钮的Click事件处理程序
        '可以使用Sender参数(按钮对象)获取触发事件的对象
        '可以使用GetValue函数获取控件的值
        '可以使用SetValue过程设置控件的值
        Dim row As Row
        Dim col As Col

        For Each row In Vars.var("编辑表").Rows
            For Each col In Vars.var("编辑表").cols
                ' Comparing an Object with Nothing through = treats a null, a blank string or a
                ' numeric zero as empty; hidden columns are never checked.
                If row.Item(col.name) = Nothing AndAlso col.visible = True Then
                    MessageBox.Show(col.name & "为空,保存失败!")
                    Exit Sub
                End If
            Next
        Next
        DataTables("单位性质").Save()
        MessageBox.Show("保存成功!")
    End Sub

    ''' <summary>
    ''' The form's name is used as the table name and also as the column holding backslash-separated
    ''' paths, so that column must exist under the same name.
    ''' </summary>
    Public Sub AfterLoad_4609d135(ByVal e As Foxtable.FormEventArgs)
        Dim TableName As String = e.Form.Name
        DataTables(TableName).LoadFilter = Vars.var("filter")
        DataTables(TableName).Load()

        Dim tree As Foxtable.WinForm.TreeView = e.Form.controls("TreeView1")
        Dim dt As Foxtable.DataTable = DataTables(TableName)

        tree.CreateTree(TableName, TableName, "\", "", "")

        ' The first pass gives each node whose full path equals a stored value that value as its
        ' Name; nodes with no matching row keep their defaults.
        For Each node As Foxtable.WinForm.TreeNode In tree.AllNodes
            Dim row As Foxtable.DataRow
            row = dt.Find("" & TableName & " = '" & node.FullPath & "'")
            If row IsNot Nothing Then
                node.Name = row.Item(TableName)
            End If

        Next

        ' The second pass depends on the Names set above and replaces the node caption with the
        ' row's 标题, so the tree shows titles while the paths stay in Name.
        For Each node1 As Foxtable.WinForm.TreeNode In tree.AllNodes
            Dim row1 As Foxtable.DataRow
            row1 = dt.Find("" & TableName & "= '" & node1.Name & "'")
            If row1 IsNot Nothing Then
                node1.Text = row1.Item("标题")
            End If

        Next

    End Sub

    ''' <summary>
    ''' Empties 临时表 on close so the next opening starts without rows left from this session.
    ''' </summary>
    Public Sub BeforeClose_4609d135(ByVal e As Foxtable.FormEventArgs)
        DataTables("临时表").DataRows.Clear()
    End Sub


    ''' <summary>
    ''' Shows the two auxiliary columns of the form's "&lt;form&gt;_table1" grid only while the 辅助核算
    ''' box is checked.
    ''' </summary>
    Public Sub Click_4835a727(ByVal e As Foxtable.ControlEventArgs)
        '单击辅助核算，是否出现辅助数量与辅助单位
        '可以使用Sender参数(按钮对象)获取触发事件的对象
        '可以使用GetValue函数获取控件的值
        '可以使用SetValue过程设置控件的值
        Dim t As Foxtable.Table = Tables("" & e.Form.Name & "_table1")
        If e.Form.Controls("辅助核算").checked = True Then
            t.Cols("辅助单位").Visible = True
            t.Cols("辅助数量").Visible = True
        Else
            t.Cols("辅助单位").Visible = False
            t.Cols("辅助数量").Visible = False
        End If

    End Sub

    ''' <summary>
    ''' 单击统计按钮，并生成明细表与汇总表并可单击打印
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Sub Click_48a7dea5(ByVal e As Foxtable.ControlEventArgs)
        Dim cb As Foxtable.SQLCrossTableBuilder

        Dim DateFilter As String

        ' Date clauses use #…# literals for a local table and quoted strings with doubled quotes
        ' for an external one. Each clause starts with " and " so it is appended after
        ' Vars.var("filter"); with neither date set, only the base filter remains.
        Dim dt As Foxtable.DataTable = Datatables("数据库")
        If Vars.var("起始日期") IsNot Nothing Then
            If dt.SourceType = SourceTypeEnum.Local Then
                DateFilter = " and 日期 >= #" & Vars.var("起始日期") & "#"
            ElseIf dt.SourceType = SourceTypeEnum.External Then
                DateFilter = " and 日期 >= '" & CStr(Vars.var("起始日期") & "").Replace("'", "''") & "'"
            End If
        End If
        If Vars.var("截止日期") IsNot Nothing Then
            If dt.SourceType = SourceTypeEnum.Local Then
                DateFilter = DateFilter & " and 日期 <= #" & Vars.var("截止日期") & "#"
            ElseIf dt.SourceType = SourceTypeEnum.External Then
                DateFilter = DateFilter & " and 日期 <= '" & CStr(Vars.var("截止日期") & "").Replace("'", "''") & "'"
            End If
        End If
        DateFilter = Vars.var("filter") & DateFilter
        Dim jindu As String
        ' The name of the checked radio button becomes the vertical grouping column; if none is
        ' checked, jindu stays Nothing and the first branch below stops the report.
        For Each ctr As Foxtable.WinForm.Control In e.Form.Controls

            If TypeOf ctr Is Foxtable.WinForm.RadioButton Then
                Dim Radio As Foxtable.WinForm.RadioButton = ctr
                If Radio.Checked = True Then
                    jindu = Radio.Name
                End If

            End If
        Next


        If jindu Is Nothing Then
            MessageBox.Show("选择进度!")
        ElseIf Vars.var("地块名称") = Nothing Then
            MessageBox.Show("选择地块名称!")
        Else
            Dim tb As Table = Tables("" & e.Form.Name & "_table1")

            cb = New Foxtable.SQLCrossTableBuilder("统计表1", "数据库")
            ' The builder takes Vars.var("外部数据源") as its connection only when that name matches an
            ' existing connection.
            For Each conn As Foxtable.Connection In Foxtable.GlobalProperties.Connections
                If Vars.var("外部数据源") = conn.Name Then
                    cb.ConnectionName = Vars.var("外部数据源")
                End If
            Next


            Dim a As Integer
            ' The loop is inclusive, so 级数 = 2 groups rows by 科目名称0, 科目名称1 and 科目名称2; the freeze
            ' below keeps those 级数 + 1 columns fixed.
            For a = 0 To Vars.var("级数")
                cb.HGroups.AddDef("科目名称" & a & "")
            Next

            cb.VGroups.AddDef("" & jindu & "")
            cb.Totals.AddDef("金额")
            cb.Filter = "" & DateFilter & " And 地块名称='" & CStr(Vars.var("地块名称") & "").Replace("'", "''") & "' and (业务性质='销售收入预测' or 业务性质='开发成本预测' or 业务性质='销售面积预测')"
            cb.Build()

            '指定数据源来绑定表格
            tb.DataSource = Datatables("统计表1")
            Foxtable.GlobalProperties.Tables("统计表1").Sort = "科目名称0  DESC"
            Foxtable.GlobalProperties.DataTables("统计表1").AllowEdit = False

            ' 合计 is numeric and, when visited last, is added to itself, doubling the running sum;
            ' halving undoes that. Amounts 10 and 20 give 30, then 60, then 30.
            Foxtable.GlobalProperties.DataTables("统计表1").DataCols.Add("合计", GetType(Double))
            Dim dr As Foxtable.DataRow
            For Each dr In Foxtable.GlobalProperties.DataTables("统计表1").DataRows
                '累计求合
                For Each dc As Foxtable.DataCol In Foxtable.GlobalProperties.DataTables("统计表1").DataCols
                    If dc.IsNumeric Then
                        dr("合计") = dr(dc.Name) + dr("合计")
                    End If
                Next
                dr("合计") = dr("合计") / 2
            Next


            Dim newrow As Foxtable.Row
            ' The added row's 科目名称0 matches neither pattern, so it is not counted in its own sums.
            ' Each column whose name contains 金额 gets the sales-revenue rows minus the
            ' development-cost rows, for example 500 − 300 = 200.
            newrow = Foxtable.GlobalProperties.Tables("统计表1").AddNew
            newrow("科目名称0") = "净利润"
            For Each c As Col In tb.Cols
                If c.Name Like "*金额*" Then
                    newrow(c.Name) = tb.Compute("sum(" & c.name & ")", "科目名称0 like '*销售收入*'") - tb.Compute("sum(" & c.name & ")", "科目名称0 like '*开发成本*'")
                End If
                newrow("合计") = tb.Compute("sum(合计)", "科目名称0 like '*销售收入*'") - tb.Compute("sum(合计)", "科目名称0 like '*开发成本*'")
            Next


            tb.AutoSizeCols(2)
            tb.Cols.Frozen = Vars.var("级数") + 1
        End If

    End Sub

    ''' <summary>
    ''' 筛选时制单人日期过滤
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Sub TextChanged_49c4cdcb(ByVal e As Foxtable.ControlEventArgs)
        ' Reloads the parent table for the document type, the base filter and a 录入年月 value made by
        ' joining the year text and the month text, then orders it by 单据编号.
        Vars.var("父表dt").LoadFilter = "[单据类型] = '" & Vars.var("单据类型") & "' and " & Vars.var("filter") & " And [录入年月]='" & CStr(e.Form.Controls("录入年").text & "").Replace("'", "''") & "" & CStr(e.Form.Controls("录入月").text & "").Replace("'", "''") & "'"
        Vars.var("父表dt").Load()
        Vars.var("父表t").sort = "单据编号"
    End Sub
    ''' <summary>
    ''' 期间显示
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Sub TextChanged_49cd9a3e(ByVal e As Foxtable.ControlEventArgs)
        ' Rewrites the period label from the shared start and end dates each time the text
        ' changes.
        e.Form.Controls("期间").text = Vars.var("起始日期") & "至" & Vars.var("截止日期")
    End Sub

    ''' <summary>
    ''' 单击控件选中获取日期选择日期
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Sub Click_4a8f8a03(ByVal e As Foxtable.ControlEventArgs)
        '可以使用Sender参数(按钮对象)获取触发事件的对象
        '可以使用GetValue函数获取控件的值
        '可以使用SetValue过程设置控件的值
        If e.Form.Controls(e.Sender.name).checked = True Then
            ' The name of the checked control itself is stored as 统计日期; clicking it when unchecked
            ' leaves the earlier value.
            Vars.Var("统计日期") = e.Sender.name
        End If
    End Sub

    ''' <summary>
    ''' Does the same column toggle as Click_4835a727 for the form's "&lt;form&gt;_table1" grid.
    ''' </summary>
    Public Sub Click_4ae85ad6(ByVal e As Foxtable.ControlEventArgs)
        '选择辅助单位与辅助数量显示否
        '可以使用Sender参数(按钮对象)获取触发事件的对象
        '可以使用GetValue函数获取控件的值
        '可以使用SetValue过程设置控件的值
        Dim t As Foxtable.Table = Tables("" & e.Form.Name & "_table1")
        If e.Form.Controls("辅助核算").checked = True Then
            t.Cols("辅助单位").Visible = True
            t.Cols("辅助数量").Visible = True
        Else
            t.Cols("辅助单位").Visible = False
            t.Cols("辅助数量").Visible = False
        End If
    End Sub
    ''' <summary>
    ''' 单击显示非空
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Sub Click_4b7758a0(ByVal e As Foxtable.ControlEventArgs)
        ' Requires a year and month, then validates the entry table, saves parent and child, and
        ' reloads the child rows for the previous parent document.
        Dim RowEmpty As Foxtable.Row '录入子数据
        Dim ColEmpty As Foxtable.Col
        If Vars.var("年") = Nothing Then
            MessageBox.Show("选择年!")
        ElseIf Vars.var("月") = Nothing Then
            MessageBox.Show("选择月!")
        Else

            ' The single-document notice is only informational; validation and saving still go
            ' ahead.
            If Vars.var("父表t").Rows.count = 1 Then
                MessageBox.Show("本月只有一张单据")
            End If
            For Each RowEmpty In Vars.var("录入表")

                For Each ColEmpty In Vars.var("录入表").cols
                    ' A visible, editable column with a null cell in any row aborts before
                    ' anything is saved.
                    If ColEmpty.Visible = True And RowEmpty.IsNull(ColEmpty.Name) = True AndAlso ColEmpty.AllowEdit = True Then
                        MessageBox.Show(ColEmpty.Name & "为空")
                        Exit Sub
                    End If
                Next
            Next


            Vars.var("父表dt").Save()
            Vars.var("子表dt").Save()
            Dim row As Foxtable.Row = Vars.var("父表t").current
            If row IsNot Nothing Then
                '这里可以返回到上一张单据
                Vars.Var("父表t").Position = Vars.var("父表t").Position - 1
                row = Vars.var("父表t").current
                With Vars.var("子表dt")
                    '当前编辑到的行的Id,也可以换成其他字段
                    .LoadFilter = "[单据编号] = '" & CStr(row.Item("单据编号") & "").Replace("'", "''") & "' and " & Vars.var("filter") & ""
                    .Load()
                End With
            Else
                MessageBox.Show("本期无数据可查")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Has the same body as Click_4b7758a0: check year and month, reject empty editable cells, save
    ''' both tables and step back one document.
    ''' </summary>
    Public Sub Click_4bf120cf(ByVal e As Foxtable.ControlEventArgs)
        Dim RowEmpty As Foxtable.Row '录入子数据
        Dim ColEmpty As Foxtable.Col
        If Vars.var("年") = Nothing Then
            MessageBox.Show("选择年!")
        ElseIf Vars.var("月") = Nothing Then
            MessageBox.Show("选择月!")
        Else
            If Vars.var("父表t").Rows.count = 1 Then
                MessageBox.Show("本月只有一张单据")
            End If
            For Each RowEmpty In Vars.var("录入表")

                For Each ColEmpty In Vars.var("录入表").cols
                    If ColEmpty.Visible = True And RowEmpty.IsNull(ColEmpty.Name) = True AndAlso ColEmpty.AllowEdit = True Then
                        MessageBox.Show(ColEmpty.Name & "为空")
                        Exit Sub
                    End If
                Next
            Next


            Vars.var("父表dt").Save()
            Vars.var("子表dt").Save()
            Dim row As Foxtable.Row = Vars.var("父表t").current
            If row IsNot Nothing Then
                '这里可以返回到上一张单据
                Vars.Var("父表t").Position = Vars.var("父表t").Position - 1
                row = Vars.var("父表t").current
                With Vars.var("子表dt")
                    '当前编辑到的行的Id,也可以换成其他字段
                    .LoadFilter = "[单据编号] = '" & CStr(row.Item("单据编号") & "").Replace("'", "''") & "' and " & Vars.var("filter") & ""
                    .Load()
                End With
            Else
                MessageBox.Show("本期无数据可查")
            End If
        End If
    End Sub

End Module
