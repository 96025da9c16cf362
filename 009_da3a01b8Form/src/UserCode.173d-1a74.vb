' Event handlers for a form's buttons and text boxes pass state to each other through the global
' Vars dictionary: filter text, table references and date bounds. One path validates date and plot
' choices, builds a WHERE text and produces a cross table of sales-receipt amounts with a per-row
' total. Other handlers save and reload parent and child document tables, export the form's grid
' to Excel, confirm deletes, and reload company, user and group tables for a typed company name.
' Keys such as "filter", "父表dt" and "编辑表" are read here but never assigned, so they need values
' before these handlers run.
Option Compare Text

Imports Foxtable
Imports Foxtable.GlobalProperties


Partial Public Module UserCode

    ''' <summary>
    ''' Each date clause begins with " and ", and strfilter3 starts as Nothing, which concatenates
    ''' as an empty string, so Vars("filter") must supply the leading condition that these clauses
    ''' extend.
    ''' </summary>
    Public Sub Click_173db9af(ByVal e As Foxtable.ControlEventArgs)
        Dim strfilter3 As String
        Dim ft As Table
        Dim cb As SQLCrossTableBuilder
        Dim r As Foxtable.DataRow
        Dim c As DataCol


        Dim conn As Connection
        Dim table As Foxtable.DataTable
        Dim i As Integer


        table = GlobalProperties.DataTables("数据库")
        Vars("filter3") = "先按进度查询!"

        Vars("单据类型") = "销售收款"

        If Vars("截止日期") = Nothing Then
            MessageBox.Show("请设置起始日期和截止日期!")
            Return
        ElseIf e.Form.Controls("录入日期").checked = False AndAlso e.Form.Controls("发生日期").checked = False Then
            MessageBox.Show("选择日期类别!")
            Return
        ElseIf Vars("地块名称") = Nothing Then
            MessageBox.Show("选择日期类别!")
            Return
        End If

        ' The end date is capped at Vars("测试截止日期") before it enters the filter.
        If Vars("截止日期") > Vars("测试截止日期") Then
            Vars("截止日期") = Vars("测试截止日期")
        End If
        If Vars("起始日期") IsNot Nothing Then

            ' Access dates take # delimiters and SQL Server dates take quotes; any other source
            ' type adds no date clause at all.
            If table.SourceType = SourceType.Access Then
                strfilter3 = strfilter3 & " and " & Vars("统计日期") & " >= #" & Vars("起始日期") & "#"
            ElseIf table.SourceType = SourceType.SqlClient Then
                strfilter3 = strfilter3 & " and " & Vars("统计日期") & " >= '" & Vars("起始日期") & "'"
            End If

        End If

        If Vars("截止日期") IsNot Nothing Then
            If table.SourceType = SourceType.Access Then
                strfilter3 = strfilter3 & " and " & Vars("统计日期") & " <= #" & Vars("截止日期") & "#"
            ElseIf table.SourceType = SourceType.SqlClient Then
                strfilter3 = strfilter3 & " and " & Vars("统计日期") & " <= '" & Vars("截止日期") & "'"
            End If

        End If

        If Vars("房产名称") = Nothing Then
            strfilter3 = Vars("filter") & strfilter3
        Else
            strfilter3 = Vars("filter") & strfilter3 & "And 房产名称 like '%" & Replace(Vars("房产名称"), "'", "''") & "%'"
        End If


        ft = GlobalProperties.Tables(e.Form.Name & "_table1")
        cb = New SQLCrossTableBuilder("统计表", "数据库")


        ' The connection name is set only when Vars("外部数据源") matches an existing connection;
        ' otherwise the builder keeps its default source.
        For Each conn In GlobalProperties.Connections
            If Vars("外部数据源") = conn.Name Then

                cb.ConnectionName = Vars("外部数据源")
            End If
        Next

        ' The loop bound is inclusive, so 级数 = 2 adds three row groups: 房产名称0, 房产名称1 and 房产名称2.
        For i = 0 To Vars("级数")
            cb.HGroups.AddDef("房产名称" & i & "")

        Next


        cb.VGroups.AddDef("地块名称")

        cb.Totals.AddDef("金额", False)


        cb.Filter = "" & strfilter3 & " And 单据类型='销售收款'"

        cb.Build()
        ft.DataSource = GlobalProperties.DataTables("统计表")
        GlobalProperties.DataTables("统计表").AllowEdit = False
        ' 合计 is added after Build, so it is the last column and is visited last in the inner loop.
        GlobalProperties.DataTables("统计表").DataCols.Add("合计", GetType(Double))

        For Each r In GlobalProperties.DataTables("统计表").DataRows
            For Each c In GlobalProperties.DataTables("统计表").DataCols


                If c.IsNumeric Then

                    ' Because 合计 is numeric, it is also added to itself. With amounts 10 and 20 it
                    ' first becomes 30, then doubles to 60 on its own turn, and the halving below
                    ' restores 30.
                    r("合计") = r(c.Name) + r("合计")

                End If

            Next
            r("合计") = r("合计") / 2

        Next

    End Sub

    ''' <summary>
    ''' The single-document notice only warns and does not stop the save. Saving happens only after
    ''' every visible, editable cell of 录入表 is non-empty, and the parent table is saved before the
    ''' child table.
    ''' </summary>
    Public Sub Click_1773b1f9(ByVal e As Foxtable.ControlEventArgs)
        Dim r As Row
        Dim c As Col

        If Vars("年") = Nothing Then
            MessageBox.Show("选择年!")
            Return
        ElseIf Vars("月") = Nothing Then
            MessageBox.Show("选择月!")
            Return

        End If
        If Vars("父表t").Rows.count = 1 Then
            MessageBox.Show("本月只有一张单据")

        End If

        For Each r In Vars("录入表")
            For Each c In Vars("录入表").cols
                If c.Visible And r.IsNull(c.Name) AndAlso c.AllowEdit Then

                    MessageBox.Show(c.Name & "为空")
                    Return
                End If

            Next

        Next
        Vars("父表dt").Save()
        Vars("子表dt").Save()
        ' The null test uses the current row before the move; the row is read again after Position
        ' is set to 0, so child rows are loaded for the first parent document.
        r = Vars("父表t").current
        If r IsNot Nothing Then
            Vars("父表t").Position = 0
            r = Vars("父表t").current
            Vars("子表dt").LoadFilter = "[单据编号] = '" & Replace(r.Item("单据编号"), "'", "''") & "' and " & Vars("filter") & ""
            Vars("子表dt").load()
        Else
            MessageBox.Show("本期无数据可查")

        End If

    End Sub

    Public Sub Click_17a62360(ByVal e As Foxtable.ControlEventArgs)
        Dim r, c, start, sheetCol As Integer
        Dim ft As Table
        Dim book As Foxtable.XLS.Book
        Dim Process As Foxtable.Process
        Dim sheet As Foxtable.XLS.Sheet

        ft = GlobalProperties.Tables(e.Form.Name & "_table1")
        ' Data rows start below the header rows that CreateSheetHeader writes, so row r of the
        ' grid lands at r + HeaderRows.
        start = ft.HeaderRows
        book = New Foxtable.XLS.Book

        '获取主Sheet
        sheet = book.Sheets(0)

        '在主Sheet中创建列标题
        ft.CreateSheetHeader(sheet, 0, 0, True)

        '将列逐一写入Sheet
        For c = 0 To ft.Cols.Count - 1
            If ft.Cols(c).Visible Then
                '将行逐一写入Sheet
                For r = 0 To ft.Rows.Count - 1
                    'Sheet的第0行是列标题，从第1行开始，所以要加上start
                    sheet(r + start, sheetCol).Value = ft(r, c, False)
                Next
                ' sheetCol advances only for visible columns, so hidden grid columns leave no gaps
                ' in the sheet.
                sheetCol = sheetCol + 1
            End If

        Next

        '保存并使用默认程序打开
        book.Save("c:\reports\test.xls")

        '使用Process.Start可以开启另一个进程，并使用默认程序打开文件
        Process = New Foxtable.Process
        Process.File = "c:\reports\test.xls"
        Process.Start()

    End Sub

    Public Sub Click_180438d0(ByVal e As Foxtable.ControlEventArgs)
        Dim r As Row

        r = Tables(e.Form.Name & "_table1").current
        If r Is Nothing Then Exit Sub
        Dim result As System.Windows.Forms.DialogResult
        ' The confirmation text reads the column named after the form itself.
        result = MessageBox.Show("再次确认是否删除" & e.Form.Name & "--" & r.Item(e.Form.Name) & "!", "提示", MessageBoxButtons.YesNo)
        If result = DialogResult.Yes Then
            Tables(e.Form.Name & "_table1").current.Delete()
        End If

    End Sub

    Public Sub Click_1876930a(ByVal e As Foxtable.ControlEventArgs)
        GlobalProperties.Forms("查找").Open(Integer.MaxValue, Integer.MaxValue)
    End Sub

    Public Sub TextChanged_1940ca0a(ByVal e As Foxtable.ControlEventArgs)

        ' 录入年月 must equal the year text followed directly by the month text, with no separator,
        ' and single quotes are doubled in both parts.
        Vars("父表dt").LoadFilter = "[单据类型] = '" & Vars("单据类型") & "' and " & Vars("filter") & " And [录入年月]='" & Replace(e.Form.Controls("录入年").text, "'", "''") & "" & Replace(e.Form.Controls("录入月").text, "'", "''") & "'"
        Vars("父表dt").load()
        Vars("父表t").sort = "单据编号"


    End Sub

    Public Sub Click_194bd5a1(ByVal e As Foxtable.ControlEventArgs)
        Dim r As Row
        r = Vars("编辑表").current
        If r Is Nothing Then Return
        ' Locked rows are reported as in use and are never deleted.
        If r.Locked Then
            MessageBox.Show(r.Item(Vars("窗口名称")) & ",已使用,不能删除!")

            Return
        End If
        Dim result As System.Windows.Forms.DialogResult
        result = MessageBox.Show("再次确认是否删除" & Vars("窗口名称") & "--" & r.Item(Vars("窗口名称")) & "!", "提示", MessageBoxButtons.YesNo)
        If result = DialogResult.Yes Then
            Vars("编辑表").current.Delete()
        End If

    End Sub

    Public Sub Click_19e22fc6(ByVal e As Foxtable.ControlEventArgs)
        Syscmd.Edit.Redo()
    End Sub

    ''' <summary>
    ''' All three tables are reloaded with the same typed company name, and user rows are limited to
    ''' the one named 管理员.
    ''' </summary>
    Public Sub TextChanged_1a74aaa7(ByVal e As Foxtable.ControlEventArgs)
        Dim dt As Foxtable.DataTable
        dt = GlobalProperties.DataTables("用户管理")
        dt.LoadFilter = "[公司名称] = '" & Replace(e.Form.Controls("公司名称").text, "'", "''") & "' and 用户姓名='管理员'"
        dt.Load(True)
        dt = Nothing
        dt = GlobalProperties.DataTables("公司名称")
        dt.LoadFilter = "[公司名称] = '" & Replace(e.Form.Controls("公司名称").text, "'", "''") & "'"
        dt.Load(True)
        dt = Nothing
        dt = GlobalProperties.DataTables("用户分组")
        dt.LoadFilter = "[公司名称] = '" & Replace(e.Form.Controls("公司名称").text, "'", "''") & "'"
        dt.Load(True)
        dt = Nothing
        Dim r As Row
        ' Until the text names a company (e.g. while it is typed) no row is loaded and nothing is set.
        If GlobalProperties.Tables("公司名称").Rows.Count = 0 Then Exit Sub
        ' Only the first matching company row supplies the division option and industry values.
        r = GlobalProperties.Tables("公司名称").Rows(0)
        Vars("事业部选项") = r.Item("事业部")
        Vars("行业") = r.Item("行业")


    End Sub

    Public Sub MouseEnter_1a74aaa7(ByVal e As Foxtable.ControlEventArgs)
        ' This widens the 公司名称 load to every row with a non-null name, undoing the narrow filter
        ' that the text-changed handler applies.
        Dim dt As Foxtable.DataTable
        dt = GlobalProperties.DataTables("公司名称")
        dt.LoadFilter = "[公司名称] is not null"
        dt.Load(True)
        dt = Nothing
    End Sub

End Module
