Option Compare Text
Imports Foxtable
Partial Public Module UserCode
    ''' <summary>
    ''' Checks every visible column of every row in the table held in 编辑表. The first empty cell
    ''' shows that column's name and returns, so 存货类别 is saved only when no visible cell is empty.
    ''' </summary>
    Public Sub Click_9927f7c8(ByVal e As Foxtable.ControlEventArgs)
        Dim r As Row
        Dim cl As Col
        For Each r In Vars.Var("编辑表").Rows
            For Each cl In Vars.Var("编辑表").cols
                If r.Item(cl.Name) = Nothing AndAlso cl.Visible = True Then
                    MessageBox.Show(cl.Name & "为空,保存失败!")
                    Exit Sub
                End If
            Next
        Next
        DataTables("存货类别").Save()
        MessageBox.Show("保存成功!")
    End Sub
    ''' <summary>
    ''' An empty 用户分组 fills 用户姓名 with 管理员 and loads only that company's 管理员 user. Otherwise it loads
    ''' the users of the typed company and group and clears 用户姓名. Quotes in the typed text are
    ''' doubled in both filters.
    ''' </summary>
    Public Sub TextChanged_99dc89f5(ByVal e As Foxtable.ControlEventArgs)
        If e.Form.Controls("用户分组").text = "" Then
            e.Form.Controls("用户姓名").text = "管理员"
            With Foxtable.GlobalProperties.DataTables("用户管理")
                .LoadFilter = "[公司名称] = '" & Replace(e.Form.Controls("公司名称").text, "'", "''") & "' and [用户姓名] = '" & "管理员" & "'"
                .Load(True)
            End With
        Else
            With Foxtable.GlobalProperties.DataTables("用户管理")
                .LoadFilter = "[公司名称] = '" & Replace(e.Form.Controls("公司名称").text, "'", "''") & "' and [用户分组] = '" & Replace(e.Form.Controls("用户分组").text, "'", "''") & "'"
                .Load(True)
            End With
            e.Form.Controls("用户姓名").text = ""
        End If
    End Sub
    Public Sub Click_9a3b0054(ByVal e As Foxtable.ControlEventArgs)
        Dim str As String = e.Form.Controls("新密码1").Value
        ' The first row of the shown 用户管理 table is taken as the user whose password is checked and
        ' changed.
        With Foxtable.GlobalProperties.Tables("用户管理").Rows(0)

            If e.Form.Controls("旧密码").Value = .Item("用户密码") Then
                ' When the two new entries differ, the handler returns before the save below.
                If e.Form.Controls("新密码1").Value <> e.Form.Controls("新密码2").Value Then
                    MessageBox.Show("新密码不一致,请重新输入密码!", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)

                    Exit Sub
                Else
                    .Item("用户密码") = e.Form.Controls("新密码1").Value

                End If
            Else
                MessageBox.Show("旧密码不正确,请重新输入")

            End If
            ' Reached after a successful change and also after a wrong old password, when no item
            ' has been changed.
            GlobalProperties.DataTables("用户管理").Save()
        End With

    End Sub
    Public Sub Click_9a98f03c(ByVal e As Foxtable.ControlEventArgs)
        Dim dt As DataTable = GlobalProperties.DataTables.Item(Vars.Var("窗口名称"))
        Dim i As Integer = 0
        ' Values count as they are saved: without their spaces, and blank ones (deleted below) not
        ' at all.
        Dim li As New Generic.List(Of String)
        Dim s As String
        ' Counts distinct non-blank values with their spaces removed, so "A B" and "AB" count
        ' once. li keeps the stripped forms that have already been seen.
        For Each s In dt.GetUniqueValues("Trim(" & Vars.Var("窗口名称") & ") <> ''", CType(Vars.Var("窗口名称"), String))
            If Not li.Contains(s.Replace(" ", "")) Then i = i + 1
            li.Add(s.Replace(" ", ""))
        Next
        ' count(...) counts rows with a non-blank value, so it exceeds i whenever two rows share a
        ' value. Example: rows "C", "C" and "D" give two unique values, so i is 2 while the count
        ' is 3, and the save is refused.
        If dt.Compute("count(" & Vars.Var("窗口名称") & ")", "Trim(" & Vars.Var("窗口名称") & ") <> ''") <> i Then
            MessageBox.Show("" & Vars.Var("窗口名称") & "重复,不能保存!")
            Exit Sub
        End If
        ' Deletes rows whose key contains both 个 and 体, then strips spaces from every cell of the
        ' form's table before saving.
        GlobalProperties.DataTables.Item(Vars.Var("窗口名称")).deletefor("" & Vars.Var("窗口名称") & " Like '%个%' and " & Vars.Var("窗口名称") & " like '%体%'")
        With Foxtable.GlobalProperties.Tables("" & e.Form.Name & "_table1")
            Dim r As Row
            Dim c As Col

            For Each r In .Rows
                For Each c In .Cols

                    r(c.Name) = r(c.Name).Replace(" ", "")
                Next
            Next

        End With
        ' Rows with a null key are removed last, so only filled keys are saved.
        GlobalProperties.DataTables.Item(Vars.Var("窗口名称")).DeleteFor("[" & Vars.Var("窗口名称") & "] Is null")
        GlobalProperties.DataTables.Item(Vars.Var("窗口名称")).save()


    End Sub
    ''' <summary>
    ''' Filters on the column that has the same name as the form. Typing ab gives "&lt;form name&gt;
    ''' Like '*ab*'", with any quotes doubled.
    ''' </summary>
    Public Sub TextChanged_9acdd61f(ByVal e As Foxtable.ControlEventArgs)
        Dim Keyword As String = e.Form.Controls("TextBox1").Text
        Dim Tb As Table = GlobalProperties.Tables("" & e.Form.Name & "_table1")

        If Keyword = "" Then
            '如果关键词为空，则查询全部
            Tb.Filter = ""
        Else
            '给关键词两边加上通配符
            Keyword = "'*" & Keyword.Replace("'", "''") & "*'"
            '组织Filter表达式
            Tb.Filter = "" & e.Form.Name & " Like " & Keyword
        End If
    End Sub
    Public Sub Click_9b14fc78(ByVal e As Foxtable.ControlEventArgs)
        Foxtable.GlobalProperties.Forms("查找").Open()
    End Sub
    Public Sub Click_9b1d0f1e(ByVal e As Foxtable.ControlEventArgs)
        Dim Tb As Table = GlobalProperties.Tables("" & e.Form.Name & "_table1")
        Dim i, j As Integer
        Dim h As Integer = Tb.HeaderRows
        Dim book As New Foxtable.XLS.Book()
        Dim sheet As Foxtable.XLS.Sheet = book.Sheets(0)
        Dim k As Integer

        ' The sheet header is written from row 0. Data starts at row h, the table's header row
        ' count, so it sits just below the header.
        Tb.CreateSheetHeader(sheet, 0, 0, True)
        ' k advances only for visible columns, so hidden ones leave no gap. Example: visible A,
        ' hidden B and visible C are written to sheet columns 0 and 1.
        For i = 0 To Tb.Cols.Count - 1
            If Tb.Cols(i).Visible Then
                For j = 0 To Tb.Rows.Count(True) - 1
                    sheet(j + h, k).Value = Tb(j, i, True)
                Next
                k = k + 1
            End If
        Next

        ' The workbook is saved to a fixed path and then opened with its associated program.
        book.Save("c:\reports\test.xls")

        Dim pro As New Foxtable.Process
        pro.File = "c:\reports\test.xls"
        pro.Start()

    End Sub
    Public Sub Click_9b5534a8(ByVal e As Foxtable.ControlEventArgs)
        Foxtable.Syscmd.Edit.Undo()

    End Sub

    ''' <summary>
    ''' Same search as above, but it matches the column named by 窗口名称.
    ''' </summary>
    Public Sub TextChanged_9b6b2d1a(ByVal e As Foxtable.ControlEventArgs)
        Dim Keyword As String = e.Form.Controls("TextBox1").Text
        Dim Tb As Table = GlobalProperties.Tables("" & e.Form.Name & "_table1")

        If Keyword = "" Then
            '如果关键词为空，则查询全部
            Tb.Filter = ""
        Else
            '给关键词两边加上通配符
            Keyword = "'*" & Keyword.Replace("'", "''") & "*'"
            '组织Filter表达式
            Tb.Filter = "" & Vars.Var("窗口名称") & " Like " & Keyword
        End If

    End Sub
    Public Sub Click_9b73d994(ByVal e As Foxtable.ControlEventArgs)
        Dim dt As DataTable = GlobalProperties.DataTables.Item("数据库")
        Dim filter As String
        ' Each bound is added with a leading " and ", and the global filter is put in front of
        ' them later. SourceType 1 writes the date as #date#, SourceType 2 as a quoted string, and
        ' any other type adds no bound.
        If Not Vars.Var("起始日期") Is Nothing Then
            If dt.SourceType = 1 Then
                filter = filter & " and 日期 >= " & "#" & Vars.Var("起始日期") & "#"
            ElseIf dt.SourceType = 2 Then
                filter = filter & " and 日期 >= " & "'" & Vars.Var("起始日期") & "'"
            End If

        End If
        If Not Vars.Var("截止日期") Is Nothing Then
            If dt.SourceType = 1 Then
                filter = filter & " and 日期 <= " & "#" & Vars.Var("截止日期") & "#"
            ElseIf dt.SourceType = 2 Then
                filter = filter & " and 日期 <= " & "'" & Vars.Var("截止日期") & "'"

            End If
        End If
        filter = Vars.Var("filter") & "" & filter
        Dim Tb As Table = GlobalProperties.Tables("" & e.Form.Name & "_table1")
        Dim b As New SQLCrossTableBuilder("统计表1", "数据库")

        Dim i As Integer
        For Each cn As Connection In GlobalProperties.Connections
            If Vars.Var("外部数据源") = cn.Name Then b.ConnectionName = Vars.Var("外部数据源")
        Next
        ' The loop is inclusive: 级数 = 2 adds 科目名称0, 科目名称1 and 科目名称2 as row groups, with 地块名称
        ' across the columns.
        For i = 0 To Vars.Var("级数")
            b.HGroups.AddDef("科目名称" & i & "")
        Next
        b.VGroups.AddDef("地块名称")
        b.Totals.AddDef("金额", False)
        b.Filter = filter & " And (业务性质='销售收入预测' or 业务性质='销售面积预测'or 业务性质='开发成本预测')"
        b.Build()

        Tb.DataSource = GlobalProperties.DataTables("统计表1")
        GlobalProperties.DataTables("统计表1").AllowEdit = False

        ' 合计 is numeric and added last, so the loop below ends by adding 合计 to itself, and the
        ' halving undoes that. Example: amounts 10 and 20 give a running 30, which doubles to 60
        ' on the 合计 column and is halved back to 30.
        GlobalProperties.DataTables("统计表1").DataCols.Add("合计", GetType(System.Double))
        Dim r1 As DataRow
        For Each r1 In GlobalProperties.DataTables("统计表1").DataRows
            Dim c As DataCol
            For Each c In GlobalProperties.DataTables("统计表1").DataCols
                If c.IsNumeric Then
                    r1("合计") = r1(c.Name) + r1("合计")
                End If
            Next
            r1("合计") = r1("合计") / 2
        Next
        Dim r As Row
        ' Adds a 净利润 row. Each 金额 column gets the sum over rows whose 科目名称0 contains 销售收入 minus
        ' the sum over rows containing 开发成本. Example: 500 - 300 = 200.
        r = GlobalProperties.Tables("统计表1").AddNew

        r("科目名称0") = "净利润"
        Dim c0 As Col
        For Each c0 In Tb.Cols
            If c0.Name Like "*金额*" Then
                r(c0.Name) = Tb.Compute("sum(" & c0.Name & ")", "科目名称0 like '*销售收入*'") - Tb.Compute("sum(" & c0.Name & ")", "科目名称0 like '*开发成本*'")
            End If
            r("合计") = Tb.Compute("sum(合计)", "科目名称0 like '*销售收入*'") - Tb.Compute("sum(合计)", "科目名称0 like '*开发成本*'")
        Next


    End Sub
    Public Sub Click_9bca1267(ByVal e As Foxtable.ControlEventArgs)
        Foxtable.Syscmd.Edit.Redo()

    End Sub
    Public Sub Click_9be6121a(ByVal e As Foxtable.ControlEventArgs)
        Foxtable.GlobalProperties.Forms("变量_员工姓名").Open()
    End Sub
    Public Sub Click_9bf59e5e(ByVal e As Foxtable.ControlEventArgs)

        '首先创建一个C1PrintDocument对象
        Dim doc As New Foxtable.PrintDoc
        Dim tbl As Table = GlobalProperties.Tables("" & e.Form.Name & "_table1")
        Dim rowPerPage As Integer = 20

        Dim page As Integer
        Dim colIndex As Integer
        Dim i As Integer

        ' The page count is the row count divided by 20, rounded up. Example: 45 rows print as
        ' pages holding rows 0–19, 20–39 and 40–44.
        For page = 0 To System.Math.Ceiling(tbl.Rows.Count / rowPerPage) - 1
            Dim tab As New C1.C1Preview.RenderTable()
            tab.Style.GridLines.All = New C1.C1Preview.LineDef(Color.Gray)
            tab.CellStyle.Spacing.All = 1

            For colIndex = 0 To tbl.Cols.Count - 1
                ' Row 0 of each page table holds the captions, so data row i goes to cell row i -
                ' page*20 + 1.
                tab.Cells(0, colIndex).Text = tbl.Cols(colIndex).Caption
                For i = page * rowPerPage To Math.Min((tbl.Rows.Count - 1), ((page + 1) * rowPerPage - 1))

                    ' 金额 columns are right-aligned with thousands separators and two decimals.
                    ' Other columns are centred.
                    If tbl.Cols(colIndex).Name Like "*金额*" Then
                        tab.Cells(i - page * rowPerPage + 1, colIndex).Style.TextAlignVert = C1.C1Preview.AlignVertEnum.Center
                        tab.Cells(i - page * rowPerPage + 1, colIndex).Style.TextAlignHorz = C1.C1Preview.AlignHorzEnum.Right
                        tab.Cells(i - page * rowPerPage + 1, colIndex).Text = Format(tbl.Rows(i)(colIndex), "#,##0.00")
                    Else

                        tab.Cells(i - page * rowPerPage + 1, colIndex).Style.TextAlignVert = C1.C1Preview.AlignVertEnum.Center
                        tab.Cells(i - page * rowPerPage + 1, colIndex).Style.TextAlignHorz = C1.C1Preview.AlignHorzEnum.Center
                        tab.Cells(i - page * rowPerPage + 1, colIndex).Text = tbl.Rows(i)(colIndex)

                    End If
                Next
            Next

            ' A page break follows every table except the last.
            If page < Math.Ceiling(tbl.Rows.Count / rowPerPage) - 1 Then
                tab.BreakAfter = C1.C1Preview.BreakEnum.Page
            End If

            doc.Body.Children.Add(tab)
        Next

        doc.Preview()

    End Sub
    Public Sub Click_9c18227f(ByVal e As Foxtable.ControlEventArgs)
        Dim dt As DataTable = GlobalProperties.DataTables.Item(Vars.Var("窗口名称"))

        ' After rows holding both 个 and 体 are deleted, the count of distinct key values must equal
        ' the row count. Any duplicate blocks adding a new row.
        GlobalProperties.DataTables.Item(Vars.Var("窗口名称")).deletefor("" & Vars.Var("窗口名称") & " Like '%个%' and " & Vars.Var("窗口名称") & " like '%体%'")
        Dim i As Integer = 0
        Dim li As Generic.List(Of String) = dt.GetUniqueValues("", CType(Vars.Var("窗口名称"), String))
        Dim s As String
        For Each s In li
            i = i + 1
        Next
        If dt.DataRows.Count <> i Then
            MessageBox.Show("" & Vars.Var("窗口名称") & "重复,不能增加!")
            Exit Sub
        End If
        ' The new row is added to the table held in 编辑表, not to the data table checked above.
        Dim r As Row = Vars.Var("编辑表").AddNew

    End Sub
    Public Sub Click_9c57459a(ByVal e As Foxtable.ControlEventArgs)
        Dim filter As String = ""
        Dim show As String = ""
        ' The 公式 values come back joined by |. Removing the separators runs them together into one
        ' expression, and the document type and the global filter are then appended to it.
        filter = GlobalProperties.DataTables("查询").GetComboListString("公式", "", "")
        show = filter.Replace("|", "")


        show = show & " And 单据类型 like '%" & Vars.Var("单据名称") & "%' and " & Vars.Var("filter") & ""

        ' The same expression serves as the load filter and the table filter before 单据查找 opens and
        ' this form closes.
        With GlobalProperties.DataTables("数据库")
            .LoadFilter = show
            .Load(True)
        End With
        GlobalProperties.Tables("数据库").Filter = show
        GlobalProperties.Forms("单据查找").Open()
        e.Form.Close()
    End Sub
    Public Sub Click_9c68cd41(ByVal e As Foxtable.ControlEventArgs)
    End Sub
    Public Sub ItemCheck_9d8388f2(ByVal e As Foxtable.ItemCheckEventArgs)
        ' The checked item's SelectedValue is used as a column name in the first 用户管理 row, and
        ' that column is set to the new check state.
        Dim cl As Foxtable.WinForm.CheckedListBox = CType(e.Form.Controls("权限设置"), Foxtable.WinForm.CheckedListBox)
        If e.Checked Then Foxtable.GlobalProperties.Tables("用户管理").Rows(0).Item(cl.SelectedValue) = True Else Foxtable.GlobalProperties.Tables("用户管理").Rows(0).Item(cl.SelectedValue) = False

    End Sub

End Module
