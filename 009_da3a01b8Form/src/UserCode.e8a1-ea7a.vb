' Handles events for a Foxtable form module, and all handlers share state through Vars: the common
' filter, the parent table and its grid, the level count, the rows-per-page setting and the chosen
' options. One option click records a date choice, and the year/month text boxes reload the parent
' table. One button builds an SQL cross table of amounts and appends net-cash-flow and cumulative
' rows, and another renders the entry table as a paginated print preview with a totals row. Form
' load builds a tree from a table named like the form. Option Compare Text makes every = and Like
' string comparison here case-insensitive.
Option Compare Text
Imports Foxtable
Imports C1.C1Preview
Partial Public Module UserCode

    Public Sub Click_e8a1b4b7(ByVal e As Foxtable.ControlEventArgs)
        ' Vars!统计日期 changes only when the clicked control ends up checked, so unchecking one
        ' leaves the earlier choice in place.
        If e.Form.Controls(e.Sender.name).checked = True Then
            Vars!统计日期 = e.Sender.name
        End If
    End Sub

    Public Sub TextChanged_e8ae664e(ByVal e As Foxtable.ControlEventArgs)
        With Vars!父表dt
            ' The year text and month text are joined with no separator before being compared with
            ' 录入年月, so that column must hold the same joined form. Single quotes in either text
            ' are doubled so they stay inside the literal.
            .LoadFilter = "[单据类型] = '" & Vars!单据类型 & "' and " & Vars!filter & " And [录入年月]='" & Replace(e.Form.Controls("录入年").text, "'", "''") & "" & Replace(e.Form.Controls("录入月").text, "'", "''") & "'"
            .Load()
        End With
        With Vars!父表t
            ' The sort is set after the reload, so the freshly loaded rows show in 单据编号 order.
            .sort = "单据编号"
        End With
    End Sub

    Public Sub Click_e90e9f8c(ByVal e As Foxtable.ControlEventArgs)
        Forms("打印设置").Open(Integer.MaxValue, Integer.MaxValue)
    End Sub

    Public Sub Click_e927b45e(ByVal e As Foxtable.ControlEventArgs)
        ' dt is read only for its SourceType, which picks the date literal syntax.
        Dim dt As Foxtable.DataTable = DataTables("数据库")
        Dim dateFilter As String
        If Vars!起始日期 IsNot Nothing Then
            ' Access needs #…# date literals and SQL Server quoted strings. For any other source
            ' type dateFilter stays Nothing, so no date bound is applied.
            If dt.SourceType = SourceType.Access Then
                dateFilter = " and 日期 >= #" & Vars!起始日期 & "#"
            ElseIf dt.SourceType = SourceType.SqlServer Then
                dateFilter = " and 日期 >= '" & Vars!起始日期 & "'"
            End If
        End If
        If Vars!截止日期 IsNot Nothing Then
            If dt.SourceType = SourceType.Access Then
                ' If no start date was set, dateFilter is still Nothing here, and VB concatenation
                ' treats it as an empty string.
                dateFilter = dateFilter & " and 日期 <= #" & Vars!截止日期 & "#"
            ElseIf dt.SourceType = SourceType.SqlServer Then
                dateFilter = dateFilter & " and 日期 <= '" & Vars!截止日期 & "'"
            End If
        End If
        ' Each date fragment begins with " and", so it attaches to the shared filter; with neither
        ' date set, the filter is Vars!filter alone.
        dateFilter = Vars!filter & dateFilter
        Dim rd As String
        ' Every radio button on the form is scanned, and the last checked one in collection order
        ' wins. Its name becomes the vertical grouping column.
        For Each ctl As Foxtable.WinForm.Control In e.Form.Controls
            If TypeOf ctl Is Foxtable.WinForm.RadioButton Then
                Dim rb As Foxtable.WinForm.RadioButton = ctl
                If rb.Checked = True Then
                    rd = rb.Name
                End If
            End If
        Next
        If rd Is Nothing Then
            MessageBox.Show("选择进度!")
            Return
        End If
        If Vars!地块名称 = Nothing Then MessageBox.Show("选择地块名称!") : Return
        Dim statable As Foxtable.Table = Tables("" & e.Form.Name & "_table1")
        Dim cross As New SQLCrossTableBuilder("统计表1", "数据库")
        ' The builder switches connection only when Vars!外部数据源 matches an existing connection
        ' name; otherwise it keeps its default.
        For Each conn As Foxtable.Connection In Connections
            If Vars!外部数据源 = conn.Name Then
                cross.ConnectionName = Vars!外部数据源
            End If
        Next
        ' The loop is inclusive, so 级数 = 2 adds three horizontal groups, 科目名称0 to 科目名称2.
        For level As Integer = 0 To Vars!级数
            cross.HGroups.AddDef("科目名称" & level & "")
        Next
        cross.VGroups.AddDef("" & rd & "")
        '<汇总列定义 2>
        cross.Totals.AddDef("金额", False)
        '</汇总列定义>
        '<过滤条件 3>
        cross.Filter = dateFilter & " And 地块名称='" & Vars!地块名称 & "' and (业务性质='开发付款预测' or 业务性质='销售收款预测' or 业务性质='销售面积预测')"
        cross.Build()
        statable.DataSource = Datatables("统计表1")
        Tables("统计表1").Sort = "科目名称0  DESC"
        Datatables("统计表1").AllowEdit = False
        ' 合计 is added last, so the inner loop reaches it after all other numeric columns and
        ' doubles the running sum. The halving undoes that: amounts 10 and 20 give 30, then 60 at
        ' 合计, then 30.
        Datatables("统计表1").DataCols.Add("合计", GetType(Double))
        For Each dr As Foxtable.DataRow In Datatables("统计表1").DataRows
            For Each dc As Foxtable.DataCol In Datatables("统计表1").DataCols
                If dc.IsNumeric Then
                    dr("合计") = dr(dc.Name) + dr("合计")
                End If
            Next
            dr("合计") = dr("合计") / 2
        Next
        Dim LJ As Foxtable.Row
        Dim hj As Foxtable.Row
        ' The net row takes, for each amount column, the sum over rows whose 科目名称0 contains 销售收款
        ' minus the sum over rows containing 开发. 合计 uses the same rule.
        hj = Tables("统计表1").AddNew
        hj("科目名称0") = "净现金流量"
        For Each column As Foxtable.Col In statable.Cols
            If column.Name Like "*金额*" Then
                hj(column.Name) = statable.Compute("sum(" & column.Name & ")", "科目名称0 like '*销售收款*'") - statable.Compute("sum(" & column.Name & ")", "科目名称0 like '*开发*'")
            End If
            hj("合计") = statable.Compute("sum(合计)", "科目名称0 like '*销售收款*'") - statable.Compute("sum(合计)", "科目名称0 like '*开发*'")
        Next
        LJ = Tables("统计表1").AddNew
        LJ("科目名称0") = "累计净流量"
        ' Cumulation starts at the first column after the 级数+1 group columns. With 级数 = 1, column
        ' 2 copies the net row and column 3 is net(3) + cumulative(2).
        For i As Integer = Vars!级数 + 1 To statable.Cols.Count - 1
            If i = Vars!级数 + 1 Then
                LJ(i) = hj(i)
            Else
                LJ(i) = hj(i) + LJ(i - 1)
                ' This runs after the line above on each pass, so after the last pass the final
                ' column (合计) holds the cumulative value of the column before it.
                LJ(statable.Cols.Count - 1) = LJ(statable.Cols.Count - 2)
            End If

        Next
        statable.AutoSizeCols(2)
        ' Freezing 级数+1 columns keeps all subject-level columns visible while scrolling.
        statable.Cols.Frozen = Vars!级数 + 1

    End Sub

    Public Sub Click_e9b1c65f(ByVal e As Foxtable.ControlEventArgs)
        Forms("打印设置").Open(Integer.MaxValue, Integer.MaxValue)
    End Sub

    Public Sub Click_ea13787e(ByVal e As Foxtable.ControlEventArgs)
        Dim ftable As Foxtable.Table = Vars!录入表      '指定要打印的表格。
        ' The first row of 打印设置 supplies 行高 and a width for each printed column, read by column
        ' name below.
        Dim sRow As Foxtable.Row = Tables("打印设置").Rows(0)  '设定行对象
        Dim a = 0
        Dim doc As New Foxtable.PrintDoc()     '定义报表
        Dim t As New C1.C1Preview.RenderTable()
        '页头部分定义
        Dim hd As New C1.C1Preview.RenderText()
        doc.PageSetting.TopMargin = 35          '上边距
        doc.PageSetting.BottomMargin = 160   '下边距
        '设定横向打印
        If Vars!横向打印 = True Then
            doc.PageSetting.Landscape = True
        Else
            doc.PageSetting.Landscape = False
        End If
        '设置页面边距
        a = Vars!左边距
        doc.PageSetting.LeftMargin = a      '左边距
        a = Vars!右边距
        doc.PageSetting.RightMargin = a     '右边距
        Dim rowsPerPage As Integer = Vars!每页行数
        ' Or evaluates both sides, so 行高 is read even when the row count is zero.
        If rowsPerPage = 0 Or sRow("行高") = 0 Then     '判断行数和行高是否为0
            MessageBox.Show("请先在打印设置里设置打印行数和行高!")
        Else
            ' Pad the table to 每页行数 rows (at least one row). The last row then becomes the totals
            ' row, and the sums run while it is still blank.
            ftable.AddNew(Math.Max(Vars!每页行数 - ftable.Rows.Count, 1))
            ' After the padding, the last row becomes the totals row. Its sums run before any
            ' value is written into it.
            Dim curRow As Foxtable.Row = ftable.Rows(ftable.Rows.Count - 1)
            curRow("科目名称") = "合计"
            curRow("数量") = ftable.Compute("sum(数量)")
            curRow("金额") = ftable.Compute("sum(金额)")
            ' There is one page per block of rowsPerPage visible rows: 25 rows at 10 per page
            ' gives k = 0 to 2.
            For k As Integer = 0 To Math.Ceiling(ftable.Rows.Count(True) / rowsPerPage) - 1
                Dim i = 0
                hd = New C1.C1Preview.RenderText()
                hd.Style.FontBold = True
                hd.Style.FontSize = 24
                hd.Style.TextAlignHorz = AlignHorzEnum.Center        '文本内容居中
                hd.Style.Spacing.Bottom = 3    '和下面的表之间的间距
                a = Vars!上边距
                hd.Y = a
                doc.Body.Children.Add(hd)
                hd = New C1.C1Preview.RenderText()
                hd.Style.FontBold = True
                hd.Style.FontSize = 24
                hd.Style.TextAlignHorz = AlignHorzEnum.Center        '文本内容居中
                hd.Style.Spacing.Bottom = 3    '和下面的表之间的间距
                a = Vars!上边距
                hd.Y = a
                doc.Body.Children.Add(hd)

                ' curRow is reused for the parent grid's current row, which supplies the unit,
                ' address and date printed on each page.
                curRow = Vars!父表t.current
                hd = New C1.C1Preview.RenderText()
                ' The label depends on whether 单据类型 contains 入库 or 出库; if it contains neither, the
                ' text stays empty.
                If Vars!单据类型 Like "*入库*" Then
                    hd.Text = "送货单位:" & curRow("单位名称") & ""
                End If
                If Vars!单据类型 Like "*出库*" Then
                    hd.Text = "收货单位:" & curRow("单位名称") & ""
                End If
                hd.Style.FontBold = False
                hd.Style.FontSize = 12
                hd.Style.TextAlignHorz = AlignHorzEnum.Left
                hd.Style.Spacing.Bottom = 10
                ' The string positions are expressions relative to the previous render object, so
                ' each header block stacks under the one before.
                hd.Y = "prev.top+15"
                doc.Body.Children.Add(hd)

                hd = New C1.C1Preview.RenderText()
                hd.Text = "地址:" & curRow("送货地点") & ""
                hd.Style.FontBold = False
                hd.Style.FontSize = 12
                hd.Style.TextAlignHorz = AlignHorzEnum.Left
                hd.Style.Spacing.Bottom = 6
                hd.Y = "prev.top+6"
                doc.Body.Children.Add(hd)
                '创建表格
                t = New C1.C1Preview.RenderTable()
                '设定表格属性
                t.Y = "prev.Top+Prev.Height-4"
                '记录开始循环
                For i2 As Integer = k * rowsPerPage To Math.Min((k + 1) * rowsPerPage - 1, ftable.Rows.Count(True) - 1)
                    curRow = ftable.Rows(i2, True)
                    Dim c = 0
                    '设置实体部分内容
                    For Each column As Foxtable.Col In ftable.Cols
                        If column.Visible = True Then
                            Dim colname As String
                            t.Style.TextAlignHorz = AlignHorzEnum.Center        '文本内容居中
                            t.Style.TextAlignVert = AlignVertEnum.Center        '文本内容居中
                            ' Column names starting with 辅助 lose their first two characters in the
                            ' header cell.
                            If column.Name Like "辅助*" Then
                                colname = column.Name.Remove(0, 2)
                            Else
                                colname = column.Name
                            End If
                            ' Row 0 is the header. Data row i2 lands at table row
                            ' i2+1−rowsPerPage·k, so each page starts its data at row 1.
                            t.Cells(0, c).Text = colname
                            If column.IsNumeric() Then
                                If curRow.IsNull(column.Name) = False Then
                                    t.Cells(i2 + 1 - rowsPerPage * k, c).Style.TextAlignVert = AlignVertEnum.Center
                                    t.Cells(i2 + 1 - rowsPerPage * k, c).Style.TextAlignHorz = AlignHorzEnum.Right
                                    If IsNumeric(curRow(column.Name).ToString()) = True Then
                                        ' Zero values stay blank. 金额 is shown with thousands
                                        ' separators and two decimals, and other numeric columns
                                        ' are shown without a pattern.
                                        If curRow(column.Name) <> 0 And column.Name = "金额" Then
                                            t.Cells(i2 + 1 - rowsPerPage * k, c).Text = Format(curRow(column.Name), "#,##0.00")
                                        End If
                                        If curRow(column.Name) <> 0 And column.Name <> "金额" Then
                                            t.Cells(i2 + 1 - rowsPerPage * k, c).Text = Format(curRow(column.Name), "")
                                        End If
                                    Else
                                        t.Cells(i2 + 1 - rowsPerPage * k, c).Text = curRow(column.Name).ToString()
                                    End If
                                End If
                            Else
                                t.Cells(i2 + 1 - rowsPerPage * k, c).Style.TextAlignVert = AlignVertEnum.Center
                                t.Cells(i2 + 1 - rowsPerPage * k, c).Style.TextAlignHorz = AlignHorzEnum.Center
                                t.Cells(i2 + 1 - rowsPerPage * k, c).Text = curRow(column.Name)
                            End If

                            ' The settings row must have a column named like each visible column,
                            ' or this lookup fails.
                            a = sRow(column.Name)
                            t.Cols(c).Width = a
                            c += 1     '为下一列初始化参数
                        End If
                    Next
                    ' i counts the rows placed on this page. Setting rows i and i+1 gives the
                    ' header and every data row the configured 行高.
                    a = sRow("行高")
                    t.Rows(i).Height = a
                    t.Rows(i + 1).Height = a
                    i += 1
                    ' An extra narrow column after the last visible one is merged down 每页行数 rows,
                    ' starting at row 1.
                    t.Cols(c).Width = 15
                    t.Cells(1, c).SpanRows = Vars!每页行数
                    Dim row1 As Foxtable.Row = ftable.Rows(ftable.Rows.Count(True) - 1, True)
                    ' The capitals line goes just below the page's last data row: with 25 rows on
                    ' page 2, that is min(10, 5)+1 = row 6. It spans all c printed columns.
                    t.Cells(Math.Min(rowsPerPage, ftable.Rows.Count(True) - rowsPerPage * k) + 1, 0).SpanCols = c
                    ' The last visible row is the 合计 row, so its 金额 is the one written in Chinese
                    ' capitals below this page's rows.
                    t.Cells(Math.Min(rowsPerPage, ftable.Rows.Count(True) - rowsPerPage * k) + 1, 0).Text = "大写:" & ChineseFunctions.CUMoney(row1("金额")) & ""
                    t.Rows(Math.Min(rowsPerPage, ftable.Rows.Count(True) - rowsPerPage * k) + 1).Height = a
                Next
                doc.Body.Children.Add(t)
                curRow = Vars!父表t.current  '定义页头
                Dim t2 As New C1.C1Preview.RenderTable()        '设定数据到表格控件
                ' Header and footer belong to the whole document and are reassigned on each page,
                ' so the last assignment is the one used. The footer stays empty.
                t2.Cells(0, 1).Text = "日期:" & curRow("日期")
                t2.Cols(0).Style.TextAlignHorz = AlignHorzEnum.Left
                t2.Cols(1).Style.TextAlignHorz = AlignHorzEnum.Right
                t2.CellStyle.Spacing.Bottom = 0.5             '设定表格单元格下间距0.5
                t2.Style.FontSize = 11
                doc.PageHeader = t2
                '定义页尾
                t2 = New C1.C1Preview.RenderTable()
                t2.CellStyle.Spacing.Bottom = 0.5
                t2.Style.FontSize = 9
                doc.PageFooter = t2
                t = New C1.C1Preview.RenderTable
                ' A blank table carries the page break, and the last page gets none, so no empty
                ' page trails.
                If k < Math.Ceiling(ftable.Rows.Count(True) / rowsPerPage) - 1 Then t.BreakAfter = C1.C1Preview.BreakEnum.Page  '设置换页
                doc.Body.Children.Add(t)
            Next
            doc.PrinterName = Vars!打印机
            doc.Preview()
            ' After the preview, rows with no 科目名称 or named 合计 are deleted from Vars!子表dt, which
            ' matches the padding and totals rows added before printing.
            Vars!子表dt.DeleteFor("[科目名称] is null or [科目名称]='合计'")

        End If
    End Sub

    Public Sub AfterLoad_ea7aa133(ByVal e As Foxtable.FormEventArgs)
        Dim name As String = e.Form.Name
        ' The DataTable and the tree source share the form's name, and the table is reloaded with
        ' the shared filter.
        Datatables(name).LoadFilter = Vars!filter
        Datatables(name).Load(True)
        Dim tree As Foxtable.WinForm.TreeView = e.Form.Controls("TreeView1")
        Dim dt As Foxtable.DataTable
        dt = Datatables(name)
        ' The column with the form's name feeds the tree, and "\" splits each value into nested
        ' levels.
        tree.CreateTree(name, name, "\", "", "")
        Dim dr As Foxtable.DataRow
        ' First pass: a node whose full path equals a stored value takes that value as its Name.
        For Each node As Foxtable.WinForm.TreeNode In tree.AllNodes
            dr = dt.Find("" & name & " = '" & node.FullPath & "'", "", 0)
            If dr IsNot Nothing Then
                node.Name = dr(name)
            End If
        Next
        ' Second pass: the lookup now uses node.Name, so it must follow the first pass. It swaps
        ' the display text for the row's 标题.
        For Each node As Foxtable.WinForm.TreeNode In tree.AllNodes
            dr = dt.Find("" & name & "= '" & node.Name & "'", "", 0)
            If dr IsNot Nothing Then
                node.Text = dr("标题")
            End If
        Next
    End Sub

End Module
