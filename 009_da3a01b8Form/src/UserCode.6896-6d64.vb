' Event handlers for a form that shows the grid named after the form plus "_table1". The handlers
' filter the grid by keyword, delete the current row, print the grid as paged tables and build a
' cross table of payments by subject and period. They share state through Vars, including the date
' range, the column names, the source filter, the external connection and the grid stored at load
' time. AfterLoad must run first, because the Click handler for column widths reads Vars("编辑表").
' Option Compare Text makes the Like tests on column names case-insensitive.
Option Compare Text
Imports Foxtable
Imports C1.C1Preview

Partial Module UserCode

	Sub TextChanged_68964bc5(ByVal e As Foxtable.ControlEventArgs)
		Dim strValue As String = e.Form.Controls("TextBox1").Text
		Dim strFilter As String
		Dim tb As Table = Tables(e.Form.Name & "_table1") '此处的表格控件名大小写要和设置窗体设计时的一致
		If strValue = "" Then
			tb.Filter = "" '/如果关键字为空，则还原过滤条件
		Else
			' The keyword is wrapped in * wildcards and quotes, so a row matches when the column
			' named by Vars("窗口名称") contains it anywhere.
			strValue = "'*" & strValue & "*'"
			strFilter = "" & Vars("窗口名称") & " Like " & strValue '/设置过滤条件(与模糊匹配)
			tb.Filter = strFilter
		End If
	End Sub

	Sub Click_68a9fc1b(ByVal e As Foxtable.ControlEventArgs)
		Forms("打印设置").Open(Int32.MaxValue, Int32.MaxValue)

	End Sub

	Sub Click_69b5a4c2(ByVal e As Foxtable.ControlEventArgs)

	End Sub

	Sub Click_6a08c7bc(ByVal e As Foxtable.ControlEventArgs)
		'创建打印对象
		Dim doc As New PrintDoc

		'获取表格
		Dim tb As Table = Tables(e.Form.Name & "_table1") '此处的表格控件名大小写要和设置窗体设计时的一致

		'设置每页明细行数
		Dim rowsPerPage As Integer = 20

		' The page count is rounded up, so the last page can be partial. With 45 rows,
		' Ceiling(2.25) = 3 pages. Page 2 shows rows 40 to 44 in table rows 1 to 5, because table
		' row 0 holds the header.
		For i As Integer = 0 To Math.Ceiling(tb.Rows.Count / rowsPerPage) - 1
			Dim rtb As New RenderTable()
			rtb.Style.GridLines.All = New LineDef(System.Drawing.Color.Gray)
			rtb.CellStyle.Spacing.All = 1
			'创建表头
			For k As Integer = 0 To tb.Cols.Count - 1
				rtb.Cells(0, k).Text = tb.Cols(k).Caption
				For j As Integer = i * rowsPerPage To Math.Min(tb.Rows.Count - 1, (i + 1) * rowsPerPage - 1)
					' Columns whose names contain 金额 or 合计 are right-aligned with two decimals.
					' Columns containing 累计 get the same format, and all other columns are centred
					' as raw values.
					If tb.Cols(k).Name Like "*金额*" OrElse tb.Cols(k).Name Like "*合计*" Then
						rtb.Cells(j - i * rowsPerPage + 1, k).Style.TextAlignVert = AlignVertEnum.Center
						rtb.Cells(j - i * rowsPerPage + 1, k).Style.TextAlignHorz = AlignHorzEnum.Right
						rtb.Cells(j - i * rowsPerPage + 1, k).Text = Format(tb.Rows(j)(k), "#,##0.00")
					ElseIf tb.Cols(k).Name Like "*累计*" Then
						rtb.Cells(j - i * rowsPerPage + 1, k).Style.TextAlignVert = AlignVertEnum.Center
						rtb.Cells(j - i * rowsPerPage + 1, k).Style.TextAlignHorz = AlignHorzEnum.Right
						rtb.Cells(j - i * rowsPerPage + 1, k).Text = Format(tb.Rows(j)(k), "#,##0.00")
					Else
						rtb.Cells(j - i * rowsPerPage + 1, k).Style.TextAlignVert = AlignVertEnum.Center
						rtb.Cells(j - i * rowsPerPage + 1, k).Style.TextAlignHorz = AlignHorzEnum.Center
						rtb.Cells(j - i * rowsPerPage + 1, k).Text = tb.Rows(j)(k)
					End If
				Next
			Next
			'设置分页
			If i < Math.Ceiling(tb.Rows.Count / rowsPerPage) - 1 Then rtb.BreakAfter = BreakEnum.Page
			' The page break is set after every table but the last, so no blank page trails the
			' document.
			doc.Body.Children.Add(rtb)
		Next

		'预览
		doc.Preview()

	End Sub

	Sub Click_6a099606(ByVal e As Foxtable.ControlEventArgs)
		Forms("帮助").Open(Int32.MaxValue, Int32.MaxValue)

	End Sub

	Sub Click_6b174ee3(ByVal e As Foxtable.ControlEventArgs)
		' Nothing is deleted when the current table has no current row.
		If CurrentTable.Current Is Nothing Then Exit Sub
		CurrentTable.Current.Delete()
	End Sub

	Sub Click_6bad1389(ByVal e As Foxtable.ControlEventArgs)
		Dim dt As Foxtable.DataTable = DataTables("数据库")
		Vars("filter3") = Nothing
		Vars("单据类型") = "开发付款"
		'根据时间条件筛选
		If Vars("截止日期") = Nothing Then
			MessageBox.Show("请设置起始日期和截止日期!")
		Else
			If e.Form.Controls("录入日期").checked = False AndAlso e.Form.Controls("发生日期").checked = False Then
				MessageBox.Show("选择日期类别!")
			ElseIf e.Form.Controls("jd年").checked = False _
				AndAlso e.Form.Controls("jd年月").checked = False _
				AndAlso e.Form.Controls("jd季度").checked = False Then
				MessageBox.Show("选择进度!")
			ElseIf Vars("地块名称") = Nothing Then
				MessageBox.Show("选择地块名称!")
			Else
				'日期赋值
				If Vars("截止日期") > Vars("测试截止日期") Then
					' The end date is clamped to 测试截止日期, so the range never goes past it.
					Vars("截止日期") = Vars("测试截止日期")
				End If
				Dim Filter9 As String
				If Vars("起始日期") IsNot Nothing Then

					' OleDb dates take # delimiters and SQL Server dates take quotes. For any
					' other source type, no date condition is added.
					If dt.SourceType = Foxtable.DataTableSourceTypeEnum.OleDb Then
						Filter9 = " and " & Vars("统计日期") & " >= #" & Vars("起始日期") & "#"
					ElseIf dt.SourceType = Foxtable.DataTableSourceTypeEnum.SqlServer Then
						Filter9 = " and " & Vars("统计日期") & " >= '" & Vars("起始日期") & "'"
					End If

				End If

				If Vars("截止日期") IsNot Nothing Then

					If dt.SourceType = Foxtable.DataTableSourceTypeEnum.OleDb Then
						Filter9 = Filter9 & " And " & Vars("统计日期") & " <= #" & Vars("截止日期") & "#"
					ElseIf dt.SourceType = Foxtable.DataTableSourceTypeEnum.SqlServer Then
						Filter9 = Filter9 & " and " & Vars("统计日期") & " <= '" & Vars("截止日期") & "'"
					End If
				End If

				'根据科目名称筛选
				If Vars("科目名称") = Nothing Then
					' Each date part starts with " and ", so it joins onto the base filter taken
					' from Vars("filter").
					Filter9 = Vars("filter") & Filter9
				Else
					Filter9 = Vars("filter") & Filter9 & "And 科目名称 like '%" & CStr(Vars("科目名称")).Replace("'", "''") & "%'"
				End If
				'获取进度
				Dim c As WinForm.RadioButton = Nothing
				For Each ctrl As WinForm.Control In e.Form.Controls
					If TypeOf ctrl Is WinForm.RadioButton Then
						c = ctrl
						If c.Checked Then
							If c.Name Like "jd*" Then
								' The period column is built from the first two characters of 统计日期
								' and the radio button name without its "jd" prefix. If 统计日期 holds
								' 发生日期 and jd年月 is checked, the result is 发生年月.
								Vars("进度") = Vars("统计日期").SubString(0, 2) & c.Name.Substring(2)
							End If
						End If
					End If
				Next

				Dim tb1 As Table = Tables(e.Form.Name & "_table1")
				Dim csb As New Foxtable.SQLCrossTableBuilder("统计表1", "数据库")
				'处理外部数据源
				Dim con As Foxtable.Connection
				' The external connection is used only when its name matches a defined connection.
				For Each con In Foxtable.GlobalProperties.Connections
					If Vars("外部数据源") = con.Name Then
						csb.ConnectionName = Vars("外部数据源")
					End If
				Next

				Dim i As Integer
				' The loop is inclusive, so a 级数 of 2 adds three row groups, 科目名称0 to 科目名称2.
				For i = 0 To Vars("级数")
					csb.HGroups.AddDef("科目名称" & i & "")

				Next

				csb.VGroups.AddDef("" & Vars("进度") & "")  '加入垂直分组的列，这里是按进度分组
				csb.Totals.AddDef("金额", False)  '加入统计列,这里是金额
				' Single quotes in the plot name are doubled so they cannot end the SQL literal.
				csb.Filter = Filter9 & " And 地块名称='" & CStr(Vars("地块名称")).Replace("'", "''") & "' and 单据类型='开发付款'"

				'执行跨表分组获取一个DataTable而不修改原数据表
				csb.Build()
				'将分组结果加入到Table中
				tb1.DataSource = DataTables("统计表1")
				'排序 
				Tables("统计表1").Sort = "科目名称0  DESC"
				DataTables("统计表1").AllowEdit = False

				'累计totals
				DataTables("统计表1").DataCols.Add("合计", GetType(Global.System.Double))

				' Every numeric column, including 合计 itself, is added into 合计 for each row, and
				' the sum is then halved.
				For Each dr As Foxtable.DataRow In DataTables("统计表1").DataRows

					For Each dc As DataCol In DataTables("统计表1").DataCols
						'只对数值列进行判断
						If dc.IsNumeric Then
							dr("合计") = dr(dc.Name) + dr("合计")
						End If
					Next
					dr("合计") = dr("合计") / 2
				Next
				'自动设置列宽
				tb1.AutoSizeCols()
				' Freezing 级数 + 1 columns keeps every subject-level column visible while
				' scrolling.
				tb1.Cols.Frozen = Vars("级数") + 1

			End If
		End If

	End Sub

	Sub AfterLoad_6d4bccd2(ByVal e As Foxtable.FormEventArgs)
		' The grid and form name are stored in Vars for later handlers, such as the column-width
		' button.
		Vars("编辑表") = Tables(e.Form.Name & "_table1") '此处的表格控件名大小写要和设置窗体设计时的一致
		Vars("编辑名称") = e.Form.Name
		' Both lookup tables are reloaded with the same filter the statistics use.
		DataTables("用户分组").LoadFilter = Vars("filter")
		DataTables("用户分组").Load(True)
		DataTables("事业部").LoadFilter = Vars("filter")
		DataTables("事业部").Load(True)
		If Vars("事业部选项") = True Then
			Vars("编辑表").cols("事业部").visible = True
		Else
			Vars("编辑表").cols("事业部").visible = False
		End If
		Dim sql As New SQLCommand
		Dim drs As Foxtable.DataRow
		For Each c As Foxtable.Connection In Foxtable.GlobalProperties.Connections
			If Vars("外部数据源") = c.Name Then
				sql.ConnectionName = Vars("外部数据源")
			End If
		Next

		sql.CommandText = "SELECT DISTINCT 部门名称 From {业务员}"

		Dim dt As Foxtable.DataTable = sql.ExecuteReader()
		' Rows whose department appears in the 业务员 table are locked, and all other rows are
		' unlocked.
		For Each row1 As Foxtable.Row In Vars("编辑表").Rows
			drs = dt.Find("部门名称= '" & row1("部门名称") & "'", "", 0)
			If drs IsNot Nothing Then
				row1.Locked = True
			Else
				row1.Locked = False
			End If
		Next
		Vars("编辑表").autosizecols()
	End Sub

	Sub Click_6d4bccd2(ByVal e As Foxtable.ControlEventArgs)
		Vars("编辑表").autosizecols()
	End Sub

	Sub BeforeClose_6d64a389(ByVal e As Foxtable.FormEventArgs)
		' The rows of 临时表 are cleared each time the form closes.
		DataTables("临时表").DataRows.Clear()
	End Sub
End Module
