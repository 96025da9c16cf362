Option Compare Text
Imports Foxtable

Partial Public Module UserCode

    ''' <summary>
    ''' Builds a print preview of the entry grid held in 录入表. Page settings come from global
    ''' variables, and column widths and row height come from the first row of 打印设置. The grid is
    ''' padded to at least one page of rows and its last row becomes a totals row. The rows are then
    ''' cut into pages, each with heading lines, a data table and an amount-in-words row.
    ''' </summary>
    Sub Click_a65bac73(ByVal e As Foxtable.ControlEventArgs)
        Dim 录入表 As Table = Foxtable.GlobalProperties.Vars.Var("录入表")
        Dim 行高行 As Row = GlobalProperties.Tables("打印设置").Rows(0)
        Dim doc As New PrintDoc
        Dim rowNo As Integer
        Dim renderTable1 As New C1.C1Preview.RenderTable
        Dim rendertext As New C1.C1Preview.RenderText


        doc.PageSetting.TopMargin = 35
        doc.PageSetting.BottomMargin = 160

        If GlobalProperties.Vars.Var("横向打印") = True Then
            doc.PageSetting.Landscape = True
        Else
            doc.PageSetting.Landscape = False
        End If
        Dim i As Integer
        i = GlobalProperties.Vars.Var("左边距")
        doc.PageSetting.LeftMargin = i
        i = GlobalProperties.Vars.Var("右边距")
        doc.PageSetting.RightMargin = i
        Dim PerRowCount As Integer = GlobalProperties.Vars.Var("每页行数")
        ' A zero 每页行数 would make the page count below divide by zero, so both it and 行高 must be
        ' set before anything is added to the grid.
        If PerRowCount = 0 Or 行高行.item("行高") = 0 Then
            MessageBox.Show("请先在打印设置里设置打印行数和行高!")
            Exit Sub
        End If
        录入表.addnew(Math.Max(GlobalProperties.Vars.Var("每页行数") - 录入表.Rows.Count, 1))
        ' The row added last becomes the totals row. Example: 3 rows at 10 per page adds 7 rows,
        ' while 12 rows adds 1, so this is always a fresh empty row.
        Dim totalrow As Row = 录入表.Rows(录入表.Rows.Count - 1)
        totalrow("科目名称") = "合计"
        ' Each sum is taken before this row's own value is set, so its still-empty 数量 and 金额 are
        ' not counted in the totals.
        totalrow("数量") = 录入表.compute("sum(数量)")
        totalrow("金额") = 录入表.compute("sum(金额)")
        ' One pass per page, counted over visible rows only. Example: 25 visible rows at 10 per
        ' page gives Ceiling(2.5) = 3, so q runs from 0 to 2.
        For q As Integer = 0 To Math.Ceiling(录入表.Rows.Count(True) / PerRowCount) - 1
            rowNo = 0

            ' Two bold, centred 24-point text objects are placed at the 上边距 offset on every page.
            rendertext = New C1.C1Preview.RenderText()
            rendertext.Style.FontBold = True
            rendertext.Style.FontSize = 24
            rendertext.Style.TextAlignHorz = C1.C1Preview.AlignHorzEnum.Center
            rendertext.Style.Spacing.Bottom = 3
            i = GlobalProperties.Vars.Var("上边距")
            rendertext.Y = i
            doc.Body.Children.Add(rendertext)

            rendertext = New C1.C1Preview.RenderText()
            rendertext.Style.FontBold = True
            rendertext.Style.FontSize = 24
            rendertext.Style.TextAlignHorz = C1.C1Preview.AlignHorzEnum.Center
            rendertext.Style.Spacing.Bottom = 3
            i = GlobalProperties.Vars.Var("上边距")
            rendertext.Y = i
            doc.Body.Children.Add(rendertext)

            ' The current parent row supplies 单位名称 and 送货地点 for the two heading lines below.
            Dim hrow As Row = GlobalProperties.Vars.Var("父表t").current
            rendertext = New C1.C1Preview.RenderText()
            ' Option Compare Text makes Like ignore case. A type matching neither pattern leaves
            ' this line blank, and a type matching both ends with the 收货单位 text because that test
            ' runs second.
            If GlobalProperties.Vars.Var("单据类型") Like "*入库*" Then
                rendertext.Text = "送货单位:" & hrow.item("单位名称") & ""
            End If
            If GlobalProperties.Vars.Var("单据类型") Like "*出库*" Then
                rendertext.Text = "收货单位:" & hrow.item("单位名称") & ""
            End If

            rendertext.Style.FontBold = False
            rendertext.Style.FontSize = 12
            rendertext.Style.TextAlignHorz = C1.C1Preview.AlignHorzEnum.Left
            rendertext.Style.Spacing.Bottom = 10
            ' These Y strings are evaluated against the previous render object, so each line is
            ' placed relative to the one above it.
            rendertext.Y = "prev.top+15"
            doc.Body.Children.Add(rendertext)

            rendertext = New C1.C1Preview.RenderText()
            rendertext.Text = "地址:" & hrow.item("送货地点") & ""
            rendertext.Style.FontBold = False
            rendertext.Style.FontSize = 12
            rendertext.Style.TextAlignHorz = C1.C1Preview.AlignHorzEnum.Left
            rendertext.Style.Spacing.Bottom = 6
            rendertext.Y = "prev.top+6"
            doc.Body.Children.Add(rendertext)

            Dim renderTable As New C1.C1Preview.RenderTable()
            ' The table's top is set 4 units above the bottom of the address line.
            renderTable.Y = "prev.Top+Prev.Height-4"
            ' This page covers rows q*PerRowCount through the smaller of (q+1)*PerRowCount-1 and
            ' the last visible row. Example: PerRowCount=10 and q=1 gives rows 10 to 19.
            For r As Integer = q * PerRowCount To Math.Min((q + 1) * PerRowCount - 1, 录入表.Rows.Count(True) - 1)
                hrow = 录入表.Rows.Item(r, True)
                i = 0
                For Each col As Col In 录入表.cols
                    If col.Visible = False Then Continue For
                    renderTable.Style.TextAlignHorz = C1.C1Preview.AlignHorzEnum.Center
                    renderTable.Style.TextAlignVert = C1.C1Preview.AlignVertEnum.Center

                    Dim cn As String
                    ' A column named with the 辅助 prefix loses exactly those two characters in its
                    ' header, so 辅助X prints as X.
                    If col.Name Like "辅助*" Then
                        cn = col.Name.Remove(0, 2)
                    Else
                        cn = col.Name
                    End If
                    renderTable.Cells(0, i).Text = cn

                    If col.IsNumeric Then

                        If Not hrow.IsNull(col.Name) Then
                            ' Table row 0 holds the headers, so the page's first data row goes to
                            ' row 1. Example: r=12, q=1, PerRowCount=10 gives row 3.
                            renderTable.Cells(r + 1 - PerRowCount * q, i).Style.TextAlignVert = C1.C1Preview.AlignVertEnum.Center
                            renderTable.Cells(r + 1 - PerRowCount * q, i).Style.TextAlignHorz = C1.C1Preview.AlignHorzEnum.Right
                            If IsNumeric(hrow.Item(col.Name).ToString) Then

                                ' A zero value leaves the cell empty. 金额 is printed with thousands
                                ' separators and two decimals, so 1234.5 shows as "1,234.50".
                                If hrow.Item(col.Name) <> 0 And col.Name = "金额" Then
                                    renderTable.Cells(r + 1 - PerRowCount * q, i).Text = Format(hrow.Item(col.Name), "#,##0.00")
                                End If
                                If hrow.Item(col.Name) <> 0 And col.Name <> "金额" Then
                                    renderTable.Cells(r + 1 - PerRowCount * q, i).Text = Format(hrow.Item(col.Name), "")
                                End If

                            Else
                                renderTable.Cells(r + 1 - PerRowCount * q, i).Text = hrow.Item(col.Name).ToString
                            End If

                        End If

                    Else
                        renderTable.Cells(r + 1 - PerRowCount * q, i).Style.TextAlignVert = C1.C1Preview.AlignVertEnum.Center
                        renderTable.Cells(r + 1 - PerRowCount * q, i).Style.TextAlignHorz = C1.C1Preview.AlignHorzEnum.Center
                        renderTable.Cells(r + 1 - PerRowCount * q, i).Text = hrow.Item(col.Name)
                    End If
                    Dim cw As Integer
                    ' Every visible column needs a field of the same name in the 打印设置 row, because
                    ' that field gives the printed column width.
                    cw = 行高行.item(col.Name)
                    renderTable.Cols(i).Width = cw
                    i += 1

                Next

                Dim colh As Integer
                colh = 行高行.item("行高")
                ' Each data row sets the height of rows rowNo and rowNo+1, so the header row and
                ' every data row on the page get the 行高 height.
                renderTable.Rows(rowNo).Height = colh
                renderTable.Rows(rowNo + 1).Height = colh
                rowNo += 1
                ' A column of width 15 follows the visible ones, and its cell in row 1 is merged
                ' down across 每页行数 rows.
                renderTable.Cols(i).Width = 15
                renderTable.Cells(1, i).SpanRows = GlobalProperties.Vars.Var("每页行数")
                ' The last visible row is the totals row, so its 金额 is written out through
                ' ChineseFunctions.CUMoney after the 大写 label.
                Dim trow As Row = 录入表.Rows.Item(录入表.Rows.Count(True) - 1, True)
                ' The words row sits directly below the page's last data row and spans all visible
                ' columns. Example: 25 rows at 10 per page on page q=2 gives Min(10, 5) + 1 = 6.
                renderTable.Cells(Math.Min(PerRowCount, 录入表.Rows.Count(True) - PerRowCount * q) + 1, 0).SpanCols = i
                renderTable.Cells(Math.Min(PerRowCount, 录入表.Rows.Count(True) - PerRowCount * q) + 1, 0).Text = "大写:" & ChineseFunctions.CUMoney(trow.Item("金额")) & ""
                renderTable.Rows(Math.Min(PerRowCount, 录入表.Rows.Count(True) - PerRowCount * q) + 1).Height = colh

            Next

            doc.Body.Children.Add(renderTable)

            ' The header shows the parent row's 日期, right-aligned. Header and footer are
            ' reassigned on every pass, so the last assignment is the one the document keeps.
            Dim HHRow As Row = GlobalProperties.Vars.Var("父表t").current
            Dim renderTable2 As New C1.C1Preview.RenderTable
            renderTable2.Cells(0, 1).Text = "日期:" & HHRow.item("日期")
            renderTable2.Cols(0).Style.TextAlignHorz = C1.C1Preview.AlignHorzEnum.Left
            renderTable2.Cols(1).Style.TextAlignHorz = C1.C1Preview.AlignHorzEnum.Right
            renderTable2.CellStyle.Spacing.Bottom = 0.5
            renderTable2.Style.FontSize = 11
            doc.PageHeader = renderTable2

            renderTable1 = New C1.C1Preview.RenderTable
            renderTable1.CellStyle.Spacing.Bottom = 0.5
            renderTable1.Style.FontSize = 9
            doc.PageFooter = renderTable1

            ' An empty table carries a page break after every page except the last.
            renderTable = New C1.C1Preview.RenderTable()
            If q < Math.Ceiling(录入表.Rows.Count(True) / PerRowCount) - 1 Then
                renderTable.BreakAfter = C1.C1Preview.BreakEnum.Page
            End If
            doc.Body.Children.Add(renderTable)
        Next
        doc.PrinterName = GlobalProperties.Vars.Var("打印机")
        doc.Preview()
        ' After the preview, rows whose 科目名称 is empty or equal to 合计 are deleted. These are the
        ' kinds of rows added to the grid before printing.
        GlobalProperties.Vars.Var("子表dt").DeleteFor("[科目名称] is null or [科目名称]='合计'")

    End Sub

    ''' <summary>
    ''' Loads only the 日志 rows whose 在线用户 is null, rather than the whole table.
    ''' </summary>
    Sub AfterLoad_a74af450(ByVal e As Foxtable.FormEventArgs)
        Dim dt As DataTable = GlobalProperties.DataTables("日志")
        dt.LoadFilter = "[在线用户] Is Null"
        dt.Load(True)
        dt = Nothing
    End Sub

    Sub BeforeClose_a75ccb5b(ByVal e As Foxtable.FormEventArgs)
    End Sub

    ''' <summary>
    ''' Sets the 单据编号 label from the current parent row. With no current row, the label keeps its
    ''' old text.
    ''' </summary>
    Sub Click_a75ccb5b(ByVal e As Foxtable.ControlEventArgs)
        Dim ftrow = GlobalProperties.Vars.Var("父表t").current
        If ftrow Is Nothing Then
            Exit Sub
        End If
        Dim hrow As Row = GlobalProperties.Vars.Var("父表t").current

        e.Form.Controls("单据编号").text = "单据编号" & hrow.item("单据编号")

    End Sub

    ''' <summary>
    ''' Refuses a repeat fill when the selected column of the current table is 存货名称, and fills the
    ''' selection in any other column.
    ''' </summary>
    Sub Click_a7d3896d(ByVal e As Foxtable.ControlEventArgs)
        Dim t As Table = Foxtable.GlobalProperties.CurrentTable
        Dim c As Col = t.Cols(t.ColSel)
        Select Case c.Name
            Case "存货名称"
                MessageBox.Show("本列只能逐个输入,不能填充!")
            Case Else
                Syscmd.Edit.RepeatFill()   ' 把当前选择区域智能重复填充
        End Select
    End Sub

    ''' <summary>
    ''' The form's name serves both as the table name and as the column compared against the node's
    ''' FullPath. Find returns the first match, and the table position moves only when FindRow gives
    ''' a non-negative index.
    ''' </summary>
    Sub AfterSelectNode_a8dcaab2(ByVal e As Foxtable.TreeViewEventArgs)
        Dim tbName As String = e.Form.Name   '假定窗口的Name和对应数据表的Name一样
        Dim dt As DataTable = GlobalProperties.DataTables(tbName)

        Dim row As DataRow = dt.Find("[" & tbName & "] = '" & e.Node.FullPath & "'", "", 0)
        If Not row Is Nothing Then
            Dim pos As Integer = GlobalProperties.Tables(tbName).FindRow(row)
            If pos >= 0 Then GlobalProperties.Tables(tbName).Position = pos
        End If
    End Sub

    ''' <summary>
    ''' Every node at the clicked node's level, other than the clicked node, is collapsed, and then
    ''' the clicked node is expanded. The whole pass runs once per top-level node.
    ''' </summary>
    Sub NodeMouseClick_a8dcaab2(ByVal e As Foxtable.TreeViewEventArgs)
        Dim tree As Foxtable.WinForm.TreeView = e.Form.Controls("TreeView1")
        For k As Integer = tree.Nodes.Count - 1 To 0 Step -1
            For Each treeNode As Foxtable.WinForm.TreeNode In tree.AllNodes
                If treeNode.Level = e.Node.Level And treeNode.FullPath <> e.Node.FullPath Then
                    treeNode.CollapseAll()
                End If

            Next
            e.Node.Expand()
        Next
    End Sub

    Sub AfterEditNode_a8dcaab2(ByVal e As Foxtable.TreeNodeEditEventArgs)

        Dim tbName As String = e.Form.Name    '假定窗口的Name和对应数据表的Name一样

        ' In VB an empty string equals Nothing, so clearing the text does not rename the node.
        If e.NewText <> Nothing Then
            e.Node.Name = e.NewText
            e.Node.Text = e.NewText
        End If

        ' Counts rows with a non-null 公司名称 whose column named after the form equals the node's
        ' FullPath. Any match cancels the edit, so nothing is written or saved.
        Dim n As Integer = GlobalProperties.Tables(tbName).Compute("count(公司名称)", "" & tbName & " = '" & e.Node.FullPath & "'")
        If n > 0 Then
            MessageBox.Show("名称不能重复!")
            e.Cancel = True
            Exit Sub
        Else
            ' The current row stores the node's FullPath and new title, and the table is saved at
            ' once.
            GlobalProperties.Tables(tbName).Current.Item(tbName) = e.Node.FullPath
            GlobalProperties.Tables(tbName).Current.Item("标题") = e.NewText
            GlobalProperties.DataTables(tbName).Save()

        End If
        Dim tree As Foxtable.WinForm.TreeView = e.Form.Controls("TreeView1")
        Dim tn As Foxtable.WinForm.TreeNode = tree.SelectedNode
        tn.Text = GlobalProperties.Tables(tbName).Current.Item("标题")
    End Sub

    Sub Click_aa73e0d3(ByVal e As Foxtable.ControlEventArgs)
        GlobalProperties.Forms("单位名称").Open(Integer.MaxValue, Integer.MaxValue)
    End Sub

    ''' <summary>
    ''' Deletes the current row of the form's _table1 only after a Yes answer. The prompt shows the
    ''' form name and that row's value in the column named after the form.
    ''' </summary>
    Sub Click_aafa50d3(ByVal e As Foxtable.ControlEventArgs)
        Dim row As Row = Tables(e.Form.Name & "_table1").current
        If row Is Nothing Then Return

        Dim result As DialogResult = MessageBox.Show("再次确认是否删除" + e.Form.Name & "--" & row.Item(e.Form.Name) & "!", "提示", MessageBoxButtons.YesNo)
        If result = DialogResult.Yes Then
            Tables(e.Form.Name & "_table1").current.Delete
        End If

    End Sub

    Sub Click_ab7882b5(ByVal e As Foxtable.ControlEventArgs)

        Dim dtname As String = e.Form.Name & "_table1"
        Dim table1 As Table = GlobalProperties.Tables(dtname)
        Dim Builder As New SQLCrossTableBuilder("统计表1", "数据库")
        Builder.ConnectionName = "erp"
        Builder.HGroups.AddDef("业务员")
        Builder.HGroups.AddDef("单位名称")
        Builder.HGroups.AddDef("项目名称")
        Builder.Vgroups.AddDef("规格")
        Builder.Totals.AddDef("数量", False)
        Builder.Totals.AddDef("金额", False)
        ' Vars("filter") is followed directly by "and", so it must hold a complete condition. The
        ' start and end dates are placed inside single quotes exactly as stored, and only rows
        ' whose 单据类型 contains 销售出库 are counted.
        Builder.Filter = "" & GlobalProperties.Vars.Var("filter") & "  and 日期>='" & GlobalProperties.Vars.Var("起始日期") & "' and 日期<='" & GlobalProperties.Vars.Var("截止日期") & "' and 单据类型 like '%销售出库%'"

        Builder.HorizontalTotal = True
        Builder.VerticalTotal = True
        Builder.Build
        ' The cross table built into 统计表1 becomes the data source of this form's _table1 grid.
        table1.DataSource = GlobalProperties.DataTables("统计表1")
        table1.AutoSizeCols(2)

    End Sub

End Module
