Option Compare Text
Option Explicit On
Imports System.Math
Imports Foxtable
Imports C1.C1Preview

Partial Public Module UserCode
    ''' <summary>
    ''' Event handlers for several Foxtable forms that share state through Vars: 录入表 holds the entry
    ''' grid, 窗口名称 picks which lookup column a picker form shows, and 统计日期, 起始日期 and 截止日期 feed the
    ''' date reports. The tree handlers keep TreeView1 in step with a table whose key column is
    ''' named after the form, so selecting a node moves the table's position and editing a node
    ''' writes its full path back and saves. Other handlers fill a temporary lookup table from the
    ''' external source, page a grid into a print preview, export visible columns to an Excel
    ''' workbook, and change font size or column visibility.
    ''' </summary>
    Public Sub TextChanged_865f105d(ByVal e As Foxtable.ControlEventArgs)
        Dim tree As WinForm.TreeView = e.Form.Controls("TreeView1")
        tree.CollapseAll()
        If e.Form.Controls("textbox1").text = Nothing Then
            tree.CollapseAll()
            Exit Sub
        End If
        For Each node As WinForm.TreeNode In tree.AllNodes
            Dim str As String = node.Text
            ' Only nodes whose text starts with the typed text match, and each match replaces the
            ' previous selection, so the last match in AllNodes order stays selected.
            If str.IndexOf(e.Form.Controls("textbox1").text) = 0 Then
                tree.SelectedNode = node
            End If
        Next
    End Sub

    Public Sub TextChanged_87cef6f9(ByVal e As Foxtable.ControlEventArgs)
        ' Non-numeric or non-positive sizes are ignored, so half-typed input leaves the font
        ' unchanged.
        If Not IsNumeric(e.Form.Controls("字体大小").text) OrElse Val(e.Form.Controls("字体大小").text) <= 0 Then Exit Sub
        Vars.Var("字体大小") = e.Form.Controls("字体大小").text
        Dim ft As Font
        Dim ta As Table = Vars.Var("录入表")
        ' The new font keeps the grid's face name and style and changes only the size.
        ft = New Font(ta.Font.Name, CType(Vars.Var("字体大小"), Single), ta.Font.Style)
        ta.Font = ft
    End Sub

    Public Sub Click_8851b795(ByVal e As Foxtable.ControlEventArgs)
        ' 获取表格
        Dim doc As New PrintDoc
        ' Each printed page holds 20 data rows under its own caption row.
        Const PageRows As Integer = 20
        '创建RenderTable对象
        Dim tb As Table = Tables(e.Form.Name + "_table1")
        Dim pageI As Integer
        ' The page count rounds up: for example, 45 rows give Ceiling(2.25) = 3 pages, holding
        ' rows 0–19, 20–39 and 40–44.
        For pageI = 0 To Ceiling(tb.Rows.Count / PageRows) - 1
            Dim rt As New C1.C1Preview.RenderTable
            rt.Style.GridLines.All = New LineDef(System.Drawing.Color.Gray) '这两句用于显示边框
            rt.CellStyle.Spacing.All = 1
            Dim ColI As Integer
            '输出表头
            For ColI = 0 To tb.Cols.Count - 1
                rt.Cells(0, ColI).Text = tb.Cols(ColI).Caption
                Dim RowI As Integer
                '填充表格数据
                For RowI = pageI * PageRows To Min(tb.Rows.Count - 1, (pageI + 1) * PageRows - 1)
                    ' Columns whose names contain 金额, 合计 or 累计 print as right-aligned amounts with
                    ' thousands separators and two decimals, and all other columns are centred.
                    If Tb.Cols(colI).name Like "*金额*" OrElse Tb.Cols(colI).name Like "*合计*" OrElse tb.cols(coli).name Like "*累计*" Then
                        rt.Cells(RowI - pageI * PageRows + 1, ColI).Style.TextAlignVert = AlignVertEnum.Center '文字垂直居中
                        rt.Cells(RowI - pageI * PageRows + 1, ColI).Style.TextAlignHorz = AlignHorzEnum.Right   '文段右对齐
                        rt.Cells(RowI - pageI * PageRows + 1, ColI).Text = Format(tb.Rows(RowI).item(ColI), "#,##0.00")
                    Else
                        rt.Cells(RowI - pageI * PageRows + 1, ColI).Style.TextAlignVert = AlignVertEnum.Center '文字垂直居中
                        rt.Cells(RowI - pageI * PageRows + 1, ColI).Style.TextAlignHorz = AlignHorzEnum.Center   '文段居中
                        rt.Cells(RowI - pageI * PageRows + 1, ColI).Text = tb.Rows(RowI).item(ColI)
                    End If
                Next
            Next

            ' Every page except the last ends with a page break, so the preview has no trailing
            ' blank page.
            If pageI < Ceiling(tb.Rows.Count / PageRows) - 1 Then
                rt.BreakAfter = BreakEnum.Page
            End If
            doc.Body.Children.Add(rt)
        Next
        '打开预览
        doc.Preview()
    End Sub

    Public Sub Click_89bdec15(ByVal e As Foxtable.ControlEventArgs)
        ' 销售意向金 documents skip the picker; otherwise a date is required before the picker opens
        ' with 窗口名称 set, which AfterLoad_8e78af08 reads to choose its column and source.
        If Vars.Var("单据名称") = "销售意向金" Then
            MessageBox.Show("不需要输入数据!")
        ElseIf Vars.Var("日期") = Nothing Then
            MessageBox.Show("先输入日期!")
        Else
            Vars.Var("窗口名称") = "合同名称"
            Forms("变量_合同名称").Open()
        End If
    End Sub

    Public Sub AfterSelectNode_8a2febaa(ByVal e As Foxtable.TreeViewEventArgs)
        Dim TableName As String = e.Form.Name
        Dim dt As Foxtable.DataTable = DataTables(TableName)
        ' The node's FullPath is matched against the column named after the form, so that column
        ' must store each node's full path.
        Dim dr As Foxtable.DataRow = dt.Find("[" + TableName + "] = '" + e.Node.FullPath + "'")
        If dr Is Nothing = False Then
            ' A negative row index leaves the table position unchanged.
            Dim row As Integer = Tables(TableName).FindRow(dr)
            If row >= 0 Then
                Tables(TableName).Position = row
            End If
        End If
    End Sub

    Public Sub NodeMouseClick_8a2febaa(ByVal e As Foxtable.TreeViewEventArgs)
        Dim tree As WinForm.TreeView = e.Form.Controls("TreeView1")
        Dim num As Integer
        For num = tree.Nodes.Count - 1 To 0 Step -1
            For Each node As WinForm.TreeNode In tree.AllNodes
                ' Nodes on the clicked node's level, other than the clicked node, are collapsed
                ' and the clicked node is expanded, so only one branch per level stays open.
                If node.level = e.Node.Level Then
                    If node.FullPath <> e.Node.FullPath Then
                        node.CollapseAll()
                    End If
                End If
            Next
            e.Node.Expand()
        Next
    End Sub

    Public Sub AfterEditNode_8a2febaa(ByVal e As Foxtable.TreeNodeEditEventArgs)
        Dim TableName As String = e.Form.Name
        ' An empty edit keeps the node's old name and text.
        If e.NewText <> Nothing Then
            e.Node.Name = e.NewText
            e.Node.Text = e.NewText
        End If

        Dim ta As Table = Tables(TableName)

        ' This counts rows whose form-named column already holds the edited path, and any hit
        ' rejects the edit; count(公司名称) skips rows where 公司名称 is null.
        Dim cnt As Integer = ta.Compute("count(公司名称)", "" + TableName + " = '" + e.Node.FullPath + "'")

        '判断不能重复
        If cnt > 0 Then
            MessageBox.Show("名称不能重复!")
            e.Cancel = True
        Else
            ' When accepted, the current row takes the full path as its key and the new text as
            ' 标题, and then the whole DataTable is saved.
            Tables(TableName).Current.item(TableName) = e.Node.FullPath
            Tables(TableName).Current.item("标题") = e.NewText
            DataTables(TableName).Save()
        End If

        Dim tree As WinForm.TreeView = e.Form.Controls("TreeView1")
        Dim trn As WinForm.TreeNode = tree.SelectedNode
        ' The node text is reset from the current row's 标题, so after a rejected edit it shows the
        ' stored title rather than the typed text.
        trn.Text = Tables(TableName).Current.item("标题")
    End Sub

    Public Sub TextChanged_8bc1ffe0(ByVal e As Foxtable.ControlEventArgs)
        ' As in the other font handler, only a positive number changes the grid's font size.
        If Not IsNumeric(e.Form.Controls("字体大小").text) OrElse Val(e.Form.Controls("字体大小").text) <= 0 Then Exit Sub
        Vars.Var("字体大小") = e.Form.Controls("字体大小").text
        Dim ft As Font
        Dim ta As Table = Vars.Var("录入表")
        ft = New Font(ta.Font.Name, CType(Vars.Var("字体大小"), Single), ta.Font.Style)
        ta.Font = ft
    End Sub

    Public Sub Click_8dc1457f(ByVal e As Foxtable.ControlEventArgs)

        ' Without a date the picker form does not open.
        If Vars.Var("日期") = Nothing Then
            MessageBox.Show("先输入日期!")
            Exit Sub
        End If

        Vars.Var("窗口名称") = "合同名称"
        Forms("变量_窗口名称").Open()
    End Sub

    Public Sub CheckedChanged_8e050de3(ByVal e As Foxtable.ControlEventArgs)
        Dim Tb As Table = Tables(e.Form.Name + "_table1")
        ' The three foreign-currency columns are visible only while 外币结算 is checked.
        If e.Form.Controls("外币结算").Checked = True Then
            tb.cols("币种").Visible = True
            tb.cols("汇率").Visible = True
            tb.cols("原币金额").Visible = True
        Else
            tb.cols("币种").Visible = False
            tb.cols("汇率").Visible = False
            tb.cols("原币金额").Visible = False
        End If
    End Sub

    Public Sub TextChanged_8e53ca67(ByVal e As Foxtable.ControlEventArgs)
        ' The period label joins the shared start and end dates with 至, as they stand when the
        ' text changes.
        e.Form.Controls("期间").text = Vars.Var("起始日期") & "至" & Vars.Var("截止日期")
    End Sub

    Public Sub AfterLoad_8e78af08(ByVal e As Foxtable.FormEventArgs)
        Dim tb As Table = Tables(e.Form.Name + "_table1")
        Dim 父表t As Row = Vars.Var("父表t").current
        ' 临时表 is emptied first so each load shows only this picker's rows.
        DataTables("临时表").DeleteFor("")
        '设置查询表为录入表
        Vars.Var("查询表") = Tables(e.Form.Name + "_table1")
        '设置查询窗口为当前窗口
        Vars.Var("查询窗口") = e.Form.Name
        '隐藏列
        For Each Col As Col In Tb.Cols
            ' All columns are hidden, and then only the picked column plus companions chosen by
            ' 窗口名称 are shown; 公司名称 and 事业部 stay hidden even if 窗口名称 names them.
            col.Visible = False
        Next
        Tb.Cols.Item(Vars.Var("窗口名称")).visible = True
        If Vars.Var("窗口名称") = "单位名称" Then
            Tb.cols("地区名称").Visible = True
        End If
        If Vars.Var("窗口名称") = "合同名称" Then
            Tb.cols("单位名称").Visible = True
        End If
        If Vars.Var("窗口名称") = "产品名称" Then
            Tb.cols("数量").Visible = True
        End If
        Tb.cols("公司名称").Visible = False
        Tb.cols("事业部").Visible = False
        ' 创建SQL对象
        Dim sql As New SQLCommand
        ' 查找名为"外部数据源"的数据库连接对象
        For Each cnn As Connection In Connections
            ' If no connection has that name, the command keeps its default connection.
            If Vars.Var("外部数据源") = cnn.Name Then
                sql.ConnectionName = Vars.Var("外部数据源")        '将连接名称设置为找到的连接的名称
            End If
        Next
        ' 设置Sql语句
        If Vars.Var("窗口名称") = "合同名称" Then
            ' Contract names come from {主表}, limited to 单据类型 containing 合同; any other 窗口名称 is used
            ' as the source table name.
            sql.CommandText = "Select * From {主表} where " & Vars.Var("filter") & " and 单据类型 like '%合同%'"
        Else
            sql.CommandText = "Select * From {" & Vars.Var("窗口名称") & "} where " & Vars.Var("filter") & ""
        End If
        ' 执行Sql语句,返回DataTable
        Dim dt As Foxtable.DataTable = sql.ExecuteReader
        Dim cols2 As String
        ' Cost forecasts pull three product-name columns, other product pickers also bring 数量, and
        ' every other picker fills only the named column; the same list serves as source and
        ' target, so each name must exist in both tables.
        If Vars.Var("单据类型") = "成本预测" And Vars.Var("窗口名称") = "产品名称" Then
            cols2 = "产品名称0,产品名称1,产品名称2"
            Tb.cols("产品名称0").Visible = True
            Tb.cols("产品名称1").Visible = True
            Tb.cols("产品名称2").Visible = True
        ElseIf Vars.Var("窗口名称") = "产品名称" Then
            cols2 = "" & Vars.Var("窗口名称") & ",数量"
        Else
            cols2 = Vars.Var("窗口名称")
        End If

        Dim fl As New Filler
        fl.SourceTable = dt
        fl.SourceCols = cols2
        fl.DataTable = DataTables("临时表")
        fl.DataCols = cols2
        fl.Fill()
        Tb.AutoSizeCols(2)
    End Sub

    Public Sub BeforeClose_8e78af08(ByVal e As Foxtable.FormEventArgs)
        ' Clearing on close keeps one picker's rows out of the next picker.
        DataTables("临时表").DataRows.Clear()
    End Sub

    Public Sub TextChanged_8ee14dd2(ByVal e As Foxtable.ControlEventArgs)
        Dim tree As WinForm.TreeView = e.Form.Controls("TreeView1")
        tree.CollapseAll()
        If e.Form.Controls("textbox1").text = Nothing Then
            tree.CollapseAll()
            Exit Sub
        End If
        For Each node As WinForm.TreeNode In tree.AllNodes
            Dim str As String = node.Text
            ' Unlike the prefix searches, this one matches the typed text anywhere in the node.
            If str.IndexOf(e.Form.Controls("textbox1").text) >= 0 Then
                tree.SelectedNode = node
            End If
        Next
    End Sub

    Public Sub Click_8ee54761(ByVal e As Foxtable.ControlEventArgs)
        Forms("打印设置").Open()
    End Sub

    Public Sub Click_8ee5f9fa(ByVal e As Foxtable.ControlEventArgs)
        ' The checked control's name becomes the shared 统计日期 column used by the reports, and
        ' unchecking changes nothing.
        If e.Form.Controls(e.Sender.name).checked = True Then
            Vars.Var("统计日期") = e.Sender.name
        End If
    End Sub

    Public Sub AfterLoad_903187c2(ByVal e As Foxtable.FormEventArgs)
        ' The entry form opens maximized and registers its grid as 录入表 for the other handlers;
        ' bookkeeping columns are hidden, and 资金流向 and 审核 are made read-only.
        e.Form.baseform.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Vars.Var("录入表") = Tables(e.Form.Name + "_table1")
        Vars.Var("录入表").cols("公司名称").visible = False
        Vars.Var("录入表").cols("录入日期").visible = False
        Vars.Var("录入表").cols("制单").visible = False
        Vars.Var("录入表").cols("序号").visible = False
        Vars.Var("录入表").cols("资金流向").allowedit = False
        Vars.Var("录入表").cols("审核").allowedit = False
        Vars.Var("录入表").autosizecols()
    End Sub

    Public Sub Click_903187c2(ByVal e As Foxtable.ControlEventArgs)
        Vars.Var("录入表").autosizecols()
    End Sub

    Public Sub Click_9109f8c4(ByVal e As Foxtable.ControlEventArgs)
        Syscmd.Edit.Undo()
    End Sub

    Public Sub Click_919e09df(ByVal e As Foxtable.ControlEventArgs)
        ' This clears the shared 科目名称 that the report queries place inside their subject-name
        ' filter.
        Vars.Var("科目名称") = Nothing
    End Sub


    Public Sub Click_91b95ea3(ByVal e As Foxtable.ControlEventArgs)
        Dim ta As Table = Vars.Var("录入表")
        Dim colc As Integer, rowc As Integer
        ' Data starts below the header rows written by CreateSheetHeader, and colc advances only
        ' for visible columns, so hidden ones leave no gaps: with columns 0 and 2 visible, column
        ' 2 lands in sheet column 1.
        rowc = ta.HeaderRows
        Dim book As New Foxtable.XLS.Book '新建一个工作簿
        'sheet(0)代表第一个表
        Dim sheet As XLS.Sheet = book.Sheets(0)
        ta.CreateSheetHeader(sheet, 0, 0, True)
        Dim i As Integer, j As Integer
        For i = 0 To ta.Cols.Count - 1
            If ta.Cols(i).visible = True Then
                For j = 0 To ta.Rows.Count - 1
                    sheet(j + rowc, colc).Value = ta(j, i, True)
                Next
                colc = colc + 1
            End If
        Next
        ' Each export is saved to the same fixed file, replacing the previous one, and is then
        ' opened with its associated program.
        book.Save("c:\reports\test.xls") '保存到c:\reports\test.xls
        '打开
        Dim exProcess As New Foxtable.Process()
        exProcess.File = "c:\reports\test.xls"
        exProcess.Start()
    End Sub

    Public Sub Click_922ff6a4(ByVal e As Foxtable.ControlEventArgs)
        Dim TableName As String
        Dim tree As WinForm.TreeView = e.Form.Controls("TreeView1")
        ' A new top-level node starts in edit mode, and a row holding its full path is added;
        ' AfterEditNode_8a2febaa later writes the edited path and title into the current row.
        Dim trn As WinForm.TreeNode = tree.Nodes.Add("新名称")
        tree.SelectedNode = trn
        tree.Select()
        tree.BeginEdit()
        TableName = e.Form.Name
        Dim dr As Row = Tables(TableName).AddNew
        dr.Item(TableName) = trn.FullPath
    End Sub
End Module
