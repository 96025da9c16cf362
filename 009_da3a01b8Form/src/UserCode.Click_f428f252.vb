' Builds a print preview of the 录入表 grid, paged by 每页行数. It first pads the grid with blank rows
' and turns the last one into a 合计 totals row. Then, for each page, it stacks title blocks, the
' unit and address lines from the current 父表t row, a table of that page's rows sized from the
' first 打印设置 row, and the 大写 amount from CUMoney. Afterwards it deletes the rows of 子表dt whose
' 科目名称 is empty or 合计.
Option Compare Text
Imports C1.C1Preview
Imports Foxtable

Partial Public Module UserCode
    ''' <summary>
    ''' 在控件被单击时发生
    ''' </summary>
    ''' <param name="e">事件参数，使用e.Form访问表单，e.Sender访问触发事件的控件</param>
    ''' <remarks></remarks>
    Public Sub Click_f428f252(ByVal e As Foxtable.ControlEventArgs)

        '表格自动生成打印范例
        Dim t As Table = Vars("录入表")
        Dim r_set As Row
        Dim doc As PrintDoc '打印控件文档
        Dim r As Row, c As Col, i, j, w, h As Integer
        Dim cr As RenderTable '表格对象
        Dim cr_title_This As RenderText
        Dim date_n As RenderTable
        Dim r_total As Row

        ' This row must hold 行高 and one width field named after each visible grid column, because
        ' both are read from it by name.
        r_set = Tables("打印设置").Rows(0)

        doc = New PrintDoc()

        cr = New RenderTable()
        cr_title_This = New RenderText()

        doc.PageSetting.TopMargin = 35 '设置距纸上边距
        doc.PageSetting.BottomMargin = 160 '设置距纸下边距
        If Vars("横向打印") = True Then doc.PageSetting.Landscape = True Else doc.PageSetting.Landscape = False
        j = Vars("左边距")
        doc.PageSetting.LeftMargin = j

        j = Vars("右边距")
        doc.PageSetting.RightMargin = j

        Dim ms As Integer = Vars("每页行数") '每页的行数

        ' Zero rows per page would leave the page count undefined, so either zero value stops the
        ' print before the grid is changed.
        If ms = 0 Or r_set.Item("行高") = 0 Then
            MessageBox.Show("请先在打印设置里设置打印行数和行高!")
            Return
        End If
        ' Adds rows until the grid holds 每页行数 rows (at least one row), then turns the last one
        ' into the totals row.
        t.AddNew(Math.Max(Vars("每页行数") - t.Rows.Count, 1))
        ' Example: with 10 rows per page, 4 rows get 6 added for 10 in all, and 12 rows get 1
        ' added for 13. The totals are summed while the last row's own cells are still empty.
        r = t.Rows(t.Rows.Count - 1)
        r.Item("科目名称") = "合计"
        r.Item("数量") = t.Compute("sum(数量)")
        r.Item("金额") = t.Compute("sum(金额)")

        ' The page count is the visible rows divided by 每页行数, rounded up: 13 rows at 10 per page
        ' give pages 0 and 1.
        For w = 0 To Math.Ceiling(t.Rows.Count(True) / ms) - 1
            i = 0
            '第一页标题
            cr_title_This = New RenderText()
            cr_title_This.Style.FontBold = True
            cr_title_This.Style.FontSize = 24.0F
            cr_title_This.Style.TextAlignHorz = AlignHorzEnum.Center
            cr_title_This.Style.Spacing.Bottom = 3
            j = Vars("上边距")
            cr_title_This.Y = j
            doc.Body.Children.Add(cr_title_This)
            '第二页标题
            cr_title_This = New RenderText()
            cr_title_This.Style.FontBold = True
            cr_title_This.Style.FontSize = 24.0F
            cr_title_This.Style.TextAlignHorz = AlignHorzEnum.Center
            cr_title_This.Style.Spacing.Bottom = 3
            j = Vars("上边距")
            cr_title_This.Y = j
            doc.Body.Children.Add(cr_title_This)

            '第二页标题结束
            r = (Vars("父表t")).current


            cr_title_This = New RenderText()
            ' Like matches any 单据类型 containing 入库 or 出库; if neither matches, the unit line prints
            ' with no text.
            If Vars("单据类型") Like "*入库*" Then
                cr_title_This.Text = "送货单位:" & r.Item("单位名称") & ""
            End If
            If Vars("单据类型") Like "*出库*" Then
                cr_title_This.Text = "收货单位:" & r.Item("单位名称") & ""
            End If
            cr_title_This.Style.FontBold = False
            cr_title_This.Style.FontSize = 12.0F
            cr_title_This.Style.TextAlignHorz = AlignHorzEnum.Left
            cr_title_This.Style.Spacing.Bottom = 10
            ' The Y string is evaluated against the previous render object, so each line is placed
            ' relative to the block added just before it.
            cr_title_This.Y = "prev.top+15"
            doc.Body.Children.Add(cr_title_This)

            cr_title_This = New RenderText
            cr_title_This.Text = "地址:" & r.Item("送货地点") & ""
            cr_title_This.Style.FontBold = False
            cr_title_This.Style.FontSize = 12.0F
            cr_title_This.Style.TextAlignHorz = AlignHorzEnum.Left
            cr_title_This.Style.Spacing.Bottom = 6
            cr_title_This.Y = "prev.top+6"
            doc.Body.Children.Add(cr_title_This)

            '标题结束

            cr = New RenderTable()
            cr.Y = "prev.Top+Prev.Height-4" '设置打印表格y坐标紧挨当前页面上方的标题 4是错行  
            Dim ii As Integer
            ' With 13 rows at 10 per page, page 0 takes rows 0 to 9 and page 1 takes rows 10 to
            ' 12. ii+1-ms*w maps them to table rows 1 and up, leaving row 0 for the captions.
            For ii = w * ms To Math.Min((w + 1) * ms - 1, (t.Rows.Count(True) - 1))
                r = t.Rows(ii, True)
                j = 0
                For Each c In t.Cols
                    If c.Visible Then
                        cr.Style.TextAlignHorz = AlignHorzEnum.Center
                        cr.Style.TextAlignVert = AlignVertEnum.Center


                        Dim caption As String
                        If c.Name Like "辅助*" Then
                            caption = c.Name.Remove(0, 2)
                        Else
                            caption = c.Name
                        End If
                        cr.Cells(0, j).Text = caption

                        If c.IsNumeric Then

                            If r.IsNull(c.Name) = False Then
                                cr.Cells(ii + 1 - ms * w, j).Style.TextAlignVert = AlignVertEnum.Center
                                cr.Cells(ii + 1 - ms * w, j).Style.TextAlignHorz = AlignHorzEnum.Right
                                ' 金额 gets thousands separators and two decimals, so 1234.5 prints
                                ' as 1,234.50. Other numbers use the general format, and a zero in
                                ' either case leaves the cell blank.
                                If IsNumeric((r.Item(c.Name)).ToString()) Then
                                    If r.Item(c.Name) <> 0 And c.Name = "金额" Then
                                        cr.Cells(ii + 1 - ms * w, j).Text() = Format(r.Item(c.Name), "#,##0.00")
                                    End If
                                    If r.Item(c.Name) <> 0 And c.Name <> "金额" Then
                                        cr.Cells(ii + 1 - ms * w, j).Text() = Format(r.Item(c.Name), "")
                                    End If
                                Else
                                    cr.Cells(ii + 1 - ms * w, j).Text = r.Item(c.Name).ToString()
                                End If
                            End If

                        Else

                            cr.Cells(ii + 1 - ms * w, j).Style.TextAlignVert = AlignVertEnum.Center
                            cr.Cells(ii + 1 - ms * w, j).Style.TextAlignHorz = AlignHorzEnum.Center
                            cr.Cells(ii + 1 - ms * w, j).Text = r.Item(c.Name)

                        End If
                        ' The width comes from the 打印设置 field that has the same name as the
                        ' column.
                        h = r_set.Item(c.Name)
                        cr.Cols(j).Width = h
                        j = j + 1
                    End If
                Next
                h = r_set.Item("行高")

                cr.Rows(i).Height = h
                cr.Rows(i + 1).Height = h
                i = i + 1
                cr.Cols(j).Width = 15
                cr.Cells(1, j).SpanRows = Vars("每页行数")

                ' The words row uses the 合计 row's 金额 on every page and sits just under that page's
                ' data: row 11 on page 0 and row 4 on page 1 for 13 rows at 10 per page.
                r_total = t.Rows(t.Rows.Count(True) - 1, True)
                ' The words row sits below this page's rows and spans every data column.
                cr.Cells(Math.Min(ms, t.Rows.Count(True) - ms * w) + 1, 0).SpanCols = j
                cr.Cells(Math.Min(ms, t.Rows.Count(True) - ms * w) + 1, 0).Text = "大写:" & ChineseFunctions.CUMoney(r_total.Item("金额")) & ""

                cr.Rows(Math.Min(ms, t.Rows.Count(True) - ms * w) + 1).Height = h
            Next
            doc.Body.Children.Add(cr)


            '父表页眉
            r = (Vars("父表t")).current

            date_n = New RenderTable()

            ' The header shows 日期 from the current 父表t row, right-aligned in the second column;
            ' the footer is an empty table in a smaller font.
            date_n.Cells(0, 1).Text() = "日期:" & r.Item("日期")
            date_n.Cols(0).Style.TextAlignHorz = AlignHorzEnum.Left
            date_n.Cols(1).Style.TextAlignHorz = AlignHorzEnum.Right
            date_n.CellStyle.Spacing.Bottom = 0.5
            date_n.Style.FontSize = 11
            doc.PageHeader = date_n

            date_n = New RenderTable
            date_n.CellStyle.Spacing.Bottom = 0.5
            date_n.Style.FontSize = 9
            doc.PageFooter = date_n

            '父表页眉结束


            cr = New RenderTable()
            ' An empty table with a page break after it closes every page but the last, so no
            ' blank page trails the document.
            If w < Math.Ceiling(t.Rows.Count(True) / ms) - 1 Then
                cr.BreakAfter = BreakEnum.Page
            End If
            doc.Body.Children.Add(cr)

        Next
        doc.PrinterName = Vars("打印机")
        doc.Preview()
        '删除合计行
        Vars("子表dt").DeleteFor("[科目名称] is null or [科目名称]='合计'")

    End Sub
End Module
