' Handles events for Foxtable query, edit and print forms that share their state through
' GlobalProperties.Vars, such as 父表t, 父表dt, 子表dt, 录入表, filter and 窗口名称. Each form's grid is looked
' up by the form name plus "_table1". The load handler fills that grid with contract rows selected
' by SQL, and the two save buttons check 录入表, save the parent table before the child table, then
' reload the child rows for the parent's current row. Other handlers filter the grid from text
' boxes, resize its font, build a paged print preview, or check a table for duplicates before
' saving it. Option Compare Text makes "=" and Like comparisons case-insensitive.
Option Compare Text

Imports Foxtable
Imports C1.C1Preview

Partial Public Module UserCode

    Public Sub Click_75ddd13e(ByVal e As Foxtable.ControlEventArgs)
        GlobalProperties.Forms("帮助").Open()
    End Sub

    ''' <summary>
    ''' Clears 临时表 first so rows from an earlier query are gone; BeforeClose clears it again when
    ''' the form closes.
    ''' </summary>
    Public Sub AfterLoad_76a9d000(ByVal e As Foxtable.FormEventArgs)
        Dim sqlcmd As SQLCommand
        Dim dt As DataTable
        Dim Combinecaptionstr As String
        Dim t As Table
        Dim dataFiller As Filler
        Dim r As Row
        t = GlobalProperties.Tables($"{e.Form.Name}_table1")
        r = GlobalProperties.Vars.Var("父表t").Current
        GlobalProperties.DataTables("临时表").DeleteFor("")
        GlobalProperties.Vars.Var("查询表") = GlobalProperties.Tables($"{e.Form.Name}_table1")
        '查询窗口替代编辑窗口
        GlobalProperties.Vars.Var("查询窗口") = e.Form.Name
        ' Every column is hidden first, so only the column named in 窗口名称 plus 单位名称 and 合同编号 end up
        ' visible.
        For Each column As Col In t.Cols
            column.Visible = False
        Next
        t.Cols.Item(GlobalProperties.Vars.Var("窗口名称")).Visible = True
        t.Cols("单位名称").Visible = True
        t.Cols("合同编号").Visible = True
        t.Cols("公司名称").Visible = False
        t.Cols("事业部").Visible = False
        '设置列集合
        '引用子表
        sqlcmd = New SQLCommand
        ' ConnectionName is set only when 外部数据源 matches an existing connection's name; otherwise
        ' it is left unset.
        For Each c As Connection In GlobalProperties.Connections
            If GlobalProperties.Vars.Var("外部数据源") = c.Name Then
                sqlcmd.ConnectionName = GlobalProperties.Vars.Var("外部数据源")

            End If
        Next

        ' The stored filter is joined in with "and", so it must be a complete condition; only rows
        ' whose 单据类型 contains 合同 are returned.
        sqlcmd.CommandText = "Select " & GlobalProperties.Vars.Var("窗口名称") & ",单位名称,地块名称,房产名称,合同编号 From {" & GlobalProperties.Vars.Var("子表dt").name & "} where " & GlobalProperties.Vars.Var("filter") & " and 单据类型 like '%合同%'"
        dt = sqlcmd.ExecuteReader
        ' The query result replaces the grid's data source, so the visibility settings above apply
        ' to the columns it returns.
        t.DataSource = dt

        ' The column list for the filler is set only when 行业 is 房产.
        If GlobalProperties.Vars.Var("行业") = "房产" Then
            Combinecaptionstr = "" & GlobalProperties.Vars.Var("窗口名称") & ",单位名称,地块名称,房产名称,合同编号"
        End If

        dataFiller = New Filler()
        dataFiller.SourceTable = dt
        dataFiller.SourceCols = Combinecaptionstr
        dataFiller.DataTable = GlobalProperties.DataTables("临时表")
        dataFiller.DataCols = Combinecaptionstr
        t.AutoSizeCols(2)
    End Sub

    Public Sub BeforeClose_76a9d000(ByVal e As Foxtable.FormEventArgs)
        '清空临时表
        GlobalProperties.DataTables("临时表").DataRows.Clear()
    End Sub

    Public Sub TimerTick_76a9d000(ByVal e As Foxtable.FormEventArgs)
        ' Remove(0, 3) drops the first three characters of the form name, so a five-character name
        ' leaves its last two; a name shorter than three characters throws.
        GlobalProperties.Vars.Var("编辑名称") = e.Form.Name.Remove(0, 3)
        GlobalProperties.Vars.Var("查询窗口") = e.Form.Name
    End Sub

    Public Sub TextChanged_775f56ef(ByVal e As Foxtable.ControlEventArgs)
        ' An empty box, a text that is not a number or 0 is no size: the font stays as it is.
        If Not IsNumeric(e.Form.Controls("字体大小").text) OrElse Val(e.Form.Controls("字体大小").text) <= 0 Then Exit Sub
        Dim f As Font
        '获取控件的值 '
        GlobalProperties.Vars.Var("字体大小") = e.Form.Controls("字体大小").text
        '对表的字体进行修改 '
        Dim t As Table = GlobalProperties.Tables($"{e.Form.Name}_table1")
        ' Only the size changes; the font's name and style are kept, and the stored text is
        ' converted with CSng, so "12" gives 12.
        f = New Font(t.Font.Name, CSng(GlobalProperties.Vars.Var("字体大小")), t.Font.Style)
        t.Font = f
        t.AutoSizeCols(2)
    End Sub

    Public Sub Click_7789c188(ByVal e As Foxtable.ControlEventArgs)
        GlobalProperties.Forms("打印设置").Open()
    End Sub

    Public Sub Click_77d622bf(ByVal e As Foxtable.ControlEventArgs)
        Dim r As Row
        Dim c As Col
        ' Year and month must both be chosen; the one-row message below is only a notice and the
        ' save still goes on.
        If GlobalProperties.Vars.Var("年") = Nothing Then
            MessageBox.Show("选择年!")
        ElseIf GlobalProperties.Vars.Var("月") = Nothing Then
            MessageBox.Show("选择月!")
        Else
            If GlobalProperties.Vars.Var("父表t").Rows.count = 1 Then
                MessageBox.Show("本月只有一张单据")
            End If
            ' The first visible, editable cell that is null in any row of 录入表 stops the handler
            ' before anything is saved.
            For Each r In GlobalProperties.Vars.Var("录入表")
                '循环列集合
                For Each c In GlobalProperties.Vars.Var("录入表").cols
                    '关键字不可为空  ' 
                    If c.Visible = True And r.IsNull(c.Name) = True AndAlso c.AllowEdit = True Then
                        MessageBox.Show($"{c.Name}为空")
                        '退出代码 '
                        Exit Sub
                    End If
                Next
            Next
            ' The parent table is saved before the child table.
            GlobalProperties.Vars.Var("父表dt").Save()
            GlobalProperties.Vars.Var("子表dt").Save()
            r = GlobalProperties.Vars.Var("父表t").Current
            If r IsNot Nothing Then

                ' Moves the parent grid back one row, then loads that row's child records; single
                ' quotes in 单据编号 are doubled, so A'1 becomes A''1 in the filter.
                GlobalProperties.Vars.Var("父表t").Position = GlobalProperties.Vars.Var("父表t").Position - 1
                r = GlobalProperties.Vars.Var("父表t").current
                With GlobalProperties.Vars.Var("子表dt")
                    .LoadFilter = "[单据编号] = '" & ("" & r.Item("单据编号")).Replace("'", "''") & "' and " & GlobalProperties.Vars.Var("filter") & ""
                    .Load()
                End With
            Else
                MessageBox.Show("本期无数据可查")
            End If
        End If
    End Sub

    Public Sub Click_791121cb(ByVal e As Foxtable.ControlEventArgs)
        Dim doc As PrintDoc
        doc = New PrintDoc()
        Dim t As Table
        t = GlobalProperties.Tables($"{e.Form.Name}_table1")
        ' Pages are Ceiling(rows / 20); with 45 rows that is 3 pages holding rows 0–19, 20–39 and
        ' 40–44. With 0 rows the loop does not run and an empty preview is shown.
        Dim rowsPerPage As Integer = 20    '设定每页输出20行'

        For page As Integer = 0 To Math.Ceiling(t.Rows.Count / rowsPerPage) - 1
            '新建一个Table表'
            Dim tbl As New RenderTable()
            tbl.Style.GridLines.All = New LineDef(Color.Gray)
            tbl.CellStyle.Spacing.All = 1

            '取DataTable及表头的列信息'
            For colIndex As Integer = 0 To t.Cols.Count - 1
                ' Row 0 of each page's table holds the captions, so data rows start at 1: grid row
                ' 43 on page 2 goes to cell row 43 − 40 + 1 = 4.
                tbl.Cells(0, colIndex).Text = t.Cols(colIndex).Caption
                '每页打印固定的行数'
                For rowIndex As Integer = page * rowsPerPage To Math.Min(t.Rows.Count - 1, (page + 1) * rowsPerPage - 1)
                    ' Columns whose names contain 金额, 合计 or 累计 are right-aligned and formatted
                    ' with separators and two decimals, so 1234.5 prints as 1,234.50.
                    If t.Cols(colIndex).Name Like "*金额*" _
                        OrElse t.Cols(colIndex).Name Like "*合计*" _
                        OrElse (t.Cols(colIndex).Name Like "*累计*") Then
                        tbl.Cells(rowIndex - page * rowsPerPage + 1, colIndex).Style.TextAlignVert = AlignVertEnum.Center
                        tbl.Cells(rowIndex - page * rowsPerPage + 1, colIndex).Style.TextAlignHorz = AlignHorzEnum.Right
                        tbl.Cells(rowIndex - page * rowsPerPage + 1, colIndex).Text = Format((t.Rows(rowIndex).Item(colIndex)), "#,##0.00")
                    Else
                        tbl.Cells(rowIndex - page * rowsPerPage + 1, colIndex).Style.TextAlignVert = AlignVertEnum.Center
                        tbl.Cells(rowIndex - page * rowsPerPage + 1, colIndex).Style.TextAlignHorz = AlignHorzEnum.Center
                        tbl.Cells(rowIndex - page * rowsPerPage + 1, colIndex).Text = t.Rows(rowIndex).Item(colIndex)
                    End If
                Next
            Next

            '控制一定要打印多少行才分页'
            If (page < Math.Ceiling(t.Rows.Count / rowsPerPage) - 1) Then
                ' Every page but the last gets a page break after it, so no blank page follows the
                ' final table.
                tbl.BreakAfter = BreakEnum.Page  ' 在表格后添加分页符'
            End If
            '将Table表添加到打印区域控制表格的分页'
            doc.Body.Children.Add(tbl)
        Next
        doc.Preview()
    End Sub

    Public Sub TextChanged_797cf6ab(ByVal e As Foxtable.ControlEventArgs)
        Dim t As Table
        '获取控件的值 '
        GlobalProperties.Vars.Var("地块名称") = e.Form.Controls("地块名称").text
        Dim s As String = e.Form.Controls("地块名称").text
        t = GlobalProperties.Tables($"{e.Form.Name}_Table1")
        If s = "" Then
            ' An empty box removes the filter; any other text matches 地块名称 values that contain it
            ' anywhere.
            t.Filter = ""
        Else
            s = "'*" & s & "*'"
            t.Filter = "地块名称 Like " & s
        End If
    End Sub

    Public Sub Click_7a507a76(ByVal e As Foxtable.ControlEventArgs)
        Dim i As Integer = 0
        Dim dt As DataTable = GlobalProperties.DataTables(e.Form.Name)
        ' Counting unique values and comparing the count with the row count stops the save before
        ' any row is changed or deleted. Values count as they are saved: without their spaces, and
        ' blank ones (deleted below) not at all.
        Dim uniqueValues As New List(Of String)
        ' Spaces are removed before counting, so "A B" and "AB" count as one value.
        For Each val As String In dt.GetUniqueValues("Trim(" & e.Form.Name & ") <> ''", e.Form.Name)
            If Not uniqueValues.Contains(val.Replace(" ", "")) Then i += 1
            uniqueValues.Add(val.Replace(" ", ""))
        Next
        ' If 5 non-blank rows collapse to 4 distinct values the counts differ and nothing is
        ' saved.
        If dt.Compute("count(" & e.Form.Name & ")", "Trim(" & e.Form.Name & ") <> ''") <> i Then
            MessageBox.Show($"{e.Form.Name}重复,不能保存!")
            Exit Sub
        End If
        ' Rows whose value contains both 个 and 体 are deleted before spaces are stripped.
        GlobalProperties.DataTables(e.Form.Name).DeleteFor("" & e.Form.Name & " Like '%个%' and " & e.Form.Name & " like '%体%'")
        Dim t As Table = GlobalProperties.Tables($"{e.Form.Name}_table1")
        For Each r As Row In t.Rows
            For Each c As Col In t.Cols
                ' Every space is removed, including spaces inside a value; numeric columns are skipped.
                If Not c.IsNumeric Then
                    r.Item(c.Name) = r.Item(c.Name).Replace(" ", "")
                End If
            Next
        Next
        '删除空行'
        GlobalProperties.DataTables(e.Form.Name).DeleteFor("[" & e.Form.Name & "] Is null")
        '保存原始表'
        GlobalProperties.DataTables(e.Form.Name).Save()
    End Sub

    Public Sub Click_7a8373b3(ByVal e As Foxtable.ControlEventArgs)
        ' Sets 窗口名称 to 科目名称 before the variable form opens; afterwards every trailing backslash is
        ' trimmed from 科目名称.
        GlobalProperties.Vars.Var("窗口名称") = "科目名称"
        GlobalProperties.Forms("变量_窗口名称").Open()
        GlobalProperties.Vars.Var("科目名称") = GlobalProperties.Vars.Var("科目名称").Trimend("\")
    End Sub

    Public Sub TextChanged_7b46bdbe(ByVal e As Foxtable.ControlEventArgs)
        ' The text is split on single spaces: one word must appear in either column; two words
        ' must each appear in one column, in either order. Three or more words clear the filter.
        ' An empty box gives one empty word and a '**' pattern.
        Dim Strs() As String = e.Form.Controls("TextBox5").Text.Split(" ")
        Select Case Strs.Length
            Case 1
                GlobalProperties.Tables($"{e.Form.Name}_Table1").Filter = "[存货名称] Like '*" & Strs(0) & "*' or [规格型号] Like '*" & Strs(0) & "*'"
            Case 2
                GlobalProperties.Tables($"{e.Form.Name}_Table1").Filter = "[存货名称] Like '*" & Strs(0) & "*' And [规格型号] Like '*" & Strs(1) & "*' or [规格型号] Like '*" & Strs(0) & "*' And [存货名称] Like '*" & Strs(1) & "*'"
            Case Else

                GlobalProperties.Tables($"{e.Form.Name}_Table1").Filter = ""
        End Select
    End Sub

    Public Sub Click_7b9081c7(ByVal e As Foxtable.ControlEventArgs)
        Dim total As Double
        With GlobalProperties.Vars.Var("录入表")
            ' Sums the currently selected block of 录入表, from its top-left to its bottom-right
            ' cell.
            total = .Aggregate(AggregateEnum.Sum, .TopRow, .LeftCol, .BottomRow, .RightCol)
        End With
        MessageBox.Show(total)
    End Sub

    ''' <summary>
    ''' Same checks and save order as the other save button, but it then moves the parent grid to
    ''' its first row instead of back one row.
    ''' </summary>
    Public Sub Click_7ba091ab(ByVal e As Foxtable.ControlEventArgs)
        Dim r As Row
        Dim c As Col
        If GlobalProperties.Vars.Var("年") = Nothing Then
            MessageBox.Show("选择年!")
        ElseIf GlobalProperties.Vars.Var("月") = Nothing Then
            MessageBox.Show("选择月!")
        Else
            If GlobalProperties.Vars.Var("父表t").Rows.count = 1 Then
                MessageBox.Show("本月只有一张单据")
            End If
            For Each r In GlobalProperties.Vars.Var("录入表")
                '循环列集合
                For Each c In GlobalProperties.Vars.Var("录入表").cols
                    '关键字不可为空  ' 
                    If c.Visible = True And r.IsNull(c.Name) = True AndAlso c.AllowEdit = True Then
                        MessageBox.Show($"{c.Name}为空")
                        '退出代码 '
                        Exit Sub
                    End If
                Next
            Next
            GlobalProperties.Vars.Var("父表dt").Save()
            GlobalProperties.Vars.Var("子表dt").Save()
            r = GlobalProperties.Vars.Var("父表t").Current
            If r IsNot Nothing Then

                GlobalProperties.Vars.Var("父表t").Position = 0
                r = GlobalProperties.Vars.Var("父表t").current
                With GlobalProperties.Vars.Var("子表dt")
                    .LoadFilter = "[单据编号] = '" & ("" & r.Item("单据编号")).Replace("'", "''") & "' and " & GlobalProperties.Vars.Var("filter") & ""
                    .Load()
                End With
            Else
                MessageBox.Show("本期无数据可查")
            End If
        End If
    End Sub
End Module
