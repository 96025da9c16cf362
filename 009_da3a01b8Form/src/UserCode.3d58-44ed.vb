' Event handlers for Foxtable forms that share state through the global Vars store, so the keys
' they read (such as filter, 统计日期, 父表t, 子表dt, 录入表, 编辑表) must be set before these forms or buttons
' are used. The load handler builds date bounds, reads source rows with a SQLCommand and copies
' selected columns into 临时表 for the form's grid. The other handlers total the grid, check for
' empty fields and save, move the parent row and reload child rows, filter, strip spaces and
' export to Excel. Option Compare Text makes the VB string comparisons and Like tests here
' case-insensitive.
Option Compare Text

Imports Foxtable
Imports Foxtable.GlobalProperties

Partial Module UserCode

    Public Sub AfterLoad_3d582289(ByVal e As Foxtable.FormEventArgs)

        e.Form.BaseForm.WindowState = FormWindowState.Maximized

        Dim cmd As SQLCommand
        ' dt holds the child table only so its SourceType can choose the date delimiter; it is
        ' replaced by the query result further down.
        Dim dt As Foxtable.DataTable = Vars("子表dt")
        Dim fl As Filler
        Dim dateFilter As String
        ' With no start or end date set, dateFilter stays Nothing and adds nothing to the filter,
        ' so the whole filter range is used.
        If Vars("起始日期") IsNot Nothing Then
            ' SourceType 1 wraps the date in # and SourceType 2 in single quotes; any other type
            ' leaves dateFilter unchanged.
            If dt.SourceType = 1 Then
                dateFilter = " and " & Vars("统计日期") & " >= #" & Vars("起始日期") & "#"
            ElseIf dt.SourceType = 2 Then
                dateFilter = " and " & Vars("统计日期") & " >= '" & Vars("起始日期") & "'"
            End If
        End If
        If Vars("截止日期") IsNot Nothing Then
            If dt.SourceType = 1 Then
                ' Each part starts with " and", so it can be appended straight after filter, e.g.
                ' "<filter> and <date col> >= ... And <date col> <= ...".
                dateFilter = dateFilter & " And " & Vars("统计日期") & " <= #" & Vars("截止日期") & "#"
            ElseIf dt.SourceType = 2 Then
                dateFilter = dateFilter & " And " & Vars("统计日期") & " <= '" & Vars("截止日期") & "'"
            End If
        End If
        Dim selectedItem As String
        Dim tb As Table = Tables("" & e.Form.Name & "_table1")
        Dim column As Col
        Dim cn As Connection
        Dim ctl As Foxtable.WinForm.Control
        Dim rb As Foxtable.WinForm.RadioButton
        ' Every column is hidden first, so only the five columns named next show, with the date
        ' column chosen by Vars("统计日期"). 单据类型 is filled into 临时表 but stays hidden.
        For Each column In tb.Cols
            column.Visible = False
        Next
        tb.Cols("金额").Visible = True
        tb.Cols(Vars("统计日期")).visible = True
        tb.Cols("单据编号").Visible = True
        tb.Cols("单位名称").Visible = True
        tb.Cols("合同名称").Visible = True
        DataTables("临时表").DeleteFor("")
        cmd = New SQLCommand
        ' ConnectionName is set only when Vars("外部数据源") matches the name of an existing
        ' connection; otherwise it is left unset.
        For Each cn In Connections
            If Vars("外部数据源") = cn.Name Then
                cmd.ConnectionName = Vars("外部数据源")
            End If
        Next
        ' filter limits the rows read here and is applied again by the Filler together with the
        ' date bounds.
        cmd.CommandText = "SELECT * From {数据库} where " & Vars("filter") & ""
        dt = cmd.ExecuteReader()
        ' Source and target use the same column list, so the Filler copies each column into the
        ' column of the same name. The list is also kept in Vars("filter2").
        Vars("filter2") = "金额," & Vars("统计日期") & ",单据类型,单据编号,单位名称"
        fl = New Filler
        fl.SourceTable = dt
        fl.SourceCols = Vars("filter2")
        fl.DataTable = DataTables("临时表")
        fl.DataCols = Vars("filter2")
        ' Distinct = False keeps repeated rows, so identical entries are not merged.
        fl.Distinct = False
        ' Example: with filter F, date column D and only a start date S on a SourceType 1 table,
        ' the Filler filter becomes "F and D >= #S#".
        fl.Filter = Vars("filter") & dateFilter
        fl.Fill()
        tb.Sort = Vars("统计日期")
        ' For each checked radio button, selectedItem is built from the first two characters of
        ' the date column name plus the button name. If several are checked, the last one in
        ' control order wins.
        For Each ctl In e.Form.Controls
            If TypeOf ctl Is Foxtable.WinForm.RadioButton Then
                rb = ctl
                If rb.Checked Then
                    selectedItem = Vars("统计日期").SubString(0, 2) & rb.Name
                End If
            End If
        Next
        tb.AutoSizeCols()

    End Sub

    Public Sub Click_3d7a8de8(ByVal e As Foxtable.ControlEventArgs)

        '删除按钮代码
        Dim r As Foxtable.Row
        r = Vars("编辑表").current
        If r Is Nothing Then Exit Sub
        ' Confirmation comes before the lock check, so a locked row is refused only after the user
        ' has said Yes.
        Dim result As DialogResult = MessageBox.Show("确认是否删除!", "提示", MessageBoxButtons.YesNo)
        If result = DialogResult.No Then
            Exit Sub
        End If
        If r.Locked = True Then
            MessageBox.Show("该单位性质已使用,不能删除!")
        Else
            r.Delete()
        End If

    End Sub

    Public Sub Click_3daf797d(ByVal e As Foxtable.ControlEventArgs)
        ' Only senders whose name contains 确定 continue. Under Option Compare Text this match
        ' ignores case.
        If e.Sender.name Like "*确定*" = False Then
            Exit Sub
        End If

        '小计按钮代码
        Dim tb As Table = Tables(e.Form.Name & "_table1")

        Dim N As Integer
        For Each column As Col In tb.Cols
            If column.Visible Then
                N += 1
            End If
        Next
        ' With no visible column there is nothing to total, so the existing subtotals are left as
        ' they are.
        If N = 0 Then
            Exit Sub
        End If
        tb.SubtotalGroups.Clear()
        tb.GroupAboveData = False   '设置分组在上方
        tb.TreeVisible = False  '设置不显示树形条件
        tb.SpillNode = True

        Dim group As New SubtotalGroup
        group.Aggregate = AggregateEnum.Sum
        ' GroupOn "*" makes one group over the whole table, so this adds a single grand-total line
        ' captioned 总计.
        group.GroupOn = "*"
        Dim TotalOn As String = Nothing
        For Each column As Col In tb.Cols
            If column.IsNumeric() Then
                ' Concatenating onto Nothing leaves a leading comma. For example, numeric columns
                ' 金额 and 数量 give ",金额,数量". Hidden numeric columns are included, and with no
                ' numeric column TotalOn stays Nothing.
                TotalOn += "," & column.Name
            End If
        Next
        group.TotalOn = TotalOn
        group.Caption = "总计"
        tb.SubtotalGroups.Add(group)
        tb.Subtotal()


    End Sub

    Public Sub Click_3dfd9efa(ByVal e As Foxtable.ControlEventArgs)
        If Vars("年") = Nothing Then
            MessageBox.Show("选择年!")
            Exit Sub
        End If
        If Vars("月") = Nothing Then
            MessageBox.Show("选择月!")
            Exit Sub
        End If
        ' This message only informs the user; saving and navigation still go ahead.
        If Vars("父表t").Rows.count = 1 Then
            MessageBox.Show("本月只有一张单据")
        End If

        Dim r1 As Foxtable.Row
        For Each r1 In Vars("录入表")
            For Each column As Foxtable.Col In Vars("录入表").cols
                ' Only visible, editable columns are checked. The first empty one stops the
                ' handler before anything is saved.
                If column.Visible And r1.IsNull(column.Name) AndAlso column.AllowEdit Then
                    MessageBox.Show(column.Name & "为空")
                    Exit Sub
                End If
            Next
        Next
        Vars("父表dt").Save()
        Vars("子表dt").Save()

        Dim r2 As Foxtable.Row
        r2 = Vars("父表t").current

        If r2 IsNot Nothing Then
            ' Moves to the last row of the parent table, then reloads the child table with only
            ' the rows for that row's 单据编号 that also match Vars("filter").
            Vars("父表t").Position = Vars("父表t").Rows.Count - 1
            r2 = Vars("父表t").current
            With Vars("子表dt")
                ' Apostrophes in the bill number are doubled so that the quoted value stays intact
                ' in the filter text.
                .LoadFilter = "[单据编号] = '" & Convert.ToString(r2.item("单据编号")).Replace("'", "''") & "' and " & Vars("filter") & ""
                .Load()
            End With
        Else
            MessageBox.Show("本期无数据可查")
        End If


    End Sub

    Public Sub Click_3e713f0e(ByVal e As Foxtable.ControlEventArgs)
        If Vars("父表t").current Is Nothing Then
            Exit Sub
        End If

        Dim r As Foxtable.Row
        Dim column As Foxtable.Col
        For Each r In Vars("录入表").rows
            For Each column In Vars("录入表").cols
                If column.Visible AndAlso r.IsNull(column.Name) AndAlso column.AllowEdit Then
                    MessageBox.Show(column.Name & "为空,保存失败!")
                    Exit Sub
                End If
            Next
        Next


        ' Parent rows with an empty or null 单据类型 are dropped just before saving, so they never
        ' reach the store.
        Vars("父表dt").deletefor("单据类型='' Or 单据类型 Is Null")
        Vars("父表dt").Save()
        Vars("子表dt").save()
        MessageBox.Show("保存成功!")
    End Sub

    Public Sub Click_3f5c3b2e(ByVal e As Foxtable.ControlEventArgs)
        If Vars("年") = Nothing Then
            MessageBox.Show("选择年!")
            Exit Sub
        End If
        If Vars("月") = Nothing Then
            MessageBox.Show("选择月!")
            Exit Sub
        End If
        If Vars("父表t").Rows.count = 1 Then
            MessageBox.Show("本月只有一张单据")
        End If

        Dim r1 As Foxtable.Row
        For Each r1 In Vars("录入表")
            For Each column As Foxtable.Col In Vars("录入表").cols
                If column.Visible And r1.IsNull(column.Name) AndAlso column.AllowEdit Then
                    MessageBox.Show(column.Name & "为空")
                    Exit Sub
                End If
            Next
        Next

        Vars("父表dt").Save()
        Vars("子表dt").Save()

        Dim r2 As Foxtable.Row
        r2 = Vars("父表t").current
        If r2 IsNot Nothing Then
            ' Same check-save-reload sequence as the handler above, but it moves back one row
            ' instead of to the last row.
            Vars("父表t").Position = Vars("父表t").Position - 1
            r2 = Vars("父表t").current
            With Vars("子表dt")
                .LoadFilter = "[单据编号] = '" & Convert.ToString(r2.item("单据编号")).Replace("'", "''") & "' and " & Vars("filter") & ""
                .Load()
            End With
        Else
            MessageBox.Show("本期无数据可查")
        End If

    End Sub

    Public Sub BeforeClose_3fc9393f(ByVal e As Foxtable.FormEventArgs)
        ' Compute counts only non-null values in the column named after the form. A count below
        ' the row count means at least one empty cell, so the close is cancelled.
        If Tables(e.Form.Name & "_table1").Compute("count(" & e.Form.Name & ")") <> Tables(e.Form.Name & "_table1").Rows.count Then
            MessageBox.Show(e.Form.Name & "有空")
            e.Cancel = True
            Exit Sub
        End If
        ' This runs only when the form closes, so rows left blank for the user to fill are kept.
        DataTables(e.Form.Name).DeleteFor("[" & e.Form.Name & "] Is null")
        ' DeleteFor works on the whole data table, while the check above looked only at the rows
        ' in the table view.
        DataTables(e.Form.Name).Save()
    End Sub

    Public Sub Click_3fc9393f(ByVal e As Foxtable.ControlEventArgs)

        Dim tb As Table = Tables(e.Form.Name & "_table1")
        For Each r As Row In tb.Rows
            For Each column As Col In tb.Cols
                If Not column.IsNumeric Then
                    ' Removes every space from each non-numeric cell, e.g. "A B" becomes "AB".
                    r(column.Name) = r(column.Name).Replace(" ", "")
                End If
            Next
        Next
        tb.AutoSizeCols()
    End Sub

    Public Sub TextChanged_42b33365(ByVal e As Foxtable.ControlEventArgs)
        Dim str As String = e.Form.Controls("TextBox1").Text

        Dim tb As Table = Vars("编辑表")
        If str = "" Then
            tb.Filter = ""
            Exit Sub
        End If
        ' Example: typing ab gives the filter "<form name> Like '*ab*'", a contains-match on the
        ' column named after the form. Quotes in the text are doubled first.
        str = "'*" & str.Replace("'", "''") & "*'"
        tb.Filter = "" & e.Form.Name & " Like " & str
    End Sub

    Public Sub Enter_442f9f13(ByVal e As Foxtable.ControlEventArgs)
        ' Shows the period as start date, 至, then end date, taken from the same Vars the load
        ' handler uses for its date bounds.
        e.Form.Controls("期间").text = Vars("起始日期") & "至" & Vars("截止日期")
    End Sub

    Public Sub Click_44975770(ByVal e As Foxtable.ControlEventArgs)
        ' The variable is set before Open so the opened form can read which window name to use.
        Vars("窗口名称") = "员工姓名"
        Forms("变量_窗口名称").Open()
    End Sub

    Public Sub Click_44ed58c8(ByVal e As Foxtable.ControlEventArgs)
        '导出EXCEL按钮
        Dim tb As Table = Tables(e.Form.Name & "_table1")
        Dim headerrowcount As Integer

        headerrowcount = tb.HeaderRows

        Dim colout As Integer
        Dim colstart As Integer

        Dim excel As Foxtable.Xls.Book = New Foxtable.Xls.Book

        Dim sheet As Foxtable.Xls.Sheet = excel.Sheets(0)

        ' CreateSheetHeader writes the header rows, so data starts at row headerrowcount.
        tb.CreateSheetHeader(sheet)
        For colstart = 0 To tb.Cols.Count - 1
            ' colout counts only visible columns, so hidden columns leave no gap. For example,
            ' visible columns 0 and 3 are written to sheet columns 0 and 1.
            If tb.Cols(colstart).Visible Then
                For i As Integer = 0 To tb.Rows.Count(True) - 1
                    sheet(i + headerrowcount, colout).Value = tb(i, colstart, True)
                Next
                colout += 1
            End If

        Next
        ' The workbook always goes to the same fixed path, so each export replaces the last one.
        ' Process then opens it in the default program.
        excel.Save("c:\reports\test.xls")

        Dim p As New Foxtable.Process
        p.File = "c:\reports\test.xls"
        p.Start()

    End Sub
End Module
