Option Compare Text
Imports System.Drawing.Color
Imports Foxtable

Partial Public Module UserCode

#Region "Click_139c0d4f"
    ''' <summary>
    ''' Rebuilds the 销售定价 voucher for the chosen plot and entry date. Any voucher already on that
    ''' date is deleted first, after the user confirms. Non-basement properties are then grouped,
    ''' and each is tagged with the status of its matching 数据库 row. Only unsold properties are kept.
    ''' A new 主表 header is created for them, and one detail row is written per property.
    ''' </summary>
    Public Sub Click_139c0d4f(ByVal e As Foxtable.ControlEventArgs)
        Dim t As Table, gb As SQLGroupTableBuilder, cmd As SQLCommand, cnn As Connection, cnn1 As Connection, dr As DataRow
        Dim da As DataTable, fil As Filler
        Dim sel As String, times As String
        t = Tables(e.Form.Name & "_table1")
        If Vars.Var("日期") = Nothing Then
            MessageBox.Show("录入日期不能为空!")
            Exit Sub
        End If
        ' SourceType 1 needs #date# literals and SourceType 2 needs quoted dates. For any other
        ' type, both tables keep whatever LoadFilter they had before.
        If Vars.Var("子表dt").SourceType = 1 Then
            DataTables("数据库").LoadFilter = "" & Vars.Var("filter") & " and 地块名称='" & Replace(Vars.Var("地块名称"), "'", "''") & "' and 单据类型 ='销售定价' And 录入日期=#" & CDate(Vars.Var("日期")) & "#"
            DataTables("主表").LoadFilter = "" & Vars.Var("filter") & " and 地块名称='" & Replace(Vars.Var("地块名称"), "'", "''") & "' and 单据类型 ='销售定价'  And 录入日期=#" & CDate(Vars.Var("日期")) & "#"
        ElseIf Vars.Var("子表dt").SourceType = 2 Then
            DataTables("数据库").LoadFilter = "" & Vars.Var("filter") & " and 地块名称='" & Replace(Vars.Var("地块名称"), "'", "''") & "' and 单据类型 ='销售定价' And 录入日期='" & CDate(Vars.Var("日期")) & "'"
            DataTables("主表").LoadFilter = "" & Vars.Var("filter") & " and 地块名称='" & Replace(Vars.Var("地块名称"), "'", "''") & "' and 单据类型 ='销售定价' And 录入日期='" & CDate(Vars.Var("日期")) & "'"
        End If
        DataTables("数据库").Load(True)
        DataTables("主表").Load(True)
        ' Rows found here are earlier vouchers for the same plot and date. Answering No leaves
        ' them in place and ends the method before anything is built.
        If DataTables("数据库").DataRows.Count > 0 Then
            Dim result As System.Windows.Forms.DialogResult
            result = System.Windows.Forms.MessageBox.Show("确认是否删除!", "提示", System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Question)
            If (result = DialogResult.Yes) Then
                DataTables("数据库").DeleteFor("")
                DataTables("主表").DeleteFor("")
            Else
                Exit Sub
            End If
        End If
        gb = New SQLGroupTableBuilder("统计表1", Vars.Var("子表dt").name)
        For Each cnn In Connections
            If Vars.Var("外部数据源") = cnn.Name Then
                gb.ConnectionName = Vars.Var("外部数据源")
            End If
        Next
        ' 数量 is a grouping key too, so properties that differ only in quantity become separate
        ' rows.
        gb.Filter = "" & Vars.Var("filter") & " And 地块名称='" & Replace(Vars.Var("地块名称"), "'", "''") & "' And 房产名称 not Like '%地下室%'"
        gb.Groups.AddDef("地块名称")
        gb.Groups.AddDef("房产名称")
        gb.Groups.AddDef("房产状态")
        gb.Groups.AddDef("计量单位")
        gb.Groups.AddDef("数量")
        ' Each group keeps its latest 发生日期. That date, together with 房产名称, is the key for the
        ' status lookup below.
        gb.Totals.AddDef("发生日期", AggregateEnum.max, "发生日期")
        gb.Build()

        t.DataSource = DataTables("统计表1")
        DataTables("统计表1").DataCols.Add("状态", GetType(System.String))
        DataTables("统计表1").DataCols.Add("汇率", GetType(System.Double))
        cmd = New SQLCommand
        For Each cnn1 In Connections
            If Vars.Var("外部数据源") = cnn1.Name Then
                cmd.ConnectionName = Vars.Var("外部数据源")
            End If
        Next
        cmd.CommandText = "SELECT DISTINCT * From {数据库} where " & Vars.Var("filter") & " and 地块名称='" & Replace(Vars.Var("地块名称"), "'", "''") & "'"
        da = cmd.ExecuteReader
        ' The lookup takes one 数据库 row per property. 销售定价 and 开发交房 count as unsold and get 汇率 1.
        ' Any other document type becomes the status itself. With no matching row, the property
        ' also counts as 待售.
        For Each dr1 As Row In t.Rows
            If Vars.Var("子表dt").SourceType = 1 Then
                dr = da.Find("房产名称='" & Replace(dr1("房产名称"), "'", "''") & "' and 发生日期='" & dr1("发生日期") & "'")
            ElseIf Vars.Var("子表dt").SourceType = 2 Then
                dr = da.Find("房产名称='" & Replace(dr1("房产名称"), "'", "''") & "' and 发生日期='" & dr1("发生日期") & "'")
            End If
            If dr IsNot Nothing Then
                If dr("单据类型") = "销售定价" OrElse dr("单据类型") = "开发交房" Then
                    dr1("状态") = "待售"
                    dr1("汇率") = 1
                Else
                    dr1("状态") = dr("单据类型")
                End If
            Else
                dr1("状态") = "待售"
                dr1("汇率") = 1
            End If

        Next
        ' Contracted, reserved and status-less rows are dropped, so only 待售 properties go into the
        ' new voucher.
        DataTables("统计表1").DeleteFor("状态='销售合同'")
        DataTables("统计表1").DeleteFor("状态='销售预定'")
        DataTables("统计表1").DeleteFor("状态 is null")

        ' The header is saved once here and again at the end. The second save stores the
        ' year-month, sequence and number set in between.
        dr = DataTables("主表").AddNew
        dr("行业") = "房产"
        dr("录入日期") = Vars.Var("日期")
        dr("地块名称") = Vars.Var("地块名称")
        dr("单据类型") = "销售定价"
        DataTables("主表").Save()

        ' The month is padded to two digits, so month 3 becomes 03 and times always has the year
        ' followed by two month digits.
        times = Year(dr("录入日期")) & CStr(Month(dr("录入日期"))).PadLeft(2, "0"c)
        dr("录入年月") = times
        cmd.CommandText = "Select Max(单据序号) From {" & Vars.Var("父表t").name & "} Where 单据类型 = '" & dr("单据类型") & "' And " & Vars.Var("filter") & " And 录入年月='" & times & "'"
        sel = cmd.ExecuteScalar()
        ' The sequence restarts at 00001 under a new year-month. Otherwise it continues from the
        ' highest number stored for this document type and month: a maximum ending 00007 gives one
        ' ending 00008.
        If sel = 0 Then
            dr("单据序号") = times & "00001"
        Else
            dr("单据序号") = sel + 1
        End If
        dr("单据编号") = "销售定价" & dr("单据序号")

        ' This filter matches no rows, so 数据库 starts empty and the Filler below adds only the new
        ' detail rows. The loop then stamps each of them.
        DataTables("数据库").LoadFilter = "[_Identify] is null"
        DataTables("数据库").Load(True)
        fil = New Filler
        fil.SourceTable = DataTables("统计表1")
        fil.DataTable = DataTables("数据库")
        fil.Fill()
        For Each dr2 As Row In Tables("数据库").Rows
            dr2("行业") = "房产"
            dr2("单据类型") = "销售定价"
            dr2("业务类型") = "销售"
            dr2("业务性质") = "定价"
            dr2("单据编号") = dr("单据编号")
            dr2("录入日期") = dr("录入日期")
            ' 发生日期 is cleared on every copied row after the Filler has carried it over from the
            ' grouped table.
            dr2("发生日期") = Nothing
        Next
        DataTables("主表").Save()
        DataTables("数据库").Save()
        e.Form.close()
    End Sub
#End Region

#Region "Click_13e96987"
    ''' <summary>
    ''' Voiding needs a current header and at least one detail row. Both levels are marked 是 and
    ''' saved, and the label turns red.
    ''' </summary>
    Public Sub Click_13e96987(ByVal e As Foxtable.ControlEventArgs)
        Dim dr As Row
        If Vars.Var("父表t").current IsNot Nothing AndAlso Vars.Var("子表t").Rows.count > 0 Then
            Vars.Var("父表t").current("作废") = "是"
            e.Form.Controls("作废").visible = True
            e.Form.Controls("作废").text = "作废"
            e.Form.Controls("作废").BackColor = red
            For Each dr In Vars.Var("子表t").Rows
                dr("作废") = "是"
            Next
            Vars.Var("父表dt").Save
            Vars.Var("子表dt").save
        Else
            MessageBox.Show("没有单据!")
        End If

    End Sub
#End Region

#Region "MouseEnter_14f06c82"
    ''' <summary>
    ''' The warning shows only while the 事业部 control is visible and no value has been chosen. It is
    ''' not shown when the pointer enters the 事业部 control itself.
    ''' </summary>
    Public Sub MouseEnter_14f06c82(ByVal e As Foxtable.ControlEventArgs)
        If e.Form.Controls("事业部").visible = True Then
            If Vars.Var("事业部") = Nothing Then
                If e.Sender.name <> "事业部" Then
                    MessageBox.Show("选择事业部!")
                End If
            End If
        End If
    End Sub
#End Region

#Region "Click_1504b151"
    Public Sub Click_1504b151(ByVal e As Foxtable.ControlEventArgs)
        Vars.Var("窗口名称") = "合同名称"
        Forms("变量_合同名称").Open()
    End Sub
#End Region

#Region "BeforeClose_153e4773"
    Public Sub BeforeClose_153e4773(ByVal e As Foxtable.FormEventArgs)

    End Sub
#End Region

#Region "Click_153e4773"
    Public Sub Click_153e4773(ByVal e As Foxtable.ControlEventArgs)
        If Vars.Var("父表t").current Is Nothing Then
            Exit Sub
        End If

        Dim dr As Row = Vars.Var("父表t").current
        e.Form.Controls("单据编号").text = "单据编号:" & dr("单据编号")
        e.Form.Controls("单位名称").text = "单位名称:" & dr("单位名称")
        e.Form.Controls("录入日期").text = "录入日期:" & dr("录入日期")
        e.Form.Controls("合同编号").text = "合同编号:" & dr("合同编号")

        ' The 作废 label doubles as a status badge. It shows the header's 房产状态 in red, and it is
        ' hidden when that field is empty.
        If Vars.Var("父表t").current("房产状态") <> Nothing Then
            e.Form.Controls("作废").visible = True
            e.Form.Controls("作废").text = Vars.Var("父表t").current("房产状态")
            e.Form.Controls("作废").BackColor = red
        Else
            e.Form.Controls("作废").visible = False
            Exit Sub
        End If

    End Sub
#End Region
    Public Sub TextChanged_16c82cf6(ByVal e As Foxtable.ControlEventArgs)
        ' The 年 and 月 texts are joined with no separator and compared with 录入年月. Click_139c0d4f
        ' builds that value with a two-digit month, so the 月 text must match that form. Headers
        ' are sorted by 单据编号 after each reload.
        Vars.Var("父表dt").LoadFilter = "[单据类型] = '" & Vars.Var("单据类型") & "' and " & Vars.Var("filter") & " And [录入年月]='" & Replace(e.Form.Controls("年").text, "'", "''") & "" & Replace(e.Form.Controls("月").text, "'", "''") & "'"
        Vars.Var("父表dt").Load()
        Vars.Var("父表t").sort = "单据编号"
    End Sub
End Module
