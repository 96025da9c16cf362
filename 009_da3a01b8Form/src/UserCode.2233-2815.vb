' Event handlers for Foxtable forms that share state through Vars.Var entries such as 父表t, 子表dt,
' 录入表 and filter. Header rows and detail rows are checked, saved, deleted and reloaded by 单据编号
' combined with the shared filter. Other handlers build a paged print preview, fill 临时表 from an
' SQL query when a form loads, switch column visibility, add a sum row to a filtered table and
' build a cross table. Most handlers expect filter to already hold a condition that can be joined
' with "and". Option Compare Text makes string comparisons and Like case-insensitive.
Option Compare Text
Imports Foxtable

Partial Public Module UserCode

    ''' <summary>
    ''' Stops at the first missing year or month, or at the first empty cell in 录入表, before anything
    ''' is saved. Otherwise it saves both tables, moves to the first header row and reloads that
    ''' document's detail rows.
    ''' </summary>
    Sub Click_22332913(ByVal e As Foxtable.ControlEventArgs) '审查
        Dim r As Row
        Dim col As Col
        If Vars.Var("年") = Nothing Then
            MessageBox.Show("选择年!")
        ElseIf Vars.Var("月") = Nothing Then
            MessageBox.Show("选择月!")
        Else

            ' This message only informs; the check still continues with the single document.
            If Vars.Var("父表t").Rows.count = 1 Then
                MessageBox.Show("本月只有一张单据")
            End If

            For Each r In Vars.Var("录入表")
                For Each col In Vars.Var("录入表").cols
                    ' A cell counts as missing only when its column is both visible and editable,
                    ' so hidden or read-only columns may stay empty.
                    If col.Visible And r.IsNull(col.Name) AndAlso col.AllowEdit Then
                        MessageBox.Show(col.Name & "为空")
                        Return
                    End If
                Next
            Next

            ' Both tables are saved before the detail rows are reloaded below.
            Vars.Var("父表dt").Save()
            Vars.Var("子表dt").Save()
            r = Vars.Var("父表t").current
            If r IsNot Nothing Then

                ' Always jumps to the first header row, whichever row was current before.
                Vars.Var("父表t").Position = 0
                r = Vars.Var("父表t").current

                With Vars.Var("子表dt")
                    ' Single quotes in 单据编号 are doubled so the value stays one SQL literal; A'1
                    ' becomes 'A''1'. Appending "" turns a null field into an empty string.
                    .LoadFilter = "[单据编号] = '" & Replace(r("单据编号") & "", "'", "''") & "' and " & Vars.Var("filter") & ""
                    .Load()
                End With
            Else
                MessageBox.Show("本期无数据可查")
            End If
        End If
    End Sub

    Sub Click_226db4e5(ByVal e As Foxtable.ControlEventArgs) '审查

    End Sub

    ''' <summary>
    ''' Runs only with a current header row. After a Yes, it deletes that document's detail rows and
    ''' header row. Both tables are saved even when the answer is No, and then the detail table is
    ''' reloaded for whichever header row is current afterwards.
    ''' </summary>
    Sub Click_22d8b036(ByVal e As Foxtable.ControlEventArgs) '取消审查
        If Vars.Var("父表t").Current Is Nothing Then
            MessageBox.Show("没有选择单据")
        Else
            Dim r As Row = Vars.Var("父表t").Current
            Dim result As DialogResult
            result = MessageBox.Show("确认是否删除!", "提示", MessageBoxButtons.YesNo)
            If result = DialogResult.Yes Then
                With Vars.Var("子表dt")
                    ' Same condition as the DeleteFor below, so the rows loaded are the rows
                    ' deleted.
                    .LoadFilter = "[单据编号] = '" & Replace(r("单据编号") & "", "'", "''") & "' and " & Vars.Var("filter") & ""
                    .Load()
                End With
                Vars.Var("子表dt").DeleteFor("[单据编号] = '" & Replace(r("单据编号") & "", "'", "''") & "' and " & Vars.Var("filter") & "")
                r.Delete()
            End If
            Vars.Var("父表dt").Save()
            Vars.Var("子表dt").Save()
            r = Vars.Var("父表t").current
            If r IsNot Nothing Then
                With Vars.Var("子表dt")
                    .LoadFilter = "[单据编号] = '" & Replace(r("单据编号") & "", "'", "''") & "' and " & Vars.Var("filter") & ""
                    .Load()
                End With
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds one RenderTable per 20 rows. Row 0 of each page holds the captions and data starts at
    ''' row 1. With 45 rows, Ceiling(45/20) gives 3 pages, and the last page holds rows 40 to 44 in
    ''' cells 1 to 5.
    ''' </summary>
    Sub Click_22e967fa(ByVal e As Foxtable.ControlEventArgs) '打印
        Dim doc As New PrintDoc()
        Dim pagerows As Integer
        Dim t As Table = Tables("" & e.Form.Name & "_table1")
        pagerows = 20
        For page As Integer = 0 To Math.Ceiling(t.Rows.Count / pagerows) - 1
            Dim o As New C1.C1Preview.RenderTable
            o.Style.GridLines.All = New C1.C1Preview.LineDef(Drawing.Color.Gray)
            o.CellStyle.Spacing.All = 1  '添加此语句间隔会变大
            For c As Integer = 0 To t.Cols.Count - 1
                o.Cells(0, c).Text = t.Cols(c).Caption
                ' Math.Min stops the last page at the final row instead of a full 20.
                For r As Integer = page * pagerows To Math.Min(t.Rows.Count - 1, (page + 1) * pagerows - 1)
                    ' Columns whose names contain 金额, 合计 or 累计 are right-aligned with two decimals
                    ' and separators, so 1234.5 prints as 1,234.50. All other columns are centered
                    ' and show the raw value.
                    If t.Cols(c).Name Like "*金额*" OrElse t.Cols(c).Name Like "*合计*" OrElse t.Cols(c).Name Like "*累计*" Then
                        o.Cells(r - page * pagerows + 1, c).Style.TextAlignVert = C1.C1Preview.AlignVertEnum.Center
                        o.Cells(r - page * pagerows + 1, c).Style.TextAlignHorz = C1.C1Preview.AlignHorzEnum.Right
                        o.Cells(r - page * pagerows + 1, c).Text = Format(t.Rows(r)(c), "#,##0.00")
                    Else
                        o.Cells(r - page * pagerows + 1, c).Style.TextAlignVert = C1.C1Preview.AlignVertEnum.Center
                        o.Cells(r - page * pagerows + 1, c).Style.TextAlignHorz = C1.C1Preview.AlignHorzEnum.Center
                        o.Cells(r - page * pagerows + 1, c).Text = t.Rows(r)(c)
                    End If
                Next
            Next
            ' Every page except the last gets a page break, so no blank page follows the table.
            If page < Math.Ceiling(t.Rows.Count / pagerows) - 1 Then
                o.BreakAfter = C1.C1Preview.BreakEnum.Page
            End If
            doc.Body.Children.Add(o)
        Next

        doc.Preview()

    End Sub

    ''' <summary>
    ''' Refuses rows whose 审核 field holds a value, and never removes a document's only row.
    ''' </summary>
    Sub Click_22f5d0f0(ByVal e As Foxtable.ControlEventArgs) '删除行
        Dim r As Row = Vars.Var("录入表").Current
        If r Is Nothing Then Return
        If r("审核") <> Nothing Then
            MessageBox.Show("已审核,不能删除行!")
            Return
        End If

        Dim result As DialogResult
        result = MessageBox.Show("确认是否删除!", "提示", MessageBoxButtons.YesNo)
        If result = DialogResult.Yes Then
            If Vars.Var("录入表").Rows.count = 1 Then
                MessageBox.Show("本单据只有一行,不能删除本行")
            Else
                r.Delete()
            End If
        End If

    End Sub

    Sub Click_22feef4b(ByVal e As Foxtable.ControlEventArgs) '重做
        Syscmd.Edit.Redo()
    End Sub

    Sub Click_2329f9d0(ByVal e As Foxtable.ControlEventArgs) '打印设置
        Forms("打印设置").Open()
    End Sub

    ''' <summary>
    ''' Clears 临时表 and stores the table, the form name and the query name in Vars for other
    ''' handlers. It queries the table named by 查询名称 with the shared filter, fills that column into
    ''' 临时表, binds the grid and hides the derived columns.
    ''' </summary>
    Sub AfterLoad_238ef3ad(ByVal e As FormEventArgs)
        Dim t As Table = Tables("" & e.Form.Name & "_table1")
        DataTables("临时表").DeleteFor("")
        Vars.Var("查询表") = t
        Vars.Var("查询窗口") = e.Form.Name
        ' The query name is the form name without its first three characters; a name shorter than
        ' three characters makes Remove throw.
        Vars.Var("查询名称") = e.Form.Name.Remove(0, 3)
        Dim t1 As Table = Tables("" & e.Form.Name & "_table1")
        Dim r As Row
        r = Vars.Var("父表t").current
        Dim cmd As New SQLCommand
        ' ConnectionName is set only when 外部数据源 matches an existing connection; otherwise it stays
        ' unset.
        For Each c As Connection In Connections
            If Vars.Var("外部数据源") = c.Name Then
                cmd.ConnectionName = Vars.Var("外部数据源")
            End If
        Next
        cmd.CommandText = "Select * From {" & Vars.Var("查询名称") & "} where " & Vars.Var("filter") & ""
        Dim dt As Foxtable.DataTable = cmd.ExecuteReader
        Dim Filler1 As New Filler
        Filler1.SourceTable = dt
        ' Source and target columns are both the query name, so only that one column is copied
        ' into 临时表.
        Filler1.SourceCols = Vars.Var("查询名称")
        Filler1.DataTable = DataTables("临时表")
        Filler1.DataCols = Vars.Var("查询名称")
        Filler1.Fill()
        t.DataSource = DataTables(Vars.Var("查询名称"))
        Dim col As Col
        For Each col In t1.Cols
            ' With 查询名称 = 单位名称, a column 单位名称编号 is hidden, while 单位名称 itself stays visible because
            ' its length is not greater.
            If col.Name Like "*" & Vars.Var("查询名称") & "*" AndAlso col.Name.Length > Vars.Var("查询名称").length Then
                col.Visible = False
            End If
        Next


        ' These columns are shown after the hiding loop, so these settings override it for the
        ' named forms.
        If e.Form.Name = "单位名称" Then
            t1.Cols("地区名称").Visible = True
            t1.Cols("单位性质").Visible = True
        End If
        If e.Form.Name = "合同名称" Then
            t1.Cols("单位名称").Visible = True
        End If
        t1.Cols("公司名称").Visible = False
        t1.Cols("事业部").Visible = False
        t1.AutoSizeCols()
        e.Form.Controls("textbox1").Select()
    End Sub

    Sub BeforeClose_238ef3ad(ByVal e As FormEventArgs)
        ' Emptying 临时表 on close lets the next load start without stale rows.
        DataTables("临时表").DataRows.Clear()
    End Sub

    Sub Click_2470cf76(ByVal e As Foxtable.ControlEventArgs) '地块
        Vars.Var("窗口名称") = "地块名称"
        Forms("变量_窗口名称").Open()
    End Sub

    Sub AfterLoad_248c3762(ByVal e As FormEventArgs)
        DataTables("地块名称").LoadFilter = Vars.Var("filter")
        DataTables("地块名称").Load()
    End Sub

    Sub Click_24a90ba3(ByVal e As Foxtable.ControlEventArgs) '选择日期
        ' Records which control is checked; unchecking leaves the earlier value in place. The
        ' month handler below works the same way.
        If e.Form.Controls(e.Sender.name).checked = True Then
            Vars.Var("统计日期") = e.Sender.name
        End If
    End Sub

    Sub CheckedChanged_2601da7f(ByVal e As Foxtable.ControlEventArgs)
        Dim t As Table = Tables("" & e.Form.Name & "_table1")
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

    Sub Click_26dc08d3(ByVal e As Foxtable.ControlEventArgs) '选择月份
        If e.Form.Controls(e.Sender.name).checked = True Then
            Vars.Var("统计日期") = e.Sender.name
        End If
    End Sub

    ''' <summary>
    ''' Filters on 业务员 containing the typed text, then rebuilds a single sum row for 未开票_数量 and
    ''' 未开票_金额 below the data. Zero numeric cells, including totals, are then blanked.
    ''' </summary>
    Sub TextChanged_272e6728(ByVal e As Foxtable.ControlEventArgs)
        Dim t As Table = Tables("" & e.Form.Name & "_Table1")
        Dim str As String
        str = e.Form.Controls("TextBox3").Text
        With t
            If str = "" Then
                .Filter = ""
            Else
                ' Typing 张 gives the filter 业务员 Like '*张*'.
                str = "'*" & str & "*'"
                .Filter = "业务员 Like " & str
            End If
        End With
        Dim totalCols As String '合计的字段1,字段2
        totalCols = "未开票_数量,未开票_金额" '合计的字段1,字段2
        ' Clearing first means each text change rebuilds the totals from scratch.
        t.SubtotalGroups.Clear()
        t.GroupAboveData = False  '分组的内容位于数据的下方
        t.TreeVisible = False
        t.SpillNode = True        '把分组的内容放在一行上
        Dim sg As SubtotalGroup
        sg = New SubtotalGroup()
        sg.Aggregate = AggregateEnum.Sum
        sg.GroupOn = "*"
        sg.TotalOn = totalCols
        sg.Caption = "合计"
        t.SubtotalGroups.Add(sg)


        t.Subtotal()

        For ri As Integer = 0 To t.Rows.Count - 1
            Dim r As Row = t.Rows(ri)
            For Each c As Col In t.Cols
                If c.IsNumeric Then
                    If r(c.Name) = "0" Then
                        r(c.Name) = Nothing
                    End If
                End If

            Next
        Next
        t.AutoSizeCols()

    End Sub

    ''' <summary>
    ''' Builds 统计表2 from 发票 on connection erp, with one row per 合同编号/业务员/单位名称/项目名称/规格 combination
    ''' and one column group per 公司名称. It sums 数量 and 金额 with row and column totals, then binds the
    ''' form's table to the result.
    ''' </summary>
    Sub Click_2815c097(ByVal e As Foxtable.ControlEventArgs) '发票
        Dim t As Table = Tables("" & e.Form.Name & "_table1")
        Dim cb As New SQLCrossTableBuilder("统计表2", "发票")
        cb.ConnectionName = "erp"
        cb.HGroups.AddDef("合同编号")
        cb.HGroups.AddDef("业务员")
        cb.HGroups.AddDef("单位名称")
        cb.HGroups.AddDef("项目名称")
        cb.HGroups.AddDef("规格")
        cb.VGroups.AddDef("公司名称")

        cb.Totals.AddDef("数量", False)
        cb.Totals.AddDef("金额", False)
        ' Vars("filter") must be a complete condition; dates up to and including 截止日期 are kept.
        cb.Filter = "" & Vars.Var("filter") & " And 日期<='" & Vars.Var("截止日期") & "'"
        cb.HorizontalTotal = True
        cb.VerticalTotal = True
        cb.Build()
        t.DataSource = DataTables("统计表2")
    End Sub
End Module
