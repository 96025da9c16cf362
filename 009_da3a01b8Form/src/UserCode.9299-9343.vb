' Event handlers for a Foxtable form. A check control stores its own name in Vars("统计日期"). A text
' box filters the grid named after the form plus "_table1". One button rebuilds the plot's tax
' payment forecast rows from its receipt forecasts. Another button shows the sum of the selected
' range. The forecast handler relies on Vars("filter"), Vars("地块名称") and Vars("外部数据源") being set
' beforehand.
Option Compare Text
Imports Foxtable
Imports Foxtable.GlobalProperties

Partial Public Module UserCode
	'控件[tabDefult]的单击事件。
	Public Sub Click_9299c833(ByVal e As ControlEventArgs)
		If e.Form.Controls(e.sender.name).checked = true Then
			Vars("统计日期") = e.sender.name
		End If
	End Sub

	'控件[TextBox1]的内容改变事件
	Public Sub TextChanged_92e6e2c7(ByVal e As ControlEventArgs)
		Dim Tbl As Table
		Dim MyFilter As String = e.Form.Controls("TextBox1").Text
		Tbl = Tables(e.Form.Name & "_table1")
		If MyFilter = "" Then
			Tbl.Filter = ""
		Else
			' Wraps the text in wildcards and doubles any quote, so ab'c becomes '*ab''c*' and
			' matches anywhere in the column named by Vars("窗口名称").
			MyFilter = "'" & "*" & MyFilter.Replace("'", "''") & "*" & "'"
			Tbl.Filter = Vars("窗口名称") & " Like " & MyFilter
		End If
	End Sub

	'控件[cbtnZL]的单击事件。
	Public Sub Click_931144ad(ByVal e As ControlEventArgs)
		Dim cmd As SQLCommand
		Dim c As Connection
		Dim dr As DataRow
		Dim dt As DataTable
		Dim Tbl As Table
		Dim cl As Col
		Dim Fr As Filler

		If e.Form.Controls("土地增值税").text=nothing then
			messagebox.show("先计算应交土地增值税!")
			exit Sub
		end if
		if e.Form.Controls("企业所得税").text=nothing then
			messagebox.show("先计算应交企业所得税!")
			exit Sub
		end if

		' Rows with no document type, and then the plot's earlier tax forecast rows, are loaded
		' and deleted, so a rerun does not duplicate forecasts.
		DataTables("数据库").LoadFilter="单据类型 is null"
		DataTables("数据库").Load(true)
		DataTables("数据库").DeleteFor("")

		DataTables("数据库").LoadFilter=vars("filter")&" And 地块名称='"&Replace(CStr(vars("地块名称")), "'", "''")&"' and 科目名称 like '%税费%' and 业务性质 like '%开发付款预测%'"
		DataTables("数据库").Load(true)
		DataTables("数据库").DeleteFor("")

		DataTables("税费名称").LoadFilter=vars("filter")&" And 地块名称='"&Replace(CStr(vars("地块名称")), "'", "''")&"'"
		DataTables("税费名称").Load(true)

		Tbl = Tables(e.Form.Name & "_table1")
		tbl.Sort=""
		For Each cl In tbl.Cols
			cl.Visible=false
		next
		tbl.Cols("科目名称").Visible=true
		tbl.Cols("金额").Visible=true
		tbl.Cols("季度").Visible=true

		cmd = New SQLCommand
		' The external source is used only when its name matches a defined connection; otherwise
		' the default one runs the query.
		For Each c In Foxtable.GlobalProperties.Connections
			If Vars("外部数据源") = c.Name Then
				cmd.ConnectionName = Vars("外部数据源")
			End If
		Next
		' Each expected receipt of the plot, with its amount and date, drives one forecast pass.
		cmd.CommandText = "SELECT 金额,日期 From {数据库} where " &vars("filter")&" And 地块名称='"&Replace(CStr(vars("地块名称")), "'", "''")&"' and 单据类型 like '%收款预测%'"
		dt = cmd.ExecuteReader()

		DataTables("数据库").StopRedraw()
		For Each dr In dt.DataRows
		
			' On each receipt pass, the filler adds one row per tax item, with the tax rate as 单价.
			fr=new filler
			fr.SourceTable =datatables("税费名称")
			Fr.SourceCols = "税费名称,税率"
			Fr.DataTable = datatables("数据库")   '将数据由数据表A填充到数据表B
			Fr.DataCols = "科目名称,单价"
			fr.Fill()
		
			' Every grid row takes the receipt's date, and its amount times the rate, e.g.
			' 1,000,000 × 0.05 = 50,000.
			for each r as row in tbl.rows
				r("日期")=dr("日期")
				r("地块名称")=vars("地块名称")
				r("数量")=dr("金额")
				r("金额")=r("数量")*r("单价")
				r("单据类型")="应交税费预测"
				r("业务性质")="开发付款预测"
			next
			DataTables("数据库").LoadFilter = "[_Identify] is null"
			DataTables("数据库").Load(true)
		Next
		DataTables("数据库").ResumeRedraw()

		DataTables("数据库").LoadFilter=vars("filter")&" And 地块名称='"&Replace(CStr(vars("地块名称")), "'", "''")&"' and 科目名称 like '%税费%' and 业务性质 like '%开发付款预测%'"
		DataTables("数据库").Load(true)

		' The latest-quarter row absorbs the remainder, e.g. a total of 900 less 700 already
		' forecast gives 200.
		dr=DataTables("数据库").Find(vars("filter")&" And 地块名称='"&Replace(CStr(vars("地块名称")), "'", "''")&"' and 科目名称 like '%土地增值税%' and 业务性质 like '%开发付款预测%'","季度 Desc",0)
		if dr is nothing then
		else
			dr("金额")=Nothing
			dr("金额")=e.Form.Controls("土地增值税").text-tbl.compute("sum(金额)", "科目名称 like '%土地增值税%' and 业务性质 like '%开发付款预测%'")
		end if
		dr=DataTables("数据库").Find(vars("filter")&" And 地块名称='"&Replace(CStr(vars("地块名称")), "'", "''")&"' and 科目名称 like '%企业所得税%' and 业务性质 like '%开发付款预测%'","季度 Desc",0)
		if dr is nothing then
		else
			dr("金额")=Nothing
			dr("金额")=e.Form.Controls("企业所得税").text-tbl.compute("sum(金额)", "科目名称 like '%企业所得税%' and 业务性质 like '%开发付款预测%'")
		end if
		DataTables("数据库").Save()

		tbl.Sort="季度"
	End Sub

	'控件[cbtnEx]的单击事件。
	Public Sub Click_93432e99(ByVal e As ControlEventArgs)
		Dim a As Double
		' Sums the cells of the current selection in the table held in Vars("录入表").
		a=Vars("录入表").Aggregate(AggregateEnum.Sum,Vars("录入表").TopRow,Vars("录入表").LeftCol,Vars("录入表").BottomRow,Vars("录入表").RightCol)
		Messagebox.show(a)
	End Sub


End Module
