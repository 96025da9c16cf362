' Event handlers for several Foxtable forms, which share state through the global Vars dictionary.
' The print handler pads the entry table with blank rows, makes the last row a total row and
' builds one page per rows-per-page slice, each with a header block, a detail grid and the amount
' in words. After the preview it deletes the blank and total rows through Vars("子表dt"). Other
' handlers toggle foreign-currency columns, reload filtered tables, de-duplicate and save lookup
' tables, void the current record, and fill a scratch table from an optional external connection
' when a query form loads.
Option Compare Text
Imports Foxtable
Imports Foxtable.GlobalProperties
Imports Foxtable.ChineseFunctions
Imports C1.C1Preview
Partial Public Module UserCode

    '= Click_6d76bdeb 打印
    Public Sub Click_6d76bdeb(ByVal e As ControlEventArgs)
        Dim t As Table = Vars("录入表")
        Dim pr As Row = Tables("打印设置").Rows(0)
        Dim doc As New PrintDoc     '定义打印报表
        Dim tab1 As New RenderTable
        Dim logoRenderText As New RenderText
        Dim rt4 As New RenderText
        '设置上下边距
        doc.PageSetting.TopMargin = 35
        doc.PageSetting.BottomMargin = 160
        '设置横向打印
        If Vars("横向打印") = True Then
            doc.PageSetting.Landscape = True
        Else
            doc.PageSetting.Landscape = False
        End If
        '设置左右边距
        Dim value As Integer = Vars("左边距")
        doc.PageSetting.LeftMargin = value
        value = Vars("右边距")
        doc.PageSetting.RightMargin = value
        '求出每页行数
        Dim v As Integer = Vars("每页行数")
        If v = 0 Or pr("行高") = 0 Then     '如果没有设置每页行数就提示
            MessageBox.Show("请先在打印设置里设置打印行数和行高!")
            Return
        End If
        ' Pads the table with blank rows up to the rows-per-page count (at least one row), so the
        ' last row becomes the total row and the page is filled.
        t.AddNew(Math.Max(Vars("每页行数") - t.Rows.Count, 1))
        Dim r As Row = t.Rows(t.Rows.Count - 1)
        r("科目名称") = "合计"
        r("数量") = t.Compute("sum(数量)")
        r("金额") = t.Compute("sum(金额)")
        '遍历所有行创建每页
        Dim r1 As Integer
        ' The page count is the visible row count divided by the rows per page, rounded up. For
        ' example, 23 rows with v = 10 give 3 pages, so r1 runs from 0 to 2.
        For r1 = 0 To Math.Ceiling(t.Rows.Count(True) / v) - 1
            Dim c As Integer = 0
            ' Both title texts are created fresh on each page so that each page gets its own body
            ' elements. They are placed at the configured top margin.
            logoRenderText = New RenderText
            logoRenderText.Style.FontBold = True
            logoRenderText.Style.FontSize = 24
            logoRenderText.Style.TextAlignHorz = AlignHorzEnum.Center
            logoRenderText.Style.Spacing.Bottom = 3
            value = Vars("上边距")
            logoRenderText.Y = value
            doc.Body.Children.Add(logoRenderText)
            rt4 = New RenderText
            rt4.Style.FontBold = True
            rt4.Style.FontSize = 24
            rt4.Style.TextAlignHorz = AlignHorzEnum.Center
            rt4.Style.Spacing.Bottom = 3
            value = Vars("上边距")
            rt4.Y = value
            doc.Body.Children.Add(rt4)
            ' rd starts as the parent's current row, which supplies the header fields. The detail
            ' loop reuses it for data rows, and it is reset at the end of the page.
            Dim rd As Row = Vars("父表t").current
            Dim rowPrint As RenderText = New RenderText
            '在头部加上单位名称
            If Vars("单据类型") Like "*入库*" Then
                rowPrint.Text = "送货单位:" & rd("单位名称") & ""
            End If
            If Vars("单据类型") Like "*出库*" Then
                rowPrint.Text = "收货单位:" & rd("单位名称") & ""
            End If
            rowPrint.Style.FontBold = False
            rowPrint.Style.FontSize = 12
            rowPrint.Style.TextAlignHorz = AlignHorzEnum.Left
            rowPrint.Style.Spacing.Bottom = 10
            rowPrint.Y = "prev.top+15"
            doc.Body.Children.Add(rowPrint)
            rowPrint = New RenderText
            rowPrint.Text = "地址:" & rd("送货地点") & ""
            rowPrint.Style.FontBold = False
            rowPrint.Style.FontSize = 12
            rowPrint.Style.TextAlignHorz = AlignHorzEnum.Left
            rowPrint.Style.Spacing.Bottom = 6
            rowPrint.Y = "prev.top+6"
            doc.Body.Children.Add(rowPrint)
            tab1 = New RenderTable    '创建内容表格
            tab1.Y = "prev.Top+Prev.Height-4"
            '遍历录入表的所有行
            Dim i As Integer
            ' The slice runs from r1*v to whichever comes first, the page's last slot or the last
            ' visible row. For the last of 23 rows with v = 10, that is rows 20 to 22.
            For i = r1 * v To Math.Min((r1 + 1) * v - 1, t.Rows.Count(True) - 1)
                rd = t.Rows(i, True)
                Dim col As Integer = 0
                '遍历所有列
                For Each tc As Col In t.Cols
                    If tc.Visible Then
                        '设置文本对齐方式
                        tab1.Style.TextAlignHorz = AlignHorzEnum.Center
                        tab1.Style.TextAlignVert = AlignVertEnum.Center
                        Dim ColName As String
                        ' Column names starting with 辅助 lose those two leading characters in the
                        ' header cell. Other names are shown as they are.
                        If tc.name Like "辅助*" Then
                            ColName = tc.name.Remove(0, 2)
                        Else
                            ColName = tc.name
                        End If
                        tab1.Cells(0, col).Text = ColName
                        If tc.IsNumeric Then      '如果是数字则设置右对齐
                            If Not rd.IsNull(tc.Name) Then
                                ' Row 0 of the grid holds the headers, so data row i goes to grid
                                ' row i+1-v*r1. For example, with v = 10, i = 12 on page 1 lands
                                ' in grid row 3.
                                tab1.Cells(i + 1 - v * r1, col).Style.TextAlignVert = AlignVertEnum.Center
                                tab1.Cells(i + 1 - v * r1, col).Style.TextAlignHorz = AlignHorzEnum.Right
                                If IsNumeric((rd(tc.Name)).ToString) Then
                                    ' A nonzero 金额 gets thousands separators and two decimals, so
                                    ' 12345.5 becomes "12,345.50". A zero numeric value leaves its
                                    ' cell blank.
                                    If rd(tc.Name) <> 0 And tc.Name = "金额" Then
                                        tab1.Cells(i + 1 - v * r1, col).Text = Format(rd(tc.Name), "#,##0.00")
                                    End If
                                    If rd(tc.Name) <> 0 And Not tc.Name = "金额" Then
                                        tab1.Cells(i + 1 - v * r1, col).Text = Format(rd(tc.Name), "")
                                    End If
                                Else
                                    tab1.Cells(i + 1 - v * r1, col).Text = ((rd(tc.Name)).ToString)
                                End If

                            End If
                        Else
                            tab1.Cells(i + 1 - v * r1, col).Style.TextAlignVert = AlignVertEnum.Center
                            tab1.Cells(i + 1 - v * r1, col).Style.TextAlignHorz = AlignHorzEnum.Center
                            tab1.Cells(i + 1 - v * r1, col).Text = rd(tc.Name)
                        End If
                        ' Each printed column's width is read from the print-settings row, from
                        ' the column with the same name as the table column.
                        Dim value1 As Integer = pr(tc.Name)
                        tab1.Cols(col).Width = value1
                        col += 1
                    End If

                Next
                Dim value2 As Integer = pr("行高")
                tab1.Rows(c).Height = value2
                tab1.Rows(c + 1).Height = value2
                c += 1
                ' One extra narrow column follows the printed columns, and its cell in grid row 1
                ' spans down by the rows-per-page count.
                tab1.Cols(col).Width = 15
                tab1.Cells(1, col).SpanRows = Vars("每页行数")
                Dim rr As Row = t.Rows(t.Rows.Count(True) - 1, True)
                ' The amount-in-words row sits one past this page's rows and spans every printed
                ' column. It reads 金额 from the last row, which is the total row.
                tab1.Cells(Math.Min(v, t.Rows.Count(True) - v * r1) + 1, 0).SpanCols = col
                '将合计金额换算成中文
                tab1.Cells(Math.Min(v, t.Rows.Count(True) - v * r1) + 1, 0).Text = "大写:" & CUMoney(rr("金额")) & ""
                ' The amount-in-words row takes the same configured height as the data rows.
                tab1.Rows(Math.Min(v, t.Rows.Count(True) - v * r1) + 1).Height = value2
            Next
            doc.Body.Children.Add(tab1)
            rd = Vars("父表t").current
            '生成页眉页脚
            Dim tab2 As New RenderTable
            tab2.Cells(0, 1).Text = "日期:" & rd("日期")
            tab2.Cols(0).Style.TextAlignHorz = AlignHorzEnum.Left
            tab2.Cols(1).Style.TextAlignHorz = AlignHorzEnum.Right
            tab2.CellStyle.Spacing.Bottom = 0.5
            tab2.Style.FontSize = 11
            ' The page header shows the parent row's date, right-aligned in column 1. The footer
            ' is an empty 9-point table.
            doc.PageHeader = tab2
            tab2 = New RenderTable
            tab2.CellStyle.Spacing.Bottom = 0.5
            tab2.Style.FontSize = 9
            doc.PageFooter = tab2
            tab1 = New RenderTable
            ' A page break is set after every page but the last, so no blank page is added at the
            ' end.
            If r1 < Math.Ceiling(t.Rows.Count(True) / v) - 1 Then
                tab1.BreakAfter = BreakEnum.Page
            End If
            doc.Body.Children.Add(tab1)
        Next

        '浏览并打印
        doc.PrinterName = Vars("打印机")
        doc.Preview()
        '最后删除子表的合计行
        Vars("子表dt").DeleteFor("[科目名称] is null or [科目名称]='合计'")
    End Sub
    '= CheckedChanged_6f94a21e 外币结算
    Public Sub CheckedChanged_6f94a21e(ByVal e As ControlEventArgs)
        Dim t = Tables(e.Form.Name & "_table1")
        ' The checkbox shows or hides the three foreign-currency columns together.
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
    '= TextChanged_6fa84a75 用户分组
    Public Sub TextChanged_6fa84a75(ByVal e As ControlEventArgs)
        Dim dt = DataTables("用户管理")
        ' The user list is reloaded for the chosen company and group, with single quotes doubled
        ' inside the literals. The first list item is then selected when the list is not empty.
        dt.LoadFilter = "[公司名称] = '" & Replace(CStr(e.Form.Controls("公司名称").text), "'", "''") & "' and [用户分组] = '" & Replace(CStr(e.Form.Controls("用户分组").text), "'", "''") & "'"
        dt.Load(True)
        Dim lst As Foxtable.WinForm.ListBox = e.Form.Controls("ListBox1")
        If lst.Items.Count > 0 Then
            lst.SelectedIndex = 0
        End If

    End Sub
    '= TextChanged_6fab8d38 条件改变
    Public Sub TextChanged_6fab8d38(ByVal e As ControlEventArgs)
        ' 年 and 月 text are joined with nothing between to match [录入年月]. Quotes are doubled for the
        ' filter literal.
        Vars("父表dt").LoadFilter = "[单据类型] = '" & Vars("单据类型") & "' and " & Vars("filter") & " And [录入年月]='" & Replace(CStr(e.Form.Controls("年").text), "'", "''") & "" & Replace(CStr(e.Form.Controls("月").text), "'", "''") & "'"
        Vars("父表dt").Load()
        ' After the reload, the parent rows are sorted by document number.
        Vars("父表t").sort = "单据编号"
    End Sub
    '= Click_6fb027ea 打印设置
    Public Sub Click_6fb027ea(ByVal e As ControlEventArgs)
        Forms("打印设置").Open()
    End Sub

    '= Click_705cb13d 去掉空格并保存
    Public Sub Click_705cb13d(ByVal e As ControlEventArgs)
        Dim dt As Foxtable.DataTable = DataTables(e.Form.Name)
        Dim num = 0
        ' Row count must equal the number of unique values; any duplicate blocks the save. Values
        ' count as they are saved: without their spaces, and blank ones (dropped below) not at all.
        Dim uv As New List(Of String)
        ' Only non-blank values are counted, and values that are the same once spaces are removed
        ' count once. For example, "A B" and "AB" give num = 1 against a row count of 2, which
        ' blocks the save.
        For Each s As String In dt.GetUniqueValues("Trim(" & e.Form.Name & ") <> ''", e.Form.Name)
            If Not uv.Contains(s.Replace(" ", "")) Then num += 1
            uv.Add(s.Replace(" ", ""))
        Next
        If dt.Compute("count(" & e.Form.Name & ")", "Trim(" & e.Form.Name & ") <> ''") <> num Then
            MessageBox.Show(e.Form.Name & "重复,不能保存!")
        Else
            ' Rows whose value contains both 个 and 体 are deleted before the save.
            dt.DeleteFor("" & e.Form.Name & " Like '%个%' and " & e.Form.Name & " like '%体%'")
            Dim tb As Table = Vars("编辑表")
            Dim r As Row

            For Each r In tb.Rows
                For Each tc As Col In tb.Cols
                    If Not tc.IsNumeric Then
                        ' Spaces are stripped from every non-numeric cell of the edit table, which
                        ' matches how the duplicate check compared values.
                        r(tc.Name) = r(tc.Name).Replace(" ", "")
                    End If

                Next
            Next
            ' Rows left with a null value in the form's column are removed, so the save writes
            ' only filled rows.
            DataTables(e.Form.Name).DeleteFor("[" & e.Form.Name & "] Is null")
            DataTables(e.Form.Name).Save()
        End If

    End Sub
    '= Click_70e9f1ee 删除空白行
    Public Sub Click_70e9f1ee(ByVal e As ControlEventArgs)
        ' Any row missing one of the six required fields is deleted, and the rest are saved.
        DataTables("资金库").DeleteFor("项目名称 is null or 结算方式 is null or 事业部 is null or 单位名称 is null or 发生日期 is null or 金额 is null")
        DataTables("资金库").Save()
    End Sub
    '= Click_72039628 作废
    Public Sub Click_72039628(ByVal e As ControlEventArgs)
        ' With no current row, nothing is marked. Otherwise the row is flagged as 作废 and the void
        ' marker control is shown.
        If Vars("父表t").current Is Nothing Then
        Else
            Vars("父表t").current("作废") = "是"
            e.Form.Controls("作废").visible = True
        End If
    End Sub
    '= AfterLoad_726186d6 窗体加载时
    Public Sub AfterLoad_726186d6(ByVal e As FormEventArgs)
        Dim tb As Table = Tables(e.Form.Name & "_table1")
        ' The scratch table is emptied first, so the fill below does not add to rows from an
        ' earlier load.
        DataTables("临时表").DeleteFor("")
        Vars("查询表") = tb
        Vars("查询窗口") = e.Form.Name
        ' The edit name is the form name without its first three characters. It serves as both the
        ' table name and the column name below.
        Vars("编辑名称") = e.Form.Name.Remove(0, 3)
        Dim t1 As Table = Tables(e.Form.Name & "_table1")
        Dim r As Row = Vars("父表t").current
        '测试外部数据源是否在连接列表中
        Dim Cmd As SQLCommand = New SQLCommand
        ' The external connection is used only when its name is in the connection list. Otherwise
        ' the command keeps its default connection.
        For Each cn As Connection In Connections
            If Vars("外部数据源") = cn.Name Then
                Cmd.connectionName = Vars("外部数据源")
            End If
        Next

        '准备SQLCommand
        Cmd.commandText = "Select * From {" & Vars("编辑名称") & "} where " & Vars("filter") & ""
        '执行SQL语句并获取数据
        Dim dt As Foxtable.DataTable = Cmd.ExecuteReader()
        '创建Filler对象
        Dim f As Filler = New Filler()
        ' The Filler copies the edit-name column from the query result into the column of the same
        ' name in 临时表.
        f.SourceTable = dt
        f.SourceCols = Vars("编辑名称")
        f.DataTable = DataTables("临时表")
        f.DataCols = Vars("编辑名称")
        '执行Fill操作
        f.Fill()

        tb.DataSource = DataTables(Vars("编辑名称"))
        For Each tc As Col In t1.Cols
            ' Columns whose names contain the edit name and are longer than it are hidden. For
            ' example, if the edit name is 单位, the column 单位代码 is hidden.
            If tc.Name Like "*" & Vars("编辑名称") & "*" AndAlso tc.Name.Length > Vars("编辑名称").length Then
                tc.Visible = False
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
    '= BeforeClose_726186d6 窗体关闭前
    Public Sub BeforeClose_726186d6(ByVal e As FormEventArgs)
        ' Closing the form empties the scratch table that was filled at load.
        DataTables("临时表").DataRows.Clear(True)
    End Sub
    '= TimerTick_726186d6 定时器
    Public Sub TimerTick_726186d6(ByVal e As FormEventArgs)
        ' On each timer tick, the edit name, the query window and the form caption are set again
        ' from this form's name.
        Vars("编辑名称") = e.Form.Name.Remove(0, 3)
        Vars("查询窗口") = e.Form.Name
        e.Form.Text = "窗口名称:" & Vars("查询窗口")
    End Sub

End Module
