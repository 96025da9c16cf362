' Event handlers for Foxtable forms, which share their state only through the global Vars store:
' filter text, date range, external connection name, and the parent, child, entry and edit tables.
' Values such as Vars("filter"), Vars("父表t") and Vars("编辑表") must be set before these handlers
' run, because they only read them. Click_5118d93d turns 数据库 rows into a cross table named 统计表.
' AfterLoad_53690efd fills 临时表 through an SQL query, and BeforeClose_53690efd empties it again.
' Option Compare Text makes every =, <> and Like comparison on strings in this module
' case-insensitive.
Option Compare Text

Imports Foxtable
Imports Foxtable.GlobalProperties

Partial Public Module UserCode

    Public Sub Click_5118d93d(ByVal e As ControlEventArgs)
        Dim t As Foxtable.DataTable
        Dim stable As Table
        Dim i As Integer     '循环变量
        Dim datilter As String
        Vars("filter3") = "先按进度查询!"
        Vars("单据类型") = "销售收款预测"
        t = DataTables("数据库")
        If Vars("截止日期") = Nothing Then
            MessageBox.Show("请设置起始日期和截止日期!")
            Return
        ElseIf Vars("截止日期") > Vars("测试截止日期") Then
            Vars("截止日期") = Vars("测试截止日期")
        End If
        If e.Form.Controls("录入日期").checked = False AndAlso e.Form.Controls("发生日期").checked = False Then
            MessageBox.Show("选择日期类别!")
            Return
        End If

        If Vars("地块名称") = Nothing Then
            MessageBox.Show("选择日期类别!")
            Return
        End If

        ' datilter starts as Nothing, and VB concatenation treats that as an empty string. Each
        ' condition therefore starts with " and " so that it can be appended to Vars("filter"). A
        ' SourceType other than 1 or 2 adds no date condition at all.
        If Vars("起始日期") IsNot Nothing Then
            If t.SourceType = 1 Then
                ' SourceType 1 puts the date between # marks and SourceType 2 puts it in quotes.
                ' The column being compared is whichever column Vars("统计日期") names.
                datilter &= " and " & Vars("统计日期") & " >= #" & Vars("起始日期") & "#"
            ElseIf t.SourceType = 2 Then
                datilter &= " and " & Vars("统计日期") & " >= '" & Vars("起始日期") & "'"
            End If

        End If
        If Vars("截止日期") IsNot Nothing Then
            If t.SourceType = 1 Then
                datilter &= " and " & Vars("统计日期") & " <= #" & Vars("截止日期") & "#"
            ElseIf t.SourceType = 2 Then
                datilter &= " and " & Vars("统计日期") & " <= '" & Vars("截止日期") & "'"
            End If

        End If
        If Vars("房产名称") = Nothing Then

            datilter = Vars("filter") & datilter
        Else
            datilter = Vars("filter") & datilter & "And 房产名称 like '%" & Vars("房产名称").ToString().Replace("'", "''") & "%'"
        End If

        stable = Tables("" & e.Form.Name & "_table1")
        Dim cb As New SQLCrossTableBuilder("统计表", "数据库")
        Dim cn As Connection
        ' The connection name is set only when Vars("外部数据源") matches an existing connection.
        ' Otherwise the builder keeps its default connection.
        For Each cn In Connections
            If Vars("外部数据源") = cn.Name Then
                cb.ConnectionName = Vars("外部数据源")
            End If
        Next

        ' The loop bound is inclusive: 级数 = 2 adds three row groups, 房产名称0, 房产名称1 and 房产名称2.
        For i = 0 To CInt(Vars("级数"))
            cb.HGroups.AddDef("房产名称" & CStr(i) & "")
        Next

        cb.VGroups.AddDef("地块名称")

        cb.Totals.AddDef("金额", False)
        cb.Filter = "" & datilter & " And 单据类型='销售收款预测'"
        cb.Build()
        ' The form's grid is always the table named after the form plus "_table1", and it is bound
        ' to the rebuilt 统计表.
        stable.DataSource = DataTables("统计表")

        Dim r As Foxtable.DataRow
        Dim c As DataCol
        DataTables("统计表").AllowEdit = False

        DataTables("统计表").DataCols.Add("合计", GetType(Double)) '添加行合计可以省略不添此句

        ' 合计 is numeric and is added last, so its own turn in the loop doubles the running sum.
        ' For cells 10 and 20 the sum goes 10, 30, then 60, and halving it gives 30.
        For Each r In DataTables("统计表").DataRows
            For Each c In DataTables("统计表").DataCols
                If c.IsNumeric Then
                    r("合计") = r(c.Name) + r("合计") '这里统计的行合计与列合计会重复加一次
                End If
            Next
            r("合计") = r("合计") / 2
        Next
    End Sub

    Public Sub Click_517c4ce1(ByVal e As ControlEventArgs)
        Dim row As Row = Vars("父表t").current  '定义行对象
        Vars("打印") = "N"
        ' The first empty cell that is visible and editable stops the save, and sets 打印 to "Y" so
        ' other code can see that validation failed.
        For Each r As Row In Vars("录入表").rows
            For Each c As Col In Vars("录入表").cols
                If c.Visible = True AndAlso r.IsNull(c.Name) AndAlso c.AllowEdit = True Then
                    MessageBox.Show(c.Name & "为空,先保存!")
                    Vars("打印") = "Y"
                    Return
                End If
            Next
        Next

        ' Parent rows without a 单据类型 are dropped before saving. The parent is saved before the
        ' child.
        Vars("父表dt").deletefor("单据类型='' Or 单据类型 Is Null")
        Vars("父表dt").Save
        Vars("子表dt").save
    End Sub

    Public Sub AfterLoad_53690efd(ByVal e As FormEventArgs)
        Dim tb As Table
        tb = Tables("" & e.Form.Name & "_table1")
        DataTables("临时表").DeleteFor("")
        Vars("查询表") = tb
        Vars("查询窗口") = e.Form.Name
        ' The form name minus its first three characters names the table to edit, so a name
        ' shorter than three characters throws here.
        Vars("编辑名称") = e.Form.Name.Remove(0, 3)
        Dim bt As Table
        Dim row As Row = Vars("父表t").current
        Dim dt As Foxtable.DataTable
        Dim cs As Col
        Dim f As Filler
        Dim sc As SQLCommand = New SQLCommand()
        Dim c As Connection

        For Each c In Connections
            If Vars("外部数据源") = c.Name Then
                sc.ConnectionName = Vars("外部数据源")
            End If
        Next

        sc.CommandText = "Select * From {" & Vars("编辑名称") & "} where " & Vars("filter") & ""
        dt = sc.ExecuteReader()
        f = New Filler()
        f.SourceTable = dt
        f.SourceCols = Vars("编辑名称")
        f.DataTable = DataTables("临时表")
        f.DataCols = Vars("编辑名称")
        ' 临时表 receives only the single column that has the same name as the edited table, and only
        ' for rows matching Vars("filter").
        f.Fill()

        tb.DataSource = DataTables(Vars("编辑名称"))
        bt = Tables("" & e.Form.Name & "_table1")
        For Each cs In bt.Cols
            ' Any column whose name contains the table name and is longer than it is hidden, while
            ' the column with exactly that name stays visible. For example, with 单位名称 the column
            ' 单位名称1 is hidden.
            If cs.Name Like "*" & Vars("编辑名称") & "*" AndAlso cs.Name.Length() > Vars("编辑名称").length Then
                cs.Visible = False
            End If
        Next
        If e.Form.Name = "单位名称" Then
            bt.Cols("地区名称").Visible = True
        End If
        If e.Form.Name = "合同名称" Then
            bt.Cols("单位名称").Visible = True
        End If
        bt.Cols("公司名称").Visible = False
        bt.Cols("事业部").Visible = False
        bt.AutoSizeCols(2)

    End Sub

    Public Sub BeforeClose_53690efd(ByVal e As FormEventArgs)

        DataTables("临时表").DataRows.Clear(True)

    End Sub

    Public Sub TimerTick_53690efd(ByVal e As FormEventArgs)
        ' This is recomputed on every tick, so the caption follows the form name even if the Vars
        ' values were changed elsewhere.
        Vars("编辑名称") = e.Form.Name.Remove(0, 3)
        Vars("查询窗口") = e.Form.Name
        e.Form.Text = Vars("编辑名称") & "   " & Vars("查询窗口")
    End Sub

    Public Sub AfterLoad_54c631e6(ByVal e As FormEventArgs)
        Vars("合同名称") = Nothing
    End Sub

    Public Sub Click_5509ada7(ByVal e As ControlEventArgs)
        Vars("子表dt").save
    End Sub

    Public Sub Click_5554923e(ByVal e As ControlEventArgs)

        ' A 用户管理 row preset to 管理员 is added alongside the new row in the edit table.
        Vars("编辑表").AddNew()
        Dim r As Row = Tables("用户管理").AddNew()
        r("用户姓名") = "管理员"
    End Sub

    Public Sub Click_5619928d(ByVal e As ControlEventArgs)
        If Vars("父表t").current IsNot Nothing Then
            ' Only the in-memory row is marked here; nothing is saved. With no current row the
            ' click does nothing.
            Vars("父表t").current("作废") = "是"
            e.Form.Controls("作废").visible = True
        End If

    End Sub

    Public Sub TextChanged_57251bb7(ByVal e As ControlEventArgs)
        Dim str As String = e.Form.Controls("TextBox1").Text
        Dim tb As Table
        tb = Vars("编辑表")
        If str = "" Then
            tb.Filter = ""
        Else
            ' Single quotes are doubled, and * wildcards wrap the text for a contains-match on the
            ' column named after the form. An empty box clears the filter.
            str = "'*" & str.Replace("'", "''") & "*'"
            tb.Filter = "" & e.Form.Name & " Like " & str
        End If
    End Sub

    Public Sub Click_573914b4(ByVal e As ControlEventArgs)
        Dim result As DialogResult
        Dim row As Row
        If Vars("父表t").Current Is Nothing Then
            MessageBox.Show("没有选择单据")
            Return
        End If

        row = Vars("父表t").Current
        result = MessageBox.Show("确认是否删除!", "提示", MessageBoxButtons.YesNo)
        If result = DialogResult.Yes Then
            ' The child rows are loaded before DeleteFor so that rows not yet in memory are also
            ' removed.
            With Vars("子表dt")
                .LoadFilter = "[单据编号] = '" & row("单据编号").ToString().Replace("'", "''") & "' and " & Vars("filter") & ""
                .Load()
            End With
            Vars("子表dt").DeleteFor("[单据编号] = '" & row("单据编号").ToString().Replace("'", "''") & "' and " & Vars("filter") & "")
            row.Delete()
        End If
        ' Both saves run even when the user answers No. Afterwards the child table is reloaded for
        ' whichever parent row is now current.
        Vars("父表dt").Save()
        Vars("子表dt").Save()
        row = Vars("父表t").current
        If row IsNot Nothing Then
            With Vars("子表dt")
                .LoadFilter = "[单据编号] = '" & row("单据编号").ToString().Replace("'", "''") & "' and " & Vars("filter") & ""
                .Load()
            End With
        End If
    End Sub

    Public Sub TextChanged_573b2060(ByVal e As ControlEventArgs)
        Dim row As Row
        For Each row In Vars("录入表").Rows
            ' Every row of 录入表 is rewritten on each keystroke.
            row("运费结算地点") = e.Form.Controls("运费结算地点").text
        Next
    End Sub

    Public Sub TextChanged_575e0b3d(ByVal e As ControlEventArgs)
        ' An empty box, a text that is not a number or 0 is no size: the font stays as it is.
        If Not IsNumeric(e.Form.Controls("字体大小").text) OrElse Val(e.Form.Controls("字体大小").text) <= 0 Then Exit Sub
        Vars("字体大小") = e.Form.Controls("字体大小").text
        Dim p As Table
        Dim f As Font

        p = Vars("编辑表")
        ' Only the size changes; the font name and style are kept from the table's current font.
        f = New Drawing.Font(p.Font.Name, CType(Vars("字体大小"), Single), p.Font.Style)
        p.Font = f
    End Sub

    Public Sub Click_58355dd0(ByVal e As ControlEventArgs)
        DataTables("统计分组").Save()
    End Sub

    Public Sub Enter_59f0f4a1(ByVal e As ControlEventArgs)
        e.Form.Controls("期间").text = Vars("起始日期") & "至" & Vars("截止日期")
    End Sub

    Public Sub TextChanged_5a031e80(ByVal e As ControlEventArgs)
        ' This is the same guard and resize as the 编辑表 handler, applied to 录入表.
        If Not IsNumeric(e.Form.Controls("字体大小").text) OrElse Val(e.Form.Controls("字体大小").text) <= 0 Then Exit Sub
        Vars("字体大小") = e.Form.Controls("字体大小").text
        Dim p As Table
        Dim f As Font

        p = Vars("录入表")
        f = New Drawing.Font(p.Font.Name, CType(Vars("字体大小"), Single), p.Font.Style)
        p.Font = f

    End Sub

    Public Sub AfterLoad_5a0aa4a7(ByVal e As FormEventArgs)
        DataTables("临时表").DeleteFor("")
        Dim f As Filler = New Filler()
        f.SourceTable = DataTables("数据库")
        f.SourceCols = "单据类型,发生日期,房产名称"
        f.DataTable = DataTables("临时表")
        f.DataCols = "单据类型,发生日期,房产名称"
        ' Only sales-contract and sales-reservation rows are copied, and only with these three
        ' columns.
        f.Filter = "单据类型 = '销售合同' or 单据类型 = '销售预定'"
        f.Fill()
    End Sub

    Public Sub AfterLoad_5a1a35eb(ByVal e As FormEventArgs)
        Dim dt As Foxtable.DataTable
        dt = DataTables("用户管理")
        dt.LoadFilter = "[用户姓名]=''"
        dt.Load(True)
        dt = Nothing
    End Sub

    Public Sub Click_5bc49616(ByVal e As ControlEventArgs)
        e.Form.Close()
    End Sub

    Public Sub Click_5c0df647(ByVal e As ControlEventArgs)
        DataTables("帮助").Save
    End Sub

    Public Sub CheckedChanged_5dd05361(ByVal e As ControlEventArgs)
        Dim t As Table = Tables("" & e.Form.Name & "_table1")
        ' The currency, rate and original-amount columns are always shown or hidden together.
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

End Module
