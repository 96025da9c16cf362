' Event handlers for a Foxtable form. Two handlers check grid rows for empty visible cells before
' saving. Others open a search form, export the visible grid to an Excel file, build an amount
' cross table, toggle auxiliary columns, and print-preview a delivery document. The handlers share
' state through the global Vars dictionary: tables, dates, filters, margins and the 打印 flag are
' read from or written to it. Option Compare Text makes the string comparisons and Like tests
' below case-insensitive.
Option Compare Text
Imports Foxtable
Partial Public Module UserCode

    Sub Click_72c37ba7(ByVal e As Foxtable.ControlEventArgs)
        Dim r As Foxtable.Row
        Dim c As Foxtable.Col
        ' Each row of the table held in Vars("编辑表") is checked column by column, but the save
        ' afterwards goes to the 计量单位 data table by name.
        For Each r In Vars("编辑表").Rows
            For Each c In Vars("编辑表").cols

                ' The first empty visible field in any row blocks the save, and its column name
                ' is reported.
                If r(c.Name) = Nothing AndAlso c.Visible = True Then
                    MessageBox.Show(c.Name & "为空,保存失败!")
                    Exit Sub
                End If
            Next
        Next
        Datatables("计量单位").Save()
        MessageBox.Show("保存成功!")
    End Sub

    Sub AfterClose_72fa07e7(ByVal e As Foxtable.FormEventArgs)
        ' Closing the form saves the 统计分组 data table, with no emptiness check.
        Datatables("统计分组").Save()
    End Sub

    Sub Click_7306b14f(ByVal e As Foxtable.ControlEventArgs)
        Forms("查找").Open(Int32.MaxValue, Int32.MaxValue)
    End Sub

    ''' <summary>
    ''' Sets 打印 to "N" and then to "Y" only when the check finds a gap, so other code can read the
    ''' flag to see whether this save was blocked.
    ''' </summary>
    Sub Click_7354c095(ByVal e As Foxtable.ControlEventArgs)
        Dim r As Row
        r = Vars("父表t").current
        Vars("打印") = "N"
        Dim r1 As Foxtable.Row
        Dim c As Foxtable.Col
        For Each r1 In Vars("录入表").rows
            For Each c In Vars("录入表").cols
                ' A cell blocks the save only when it is empty, its column is visible, and its
                ' column allows editing; hidden and read-only columns may stay null.
                If c.Visible = True AndAlso r1.IsNull(c.Name) = True AndAlso c.AllowEdit = True Then
                    MessageBox.Show(c.Name & "为空,先保存!")
                    Vars("打印") = "Y"
                    Exit Sub
                End If
            Next
        Next
        ' Parent rows with a blank or null 单据类型 are removed before the parent table is saved, and
        ' only then is the child table saved.
        Vars("父表dt").deletefor("单据类型='' Or 单据类型 Is Null")
        Vars("父表dt").Save()
        Vars("子表dt").save()
    End Sub

    Sub Click_741ced39(ByVal e As Foxtable.ControlEventArgs)
        Dim k As Integer
        Dim t As Foxtable.Table = Tables("" & e.Form.Name & "_table1")
        ' Data rows start below the header rows that CreateSheetHeader writes at cell 0,0, so h is
        ' the row offset for every value.
        Dim h As Integer = t.HeaderRows

        Dim b As New Foxtable.XLS.Book
        Dim s As Foxtable.XLS.Sheet = b.Sheets(0)
        t.CreateSheetHeader(s, 0, 0, True)
        ' k counts only visible columns, so hidden columns leave no gaps. Example: visible,
        ' hidden, visible fill sheet columns 0 and 1.
        For i As Integer = 0 To t.Cols.Count - 1
            If t.Cols(i).Visible = True Then
                For j As Integer = 0 To t.Rows.Count(True) - 1
                    ' j indexes visible rows only (the True argument), so filtered-out rows are
                    ' not exported.
                    s(j + h, k).Value = t(j, i, True)
                Next
                k += 1

            End If
        Next

        ' The workbook always overwrites the same fixed path, and the Process opens it with the
        ' program the system associates with .xls files.
        b.Save("c:\reports\test.xls")
        Dim p As New Foxtable.Process()
        p.File = "c:\reports\test.xls"
        p.Start()
    End Sub

    Sub Click_742b8db2(ByVal e As Foxtable.ControlEventArgs)
        Dim dt As Foxtable.DataTable = Datatables("数据库")
        ' filter3 and 单据类型 are set before validation, so they change even when the handler stops
        ' with a message.
        Vars("filter3") = "先按进度查询!"
        Vars("单据类型") = "开发发票预测"
        Dim filter As String
        If Vars("截止日期") = Nothing Then
            MessageBox.Show("请设置起始日期和截止日期!")
        ElseIf e.Form.Controls("录入日期").checked = False AndAlso e.Form.Controls("发生日期").checked = False Then
            MessageBox.Show("选择日期类别!")
        Else
            ' The end date is clamped so it is never later than 测试截止日期.
            If Vars("截止日期") > Vars("测试截止日期") Then
                Vars("截止日期") = Vars("测试截止日期")
            End If

            If Vars("起始日期") IsNot Nothing Then
                ' sourcetype 1 puts the date between # delimiters and sourcetype 2 puts it in
                ' quotes; any other value adds no date condition. filter starts as Nothing, which
                ' the & operator treats as an empty string.
                If dt.sourcetype = 1 Then
                    filter &= " and " & Vars("统计日期") & " >= #" & Vars("起始日期") & "#"

                ElseIf dt.sourcetype = 2 Then
                    filter &= " and " & Vars("统计日期") & " >= '" & Vars("起始日期") & "'"
                End If
            End If

            If Vars("截止日期") IsNot Nothing Then
                If dt.sourcetype = 1 Then
                    filter &= " and " & Vars("统计日期") & " <= #" & Vars("截止日期") & "#"

                ElseIf dt.sourcetype = 2 Then
                    filter &= " and " & Vars("统计日期") & " <= '" & Vars("截止日期") & "'"
                End If
            End If
            If Vars("科目名称") = Nothing Then
                ' Each date condition starts with " and ", so it must come after the base
                ' condition in Vars("filter").
                filter = Vars("filter") & filter


            Else
                ' Single quotes in the subject name are doubled so they cannot end the LIKE
                ' literal early.
                filter = Vars("filter") & filter & "And 科目名称 like '%" & CStr(Vars("科目名称")).Replace("'", "''") & "%'"
            End If

            Dim t As Foxtable.Table = Tables("" & e.Form.Name & "_table1")
            Dim b As New Foxtable.SQLCrossTableBuilder("统计表1", "数据库")

            Dim s As Foxtable.Connection
            ' The builder switches to the named external connection only when a connection with
            ' that name exists. Otherwise it keeps its default.
            For Each s In Connections
                If Vars("外部数据源") = s.Name Then
                    b.ConnectionName = Vars("外部数据源")
                End If
            Next
            Dim i As Integer
            ' The bound is inclusive. For example, 级数 = 2 adds the groups 科目名称0, 科目名称1 and 科目名称2.
            For i = 0 To Vars("级数")
                b.HGroups.AddDef("科目名称" & i & "")
            Next

            b.VGroups.AddDef("地块名称")
            b.Totals.AddDef("金额", False)

            b.Filter = "" & filter & " And 单据类型='开发发票预测'"
            b.Build()
            t.DataSource = Datatables("统计表1")
            Datatables("统计表1").AllowEdit = False
            ' 合计 is added after Build, so it is the last column and it is numeric (Double).
            Datatables("统计表1").DataCols.Add("合计", GetType(Double))
            Dim r As Foxtable.DataRow
            Dim c As Foxtable.DataCol
            For Each r In Datatables("统计表1").DataRows
                For Each c In Datatables("统计表1").DataCols
                    If c.IsNumeric Then
                        ' Because 合计 is numeric and comes last, the loop ends by adding 合计 to
                        ' itself. Example: numeric values 10 and 20 give 30, then 60 at the 合计
                        ' step.
                        r("合计") = r(c.Name) + r("合计")
                    End If

                Next
                ' Halving undoes that final self-addition, so 60 becomes 30.
                r("合计") = r("合计") / 2
            Next

        End If
    End Sub

    Sub Click_742f6e4c(ByVal e As Foxtable.ControlEventArgs)
        Dim t As Foxtable.Table = Tables("" & e.Form.Name & "_table1")
        ' The two auxiliary columns are shown or hidden together, matching the checkbox.
        If e.Form.Controls("辅助核算").checked = True Then
            t.Cols("辅助单位").Visible = True
            t.Cols("辅助数量").Visible = True
        Else
            t.Cols("辅助单位").Visible = False
            t.Cols("辅助数量").Visible = False
        End If
    End Sub

    Sub Click_74843a1d(ByVal e As Foxtable.ControlEventArgs)
        Dim t As Foxtable.Table = Vars("录入表")
        Dim r0 As Foxtable.Row = Tables("打印设置").Rows(0)

        Dim p As New Foxtable.PrintDoc
        Dim rt As New C1.C1Preview.RenderTable
        Dim rt1 As New C1.C1Preview.RenderText    '建立打印内容
        Dim rt0 As New C1.C1Preview.RenderText    '建立打印内容

        '设置页边距
        p.pagesetting.TopMargin = 35
        p.pagesetting.BottomMargin = 160
        If Vars("横向打印") = True Then

            p.pagesetting.Landscape = True
        Else
            p.pagesetting.Landscape = False
        End If
        ' Left and right margins come from Vars. Row height and column widths come from the first
        ' row of 打印设置, looked up by column name, so every visible column needs a matching field
        ' there.
        Dim m As Integer = Vars("左边距")


        p.pagesetting.LeftMargin = m
        m = Vars("右边距")
        p.pagesetting.RightMargin = m

        Dim per As Integer = Vars("每页行数")
        ' A zero rows-per-page value would make the page count below divide by zero, so the
        ' handler stops first.
        If per = 0 Or r0("行高") = 0 Then
            MessageBox.Show("请先在打印设置里设置打印行数和行高!")
            Exit Sub

        End If
        ' Pads the table up to 每页行数 rows (at least one row); the last row then becomes the 合计
        ' row.
        t.AddNew(Math.Max(Vars("每页行数") - t.Rows.Count, 1))
        Dim r As Foxtable.Row = t.Rows(t.Rows.Count - 1)
        r("科目名称") = "合计"
        r("数量") = t.Compute("sum(数量)")
        r("金额") = t.Compute("sum(金额)")

        ' There is one pass per printed page. Example: 25 visible rows with per = 10 give pages n
        ' = 0, 1 and 2, and the last page holds rows 20 to 24.
        For n As Integer = 0 To Math.Ceiling(t.Rows.Count(True) / per) - 1
            Dim i As Integer = 0
            rt1 = New C1.C1Preview.RenderText
            rt1.Style.FontBold = True
            rt1.Style.FontSize = 24
            rt1.Style.TextAlignHorz = C1.C1Preview.AlignHorzEnum.Center
            rt1.Style.Spacing.Bottom = 3
            m = Vars("上边距")
            rt1.Y = m
            p.Body.Children.Add(rt1)
            rt1 = New C1.C1Preview.RenderText
            rt1.Style.FontBold = True
            rt1.Style.FontSize = 24
            rt1.Style.TextAlignHorz = C1.C1Preview.AlignHorzEnum.Center
            rt1.Style.Spacing.Bottom = 3
            m = Vars("上边距")
            rt1.Y = m
            p.Body.Children.Add(rt1)

            r = Vars("父表t").current
            rt1 = New C1.C1Preview.RenderText
            ' The unit label depends on whether 单据类型 contains 入库 or 出库. If it contains neither,
            ' the text is left empty.
            If Vars("单据类型") Like "*入库*" Then
                rt1.Text = "送货单位:" & r("单位名称") & ""

            End If
            If Vars("单据类型") Like "*出库*" Then
                rt1.Text = "收货单位:" & r("单位名称") & ""
            End If
            rt1.Style.FontBold = False
            rt1.Style.FontSize = 12
            rt1.Style.TextAlignHorz = C1.C1Preview.AlignHorzEnum.Left
            rt1.Style.Spacing.Bottom = 10
            rt1.Y = "prev.top+15"
            p.Body.Children.Add(rt1)
            rt1 = New C1.C1Preview.RenderText
            rt1.Text = "地址:" & r("送货地点") & ""
            rt1.Style.FontBold = False
            rt1.Style.FontSize = 12
            rt1.Style.TextAlignHorz = C1.C1Preview.AlignHorzEnum.Left
            rt1.Style.Spacing.Bottom = 6
            rt1.Y = "prev.top+6"
            p.Body.Children.Add(rt1)

            rt = New C1.C1Preview.RenderTable
            ' The table is placed 4 units above the bottom of the address text, so it overlaps
            ' that text slightly.
            rt.Y = "prev.Top+Prev.Height-4"

            ' j is the global visible-row index, and j + 1 - per * n maps it to a local table row,
            ' leaving row 0 for the header. Example: per = 10, n = 1, j = 13 gives row 4.
            For j As Integer = n * per To Math.Min((n + 1) * per - 1, t.Rows.Count(True) - 1)
                r = t.Rows(j, True)
                Dim k As Integer = 0
                For Each c As Foxtable.Col In t.Cols
                    If c.Visible = True Then

                        rt.Style.TextAlignHorz = C1.C1Preview.AlignHorzEnum.Center
                        rt.Style.TextAlignVert = C1.C1Preview.AlignVertEnum.Center
                        Dim l As String
                        If c.Name Like "辅助*" Then
                            ' Remove(0, 2) strips the two-character 辅助 prefix from the header
                            ' text.
                            l = c.Name.Remove(0, 2)
                        Else
                            l = c.Name
                        End If
                        rt.Cells(0, k).Text = l
                        If c.IsNumeric = True Then
                            If r.IsNull(c.Name) = False Then
                                rt.Cells(j + 1 - per * n, k).Style.TextAlignVert = C1.C1Preview.AlignVertEnum.Center
                                rt.Cells(j + 1 - per * n, k).Style.TextAlignHorz = C1.C1Preview.AlignHorzEnum.Right
                                If IsNumeric(r(c.Name).ToString) Then
                                    ' Zero values are left blank. 金额 is printed with thousands
                                    ' separators and two decimals.
                                    If r(c.Name) <> 0 And c.Name = "金额" Then
                                        rt.Cells(j + 1 - per * n, k).Text = Format(r(c.Name), "#,##0.00")
                                    End If
                                    If r(c.Name) <> 0 And c.Name <> "金额" Then
                                        rt.Cells(j + 1 - per * n, k).Text = Format(r(c.Name), "")
                                    End If
                                Else
                                    rt.Cells(j + 1 - per * n, k).Text = r(c.Name).ToString
                                End If

                            End If
                        Else
                            rt.Cells(j + 1 - per * n, k).Style.TextAlignVert = C1.C1Preview.AlignVertEnum.Center
                            rt.Cells(j + 1 - per * n, k).Style.TextAlignHorz = C1.C1Preview.AlignHorzEnum.Center
                            rt.Cells(j + 1 - per * n, k).Text = r(c.Name)

                        End If
                        ' Column widths come from the 打印设置 row, so each visible column takes the
                        ' width stored under its own name.
                        m = r0(c.Name)
                        rt.Cols(k).Width = m

                        k = k + 1


                    End If
                Next
                ' i counts the rows drawn on this page. Setting both i and i + 1 gives the header
                ' row and each data row the configured height.
                m = r0("行高")
                rt.Rows(i).Height = m
                rt.Rows(i + 1).Height = m
                i = i + 1
                ' A narrow extra column follows the last visible column, and its cell in row 1
                ' spans 每页行数 rows.
                rt.Cols(k).Width = 15
                rt.Cells(1, k).SpanRows = Vars("每页行数")
                Dim f As Foxtable.Row = t.Rows(t.Rows.Count(True) - 1, True)
                ' The amount-in-words row sits just below this page's last data row. Example: 25
                ' rows, per = 10, n = 2 gives Math.Min(10, 5) + 1 = 6.
                rt.Cells(Math.Min(per, t.Rows.Count(True) - per * n) + 1, 0).SpanCols = k
                ' The uppercase amount, one past this page's rows, takes 金额 from the last visible
                ' row, which is the 合计 row filled before printing.
                rt.Cells(Math.Min(per, t.Rows.Count(True) - per * n) + 1, 0).Text = "大写:" & ChineseFunctions.CUMoney(f("金额")) & ""
                rt.Rows(Math.Min(per, t.Rows.Count(True) - per * n) + 1).Height = m
            Next

            p.Body.Children.Add(rt)

            r = Vars("父表t").current
            Dim rh As New C1.C1Preview.RenderTable
            ' The page header shows the current parent row's date in the right-hand cell and
            ' leaves the left cell empty.
            rh.Cells(0, 1).Text = "日期:" & r("日期")
            rh.Cols(0).Style.TextAlignHorz = C1.C1Preview.AlignHorzEnum.Left
            rh.Cols(1).Style.TextAlignHorz = C1.C1Preview.AlignHorzEnum.Right
            rh.CellStyle.Spacing.Bottom = 0.5
            rh.Style.FontSize = 11
            p.PageHeader = rh
            rh = New C1.C1Preview.RenderTable
            rh.CellStyle.Spacing.Bottom = 0.5
            rh.Style.FontSize = 9

            p.PageFooter = rh
            ' An empty table is added after each page. It carries a page break on all pages but
            ' the last, which makes the next pass start on a new page.
            rt = New C1.C1Preview.RenderTable

            If n < Math.Ceiling(t.Rows.Count(True) / per) - 1 Then
                rt.BreakAfter = C1.C1Preview.BreakEnum.Page
            End If

            p.Body.Children.Add(rt)

        Next
        p.PrinterName = Vars("打印机")
        p.Preview()
        ' After the preview, rows whose 科目名称 is null or 合计 are deleted from 子表dt. These are the
        ' same kinds of rows that the padding and total steps added for printing.
        Vars("子表dt").DeleteFor("[科目名称] is null or [科目名称]='合计'")
    End Sub

End Module
