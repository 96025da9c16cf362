Option Compare Text
Imports Foxtable
Imports Foxtable.GlobalProperties
Partial Public Module UserCode

    '拖动或双击Foxtable窗口元素后，系统会自动生成对应方法，您只需在方法内输入代码即可
    '注意：请勿修改方法名

    '开发日常/开发付款预测/单据详细/选择计划
    Public Sub Click_33397b29(ByVal e As Foxtable.ControlEventArgs)

        ' These are event handlers for the development payment forecast forms and a few general
        ' windows. They share state through Vars entries such as filter, 统计日期, 起始日期, 截止日期, 父表dt
        ' and 子表dt. The report handlers build SQL filters from the date and filter entries and
        ' turn the query results into grid tables with totals. The save handlers check that
        ' required visible cells are filled before anything is written. The remaining handlers
        ' open forms or reload 用户管理 and 帮助 through LoadFilter.
        Dim dt As Foxtable.DataTable = DataTables("数据库")

        ' Both of these are set before validation, so they stay changed even when a check below
        ' exits.
        Vars("filter3") = Nothing
        Vars("单据类型") = "开发付款预测"

        Dim date_filter As String

        ' The checks run in order and stop at the first failure. Only 截止日期 is required here, so an
        ' empty 起始日期 just leaves out the lower date bound.
        If Vars("截止日期") = Nothing Then
            MessageBox.Show("请设置起始日期和截止日期!")
            Exit Sub
        ElseIf e.Form.Controls("录入日期").checked = False AndAlso e.Form.Controls("发生日期").checked = False Then
            MessageBox.Show("选择日期类别!")
            Exit Sub
        ElseIf e.Form.Controls("jd年").checked = False AndAlso e.Form.Controls("jd年月").checked = False AndAlso e.Form.Controls("jd季度").checked = False Then
            MessageBox.Show("选择进度!")
            Exit Sub
        ElseIf Vars("地块名称") = Nothing Then
            MessageBox.Show("选择地块名称!")
            Exit Sub
        End If

        ' Clamps the end date to 测试截止日期, so no later period is reported.
        If Vars("截止日期") > Vars("测试截止日期") Then
            Vars("截止日期") = Vars("测试截止日期")
        End If

        ' Each bound starts with "and" so it can be appended after filter. A SourceType other than
        ' 1 or 2 adds no date bound at all.
        If Vars("起始日期") IsNot Nothing Then
            If dt.SourceType = 1 Then
                date_filter = " and " & Vars("统计日期") & " >= #" & Vars("起始日期") & "#"
            ElseIf dt.SourceType = 2 Then
                date_filter = " and " & Vars("统计日期") & " >= '" & Vars("起始日期") & "'"
            End If
        End If
        If Vars("截止日期") IsNot Nothing Then
            If dt.SourceType = 1 Then
                date_filter = ("" & date_filter & " And ") & Vars("统计日期") & " <= #" & Vars("截止日期") & "#"
            ElseIf dt.SourceType = 2 Then
                date_filter = ("" & date_filter & " and ") & Vars("统计日期") & " <= '" & Vars("截止日期") & "'"
            End If
        End If
        ' The subject match is a contains test, so a 科目名称 of 材料 also matches longer names that
        ' include it.
        If Vars("科目名称") = Nothing Then
            date_filter = Vars("filter") & date_filter
        Else
            date_filter = Vars("filter") & date_filter & "And 科目名称 like '%" & Vars("科目名称") & "%'"
        End If

        ' 进度 names the period column from the checked jd radio button: the first two characters of
        ' 统计日期 plus the name after "jd". For example, 发生日期 with jd年月 gives 发生年月. If several were
        ' checked, the last one in control order would win.
        For Each c As Foxtable.WinForm.Control In e.Form.Controls()
            If TypeOf c Is Foxtable.WinForm.RadioButton Then
                Dim r As Foxtable.WinForm.RadioButton = CType(c, Foxtable.WinForm.RadioButton)
                If r.Checked = True AndAlso r.Name Like "jd*" Then
                    Vars("进度") = Vars("统计日期").SubString(0, 2) & r.Name.Substring(2)
                End If
            End If
        Next

        Dim t As Table = Tables("" & e.Form.Name & "_table1")
        Dim ctb As New SQLCrossTableBuilder("统计表1", "数据库")
        ' The builder keeps its default connection unless 外部数据源 matches a defined connection name.
        For Each c As Connection In Connections
            If Vars("外部数据源") = c.Name Then
                ctb.ConnectionName = Vars("外部数据源")
            End If
        Next

        ' The loop bound is inclusive, so a 级数 of 2 adds the 科目名称0, 科目名称1 and 科目名称2 row groups.
        ' That is why the grid freezes 级数 + 1 columns below.
        For i As Integer = 0 To Vars("级数")
            ctb.HGroups.AddDef("科目名称" & i & "")
        Next

        ctb.VGroups.AddDef("" & Vars("进度") & "")
        ctb.Totals.AddDef("金额")
        ctb.Filter = "" & date_filter & " And 地块名称='" & Vars("地块名称") & "' and 单据类型='开发付款预测'"
        ctb.Build()

        t.DataSource = DataTables("统计表1")

        Tables("统计表1").Sort = "科目名称0  DESC"
        DataTables("统计表1").AllowEdit = False
        ' 合计 is added after Build, so the cross-tab query does not fill it.
        DataTables("统计表1").DataCols.Add("合计", GetType(Double))

        For Each r As Foxtable.DataRow In DataTables("统计表1").DataRows
            ' 合计 is itself numeric and is the last column, so its own pass doubles the running
            ' sum. The division by 2 undoes that: period amounts of 10 and 20 give 30, then 60,
            ' then 30.
            For Each c As DataCol In DataTables("统计表1").DataCols
                If c.IsNumeric = True Then
                    r("合计") = r(c.Name) + r("合计")
                End If
            Next
            r("合计") = r("合计") / 2
        Next


        t.AutoSizeCols(2)
        t.Cols.Frozen = Vars("级数") + 1

    End Sub

    '开发日常/开发付款预测/只读表/保存
    Public Sub Click_33993de4(ByVal e As Foxtable.ControlEventArgs)

        ' For 销售交房, detail rows without 单位名称 are dropped before the required-field check, so they
        ' cannot block the save.
        If Vars("单据名称") = "销售交房" Then
            Vars("子表dt").deletefor("单位名称 is null")
        End If

        ' With no current parent row, nothing is checked or saved.
        If Vars("父表t").current Is Nothing Then
            Exit Sub
        End If

        ' Only columns that are both visible and editable must be filled. The first blank cell
        ' aborts the whole save, so neither table is written.
        For Each r As Row In Vars("录入表").rows
            For Each c As Col In Vars("录入表").cols
                If c.Visible = True AndAlso r.isnull(c.Name) = True AndAlso c.AllowEdit = True Then
                    MessageBox.Show("" & c.Name & "为空,保存失败!")
                    Exit Sub
                End If
            Next
        Next

        Vars("父表dt").deletefor("单据类型='' Or 单据类型 Is Null")
        ' The parent table is saved before the detail table.
        Vars("父表dt").Save()
        Vars("子表dt").save()

        MessageBox.Show("保存成功!")

    End Sub

    '开发日常/开发付款预测/单据详细"编辑"按钮/Click
    Public Sub Click_339a694b(ByVal e As Foxtable.ControlEventArgs)

    End Sub

    '开发日常/开发付款预测/只读窗口/显示登记表
    Public Sub Click_33e06ee6(ByVal e As Foxtable.ControlEventArgs)
        ' Both button clicks run first. The lookups below read their match data from 统计表1 and
        ' 统计表2.
        e.Form.Controls("销售").performclick()
        e.Form.Controls("发票").performclick()
        Dim t As Table = Tables("" & e.Form.Name & "_Table1")

        Dim fields As Object

        ' fields holds the five key columns. It serves as the SELECT list and as the Filler
        ' columns, and is later extended with the quantity and amount columns for the total.
        fields = "合同编号,单位名称,项目名称,规格,业务员"

        '创建统计表
        Dim tbuilder As New DataTableBuilder("统计")
        tbuilder.AddDef("业务员", GetType(String), 100)
        tbuilder.AddDef("合同编号", GetType(String), 100)
        tbuilder.AddDef("单位名称", GetType(String), 100)
        tbuilder.AddDef("项目名称", GetType(String), 100)
        tbuilder.AddDef("规格", GetType(String), 100)
        tbuilder.AddDef("销售_数量", GetType(Double))
        tbuilder.AddDef("销售_金额", GetType(Double))
        tbuilder.AddDef("开票_数量", GetType(Double))
        tbuilder.AddDef("开票_金额", GetType(Double))
        tbuilder.AddDef("未开票_数量", GetType(Double))
        tbuilder.AddDef("未开票_金额", GetType(Double))
        tbuilder.Build()

        '设置表格数据源
        t.DataSource = DataTables("统计")

        '配置SQLCommand

        Dim cmd As New SQLCommand()

        cmd.ConnectionName = "erp"
        ' Only sales-out rows up to the end date are read, over the erp connection.
        cmd.CommandText = "SELECT " & fields & " From {数据库} where " & Vars("filter") & "  and 单据类型 like '%销售出库%' and 日期<='" & Vars("截止日期") & "'"


        Dim dt As Foxtable.DataTable = cmd.ExecuteReader()
        Dim filler As New Filler
        filler.SourceTable = dt
        filler.SourceCols = fields
        filler.DataTable = DataTables("统计")
        filler.DataCols = fields
        filler.Fill()

        cmd.CommandText = "SELECT " & fields & " From {发票} where " & Vars("filter") & "  and 日期<='" & Vars("截止日期") & "'"
        dt = cmd.ExecuteReader()
        filler.SourceTable = dt
        filler.SourceCols = fields
        filler.DataTable = DataTables("统计")
        filler.DataCols = fields
        ' ExcludeExistValue stops invoice rows from duplicating a key combination already filled
        ' from sales. Only combinations that appear on invoices alone become new rows.
        filler.ExcludeExistValue = True
        filler.Fill()

        Dim r, r1 As Foxtable.DataRow

        For Each row As Row In t.Rows

            ' A row matches only when all five key fields agree. Rows with no match keep their
            ' sales figures empty.
            r = DataTables("统计表1").Find("[合同编号] = '" & row("合同编号") & "' and 业务员='" & row("业务员") & "' and 项目名称='" & row("项目名称") & "' and 单位名称='" & row("单位名称") & "' and 规格='" & row("规格") & "'")

            If r IsNot Nothing Then
                row("销售_数量") = r("数量_1")
                row("销售_金额") = r("金额_1")
            End If

        Next

        For Each row As Row In t.Rows

            r1 = DataTables("统计表2").Find("[合同编号] = '" & row("合同编号") & "' and 业务员='" & row("业务员") & "' and 项目名称='" & row("项目名称") & "' and 单位名称='" & row("单位名称") & "' and 规格='" & row("规格") & "'")

            If r1 IsNot Nothing Then
                row("开票_数量") = r1("数量_1")
                row("开票_金额") = r1("金额_1")
            End If

        Next

        ' Uninvoiced is sales minus invoiced, for both quantity and amount.
        For Each row As Row In t.Rows
            row("未开票_数量") = row("销售_数量") - row("开票_数量")
            row("未开票_金额") = row("销售_金额") - row("开票_金额")
        Next

        For Each c As Col In t.Cols
            If c.Name Like "*数量*" Or c.Name Like "*金额*" Then
                fields = fields & "," & c.Name
            End If
        Next

        ' fields ends as the key list followed by every 数量 and 金额 column. It is then used as
        ' TotalOn for the single 总计 group.
        fields = fields.Trim(",", "")
        t.SubtotalGroups.Clear()
        t.GroupAboveData = False
        t.TreeVisible = False
        t.SpillNode = True

        Dim g As Foxtable.SubtotalGroup = New Foxtable.SubtotalGroup()

        g.Aggregate = AggregateEnum.Sum
        g.GroupOn = "*"
        g.TotalOn = fields
        g.Caption = "总计"
        t.SubtotalGroups.Add(g)

        t.Subtotal()

    End Sub

    '开发日常/开发付款预测/单据详细/单位名称
    Public Sub Click_34930535(ByVal e As Foxtable.ControlEventArgs)
        ' 销售意向金 needs no unit. A date must be entered before picking one, and 窗口名称 tells the
        ' opened picker form which field is being chosen.
        If Vars("单据名称") = "销售意向金" Then
            MessageBox.Show("不需要输入数据!")
            Exit Sub
        ElseIf Vars("日期") = Nothing Then
            MessageBox.Show("先输入日期!")
            Exit Sub
        End If

        Vars("窗口名称") = "单位名称"
        Forms("变量_单位名称").Open()
    End Sub

    '开发日常/开发付款预测/编辑窗口/保存
    Public Sub Click_34dee4fe(ByVal e As Foxtable.ControlEventArgs)
        ' Unlike the read-only save, this checks every visible column whether or not it is
        ' editable. It then saves only 币种.
        For Each r As Row In Tables(e.Form.Name & "_table1").Rows
            For Each c As Col In Tables(e.Form.Name & "_table1").cols
                If r.IsNull(c.Name) AndAlso c.Visible = True Then
                    MessageBox.Show("" & c.Name & "为空,保存失败!")
                    Exit Sub
                End If
            Next
        Next
        DataTables("币种").Save()
        MessageBox.Show("保存成功!")
    End Sub

    '窗口/录入测试/用户姓名/TextChanged
    Public Sub TextChanged_3513e611(ByVal e As Foxtable.ControlEventArgs)
        With DataTables("用户管理")
            ' Loads only the users of the chosen company and group. Single quotes are doubled so
            ' names containing ' stay inside the literal.
            .LoadFilter = "[公司名称] = '" & CStr(e.Form.Controls("公司名称").text).Replace("'", "''") & "' and [用户分组] = '" & CStr(e.Form.Controls("用户分组").text).Replace("'", "''") & "'"
            .Load()
        End With
        ' The name box is cleared after each reload.
        e.Form.Controls("用户姓名").Text = ""


    End Sub

    '窗口/主窗口/查找/Click
    Public Sub Click_354e32a8(ByVal e As Foxtable.ControlEventArgs)
        Forms("查找").open()
    End Sub

    '窗口/bb/按钮1/Validating事件
    Public Sub Validating_36fcd4c1(ByVal e As Foxtable.ControlEventArgs)


    End Sub

    '窗口/主窗口/帮助/链接文字Click
    Public Sub TopicLinkClick_36fd8f85(ByVal e As Foxtable.TopicLinkEventArgs)
        With DataTables("帮助")
            ' Loads the help entry whose 帮助名称 equals the clicked link text.
            .LoadFilter = "[帮助名称] ='" & e.Link.Text.Replace("'", "''") & "'"
            .Load()
        End With
    End Sub

    '窗口/主窗口/1010/按钮1/Click
    Public Sub Click_37a32756(ByVal e As Foxtable.ControlEventArgs)

    End Sub

End Module
