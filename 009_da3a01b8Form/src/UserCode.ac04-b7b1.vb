Option Compare Text

Imports Foxtable
Imports Foxtable.GlobalProperties

Partial Public Module UserCode

    ''' <summary>
    ''' Maximizes the form, builds a date range on the 统计日期 column and fills 临时表 from the query. It
    ''' then groups the table by date period, with a sum of 金额 per group and a grand total.
    ''' </summary>
    Public Sub AfterLoad_ac041e94(ByVal e As FormEventArgs)
        e.Form.BaseForm.WindowState = System.Windows.Forms.FormWindowState.Maximized

        Dim dt As Foxtable.DataTable = Vars("子表dt")
        Dim Filter As String


        ' The literal syntax follows the source type of 子表dt: a table source takes #date#
        ' literals, and an SQL source takes quoted strings. When neither date is set, Filter stays
        ' Nothing and joins as empty text, so only Vars("filter") limits the rows.
        If Not Vars("起始日期") Is Nothing Then
            If dt.SourceType = SourceType.table Then
                ' The clause starts with " and " because it is appended directly after
                ' Vars("filter"), which must already be a complete condition.
                Filter = " and " & Vars("统计日期") & " >= #" & Vars("起始日期") & "#"
            ElseIf dt.SourceType = SourceType.SQL Then
                Filter = " and " & Vars("统计日期") & " >= '" & Vars("起始日期") & "'"
            End If
        End If

        If Not Vars("截止日期") Is Nothing Then
            If dt.SourceType = SourceType.table Then
                Filter = Filter & " And " & Vars("统计日期") & " <= #" & Vars("截止日期") & "#"
            ElseIf dt.SourceType = SourceType.SQL Then
                Filter = Filter & " And " & Vars("统计日期") & " <= '" & Vars("截止日期") & "'"
            End If
        End If

        Dim Table As Table = Tables(e.Form.Name & "_table1")
        Dim col As Col


        ' Every column is hidden first, so only the columns switched on below are shown.
        For Each col In Table.Cols
            col.Visible = False
        Next

        MessageBox.Show("SELECT * From {数据库} where " & Vars("filter") & Filter & "")
        Table.Cols("金额").Visible = True

        Table.Cols(Vars("统计日期")).visible = True
        Table.Cols("单据编号").Visible = True
        Table.Cols("单位名称").Visible = True
        Table.Cols("合同名称").Visible = True

        ' 临时表 is emptied before filling, so rows from an earlier load do not mix with this result.
        DataTables("临时表").DeleteFor("")


        Dim command As New SQLCommand

        Dim Conn As Connection
        ' ConnectionName is set only when 外部数据源 matches a defined connection. Otherwise the
        ' command keeps its default connection.
        For Each Conn In Connections
            If Vars("外部数据源") = Conn.Name Then
                command.ConnectionName = Vars("外部数据源")
            End If
        Next Conn

        command.CommandText = "SELECT * From {数据库} where " & Vars("filter") & Filter & ""

        Dim datatable1 As Foxtable.DataTable = command.ExecuteReader()
        MessageBox.Show(1)

        Dim filler As Filler
        filler = New Filler
        filler.SourceTable = datatable1
        ' Vars("filter2") supplies both the source and target column lists, so those names must
        ' exist in the query result and in 临时表.
        filler.SourceCols = Vars("filter2")
        filler.DataTable = DataTables("临时表")
        filler.DataCols = Vars("filter2")
        filler.Distinct = False
        ' The Filler applies the same condition again to the rows already fetched.
        filler.Filter = Vars("filter") & Filter
        filler.Fill()

        ' Sorting on the date column before Subtotal keeps rows of the same period together for
        ' grouping.
        Table.Sort = Vars("统计日期")

        Dim ctrl As Foxtable.WinForm.Control
        Dim rb As Foxtable.WinForm.RadioButton
        Dim name1 As String
        ' name1 is built from the first two characters of 统计日期 plus the name of a checked radio
        ' button. If several are checked, the last one in control order wins.
        For Each ctrl In e.Form.Controls
            If TypeOf ctrl Is Foxtable.WinForm.RadioButton Then
                rb = ctrl
                If rb.Checked Then
                    name1 = Vars("统计日期").SubString(0, 2) & rb.Name
                End If
            End If
        Next


        ' Existing groups are cleared so that repeated loads do not stack subtotals.
        Table.SubtotalGroups.Clear()  '取消原有的

        Table.GroupAboveData = False
        Table.TreeVisible = False
        Table.SpillNode = True

        Dim sg As SubtotalGroup
        sg = New SubtotalGroup
        sg.Aggregate = AggregateEnum.Sum
        sg.GroupOn = Vars("统计日期")
        sg.TotalOn = "金额"
        sg.Caption = "{0}月 小计"

        ' The three Like tests run in order, and a later match overrides an earlier one. For
        ' example, 进度 = "按年" matches only "*年" and groups by year. If nothing matches, DateGroup
        ' keeps its default.
        If Vars("进度") Like "*年月" Then
            sg.DateGroup = DateGroupEnum.Month
        End If

        If Vars("进度") Like "*季度" Then
            sg.DateGroup = DateGroupEnum.Quarter
        End If


        If Vars("进度") Like "*年" Then
            sg.DateGroup = DateGroupEnum.Year
        End If

        Table.SubtotalGroups.Add(sg)

        ' GroupOn "*" makes one group covering all rows, which gives the grand total row captioned
        ' 总计.
        sg = New SubtotalGroup
        sg.Aggregate = AggregateEnum.Sum
        sg.GroupOn = "*"
        sg.TotalOn = "金额"
        sg.Caption = "总计"
        Table.SubtotalGroups.Add(sg)

        Table.Subtotal()


        Table.AutoSizeCols()

    End Sub

    Public Sub Click_ac9a6b3d(ByVal e As Foxtable.ControlEventArgs)

        Forms("帮助").Open()
    End Sub

    Public Sub Click_add00692(ByVal e As Foxtable.ControlEventArgs)
        Dim Dtc As Foxtable.DataTable = DataTables(e.Form.Name)
        ' Rows whose value in the column named after the form contains both 个 and 体 are removed
        ' before the duplicate check.
        DataTables(e.Form.Name).DeleteFor("" & e.Form.Name & " Like '%个%' and " & e.Form.Name & " like '%体%'")

        Dim uniqueCount As Integer = 0
        Dim tstr As String
        ' The loop counts the distinct values, and any repeat makes that count smaller than
        ' DataRows.Count. For example, 6 rows with 5 distinct values block the add. When the check
        ' passes, the new row goes into 编辑表.
        Dim Lstr As List(Of String) = Dtc.GetUniqueValues("", e.Form.Name)
        For Each tstr In Lstr
            uniqueCount = uniqueCount + 1
        Next tstr
        If Dtc.DataRows.Count <> uniqueCount Then
            MessageBox.Show("" & e.Form.Name & "重复,不能增加!")
        Else
            Dim Ro As Foxtable.Row
            Ro = Vars("编辑表").AddNew()
        End If


    End Sub

    Public Sub Click_af16a9b2(ByVal e As Foxtable.ControlEventArgs)
        Foxtable.Syscmd.Edit.Redo()
    End Sub

    Public Sub Click_b01bb348(ByVal e As Foxtable.ControlEventArgs)

    End Sub

    Public Sub TextChanged_b03272f3(ByVal e As Foxtable.ControlEventArgs)
        ' Text that is not numeric or not positive is ignored, so "0" or "abc" leaves the font
        ' unchanged. A positive number is stored in 字体大小 and used to rebuild 编辑表's font, keeping
        ' its name and style.
        If Not IsNumeric(e.Form.Controls("字体大小").text) OrElse Val(e.Form.Controls("字体大小").text) <= 0 Then Exit Sub
        Vars("字体大小") = e.Form.Controls("字体大小").text
        Dim t As Table = Vars("编辑表")
        Dim f As New Font(t.Font.Name, Vars("字体大小"), t.Font.Style)
        t.Font = f
    End Sub

    ''' <summary>
    ''' Loads the lookup values for the column named in 窗口名称 into 临时表. It also publishes this form's
    ''' table through 查询表 and 查询窗口 for the double-click handler.
    ''' </summary>
    Public Sub AfterLoad_b1692fdc(ByVal e As FormEventArgs)
        Dim Table As Table = Tables(e.Form.Name & "_table1")


        Dim crow As Row
        crow = Vars("父表t").current

        '创建数据命令对象
        Dim command As SQLCommand

        DataTables("临时表").DeleteFor("")

        Vars("查询表") = Tables(e.Form.Name & "_table1")  '全局传递，给其他窗体使用
        Vars("查询窗口") = e.Form.Name  '全局传递，给其他窗体使用


        Dim col As Col

        For Each col In Table.Cols
            col.Visible = False
        Next

        ' Only the column named by 窗口名称 is shown, plus 地区名称 for units and 单位名称 for contracts. 公司名称
        ' and 事业部 are hidden afterwards either way.
        Table.Cols(Vars("窗口名称")).visible = True  '只显示查询窗口的列
        If Vars("窗口名称") = "单位名称" Then
            Table.Cols("地区名称").Visible = True
        End If
        If Vars("窗口名称") = "合同名称" Then
            Table.Cols("单位名称").visible = True
        End If
        Table.Cols("公司名称").visible = False
        Table.cols("事业部").visible = False


        '查询数据

        '新建SQL语句
        command = New SQLCommand

        Dim Conn As Connection
        For Each Conn In Connections
            If Vars("外部数据源") = Conn.Name Then
                command.ConnectionName = Vars("外部数据源")
            End If
        Next Conn

        '合同名称
        If Vars("窗口名称") = "合同名称" Then
            ' Contract names come from {主表}, limited to 单据类型 containing 合同. Every other window
            ' queries the table named by 窗口名称.
            command.CommandText = "Select * From {主表} where " & Vars("filter") & " and 单据类型 like '%合同%'"
        Else
            command.CommandText = "Select * From {" & Vars("窗口名称") & "} where " & Vars("filter") & ""
        End If


        Dim datatable As Foxtable.DataTable = command.ExecuteReader()
        Dim strcls1 As String

        '产品名称
        If Vars("单据类型") = "成本预测" And Vars("窗口名称") = "产品名称" Then

            ' strcls1 is assigned only for 成本预测 product names, 单位名称 and 合同名称. For any other window
            ' it reaches the Filler as Nothing.
            strcls1 = "产品名称0,产品名称1,产品名称2"
            Table.Cols("产品名称0").visible = True
            Table.Cols("产品名称1").visible = True
            Table.Cols("产品名称2").visible = True
        End If


        If Vars("窗口名称") = "单位名称" Then

            strcls1 = "" & Vars("窗口名称") & ",地区名称"
        End If

        '合同名称
        If Vars("窗口名称") = "合同名称" Then

            strcls1 = "" & Vars("窗口名称") & ",地区名称,单位名称"
        End If

        Dim filler As Filler
        filler = New Filler
        filler.SourceTable = datatable
        filler.SourceCols = strcls1
        filler.DataTable = DataTables("临时表")
        filler.DataCols = strcls1
        filler.Fill()

        Table.AutoSizeCols()

    End Sub

    Public Sub BeforeClose_b1692fdc(ByVal e As FormEventArgs)
        ' Clear(True) empties 临时表 when the form closes, so the next query form starts empty.
        DataTables("临时表").DataRows.Clear(True)
    End Sub

    Public Sub TimerTick_b1692fdc(ByVal e As FormEventArgs)
        ' Remove(0, 3) drops the first three characters, so a form named "变量_单位名称" yields "单位名称".
        ' Each tick keeps 编辑名称 and 查询窗口 pointing at this form.
        Vars("编辑名称") = e.Form.Name.Remove(0, 3)
        Vars("查询窗口") = e.Form.Name
    End Sub

    Public Sub Click_b304455c(ByVal e As Foxtable.ControlEventArgs)
        ' Opens the form whose name is this form's name without its first three characters.
        Dim windname As String = e.Form.Name.Remove(0, 3)
        Forms(windname).Open()
    End Sub

    Public Sub Click_b384e09c(ByVal e As Foxtable.ControlEventArgs)

    End Sub

    Public Sub TextChanged_b3b9ad79(ByVal e As Foxtable.ControlEventArgs)
        Dim row As Foxtable.Row
        ' Writes the text into 运费结算地点 on every row of 录入表, not only the current one.
        For Each row In Vars("录入表").Rows
            row("运费结算地点") = e.Form.Controls("运费结算地点").text

        Next row

    End Sub

    Public Sub Click_b40540b8(ByVal e As Foxtable.ControlEventArgs)
        Vars("窗口名称") = "单位名称"
        Forms("变量_窗口名称").Open()
    End Sub

    Public Sub Click_b441390b(ByVal e As Foxtable.ControlEventArgs)
        Forms("打印设置").Open()

    End Sub

    Public Sub AfterSelectNode_b4461573(ByVal e As Foxtable.TreeViewEventArgs)
        Dim formname As String = e.Form.Name
        Dim dt As Foxtable.DataTable = DataTables(formname)
        ' The column named after the form holds each node's full path. Position moves only when a
        ' row matches and FindRow returns a non-negative index.
        Dim row As Foxtable.DataRow = dt.Find("[" & formname & "] = '" & e.Node.FullPath & "'")
        If Not row Is Nothing Then
            Dim index As Integer = Tables(formname).FindRow(row)
            If index >= 0 Then
                Tables(formname).Position = index
            End If
        End If
    End Sub

    Public Sub NodeMouseDoubleClick_b4461573(ByVal e As Foxtable.TreeViewEventArgs)
        Dim Table1 As Table
        Table1 = Vars("查询表")
        ' Copies the field named by 编辑名称 from the query table's current row into the entry table's
        ' current row. The query form named in 查询窗口 is then closed.
        Vars("录入表").Current(Vars("编辑名称")) = Table1.Current(Vars("编辑名称"))

        If Vars("编辑名称") = "科目名称" Then
            '修改计量单位
            Vars("录入表").Current("计量单位") = Table1.Current("计量单位")
        End If


        Forms("" & Vars("查询窗口") & "").Close()
    End Sub

    Public Sub Click_b4e209a1(ByVal e As Foxtable.ControlEventArgs)
        ' Adding needs at least one existing row and an unaudited parent document, because the new
        ' row's header fields are copied from the parent's current row.
        If Vars("录入表").Rows.count = 0 Then
            MessageBox.Show("本表没有数据,不能直接增加行!")
            Return
        End If

        Dim Row As Row
        Row = Vars("父表t").current
        If Row("审核") <> Nothing Then
            MessageBox.Show("已审核,不能增加行!")
            Return
        End If
        Dim crow As Row
        crow = Vars("录入表").addnew()
        Dim fields As String()
        fields = New String() {"单据类型", "单据编号", "录入日期", "单位名称", "币种", "地块名称", "业务类型", "业务性质", "录入年月"}
        Dim field As String
        For Each field In fields
            crow(field) = Row(field)
        Next field

        ' The currency is then forced to 人民币 with 汇率 1, overriding the copied 币种.
        crow("币种") = "人民币"
        crow("汇率") = 1

    End Sub

    Public Sub AfterLoad_b6388aaa(ByVal e As FormEventArgs)
        e.Form.BaseForm.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Vars("统计日期") = Nothing
        Vars("查询表") = Tables(e.Form.Name & "_table1")  '全局传递，给其他窗体使用

    End Sub

    Public Sub Click_b6388aaa(ByVal e As Foxtable.ControlEventArgs)
        Vars("查询表").autosizecols()
    End Sub

    Public Sub Click_b6d16afc(ByVal e As Foxtable.ControlEventArgs)
        Dim row As Foxtable.Row
        row = Vars("录入表").Current
        If row Is Nothing Then Return

        ' An audited row cannot be deleted. Otherwise deletion happens only after a Yes answer.
        If row("审核") <> Nothing Then
            MessageBox.Show("已审核,不能删除行!")
            Return
        End If

        Dim da As Windows.Forms.DialogResult
        da = MessageBox.Show("确认是否删除!", "提示", MessageBoxButtons.YesNo)

        If da = Windows.Forms.DialogResult.Yes Then
            ' The single-row check runs after confirmation, so the prompt appears even when the
            ' delete is then refused. A document always keeps at least one row.
            If Vars("录入表").Rows.count = 1 Then
                MessageBox.Show("本单据只有一行,不能删除本行")
                Return
            End If
            row.Delete()

        End If

    End Sub

    Public Sub Click_b7b17a10(ByVal e As Foxtable.ControlEventArgs)

    End Sub

End Module
