' Event handlers for Foxtable forms that edit a table named after the form, and for a voucher form
' whose tables and settings are shared through Vars ("录入表", "父表t", "父表dt", "子表dt", "filter" and
' the print settings). One handler builds a tree from a loaded table, and others clean, export,
' resize, delete and print the entry rows. The close handler refuses to close while the form's key
' column has blanks, then deletes null rows and saves. Printing pads the entry table and adds a 合计
' row before building the pages, and removes padding and 合计 rows from the child table after the
' preview. Option Compare Text makes string comparisons and Like ignore case.
Option Compare Text
Imports Foxtable
Partial Module UserCode

    Public Sub BeforeClose_5def70d0(ByVal e As Foxtable.FormEventArgs)
        '当关闭窗体前，检测编辑表有没空的科目名称行，取消关闭窗体动作
        If Tables(e.Form.Name & "_table1").Compute("count(" & e.Form.Name & ")") <> Tables(e.Form.Name & "_table1").Rows.count Then
            MessageBox.Show(e.Form.Name & "有空")
            e.Cancel = True
            Exit Sub
        End If
        '原位删除所有空行，如果有的话
        GlobalProperties.DataTables(e.Form.Name).DeleteFor("[" & e.Form.Name & "] Is null")
        ' Save comes after DeleteFor so the deletions are written to the database too.
        GlobalProperties.DataTables(e.Form.Name).Save()
    End Sub

    ''' <summary>
    ''' Removes every space, inner ones included, from each non-numeric column of every row of
    ''' "&lt;form&gt;_table1". For example, "A B " becomes "AB".
    ''' </summary>
    Public Sub Click_5def70d0(ByVal e As Foxtable.ControlEventArgs)
        Dim t As Table = Tables("" & e.Form.Name & "_table1")
        Dim r As Row
        Dim c As Col
        For Each r In t.Rows
            For Each c In t.Cols
                If Not c.IsNumeric Then
                    r.Item(c.Name) = r.Item(c.Name).Replace(" ", "")
                End If
            Next
        Next
        t.AutoSizeCols(2)
    End Sub

    ''' <summary>
    ''' Exports only the visible columns of the entry table to an Excel file, with the header built
    ''' first.
    ''' </summary>
    Public Sub Click_5e2953e4(ByVal e As Foxtable.ControlEventArgs)
        Dim t As Table = Vars("录入表")
        Dim hr As Integer = t.HeaderRows
        Dim b As New Foxtable.XLS.Book
        Dim s As Foxtable.XLS.Sheet = b.Sheets(0)
        Dim i, k, n As Integer
        ' The header takes hr rows, so data rows start at sheet row hr.
        t.CreateSheetHeader(s, 0, 0, True)
        For i = 0 To t.Cols.Count - 1
            If t.Cols(i).Visible Then
                For k = 0 To t.Rows.Count - 1
                    s(k + hr, n).Value = t(k, i, False)
                Next
                ' n advances only for visible columns, so hidden ones leave no gap. With A
                ' visible, B hidden and C visible, C goes to sheet column 1.
                n += 1
            End If
        Next
        ' The same fixed path is overwritten on each export, and the Process then opens that file
        ' with its associated program.
        b.Save("c:\reports\test.xls")
        Dim pr As New Foxtable.Process()
        pr.File = "c:\reports\test.xls"
        pr.Start()
    End Sub

    Public Sub TextChanged_5ec0a374(ByVal e As Foxtable.ControlEventArgs)
        ' An empty box, a text that is not a number or 0 is no size: the font stays as it is.
        If Not IsNumeric(e.Form.Controls("字体大小").text) OrElse Val(e.Form.Controls("字体大小").text) <= 0 Then Exit Sub
        vars("字体大小") = e.Form.Controls("字体大小").text
        Dim t As Table = Vars("录入表")
        ' A Font's size cannot be changed in place, so a new Font keeps the name and style with
        ' the new size. For example, "10.5" gives 10.5 points.
        Dim newFont As New Font(t.Font.Name, CSng(Vars("字体大小")), t.Font.Style)
        t.Font = newFont
    End Sub

    Public Sub AfterLoad_5f50aa0e(ByVal e As Foxtable.FormEventArgs)
        Dim dtable As Foxtable.DataTable
        ' Dropping the first 3 characters of the form name gives both the data table and the
        ' column name. A form named "frm科目" gives "科目".
        Dim sub_table As String = e.Form.Name.Remove(0, 3)
        GlobalProperties.DataTables(sub_table).LoadFilter = vars("filter")
        GlobalProperties.DataTables(sub_table).Load(True)

        Dim tree As WinForm.TreeView = CType(e.Form.Controls("TreeView1"), WinForm.TreeView)
        dtable = GlobalProperties.DataTables(sub_table)
        ' Builds the tree from that column's values, split at "\", so "A\B" yields node A with
        ' child B.
        tree.CreateTree(sub_table, sub_table, "\", "", "")

        Dim row As Foxtable.DataRow
        ' Gives a node a Name only when some row's value equals the node's full path. Nodes with
        ' no exact row keep their default Name.
        For Each nd As WinForm.TreeNode In tree.AllNodes
            row = dtable.Find("" & sub_table & " = '" & nd.FullPath & "'", "", 0)
            If Not row Is Nothing Then
                nd.Name = row(sub_table)
            End If
        Next

        Dim row1 As Foxtable.DataRow
        ' Second pass: each node whose Name matches a row shows that row's 标题 as its text.
        For Each nd As WinForm.TreeNode In tree.AllNodes
            row1 = dtable.Find("" & sub_table & "= '" & nd.Name & "'", "", 0)
            If Not row1 Is Nothing Then
                nd.Text = row1("标题")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Deletes the current voucher. It loads and deletes the child rows with the same 单据编号 under
    ''' the shared filter, deletes the parent row, saves both tables, then loads the child rows of
    ''' the new current row.
    ''' </summary>
    Public Sub Click_5f679aad(ByVal e As Foxtable.ControlEventArgs)
        If Vars("父表t").Current Is Nothing Then
            MessageBox.Show("没有选择单据")
            Exit Sub
        End If
        Dim r1 As Row = DirectCast(Vars("父表t").Current, Row)
        Dim result = MessageBox.Show("确认是否删除!", "提示", MessageBoxButtons.YesNo)
        If result = Windows.Forms.DialogResult.Yes Then
            Dim a As Object = Vars("子表dt")
            ' Single quotes are doubled so a number such as O'1 becomes 'O''1' in the filter.
            a.LoadFilter = "[单据编号] = '" & CStr(r1.Item("单据编号") & "").Replace("'", "''") & "' and " & Vars("filter") & ""
            a.Load()
            a = Nothing
            Vars("子表dt").DeleteFor("[单据编号] = '" & CStr(r1.Item("单据编号") & "").Replace("'", "''") & "' and " & Vars("filter") & "")

            r1.Delete()
        End If
        ' Both saves run whether or not the user confirmed.
        Vars("父表dt").Save()
        Vars("子表dt").Save()
        ' After the delete, Current moves to another row or becomes Nothing, and then no child
        ' rows are loaded.
        r1 = Vars("父表t").current
        If Not r1 Is Nothing Then
            Dim a As Object = Vars("子表dt")
            a.LoadFilter = "[单据编号] = '" & CStr(r1.Item("单据编号") & "").Replace("'", "''") & "' and " & Vars("filter") & ""
            a.Load()
            a = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Deletes the current row of "&lt;form&gt;_table1" after a second confirmation. This handler
    ''' does not save, so the deletion stays pending until a later Save.
    ''' </summary>
    Public Sub Click_5fd25acd(ByVal e As Foxtable.ControlEventArgs)
        Dim t As Table = Tables("" & e.Form.Name & "_table1")
        If t.Current Is Nothing Then Exit Sub
        Dim result = MessageBox.Show("再次确认是否删除!", "提示", MessageBoxButtons.YesNo)
        If result = Windows.Forms.DialogResult.Yes Then
            t.Current.Delete()
        End If
    End Sub

    Public Sub Click_60ab9ac8(ByVal e As Foxtable.ControlEventArgs)
        Dim nt As Table = Vars("录入表")
        ' Row 0 of 打印设置 holds 行高 and one width per printed column, keyed by the column name.
        Dim pr As Row = Tables("打印设置").Rows(0)
        Dim w, d, ht As Integer
        Dim i As Integer
        Dim i1 As Integer
        Dim pd As New PrintDoc
        Dim r As Foxtable.Row
        Dim t2 As New C1.C1Preview.RenderTable
        Dim t4 As New C1.C1Preview.RenderText
        Dim rr As C1.C1Preview.RenderTable
        Dim r1 As Foxtable.Row
        Dim c As Col
        Dim s As String
        Dim c2 As Integer

        '设置页边距
        pd.pagesetting.TopMargin = 35
        pd.pagesetting.BottomMargin = 160
        If Vars("横向打印") = True Then
            pd.PageSetting.Landscape = True

        Else
            pd.PageSetting.Landscape = False
        End If
        w = Vars("左边距")
        pd.PageSetting.LeftMargin = w
        w = Vars("右边距")
        pd.PageSetting.RightMargin = w


        c2 = Vars("每页行数")
        ' Both settings are needed, because the page count divides by 每页行数 and each row height
        ' comes from 行高.
        If c2 = 0 Or pr.Item("行高") = 0 Then
            MessageBox.Show("请先在打印设置里设置打印行数和行高!")
            Exit Sub
        End If
        ' Pads the entry table with blank rows up to 每页行数 so the last row can carry the totals.
        ' For example, 7 rows at 10 per page adds 3 rows, and the last one becomes 合计; 10 rows or
        ' more get one row.
        nt.AddNew(Math.Max(Vars("每页行数") - nt.Rows.Count, 1))
        ' The last row after padding becomes the totals row.
        r = nt.Rows(nt.Rows.Count - 1)
        r.Item("科目名称") = "合计"
        ' The new row's 数量 and 金额 are still null when summed, so the totals cover only the other
        ' rows.
        r.Item("数量") = nt.Compute("sum(数量)")
        r.Item("金额") = nt.Compute("sum(金额)")
        '循环生成明细表格
        For i = 0 To Math.Ceiling(nt.Rows.Count(True) / c2) - 1
            d = 0
            ' Two bold 24pt blocks with no text are placed at the 上边距 position.
            t4 = New C1.C1Preview.RenderText
            t4.Style.FontBold = True
            t4.Style.FontSize = 24
            t4.Style.TextAlignHorz = C1.C1Preview.AlignHorzEnum.Center
            t4.Style.Spacing.Bottom = 3
            w = Vars("上边距")
            t4.Y = w
            pd.Body.children.add(t4)
            t4 = New C1.C1Preview.RenderText
            t4.Style.FontBold = True
            t4.Style.FontSize = 24
            t4.Style.TextAlignHorz = C1.C1Preview.AlignHorzEnum.Center
            t4.Style.Spacing.Bottom = 3
            w = Vars("上边距")
            t4.Y = w
            pd.Body.children.add(t4)


            r = Vars("父表t").current
            t4 = New C1.C1Preview.RenderText
            ' 入库 labels the party as sender and 出库 as receiver. A type matching neither leaves the
            ' text empty.
            If Vars("单据类型") Like "*入库*" Then
                t4.Text = "送货单位:" & r.Item("单位名称") & ""
            End If
            If Vars("单据类型") Like "*出库*" Then
                t4.Text = "收货单位:" & r.Item("单位名称") & ""
            End If

            t4.Style.FontBold = False
            t4.Style.FontSize = 12
            t4.Style.TextAlignHorz = C1.C1Preview.AlignHorzEnum.Left
            t4.Style.Spacing.Bottom = 10
            ' Y is a string expression placed relative to the previous element.
            t4.Y = "prev.top+15"
            pd.body.children.add(t4)
            t4 = New C1.C1Preview.RenderText
            t4.Text = "地址:" & r.Item("送货地点") & ""
            t4.Style.FontBold = False
            t4.Style.FontSize = 12
            t4.Style.TextAlignHorz = C1.C1Preview.AlignHorzEnum.Left
            t4.Style.Spacing.Bottom = 6
            t4.Y = "prev.top+6"
            pd.body.children.add(t4)

            t2 = New C1.C1Preview.RenderTable
            t2.Y = "prev.Top+Prev.Height-4"

            ' Page i covers rows i*c2 up to the last visible row. With 23 rows, c2=10 and i=2,
            ' that is rows 20 to 22.
            For i1 = i * c2 To Math.Min((i + 1) * c2 - 1, nt.Rows.Count(True) - 1)
                r = nt.rows.item(i1, True)
                w = 0
                For Each c In nt.Cols
                    If c.Visible = True Then
                        t2.Style.TextAlignHorz = C1.C1Preview.AlignHorzEnum.Center
                        t2.Style.TextAlignVert = C1.C1Preview.AlignVertEnum.Center
                        If c.Name Like "辅助*" Then
                            ' Drops the two-character "辅助" prefix from the printed header.
                            s = c.Name.Remove(0, 2)
                        Else
                            s = c.Name
                        End If
                        t2.Cells(0, w).Text = s
                        If c.IsNumeric = True Then

                            If r.IsNull(c.name) = False Then

                                ' i1+1-c2*i maps each data row to table rows 1 to c2, leaving row
                                ' 0 for headers. For example, i1=21 and i=2 gives row 2.
                                t2.Cells(i1 + 1 - c2 * i, w).Style.TextAlignVert = C1.C1Preview.AlignVertEnum.Center
                                t2.Cells(i1 + 1 - c2 * i, w).Style.TextAlignHorz = C1.C1Preview.AlignHorzEnum.Right

                                If IsNumeric(r.item(c.name).ToString) Then
                                    ' Zero values stay blank. 金额 gets thousands separators and two
                                    ' decimals, so 1234.5 prints as "1,234.50".
                                    If r.Item(c.Name) <> 0 And c.Name = "金额" Then
                                        t2.Cells(i1 + 1 - c2 * i, w).Text = Format(r.item(c.name), "#,##0.00")
                                    End If

                                    If r.Item(c.Name) <> 0 And Not c.Name = "金额" Then
                                        t2.Cells(i1 + 1 - c2 * i, w).Text = Format(r.item(c.name), "")
                                    End If
                                Else
                                    t2.Cells(i1 + 1 - c2 * i, w).Text = r.item(c.name).ToString
                                End If
                            End If

                        Else
                            t2.Cells(i1 + 1 - c2 * i, w).Style.TextAlignVert = C1.C1Preview.AlignVertEnum.Center
                            t2.Cells(i1 + 1 - c2 * i, w).Style.TextAlignHorz = C1.C1Preview.AlignHorzEnum.Center
                            t2.Cells(i1 + 1 - C2 * i, w).Text = r.item(c.name)
                        End If
                        ' Each visible column needs a matching width column in 打印设置.
                        ht = pr.Item(c.name)

                        t2.Cols(w).Width = ht
                        w += 1
                    End If
                Next

                ht = pr.Item("行高")
                ' d grows by one per data row, so row d and the one after it both get the
                ' configured height.
                t2.Rows(d).Height = ht
                t2.Rows(d + 1).Height = ht
                d += 1
                ' Adds a 15-wide column after the last printed one, with its row-1 cell spanning
                ' 每页行数 rows.
                t2.Cols(w).Width = 15
                t2.Cells(1, w).SpanRows = Vars("每页行数")

                ' The last visible row is the 合计 row, and its 金额 is written out in words below.
                r1 = nt.Rows(nt.Rows.Count(True) - 1, True)

                ' It sits one past this page's rows.
                t2.Cells(Math.Min(c2, nt.Rows.Count(True) - c2 * i) + 1, 0).SpanCols = w
                ' Row min(c2, rows left)+1 is the row just after this page's data, so 23 rows at
                ' 10 per page put it at row 4 on page 2.
                t2.Cells(Math.Min(c2, nt.Rows.Count(True) - c2 * i) + 1, 0).Text = "大写:" & ChineseFunctions.CUMoney(r1.Item("金额")) & ""
                t2.Rows(Math.Min(c2, nt.Rows.Count(True) - c2 * i) + 1).Height = ht
            Next
            pd.Body.children.add(t2)

            ' PageHeader and PageFooter are reassigned on each pass, so the last assignment is the
            ' one used. The footer table is empty.
            r = Vars("父表t").current
            rr = New C1.C1Preview.RenderTable
            rr.Cells(0, 1).Text = "日期:" & r.Item("日期")
            rr.Cols(0).Style.TextAlignHorz = C1.C1Preview.AlignHorzEnum.Left
            rr.Cols(1).Style.TextAlignHorz = C1.C1Preview.AlignHorzEnum.Right
            rr.CellStyle.Spacing.Bottom = 0.5
            rr.Style.FontSize = 11
            pd.PageHeader = rr

            rr = New C1.C1Preview.RenderTable
            rr.CellStyle.Spacing.Bottom = 0.5
            rr.Style.FontSize = 9
            pd.PageFooter = rr

            ' An empty table carries a page break after every page except the last.
            t2 = New C1.C1Preview.RenderTable
            If i < Math.Ceiling(nt.Rows.Count(True) / c2) - 1 Then
                t2.BreakAfter = C1.C1Preview.BreakEnum.Page
            End If
            pd.Body.children.add(t2)
        Next

        pd.PrinterName = Vars("打印机")
        pd.Preview()
        ' Removes rows whose 科目名称 is null or 合计 from the child table, which covers the padding
        ' rows and the totals row added before printing.
        Vars("子表dt").DeleteFor("[科目名称] is null or [科目名称]='合计'")

    End Sub

End Module
