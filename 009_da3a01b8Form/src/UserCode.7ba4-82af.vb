' Event handlers for Foxtable forms, each wired to a control or form event and working on tables
' looked up by name or through the shared Vars dictionary. Values such as the year, month, filter,
' external data source, level count and the current edit table are set elsewhere or by one handler
' and read by the others. For example, AfterLoad_82af5d36 stores the edit table in Vars before
' Click_82af5d36 can resize it. Query handlers add the filter in Vars to their own conditions and
' switch to the external connection only when its name matches a defined connection. Option
' Compare Text makes the string comparisons and Like patterns here case-insensitive.
Option Compare Text

Imports Foxtable
Imports Foxtable.WinForm

Partial Module UserCode

    Public Sub Click_7ba40c95(ByVal e As ControlEventArgs)
        Dim Row As Foxtable.Row
        Dim Col As Foxtable.Col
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

        ' Each visible, editable column of each row in the entry table must hold a value; the
        ' first empty one stops the handler before anything is saved.
        For Each Row In Vars("录入表")
            For Each Col In Vars("录入表").cols
                If Col.visible And Row.IsNull(Col.Name) Then
                    If Col.AllowEdit = True Then
                        MessageBox.Show(Col.Name & "为空")
                        Exit Sub
                    End If
                End If
            Next
        Next
        Vars("父表dt").Save()
        Vars("子表dt").Save()
        Row = Vars("父表t").current
        If Row IsNot Nothing Then
            ' Moves to the next parent row, then reloads the child table with only that document's
            ' rows plus the shared filter. A document number such as O'B is written as 'O''B' so
            ' the quote cannot end the string.
            Vars("父表t").Position = Vars("父表t").Position + 1
            Row = Vars("父表t").current
            Vars("子表dt").LoadFilter = "[单据编号] = '" & Replace(Row.Item("单据编号"), "'", "''") & "' and " & Vars("filter") & ""
            Vars("子表dt").Load()
        Else
            MessageBox.Show("本期无数据可查")
        End If

    End Sub

    Public Sub Click_7bbec3e9(ByVal e As ControlEventArgs)
        Dim t As DataTable = DataTables("数据库")
        Dim st As String
        If Vars("起始日期") IsNot Nothing Then
            ' Access takes date literals in #...#, SQL Server takes them in quotes; other source
            ' types add no date condition. If neither date is set, st stays Nothing and the filter
            ' is used alone.
            If t.SourceType = SourceType.Access Then
                st = " and 日期 >= #" & CDate(Vars("起始日期")) & "#"
            ElseIf t.SourceType = SourceType.SqlServer Then
                st = " and 日期 >= '" & CDate(Vars("起始日期")) & "'"
            End If
        End If
        If Vars("截止日期") IsNot Nothing Then
            If t.SourceType = SourceType.Access Then
                st = st & " and 日期 <= #" & CDate(Vars("截止日期")) & "#"
            ElseIf t.SourceType = SourceType.SqlServer Then
                st = st & " and 日期 <= '" & CDate(Vars("截止日期")) & "'"
            End If
        End If
        st = Vars("filter") & st

        '生成交叉表,汇总各地块的付款与收款预测金额
        Dim Table As Table = Tables("" & e.Form.Name & "_table1")
        Dim builder As New SQLCrossTableBuilder("统计表1", "数据库")
        For Each item In Connections
            If Vars("外部数据源") = item.Name Then
                builder.ConnectionName = Vars("外部数据源")
            End If
        Next
        ' The loop bound is inclusive, so a level count of 2 adds three row groupings, 科目名称0 to
        ' 科目名称2.
        For i As Integer = 0 To Vars("级数")
            builder.HGroups.AddDef("科目名称" & i & "")
        Next
        builder.VGroups.AddDef("地块名称")
        builder.Totals.AddDef("金额", False)
        builder.Filter = "" & st & " And (业务性质='开发付款预测' or 业务性质='销售收款预测')"
        builder.Build()
        '将表绑定交叉表
        Table.DataSource = DataTables("统计表1")
        '禁止录入
        DataTables("统计表1").AllowEdit = False
        Dim row1 As Row
        ' Adds a net cash flow row: for each amount column it takes the sum over 销售收款 rows minus
        ' the sum over 开发 rows, so 100 and 60 give 40.
        row1 = Tables("统计表1").AddNew
        row1.Item("科目名称0") = "净现金流量"
        For Each Col As Col In Table.Cols
            If Col.Name Like "*金额*" Then
                row1.Item(Col.Name) = Table.Compute("sum(" & Col.Name & ")", "科目名称0 like '*销售收款*'") - Table.Compute("sum(" & Col.Name & ")", "科目名称0 like '*开发*'")
            End If
        Next

        DataTables("统计表1").DataCols.Add("合计", GetType(System.Double))
        ' For each row, the values of all numeric columns are added into 合计, and the total is then
        ' halved.
        For Each Dr As DataRow In DataTables("统计表1").DataRows
            For Each dc As DataCol In DataTables("统计表1").DataCols
                If dc.IsNumeric Then
                    Dr("合计") = Dr(dc.Name) + Dr("合计")
                End If
            Next
            Dr("合计") = Dr("合计") / 2
        Next

        ' Recomputes the net row after 合计 exists, now subtracting only 开发成本 rows, and sets its 合计
        ' the same way.
        For Each Col As Col In Table.Cols
            If Col.Name Like "*金额*" Then
                row1.Item(Col.Name) = Table.Compute("sum(" & Col.Name & ")", "科目名称0 like '*销售收款*'") - Table.Compute("sum(" & Col.Name & ")", "科目名称0 like '*开发成本*'")
            End If
            row1.Item("合计") = Table.Compute("sum(合计)", "科目名称0 like '*销售收款*'") - Table.Compute("sum(合计)", "科目名称0 like '*开发成本*'")
        Next

    End Sub

    Public Sub Click_7bf4429a(ByVal e As ControlEventArgs)
        Dim clb As CheckedListBox = e.Form.Controls("权限设置")
        Dim x As Integer
        Dim Row As Foxtable.Row
        ' Unchecks every list item and sets the column of the same name in the first 用户管理 row to
        ' False.
        For x = 0 To clb.Items.Count - 1
            clb.SetItemChecked(x, False)
            Row = Tables("用户管理").Rows(0)
            Row.Item(clb.Items(x)) = False
            MessageBox.Show(clb.Items(x))
        Next

    End Sub

    Public Sub BeforeClose_7c6ce470(ByVal e As FormEventArgs)
        DataTables("报表").DataRows.Clear(True)
    End Sub

    Public Sub Click_7c6ce470(ByVal e As ControlEventArgs)
        Dim table As Table = Tables("" & e.Form.Name & "_table1")
        table.AutoSizeCols(2)
    End Sub

    Public Sub Click_7e5756e5(ByVal e As ControlEventArgs)
        If Vars("单据名称") = "销售意向金" Then
            MessageBox.Show("不需要输入数据!")
            Exit Sub
        End If
        If Vars("日期") = Nothing Then
            MessageBox.Show("先输入日期!")
            Exit Sub
        End If
        Vars("窗口名称") = "合同名称"
        Forms("变量_合同名称").Open()
    End Sub

    Public Sub Click_7f87ee90(ByVal e As ControlEventArgs)
        Forms("帮助").Open()
    End Sub

    Public Sub TextChanged_7f9b7700(ByVal e As ControlEventArgs)
        ' Text that is not a number, or is zero or below, is ignored; otherwise only the size
        ' changes and the font name and style are kept.
        If Not IsNumeric(e.Form.Controls("字体大小").text) OrElse Val(e.Form.Controls("字体大小").text) <= 0 Then Exit Sub
        Dim font As Font
        Vars("字体大小") = e.Form.Controls("字体大小").text
        Dim table As Table = Vars("录入表")
        font = New Font(table.Font.Name, Vars("字体大小"), table.Font.Style)
        table.Font = font
    End Sub

    Public Sub Click_805304d3(ByVal e As ControlEventArgs)
        Vars("窗口名称") = "地块名称"
        Forms("变量_窗口名称").Open()
        ' Runs after Open returns and removes trailing backslashes from the chosen 地块名称.
        Vars("地块名称") = Vars("地块名称").Trimend("\")
    End Sub

    Public Sub TextChanged_80969b5c(ByVal e As ControlEventArgs)
        Dim table As Table = Tables("" & e.Form.Name & "_Table1")
        ' Copies the text into the current row of the grid, so a current row must exist.
        table.current.item("单位性质") = e.Form.Controls("单位性质").text
    End Sub

    Public Sub Click_81e9863b(ByVal e As ControlEventArgs)
        Dim table As Table = Tables("" & e.Form.Name & "_table1")
        DataTables("临时表").DataRows.Clear(True)
        '取值的网格同样需要在网格中设置录入表的过滤条件,首先,创建一个SQLCommand对象
        Dim Command As New SQLCommand
        For Each item In Connections
            If Vars("外部数据源") = item.Name Then
                Command.ConnectionName = Vars("外部数据源")
            End If
        Next
        ' Quotes in 地块名称 and 房产名称 are doubled, while the shared filter is inserted as written; 数量
        ' is returned under the name 面积.
        Command.CommandText = "SELECT 发生日期,单据类型,单位名称,房产状态,房产名称,合同编号,数量 as 面积 From {数据库} where " & Vars("filter") & " And 地块名称='" & Replace(Vars("地块名称"), "'", "''") & "' and 房产名称='" & Replace(Vars("房产名称"), "'", "''") & "' and (单据类型='销售合同' or 单据类型='销售预定')"

        '并将其放到Command.ExecuteReader()返回中
        Dim reader As DataTable
        reader = Command.ExecuteReader
        '采用DataSource属性绑定
        table.DataSource = reader
        '将其自动调整一下
        table.AutoSizeCols(2)
    End Sub

    Public Sub Click_8246e332(ByVal e As ControlEventArgs)
        Vars("窗口名称") = "地块名称"
        Forms("变量_窗口名称").Open()
        Vars("地块名称") = Vars("地块名称").Trimend("\")
    End Sub

    Public Sub BeforeClose_82609c03(ByVal e As FormEventArgs)
        ' count() of the column counts only non-null values, so if it is smaller than the row
        ' count a row is still empty and closing is cancelled.
        If Tables(e.Form.Name & "_table1").Compute("count(" & e.Form.Name & ")") <> Tables(e.Form.Name & "_table1").Rows.count Then
            MessageBox.Show(e.Form.Name & "有空")
            e.Cancel = True
            Exit Sub
        End If
        ' Rows still empty are deleted and the table is saved only when the form closes.
        DataTables(e.Form.Name).DeleteFor("[" & e.Form.Name & "] Is null")
        DataTables(e.Form.Name).Save
    End Sub

    Public Sub Click_82609c03(ByVal e As ControlEventArgs)
        Dim table As Table = Tables(e.Form.Name & "_table1")
        Dim row As Row
        Dim col As Col
        For Each row In table.Rows
            For Each col In table.Cols
                If col.IsNumeric = False Then
                    ' Removes all spaces from every non-numeric cell of every row.
                    row.Item(col.Name) = row.Item(col.Name).Replace(" ", "")
                End If
            Next
        Next
        table.AutoSizeCols(2)
    End Sub

    Public Sub AfterLoad_82af5d36(ByVal e As FormEventArgs)
        ' The edit table and form name are kept in Vars so that later handlers can use them.
        Vars("编辑表") = Tables("" & e.Form.Name & "_table1")
        Vars("编辑名称") = e.Form.Name

        DataTables("计量单位").LoadFilter = Vars("filter")
        DataTables("计量单位").Load(True)
        If Vars("事业部选项") = True Then
            Vars("编辑表").cols("事业部").visible = True
        Else
            Vars("编辑表").cols("事业部").visible = False
        End If

        Dim command As New SQLCommand
        Dim reader As Foxtable.DataTable
        Dim dr As Foxtable.DataRow
        For Each item In Connections
            If Vars("外部数据源") = item.Name Then
                command.ConnectionName = Vars("外部数据源")
            End If
        Next
        command.CommandText = "SELECT DISTINCT 单位 From {存货名称}"
        reader = command.ExecuteReader
        Dim row As Foxtable.Row
        For Each row In Vars("编辑表").Rows
            ' A row is locked when its 计量单位 appears among the distinct units in 存货名称 and unlocked
            ' otherwise.
            dr = reader.Find("单位= '" & row.Item("计量单位") & "'", "", 0)
            If dr IsNot Nothing Then
                row.locked = True
            Else
                row.locked = False
            End If
        Next
        Vars("编辑表").autosizecols
    End Sub

    Public Sub Click_82af5d36(ByVal e As ControlEventArgs)
        Vars("编辑表").autosizecols
    End Sub

End Module
