' Button and text handlers for one form: they build a read-only cross-tab report of payment
' forecasts, filter the form's grid, delete rows, and save or delete header/detail documents. They
' share state through the global Vars store, which holds the date range, base filter, subject
' name, column name and table references. The report handler turns those values into a filter
' string, builds 统计表1, binds it to the form's table1 and adds a row total. The save and delete
' handlers save 父表dt before 子表dt, then reload 子表dt for the current header's 单据编号. Option Compare
' Text makes string comparisons here case-insensitive.
Option Compare Text
Imports Foxtable
Imports Foxtable.GlobalProperties

Partial Public Module UserCode

#Region "窗体6代码"


    'Click事件处理程序
    '说明：单击按钮时引发
    'Form：触发此事件的窗体
    Public Sub Click_4bfe5feb(ByVal e As Foxtable.ControlEventArgs)
        ' The SourceType of 数据库 sets the date literal syntax below: type 1 wraps dates in #…#,
        ' type 2 in single quotes.
        Dim dbTable As Foxtable.DataTable = GlobalProperties.DataTables("数据库")
        Vars("filter3") = "先按进度查询!"
        Vars("单据类型") = "开发付款预测"
        Dim str As String
        If Vars("截止日期") = Nothing Then
            MessageBox.Show("请设置起始日期和截止日期!")
        ElseIf e.Form.Controls("录入日期").checked = False AndAlso e.Form.Controls("发生日期").checked = False Then
            MessageBox.Show("选择日期类别!")
        Else
            ' Clamps the end date, so a 截止日期 later than 测试截止日期 is replaced by it before the filter
            ' is built.
            If Vars("截止日期") > Vars("测试截止日期") Then
                Vars("截止日期") = Vars("测试截止日期")
            End If
            If Not Vars("起始日期") Is Nothing Then
                If dbTable.SourceType = 1 Then
                    str = " and " & Vars("统计日期") & " >= #" & Vars("起始日期") & "#"
                ElseIf dbTable.SourceType = 2 Then
                    str = " and " & Vars("统计日期") & " >= '" & Vars("起始日期") & "'"
                End If
            End If
            If Not Vars("截止日期") Is Nothing Then
                If dbTable.SourceType = 1 Then
                    str = str & " and " & Vars("统计日期") & " <= #" & Vars("截止日期") & "#"
                ElseIf dbTable.SourceType = 2 Then
                    str = str & " and " & Vars("统计日期") & " <= '" & Vars("截止日期") & "'"
                End If
            End If
            If Vars("科目名称") = Nothing Then
                str = Vars("filter") & str
            Else
                ' Single quotes in the subject name are doubled so the LIKE literal stays closed.
                str = Vars("filter") & str & "And 科目名称 like '%" & CStr(Vars("科目名称")).Replace("'", "''") & "%'"
            End If

            Dim Table1 = GlobalProperties.Tables("" & e.Form.Name & "_table1")

            Dim builder As New SQLCrossTableBuilder("统计表1", "数据库") ' 交叉表名
            ' The builder's connection changes only when Vars("外部数据源") matches the name of an
            ' existing connection.
            For Each conn As Connection In GlobalProperties.Connections
                If Vars("外部数据源") = conn.Name Then
                    builder.ConnectionName = Vars("外部数据源")
                End If
            Next

            ' The upper bound is inclusive, so a 级数 of 2 adds the groups 科目名称0, 科目名称1 and 科目名称2.
            For i As Integer = 0 To Vars("级数")
                builder.HGroups.AddDef("科目名称" & i & "") ' 横向分组
            Next
            builder.VGroups.AddDef("地块名称") ' 纵向分组

            '金额从源表获取
            builder.Totals.AddDef("金额", False) ' 合计金额
            ' 设置筛选条件
            builder.Filter = "" & str & " And 单据类型='开发付款预测'"
            builder.Build()
            ' Binding happens after Build, because Build produces the 统计表1 DataTable.
            Table1.DataSource = GlobalProperties.DataTables("统计表1")

            GlobalProperties.DataTables("统计表1").AllowEdit = False
            ' 合计 is added after the build, so it is not one of the cross-tab's computed columns.
            GlobalProperties.DataTables("统计表1").DataCols.Add("合计", GetType(Double))


            For Each dr As Foxtable.DataRow In GlobalProperties.DataTables("统计表1").DataRows
                For Each dc As DataCol In GlobalProperties.DataTables("统计表1").DataCols
                    If dc.IsNumeric = True Then
                        dr("合计") = dr(dc.Name) + dr("合计")
                    End If
                Next
                dr("合计") = dr("合计") / 2
            Next

        End If

    End Sub


    'Click事件处理程序
    '说明：单击按钮时引发
    'Form：触发此事件的窗体
    Public Sub Click_4cc27891(ByVal e As Foxtable.ControlEventArgs)
        ' Locked rows cannot be deleted; any other row is deleted only after a Yes confirmation.
        Dim editrow As Row = Vars("编辑表").current
        If editrow Is Nothing Then Exit Sub
        If editrow.Locked = True Then
            MessageBox.Show("" & editrow(Vars("编辑名称")) & "已使用,不能删除")
            Exit Sub
        Else

            Dim rs As DialogResult
            rs = MessageBox.Show("再次确认是否删除公司名称--" & editrow(Vars("编辑名称")) & "!", "提示", MessageBoxButtons.YesNo)
            If rs = DialogResult.Yes Then
                Vars("编辑表").current.Delete()
                Exit Sub
            End If
        End If

    End Sub


    'TextChanged事件处理程序
    '说明：文本发生变化引发
    'Form：触发此事件的窗体
    Public Sub TextChanged_4d17ed1c(ByVal e As Foxtable.ControlEventArgs)
        ' Empty text clears the filter. Otherwise "ab" becomes "科目名称 Like '*ab*'" when
        ' Vars("窗口名称") is 科目名称.
        Dim str As String = e.Form.Controls("TextBox1").Text
        Dim tbl = GlobalProperties.Tables("" & e.Form.Name & "_table1")
        If str = "" Then
            tbl.Filter = ""
        Else
            str = "'*" & str.Replace("'", "''") & "*'"
            tbl.Filter = "" & Vars("窗口名称") & " Like " & str

        End If

    End Sub


    'Click事件处理程序
    '说明：单击按钮时引发
    'Form：触发此事件的窗体
    Public Sub Click_4d78a7fe(ByVal e As Foxtable.ControlEventArgs)
        ' 窗口名称 names the column that the list form works on. The trailing-backslash trim runs
        ' after Open returns.
        Vars("窗口名称") = "科目名称"

        Dim fm = GlobalProperties.Forms("变量_窗口名称")
        fm.Open(Integer.MaxValue, Integer.MaxValue) '弹出列表窗体
        Vars("科目名称") = Vars("科目名称").Trimend("\")
    End Sub


    'Click事件处理程序
    '说明：单击按钮时引发
    'Form：触发此事件的窗体
    Public Sub Click_4dd6a5be(ByVal e As Foxtable.ControlEventArgs)
        ' Deletes the grid's current row without confirmation, and does nothing when no row is
        ' selected.
        Dim editrow As Row = Tables(e.Form.Name & "_table1").current
        If editrow Is Nothing Then Exit Sub
        editrow.Delete()

    End Sub


    'Click事件处理程序
    '说明：单击按钮时引发
    'Form：触发此事件的窗体
    Public Sub Click_4f1538fd(ByVal e As Foxtable.ControlEventArgs)   '保存录入表单据
        Dim row2 As Row
        Dim column As Col
        If Vars("年") = Nothing Then
            MessageBox.Show("选择年!")
        ElseIf Vars("月") = Nothing Then
            MessageBox.Show("选择月!")
        Else
            ' This is only a warning; saving still continues.
            If Vars("父表t").Rows.count = 1 Then
                MessageBox.Show("本月只有一张单据")
            End If
            ' A visible, editable empty cell in any row stops the save before anything is written.
            For Each row2 In Vars("录入表")
                For Each column In Vars("录入表").cols
                    If (column.Visible = True And row2.IsNull(column.Name)) AndAlso column.AllowEdit = True Then     '单元格不允许为空
                        MessageBox.Show("" & column.Name & "为空")
                        Exit Sub
                    End If
                Next
            Next
            Vars("父表dt").Save()
            Vars("子表dt").Save()
            row2 = Vars("父表t").current
            If Not row2 Is Nothing Then
                ' Moves to the last header row, then reloads its details, filtered by 单据编号
                ' combined with Vars("filter").
                Vars("父表t").Position = Vars("父表t").Rows.Count - 1    '记录的标定到表格的最后一行
                row2 = Vars("父表t").current
                Vars("子表dt").LoadFilter = "[单据编号] = '" & Replace(row2("单据编号") & "", "'", "''") & "' and " & Vars("filter") & ""
                Vars("子表dt").Load()
            Else

                MessageBox.Show("本期无数据可查")
            End If

        End If
    End Sub


    'Click事件处理程序
    '说明：单击按钮时引发
    'Form：触发此事件的窗体
    Public Sub Click_500fca8e(ByVal e As Foxtable.ControlEventArgs)
        ' Repeat-fill is blocked only for the 存货名称 column of the current table's selected column.
        Dim tbl = GlobalProperties.CurrentTable
        Dim curCol = tbl.Cols(tbl.ColSel)
        Select Case curCol.Name
            Case "存货名称"
                MessageBox.Show("本列只能逐个输入,不能填充!")
            Case Else
                Foxtable.Syscmd.Edit.RepeatFill()
        End Select
    End Sub


    'Click事件处理程序
    '说明：单击按钮时引发
    'Form：触发此事件的窗体
    Public Sub Click_50b64f83(ByVal e As Foxtable.ControlEventArgs)
        If Vars("父表t").Current Is Nothing Then
            MessageBox.Show("没有选择单据")
            Exit Sub
        End If
        Dim row2 As Row
        Dim editrow As Row = Vars("父表t").Current
        Dim rs As DialogResult
        rs = MessageBox.Show("确认是否删除!", "提示", MessageBoxButtons.YesNo)
        If rs = DialogResult.Yes Then
            ' The details are loaded first so DeleteFor reaches all of them before the header row
            ' is deleted. The saves below run even when No is chosen.
            Vars("子表dt").LoadFilter = "[单据编号] = '" & Replace(editrow("单据编号") & "", "'", "''") & "' and " & Vars("filter") & ""
            Vars("子表dt").Load()
            Vars("子表dt").DeleteFor("[单据编号] = '" & Replace(editrow("单据编号") & "", "'", "''") & "' and " & Vars("filter") & "")
            editrow.Delete()
        End If

        Vars("父表dt").Save()
        Vars("子表dt").Save()
        row2 = Vars("父表t").current
        If Not row2 Is Nothing Then
            Vars("子表dt").LoadFilter = "[单据编号] = '" & Replace(row2("单据编号") & "", "'", "''") & "' and " & Vars("filter") & ""
            Vars("子表dt").Load()
        End If
    End Sub

#End Region

End Module
