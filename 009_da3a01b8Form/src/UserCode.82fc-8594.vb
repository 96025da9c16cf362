' Runs button and text-change handlers on Foxtable forms, passing tables, dates and settings
' between handlers and other forms through the global Vars store. The largest handler builds a
' stock ledger in the 报表 table. It totals movements before the start date into a carried-forward
' row, fills inbound and then outbound rows for the period, and adds monthly subtotals and a grand
' total. It then walks the rows to set unit prices and a running balance. Other handlers require
' every visible editable cell of 录入表 to be filled before saving or opening a follow-up form,
' select tree nodes by typed prefix, and delete the current row after a Yes confirmation.
Option Compare Text
Imports Foxtable


Partial Public Module UserCode


    Sub Click_82fccaa2(ByVal e As Foxtable.ControlEventArgs)

        Dim cmd As Foxtable.SQLCommand
        Dim row As Row
        Dim dt As Foxtable.DataTable
        Dim filler As Filler

        '声明变量
        Dim strsql, strsql1, strsql2 As String


        '设置过滤筛选条件
        Dim filter As String
        ' The filter extends Vars("filter") with a 科目名称 substring match, doubling single quotes so
        ' the typed name cannot end the SQL literal; when 已审核 is checked, only rows with a
        ' non-null 审核 pass.
        If e.Form.Controls("已审核").checked = True Then
            filter = "" & Foxtable.Vars("filter") & " and 科目名称 like '%" & Replace(CStr(Foxtable.Vars("科目名称")), "'", "''") & "%' And 审核 Is not null "
        Else
            filter = "" & Foxtable.Vars("filter") & " And 科目名称 like '%" & Replace(CStr(Foxtable.Vars("科目名称")), "'", "''") & "%'"

        End If

        ' The end date is capped at 测试截止日期 before any check, and the capped value stays in Vars
        ' for later use.
        If Foxtable.Vars("截止日期") > Foxtable.Vars("测试截止日期") Then
            Foxtable.Vars("截止日期") = Foxtable.Vars("测试截止日期")
        End If
        '判断条件起始日期和截止日期是否为空
        If Foxtable.Vars("起始日期") = Nothing Or Foxtable.Vars("截止日期") = Nothing Then
            MessageBox.Show("请设置起始日期和截止日期!")
        ElseIf e.Form.Controls("录入日期").checked = False AndAlso e.Form.Controls("发生日期").checked = False Then
            MessageBox.Show("选择日期类别!")
        Else
            '声明一个表变量
            Dim t As Table = Tables("" & e.Form.Name & "_table1")

            '赋值一个查询表的变量
            Foxtable.Vars("查询表") = Tables("" & e.Form.Name & "_table1")

            ' Grouping and sort left from an earlier run are removed before the table is refilled.
            t.ClearSubtotal()	'清除分组设置

            t.Sort = "" 			'清除排序条件

            t.Cols("录入日期").Visible = True
            t.Cols("发生日期").Visible = True
            t.Cols(Vars("统计日期")).visible = True
            ' The chosen date column is made visible and moved to the first position.
            t.Cols(Vars("统计日期")).Move(0)

            Foxtable.DataTables("报表").DeleteFor("")

            Vars("科目名称") = e.Form.Controls("科目名称").text

            cmd = New Foxtable.SQLCommand

            '遍历所有的外部数据源设置, 判断哪个数据源是被设置为“使用数据源”
            Dim conn As Connection
            ' Only a connection whose name equals Vars("外部数据源") is assigned, so with no match the
            ' command keeps its default connection.
            For Each conn In Foxtable.Connections
                If Vars("外部数据源") = conn.Name Then
                    cmd.ConnectionName = Vars("外部数据源")
                End If
            Next

            ' This row becomes the opening-balance row; the balance loop below reads index 0 as
            ' the starting quantity and amount.
            row = t.AddNew()

            ' Date literals differ by source type: type 1 wraps dates in #, type 2 in single
            ' quotes.
            If Foxtable.DataTables("数据库").SourceType = 1 Then
                strsql = "单据类型 like '%入库%' And " & Vars("统计日期") & "<#" & Vars("起始日期") & "# and " & filter & ""
                strsql1 = "单据类型 like '%出库%' And " & Vars("统计日期") & "<#" & Vars("起始日期") & "# and " & filter & ""
            ElseIf Foxtable.DataTables("数据库").SourceType = 2 Then
                strsql = "单据类型 like '%入库%' And " & Vars("统计日期") & "<'" & Vars("起始日期") & "' and " & filter & ""
                strsql1 = "单据类型 like '%出库%' And " & Vars("统计日期") & "<'" & Vars("起始日期") & "' and " & filter & ""
            End If

            '计算期末金额
            cmd.CommandText = "SELECT sum(数量) From {数据库} where " & strsql & ""
            ' Opening balance is inbound minus outbound before the start date; for example, 120 in
            ' and 45 out give 期末数量 75.
            Dim qm_sl1 As Double = cmd.ExecuteScalar
            cmd.CommandText = "SELECT sum(金额) From {数据库} where " & strsql & ""
            Dim qm_je1 As Double = cmd.ExecuteScalar
            cmd.CommandText = "SELECT sum(数量) From {数据库} where " & strsql1 & ""
            Dim qm_sl2 As Double = cmd.ExecuteScalar
            cmd.CommandText = "SELECT sum(金额) From {数据库} where " & strsql1 & ""
            Dim qm_je2 As Double = cmd.ExecuteScalar
            row.Item("摘要") = "上期结转"
            row.Item("期末数量") = qm_sl1 - qm_sl2
            row.Item("期末金额") = qm_je1 - qm_je2
            ' Dating the carried-forward row one day before the start keeps it ahead of the
            ' period's rows.
            row.Item("日期") = Vars("起始日期").AddDays(-1)
            If Foxtable.DataTables("数据库").SourceType = 1 Then
                strsql2 = "" & Vars("统计日期") & ">=#" & Vars("起始日期") & "# and " & Vars("统计日期") & "<=#" & Vars("截止日期") & "# and " & filter & ""

            Else
                strsql2 = "" & Vars("统计日期") & ">='" & Vars("起始日期") & "' and " & Vars("统计日期") & "<='" & Vars("截止日期") & "' and " & filter & ""
            End If

            '声明一个填充器
            filler = New Filler

            '先用CommandText指定SQL查询语句，用ExecuteReader获得第一个数据表
            cmd.CommandText = "SELECT * From {数据库} where " & "单据类型 Like '%入库%' and" & " " & strsql2 & ""
            dt = cmd.ExecuteReader()

            '将数据表设置到填充器中（进行填充）
            filler.SourceTable = dt
            ' Source and destination columns pair by position, so 单据类型 lands in 摘要 and 数量 in 入库数量;
            ' the outbound fill below maps the same fields into the 出库 columns and leaves out 批号.
            filler.SourceCols = "" & Vars("统计日期") & ",单据类型,数量,金额,计量单位,批号,单据编号"

            filler.DataTable = Foxtable.DataTables("报表")
            filler.DataCols = "" & Vars("统计日期") & ",摘要,入库数量,入库金额,计量单位,批号,单据编号"

            filler.Distinct = False
            filler.Fill()
            '重新指定命令的SQL语句，获取第二个数据表，
            cmd.CommandText = "SELECT * From {数据库} where " & "单据类型 Like '%出库%' and" & " " & strsql2 & ""
            dt = cmd.ExecuteReader()

            '重新将数据表设置到填充器中，继续填充
            filler.SourceTable = dt
            filler.SourceCols = "" & Vars("统计日期") & ",单据类型,数量,金额,计量单位,单据编号"
            filler.DataTable = Foxtable.DataTables("报表")
            filler.DataCols = "" & Vars("统计日期") & ",摘要,出库数量,出库金额,计量单位,单据编号"
            filler.Distinct = False
            filler.Fill()

            '进行分组设置 
            t.Sort = "" & Vars("统计日期") & ",入库数量,出库数量"  '设置排序，
            t.SubtotalGroups.Clear()
            t.GroupAboveData = False
            t.TreeVisible = False
            t.SpillNode = True
            '增加汇总行以进行汇总
            Dim g As SubtotalGroup

            ' The first group subtotals each period of the date column using the {0} caption; the
            ' second, grouped on "*", is captioned 总计. Both sum the four in/out columns.
            g = New SubtotalGroup
            g.Aggregate = Foxtable.AggregateEnum.Sum
            g.GroupOn = Vars("统计日期")
            g.TotalOn = "入库数量,入库金额,出库数量,出库金额"
            g.Caption = "{0}月 小计"
            g.DateGroup = 3
            t.SubtotalGroups.Add(g)

            g = New SubtotalGroup
            g.Aggregate = Foxtable.AggregateEnum.Sum
            g.GroupOn = "*"
            g.TotalOn = "入库数量,入库金额,出库数量,出库金额"
            g.Caption = "总计"
            t.SubtotalGroups.Add(g)

            t.Subtotal(False)  '进行汇总

            '计算单价
            Dim yqje, yqsl As Double
            ' Each row's closing balance is its inbound minus outbound plus the previous row's
            ' closing; from 75, a row with 20 in gives 95, and a following row with 30 out gives
            ' 65.
            For Each row In t.Rows
                ' Each movement row fills only the inbound or the outbound side, so adding both
                ' gives that side's price; for example, 500 over 50 gives 10. A row with no quantity
                ' (the carried-forward row) gets no price.
                If row.Item("入库数量") + row.Item("出库数量") <> 0 Then row.Item("单价") = (row.Item("入库金额") + row.Item("出库金额")) / (row.Item("入库数量") + row.Item("出库数量"))
                If row.Index = 0 Then
                    yqsl = row.Item("期末数量")
                    yqje = row.Item("期末金额")
                Else
                    row.Item("期末数量") = row.Item("入库数量") - row.Item("出库数量") + yqsl
                    row.Item("期末金额") = row.Item("入库金额") - row.Item("出库金额") + yqje
                    yqsl = row.Item("期末数量")
                    yqje = row.Item("期末金额")
                End If
            Next
            '将合计都为零的数据置空
            Dim i As Integer
            Dim col As Col
            ' Passing True makes the row count and indexing include subtotal rows, so zeros in
            ' those rows are blanked too.
            For i = 0 To t.Rows.Count(True) - 1
                row = t.Rows(i, True)
                For Each col In t.Cols
                    If col.IsNumeric AndAlso row.Item(col.Name) = "0" Then
                        row.Item(col.Name) = Nothing
                    End If
                Next
            Next
        End If

    End Sub


    Sub Click_8346974d(ByVal e As Foxtable.ControlEventArgs)

        Dim ps As Row

        ' With no current parent row, the save stops without a message.
        If Vars("父表t").current Is Nothing Then
            Exit Sub
        End If

        ps = Vars("父表t").current

        '判断是否为空，若为空给出提示
        Dim r As Row
        Dim c As Col
        ' The first visible, editable, empty cell aborts the save and names its column.
        For Each r In Vars("录入表").rows
            For Each c In Vars("录入表").cols
                If c.visible = True Then
                    If r.isnull(c.name) = True Then
                        If c.allowedit = True Then
                            MessageBox.Show("" & c.name & "为空,保存失败!")
                            Return
                        End If
                    End If
                End If
            Next
        Next


        ' Parent rows with a blank or null 单据类型 are deleted before the parent table is saved, then
        ' the child table is saved.
        Vars("父表dt").deletefor("单据类型='' Or 单据类型 Is Null")
        Vars("父表dt").Save()

        Vars("子表dt").save()

        MessageBox.Show("保存成功!")


    End Sub


    Sub TextChanged_83e4a967(ByVal e As Foxtable.ControlEventArgs)
        Dim tree As Foxtable.WinForm.TreeView = e.Form.Controls("TreeView1")
        Dim node As Foxtable.WinForm.TreeNode

        tree.CollapseAll() '折叠所有节点，初始化状态
        ' An empty search box leaves the tree fully collapsed.
        If e.Form.Controls("textbox1").text = Nothing Then tree.CollapseAll() : Exit Sub
        For Each node In tree.AllNodes
            '此时可能会找到多个节点，所以不能使用TreeNode.Selected属性
            '指定node选中
            If node.Text.IndexOf(e.Form.Controls("textbox1").text) = 0 Then

                tree.SelectedNode = node
            End If
        Next

    End Sub


    Sub Click_84dd6d9f(ByVal e As Foxtable.ControlEventArgs)
        '判断是否为空，若为空给出提示
        Dim r As Row
        Dim c As Col
        For Each r In Vars("录入表").rows
            For Each c In Vars("录入表").cols
                If c.visible = True Then
                    If r.isnull(c.name) = True Then
                        If c.allowedit = True Then
                            ' The message uses the clicked control's own text, so it reflects the
                            ' action that failed.
                            MessageBox.Show("" & c.name & "为空," & e.Sender.text & "失败!")
                            Return
                        End If
                    End If
                End If
            Next
        Next

        '业务性质的不同代表不同的窗体
        If Vars("业务性质") = "合同" Then
            ' Under Option Compare Text this comparison ignores case.
            Forms("合同信息").Open(Integer.MaxValue, Integer.MaxValue)
        Else
            Forms("工业单据信息").Open(Integer.MaxValue, Integer.MaxValue)
        End If
    End Sub


    Sub Click_8566054b(ByVal e As Foxtable.ControlEventArgs)
        Dim row As Row = Tables(e.Form.Name & "_table1").current

        ' The prompt shows the current row's value in the column whose name matches the form's
        ' name.
        Dim result As DialogResult = MessageBox.Show("再次确认是否删除" & e.Form.Name & "--" & row.Item(e.Form.Name) & "!", "提示", MessageBoxButtons.YesNo)
        If result = Windows.Forms.DialogResult.Yes Then
            Tables(e.Form.Name & "_table1").current.Delete()
            Return
        End If

    End Sub


    Sub Click_859420bc(ByVal e As Foxtable.ControlEventArgs)

        Dim row As Row = Vars("编辑表").current
        '弹出窗体是否删除
        Dim result As DialogResult = MessageBox.Show("确认是否删除!", "提示", MessageBoxButtons.YesNo)
        ' Confirmation comes before the lock check, so a locked row shows its message only after
        ' Yes is chosen.
        If result = Windows.Forms.DialogResult.No Then
            Return
        End If

        '检查该部门名称是否使用，如果使用不能删除，报提示
        If row.Locked = True Then
            MessageBox.Show("该部门名称已使用,不能删除!")
            Return
        End If

        row.Delete()

    End Sub

End Module
