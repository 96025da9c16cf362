' Event handlers for a Foxtable form whose main job is an inventory summary. Click_935042a7 runs
' four SQL group queries (opening inbound, opening outbound, in-period inbound and in-period
' outbound), each grouped by the fields chosen in combo boxes whose names contain "tj". It merges
' them into one data source keyed on those fields and then adds computed opening and closing
' balance columns. The other handlers fill down a column, confirm and delete the current row,
' check for empty visible cells before saving, open forms, reload users by company and clear a
' variable. Dates, filter text, table names and form names come in through Vars that are set
' elsewhere.
Option Compare Text

Imports Foxtable

Partial Public Module UserCode

#Region "窗体事件"

    ''' <summary>
    ''' 按钮的Click事件
    ''' </summary>
    Public Sub Click_935042a7(ByVal e As Foxtable.ControlEventArgs)
        '定义表
        Dim t As Table = GlobalProperties.Tables("" & e.Form.Name & "_table1")
        ' tjcb1 is one of the "tj" grouping combos, so at least one grouping field is required
        ' before any query is built.
        If e.Form.Controls("tjcb1").value = Nothing Then
            MessageBox.Show("至少选择一个统计范围!")
            Exit Sub
        End If
        '判断日期是否为空
        If GlobalProperties.Vars("起始日期") = Nothing _
            Or GlobalProperties.Vars("截止日期") = Nothing Then
            MessageBox.Show("起始日期或截止日期不能为空!")
            Exit Sub
        ElseIf GlobalProperties.Vars("测试截止日期") <= GlobalProperties.Vars("截止日期") Then
            GlobalProperties.Vars("截止日期") = GlobalProperties.Vars("测试截止日期")
        End If
        ' One of the two date-type boxes must be checked. The column the date filters use is taken
        ' from Vars("统计日期"), not from these boxes.
        If e.Form.Controls("录入日期").checked = False AndAlso e.Form.Controls("发生日期").checked = False Then
            MessageBox.Show("选择日期类别!")
            Exit Sub
        End If
        Dim filter As String
        ' The subject-name condition is a prefix LIKE built from Vars("科目名称"), while the text box
        ' only decides whether it is added. Single quotes are doubled, so A'B becomes 'A''B%'.
        If e.Form.Controls("科目名称").text = Nothing Then
            filter = GlobalProperties.Vars("filter")
        Else
            filter = "" & GlobalProperties.Vars("filter") & " and 科目名称 like '" & CStr("" & GlobalProperties.Vars("科目名称")).Replace("'", "''") & "%'"
        End If

        '创建SQL分组表生成器
        Dim gb As New SQLGroupTableBuilder("统计表1", "数据库")
        ' The builder switches to the external source only when Vars("外部数据源") matches a defined
        ' connection name. Otherwise it queries through the 数据库 table's own source.
        For Each oConnectionItem As Connection In Foxtable.GlobalProperties.Connections
            If GlobalProperties.Vars("外部数据源") = oConnectionItem.Name Then
                gb.ConnectionName = GlobalProperties.Vars("外部数据源")
            End If
        Next
        ' num counts the chosen grouping fields and later sizes arr.
        Dim num As Integer
        '添加分组
        For Each c As Foxtable.WinForm.Control In e.Form.Controls
            ' Groups are added in Controls order, and that order must match the later builders and
            ' arr so that Combine keys line up.
            If c.Name Like "*tj*" Then
                Dim combo As Foxtable.WinForm.ComboBox = c
                If combo.Value <> Nothing Then
                    gb.Groups.AddDef("" & combo.Value & "")
                    num += 1
                End If
            End If
        Next
        '添加统计字段
        gb.Totals.AddDef("数量", "期初入库数量", False)
        gb.Totals.AddDef("金额", "期初入库金额", False)
        '设置过滤条件
        If GlobalProperties.DataTables("数据库").SourceType = 1 Then
            gb.Filter = "" & filter & " And 单据类型 Like '%入库%' And " & GlobalProperties.Vars("统计日期") & " < #" & GlobalProperties.Vars("起始日期") & "#"
        Else
            gb.Filter = "" & filter & " And 单据类型 Like '%入库%' and " & GlobalProperties.Vars("统计日期") & " < '" & GlobalProperties.Vars("起始日期") & "'"
        End If

        Dim dsTemp1 As Foxtable.fxDataSource = gb.BuildDataSource()
        '创建SQL分组表生成器
        Dim gb1 As New SQLGroupTableBuilder("统计表1", "数据库")
        For Each oConnectionItem As Connection In Foxtable.GlobalProperties.Connections
            If GlobalProperties.Vars("外部数据源") = oConnectionItem.Name Then
                gb1.ConnectionName = GlobalProperties.Vars("外部数据源")
            End If
        Next
        '添加分组
        For Each c As Foxtable.WinForm.Control In e.Form.Controls
            If c.Name Like "*tj*" Then
                Dim combo As Foxtable.WinForm.ComboBox = c
                If combo.Value <> Nothing Then
                    gb1.Groups.AddDef("" & combo.Value & "")
                End If
            End If
        Next
        '添加统计字段
        gb1.Totals.AddDef("数量", "期初出库数量", False)
        gb1.Totals.AddDef("金额", "期初出库金额", False)
        '设置过滤条件
        If GlobalProperties.DataTables("数据库").SourceType = 1 Then
            ' This is the same grouping as above but for outbound documents, giving the opening
            ' outbound totals.
            gb1.Filter = "" & filter & " And 单据类型 Like '%出库%' And " & GlobalProperties.Vars("统计日期") & " < #" & GlobalProperties.Vars("起始日期") & "#"
        Else
            gb1.Filter = "" & filter & " And 单据类型 Like '%出库%' and " & GlobalProperties.Vars("统计日期") & " < '" & GlobalProperties.Vars("起始日期") & "'"
        End If


        Dim dsTemp2 As Foxtable.fxDataSource = gb1.BuildDataSource()
        ' With two combos chosen, num is 2, so arr has two slots (indexes 0 and 1). The loop below
        ' refills arr with the group field names in the same control order.
        dim arr(num - 1) as string
        num = 0
        For Each c As Foxtable.WinForm.Control In e.Form.Controls
            If c.Name Like "*tj*" Then
                Dim combo As Foxtable.WinForm.ComboBox = c
                If combo.Value <> Nothing Then
                    arr(num) = CType(combo.Value,String)
                    num += 1
                End If
            End If
        Next
        '创建SQL分组表生成器
        Dim gb2 As New SQLGroupTableBuilder("统计表1", "数据库")
        For Each oConnectionItem As Connection In Foxtable.GlobalProperties.Connections
            If GlobalProperties.Vars("外部数据源") = oConnectionItem.Name Then
                gb2.ConnectionName = GlobalProperties.Vars("外部数据源")
            End If
        Next
        '添加分组
        For Each c As Foxtable.WinForm.Control In e.Form.Controls
            If c.Name Like "*tj*" Then
                Dim combo As Foxtable.WinForm.ComboBox = c
                If combo.Value <> Nothing Then
                    gb2.Groups.AddDef("" & combo.Value & "")
                End If
            End If
        Next
        '添加统计字段
        gb2.Totals.AddDef("数量", "入库_数量", False)
        gb2.Totals.AddDef("金额", "入库_金额", False)
        '设置过滤条件
        If GlobalProperties.DataTables("数据库").SourceType = 1 Then
            ' In-period inbound includes both endpoints of the date range, from 起始日期 to 截止日期
            ' inclusive.
            gb2.Filter = "" & filter & " And 单据类型 Like '%入库%' And " & GlobalProperties.Vars("统计日期") & " >= #" & GlobalProperties.Vars("起始日期") & "# And " & GlobalProperties.Vars("统计日期") & " <= #" & GlobalProperties.Vars("截止日期") & "#"
        Else
            gb2.Filter = "" & filter & " And 单据类型 Like '%入库%' and " & GlobalProperties.Vars("统计日期") & " >= '" & GlobalProperties.Vars("起始日期") & "' And " & GlobalProperties.Vars("统计日期") & " <= '" & GlobalProperties.Vars("截止日期") & "'"
        End If


        Dim dsTemp3 As Foxtable.fxDataSource = gb2.BuildDataSource()
        '创建SQL分组表生成器
        Dim gb3 As New SQLGroupTableBuilder("统计表1", "数据库")
        For Each oConnectionItem As Connection In Foxtable.GlobalProperties.Connections
            If GlobalProperties.Vars("外部数据源") = oConnectionItem.Name Then
                gb3.ConnectionName = GlobalProperties.Vars("外部数据源")
            End If
        Next
        '添加分组
        For Each c As Foxtable.WinForm.Control In e.Form.Controls
            If c.Name Like "*tj*" Then
                Dim combo As Foxtable.WinForm.ComboBox = c
                If combo.Value <> Nothing Then
                    gb3.Groups.AddDef("" & combo.Value & "")
                End If
            End If
        Next

        '添加统计字段
        gb3.Totals.AddDef("数量", "出库_数量", False)
        gb3.Totals.AddDef("金额", "出库_金额", False)
        '设置过滤条件
        If GlobalProperties.DataTables("数据库").SourceType = 1 Then
            ' In-period outbound uses the same inclusive range as the inbound query.
            gb3.Filter = "" & filter & " And 单据类型 Like '%出库%' And " & GlobalProperties.Vars("统计日期") & " >= #" & GlobalProperties.Vars("起始日期") & "# And " & GlobalProperties.Vars("统计日期") & " <= #" & GlobalProperties.Vars("截止日期") & "#"
        Else
            gb3.Filter = "" & filter & " And 单据类型 Like '%出库%' and " & GlobalProperties.Vars("统计日期") & " >= '" & GlobalProperties.Vars("起始日期") & "' And " & GlobalProperties.Vars("统计日期") & " <= '" & GlobalProperties.Vars("截止日期") & "'"
        End If


        Dim dsTemp4 As Foxtable.fxDataSource = gb3.BuildDataSource()
        ' Each Combine matches rows on the arr fields on both sides and brings the other source's
        ' total columns into dsTemp1. The result holds all four pairs of totals per group.
        dsTemp1.Combine(arr,dsTemp3,arr)
        dsTemp1.Combine(arr,dsTemp4,arr)
        dsTemp1.Combine(arr,dsTemp2,arr)
        t.DataSource = dsTemp1
        Dim dTemp = GlobalProperties.DataTables("" & e.Form.Name & "_Table1").DataCols
        ' IsNull turns a side missing from a group into 0. For example, opening in 10 and opening
        ' out 4 give 期初_数量 6, and adding in 5 and out 3 gives 期末_数量 8.
        If t.Cols.Contains("期初入库金额") Then
            dTemp.Add("期初_数量", GetType(Double),"IsNull([期初入库数量],0) - ISNULL([期初出库数量],0)")
            dTemp.Add("期初_金额", GetType(Double),"IsNull([期初入库金额],0) - ISNULL([期初出库金额],0)")
            dTemp.Add("期末_数量", GetType(Double),"IsNull([期初_数量],0) +ISNULL([入库_数量],0)- ISNULL([出库_数量],0)")
            dTemp.Add("期末_金额", GetType(Double),"IsNull([期初_金额],0) +ISNULL([入库_金额],0)- ISNULL([出库_金额],0)")
        End If
        dTemp = Nothing
        ' The four intermediate opening columns stay in the table for the expressions but are
        ' hidden from view.
        t.Cols("期初入库数量").visible = False
        t.Cols("期初入库金额").visible = False
        t.Cols("期初出库数量").visible = False
        t.Cols("期初出库金额").visible = False
        ' Each opening balance column is moved 8 positions toward the front, ahead of the
        ' in-period columns.
        t.Cols("期初_数量").move(t.Cols("期初_数量").index -8)
        t.Cols("期初_金额").move(t.Cols("期初_金额").index -8)
        t.AutoSizeCols(2)

    End Sub

    ''' <summary>
    ''' 按钮的Click事件
    ''' </summary>
    Public Sub Click_946b971e(ByVal e As Foxtable.ControlEventArgs)
        Dim t = CurrentTable
        ' The name of the selected column in the current table decides whether fill-down is
        ' allowed.
        Dim st As String = t.Cols(t.ColSel).Name
        Select Case st
            ' 存货名称 is excluded from fill-down, and every other column uses the built-in repeat
            ' fill.
            Case "存货名称"
                MessageBox.Show("本列只能逐个输入,不能填充!")
                Exit Sub
            Case else
                Foxtable.Syscmd.Edit.RepeatFill()
        End Select

    End Sub

    ''' <summary>
    ''' 按钮的Click事件
    ''' </summary>
    Public Sub Click_9482b8ec(ByVal e As Foxtable.ControlEventArgs)
        ' The row comes from the table held in Vars("编辑表"). Vars("窗口名称") serves both as the label
        ' and as the column name read for the message.
        Dim curRow As Foxtable.Row = Vars("编辑表").current
        If curRow Is Nothing Then Exit Sub
        ' Locked rows are treated as in use and are never deleted.
        If curRow.Locked Then
            MessageBox.Show("" & Vars("窗口名称") & "," & curRow.Item(Vars("窗口名称")) & ",已使用,不能删除!")
        Else
            Dim R As DialogResult = MessageBox.Show("再次确认是否删除" & Vars("窗口名称") & "--" & curRow.Item(Vars("窗口名称")) & "!", "提示", MessageBoxButtons.YesNo)
            If R = DialogResult.Yes Then
                ' Deletion happens only after an explicit Yes in the dialog.
                Vars("编辑表").current.Delete()
            End If
        End If
    End Sub

    ''' <summary>
    ''' 按钮的Click事件
    ''' </summary>
    Public Sub Click_948e8922(ByVal e As Foxtable.ControlEventArgs)
    End Sub

    ''' <summary>
    ''' 按钮的Click事件
    ''' </summary>
    Public Sub Click_9601a473(ByVal e As Foxtable.ControlEventArgs)

        '保存子表
        For Each rw As Foxtable.Row In Vars("编辑表").Rows
            For Each col1 As Foxtable.Col In Vars("编辑表").cols
                ' Every visible column of every row must be non-empty. The first empty cell stops
                ' the check before anything is saved.
                If rw.Item(col1.Name) = Nothing AndAlso col1.Visible = True Then
                    MessageBox.Show("" & col1.Name & "为空,保存失败!")
                    Exit Sub
                End If
            Next
        Next
        '退出编辑状态，入库数据库
        GlobalProperties.DataTables("事业部").Save()
        MessageBox.Show("保存成功!")
    End Sub

    ''' <summary>
    ''' 按钮的Click事件
    ''' </summary>
    Public Sub Click_982ab10f(ByVal e As Foxtable.ControlEventArgs)
        '打开窗体2（编辑窗体）,并最大化显示
        GlobalProperties.Forms(Vars("窗口名称")).Open(int32.MaxValue, int32.MaxValue)
    End Sub

    ''' <summary>
    ''' 公司名称的TextChanged事件
    ''' </summary>
    Public Sub TextChanged_98346203(ByVal e As Foxtable.ControlEventArgs)
        '加载用户数据
        Dim dtTemp = GlobalProperties.DataTables("用户管理")
        ' Users are loaded for the typed company only, and only those with a non-empty 用户分组.
        ' Quotes in the company name are doubled.
        dtTemp.LoadFilter = "[公司名称] = '" & CStr("" & e.Form.Controls("公司名称").text).Replace("'", "''") & "' and 用户分组<>''"
        dtTemp.Load(True)
        dtTemp = Nothing
    End Sub

    ''' <summary>
    ''' 按钮的Click事件
    ''' </summary>
    Public Sub Click_985b7c68(ByVal e As Foxtable.ControlEventArgs)
        '打开窗体2（编辑窗体）,并最大化显示
        GlobalProperties.Forms(Vars("编辑名称")).Open(int32.MaxValue, int32.MaxValue)
    End Sub

    ''' <summary>
    ''' 按钮的Click事件
    ''' </summary>
    Public Sub Click_98804c14(ByVal e As Foxtable.ControlEventArgs)
        ' Clearing this variable drops the 科目名称 prefix condition that Click_935042a7 appends to
        ' its filter.
        Vars("科目名称") = nothing
    End Sub

    ''' <summary>
    ''' 按钮的Click事件
    ''' </summary>
    Public Sub Click_98ebd5bf(ByVal e As Foxtable.ControlEventArgs)
        ' Unlike Click_946b971e, no column is excluded here, so fill-down runs for any selection.
        Dim t = GlobalProperties.Tables("" & e.Form.Name & "_table1")
        Dim st As String = t.Cols(t.ColSel).Name
        Foxtable.Syscmd.Edit.RepeatFill()
    End Sub

#End Region

End Module
