' Handles ribbon-menu events for a Foxtable project: each Sub responds to one button's click or to
' the pointer entering a menu button. Most click handlers follow one order of steps. They write
' the Vars keys 行业, 业务类型, 业务性质, 单据名称 and 单据类型 from the button's Text or Name, load every row of
' 打印设置, add a 打印设置 row keyed by the button if none exists, and only then open a form, so any code
' that reads those Vars while the form opens sees this click's values. Because Vars is global and
' not every handler writes every key, a key left unwritten keeps the value of whichever handler
' last set it. Handlers that run design commands compare User.Name with "开发者" first, a few bulk
' handlers rewrite or delete data across all DataTables, and Option Compare Text makes every = and
' Like on strings here ignore letter case.
Option Compare Text
Imports Foxtable
Imports Foxtable.RibbonMenu
Imports System.Windows.Forms

''' <summary>
''' Declares no fields; handlers share state only through Vars, Forms, Tables and DataTables, so the
''' order in which buttons are clicked decides what each opened form finds.
''' </summary>
Public Module UserCode

''' <summary>
''' Forms!窗口名称 is bang syntax, so it always opens the form literally named 窗口名称; the button's
''' caption reaches that form only through Vars!窗口名称, which is why it is written before Open.
''' </summary>
Public Sub Click_4abe407a(ByVal e As RibbonButtonEventArgs)
    Vars!窗口名称 = e.Button.Text
    Forms!窗口名称.Open
End Sub
''' <summary>
''' Identical in effect to Click_4abe407a; the shared form can tell the two buttons apart only by
''' the caption left in Vars!窗口名称.
''' </summary>
Public Sub Click_82227f66(ByVal e As RibbonButtonEventArgs)
    Vars!窗口名称 = e.Button.Text
    Forms!窗口名称.Open
End Sub

    ''' <summary>
    ''' Only 开发者 gets the export; any other user gets no message at all, unlike the handlers further
    ''' down that show "你无权使用!".
    ''' </summary>
    Public Sub Click_4dbbd2b0(ByVal e As RibbonButtonEventArgs)
        If User.Name = "开发者" Then
            Syscmd.Project.ExportToExcel()
        End If
    End Sub


    ''' <summary>
    ''' Vars("单据类型") is the same entry as Vars!单据类型, so this overwrites whatever a document handler
    ''' left there before 资金 opens.
    ''' </summary>
    Public Sub Click_3d1e7233(ByVal e As RibbonButtonEventArgs)
        Vars("单据类型") = "收款"
        Forms!资金.Open

    End Sub

    ''' <summary>
    ''' Mirror of the 收款 handler, differing only in the value stored, so the one 资金 form serves both
    ''' directions.
    ''' </summary>
    Public Sub Click_4e6d122f(ByVal e As RibbonButtonEventArgs)
        Vars("单据类型") = "付款"
        Forms!资金.Open

    End Sub

    Public Sub Click_e2ed735a(ByVal e As RibbonButtonEventArgs)
        Forms!登录用户.Open()
    End Sub

    Public Sub Click_a0cc7c19(ByVal e As RibbonButtonEventArgs)
        Syscmd.Project.CommandWindow()
    End Sub

    Public Sub Click_9706aa36(ByVal e As RibbonButtonEventArgs)
        Forms!修改密码.Open()
    End Sub

    ''' <summary>
    ''' Cleans data across tables. It skips 打印设置 and any table whose name contains the letter a in
    ''' either case, because Option Compare Text applies to Like. Each remaining table is loaded in
    ''' full and the four code and specification columns lose their spaces. Rows with a non-empty 审核
    ''' value are then locked again.
    ''' </summary>
    Public Sub Click_b277e141(ByVal e As RibbonButtonEventArgs)
        For Each dt As DataTable In DataTables
            ' c records whether the current table has a 審核-named column; it is reset for each
            ' table so one table's columns do not carry over to the next.
            Dim c As String = "n"
            If dt.Name <> "打印设置" And Not dt.Name Like "*a*" Then
                ' Writes each table name to the output window as it is reached, so the last name
                ' shown tells which table was being processed.
                Output.Show(dt.Name)
                ' This filter matches every row with an identity value, so Load brings in the
                ' whole table rather than whatever subset was loaded before.
                dt.LoadFilter = "[_Identify] is not null"
                dt.Load()
                For Each dr As DataRow In dt.DataRows
                    ' Unlocking every row first lets the Replace below write to rows that were
                    ' locked; whether the row ends up locked is decided again by the 审核 check
                    ' after the column loop.
                    dr.Locked = False
                    For Each dc As DataCol In dt.DataCols
                        If dc.Name = "存货代码" Or dc.Name = "规格型号" Or dc.Name = "规格" Or dc.Name = "型号" Then
                            ' Only the ordinary space character is removed, so a value such as "AB
                            ' 12 3" becomes "AB123", while tabs or other space characters stay.
                            dr(dc) = dr(dc).Replace(" ", "")
                        End If
                        ' The column loop finishes before the check below, so even for the first
                        ' row c already reflects whether the table has a 审核 column, and it stays
                        ' "y" for the rest of that table.
                        If dc.Name = "审核" Then c = "y"
                    Next
                    ' AndAlso keeps dr("审核") from being read on tables without that column; rows
                    ' with a non-empty 审核 are locked again, and every other row is left unlocked.
                    If c = "y" AndAlso dr("审核") <> "" Then
                        dr.Locked = True
                    End If
                Next
            End If
            ' Save sits outside the name check, so it is called for every table, including 打印设置
            ' and the ones skipped above.
            dt.Save()
        Next
    End Sub

    ''' <summary>
    ''' 业务类型 is fixed to 销售报表, so a button captioned T yields 单据名称 and 单据类型 both equal to "销售报表"
    ''' followed by T, while 业务性质 is just T.
    ''' </summary>
    Public Sub Click_e0006736(ByVal e As RibbonButtonEventArgs)
        Vars!行业 = "房产"
        Vars!业务类型 = "销售报表"
        Vars!业务性质 = e.Button.Text
        Vars!单据名称 = Vars!业务类型 & e.Button.Text
        Vars!单据类型 = Vars!业务类型 & e.Button.Text

        ' Loading every row of 打印设置 first lets the Compute below count rows that were not loaded
        ' yet, so a button that already has a stored row does not get a second one.
        DataTables("打印设置").LoadFilter = "[_Identify] is not null"
        DataTables("打印设置").Load

        ' The button's Name is placed between single quotes in the filter, so names used here must
        ' not contain a quote; a count of 0 means this button has no 打印设置 row yet.
        Dim count As Integer = Tables("打印设置").Compute("count(项目名称)", "项目名称='" & e.Button.Name & "'")
        If count = 0 Then
            ' AddNew only adds the row to the table; nothing here saves it, so it is stored only
            ' when 打印设置 is saved elsewhere.
            Dim r As Foxtable.Row = Tables("打印设置").AddNew()
            r!项目名称 = e.Button.Name
        End If
        Forms!房产销售报表.Open()
    End Sub

    Public Sub Click_90e24801(ByVal e As RibbonButtonEventArgs)
        Forms!资金报表.Open()
    End Sub

    ''' <summary>
    ''' Same sequence as the 销售报表 handler, with 业务类型 销售预测报表, opening 房产销售预测报表.
    ''' </summary>
    Public Sub Click_d7f05af3(ByVal e As RibbonButtonEventArgs)
        Vars!行业 = "房产"
        Vars!业务类型 = "销售预测报表"
        Vars!业务性质 = e.Button.Text
        Vars!单据名称 = Vars!业务类型 & e.Button.Text
        Vars!单据类型 = Vars!业务类型 & e.Button.Text
        DataTables("打印设置").LoadFilter = "[_Identify] is not null"
        DataTables("打印设置").Load

        Dim count As Integer = Tables("打印设置").Compute("count(项目名称)", "项目名称='" & e.Button.Name & "'")
        If count = 0 Then
            Dim r As Foxtable.Row = Tables("打印设置").AddNew()
            r!项目名称 = e.Button.Name
        End If
        Forms!房产销售预测报表.Open()
    End Sub

    ''' <summary>
    ''' Same sequence again, keyed on 开发预测报表 and opening 房产开发预测报表.
    ''' </summary>
    Public Sub Click_ee0afc74(ByVal e As RibbonButtonEventArgs)
        Vars!行业 = "房产"
        Vars!业务类型 = "开发预测报表"
        Vars!业务性质 = e.Button.Text
        Vars!单据名称 = Vars!业务类型 & e.Button.Text
        Vars!单据类型 = Vars!业务类型 & e.Button.Text

        DataTables("打印设置").LoadFilter = "[_Identify] is not null"
        DataTables("打印设置").Load

        Dim count As Integer = Tables("打印设置").Compute("count(项目名称)", "项目名称='" & e.Button.Name & "'")
        If count = 0 Then
            Dim r As Foxtable.Row = Tables("打印设置").AddNew()
            r!项目名称 = e.Button.Name
        End If
        Forms!房产开发预测报表.Open()
    End Sub

    Public Sub Click_37a3b752(ByVal e As RibbonButtonEventArgs)
        ' If 房产开发报表 is already open it is maximized first; the Vars are then overwritten and Open
        ' is called on it again.
        If (Forms!房产开发报表.Opened) Then
            Forms!房产开发报表.BaseForm.WindowState = FormWindowState.Maximized
        End If
        Vars!行业 = "房产"
        Vars!业务类型 = "付款报表"
        Vars!业务性质 = e.Button.Text
        Vars!单据名称 = Vars!业务类型 & e.Button.Text
        Vars!单据类型 = Vars!业务类型 & e.Button.Text

        DataTables("打印设置").LoadFilter = "[_Identify] is not null"
        DataTables("打印设置").Load

        Dim count As Integer = Tables("打印设置").Compute("count(项目名称)", "项目名称='" & e.Button.Name & "'")
        If count = 0 Then
            Dim r As Foxtable.Row = Tables("打印设置").AddNew()
            r!项目名称 = e.Button.Name
        End If
        Forms!房产开发报表.Open()
    End Sub


    Public Sub Click_868bfbd7(ByVal e As RibbonButtonEventArgs)
        Syscmd.Project.SwitchUser()
    End Sub

    ''' <summary>
    ''' 单据类型 becomes "开发" followed by the caption, but the 打印设置 row is keyed by the button's Name,
    ''' so the two keys match only when the Name equals that concatenation.
    ''' </summary>
    Public Sub Click_f2ef2e60(ByVal e As RibbonButtonEventArgs)
        Vars!行业 = "房产"
        Vars!业务类型 = "开发"
        Vars!业务性质 = e.Button.Text
        Vars!单据名称 = Vars!业务类型 & e.Button.Text
        Vars!单据类型 = Vars!业务类型 & e.Button.Text

        DataTables("打印设置").LoadFilter = "[_Identify] is not null"
        DataTables("打印设置").Load

        Dim count As Integer = Tables("打印设置").Compute("count(项目名称)", "项目名称='" & e.Button.Name & "'")
        If count = 0 Then
            Dim r As Foxtable.Row = Tables("打印设置").AddNew()
            r!项目名称 = e.Button.Name
        End If
        Forms!房产单据.Open()
    End Sub


    ''' <summary>
    ''' Same as the 开发 document handler with 业务类型 销售; several handlers below share this exact body
    ''' and differ only in the button's Text and Name.
    ''' </summary>
    Public Sub Click_5391de04(ByVal e As RibbonButtonEventArgs)
        Vars!行业 = "房产"
        Vars!业务类型 = "销售"
        Vars!业务性质 = e.Button.Text
        Vars!单据名称 = Vars!业务类型 & e.Button.Text
        Vars!单据类型 = Vars!业务类型 & e.Button.Text

        DataTables("打印设置").LoadFilter = "[_Identify] is not null"
        DataTables("打印设置").Load

        Dim count As Integer = Tables("打印设置").Compute("count(项目名称)", "项目名称='" & e.Button.Name & "'")
        If count = 0 Then
            Dim r As Foxtable.Row = Tables("打印设置").AddNew()
            r!项目名称 = e.Button.Name
        End If
        Forms!房产单据.Open()
    End Sub

    ''' <summary>
    ''' Body identical to Click_5391de04; the opened form can tell them apart only by the caption in
    ''' 业务性质 and the Name used as the 打印设置 key.
    ''' </summary>
    Public Sub Click_48f57eab(ByVal e As RibbonButtonEventArgs)
        Vars!行业 = "房产"
        Vars!业务类型 = "销售"
        Vars!业务性质 = e.Button.Text
        Vars!单据名称 = Vars!业务类型 & e.Button.Text
        Vars!单据类型 = Vars!业务类型 & e.Button.Text

        DataTables("打印设置").LoadFilter = "[_Identify] is not null"
        DataTables("打印设置").Load

        Dim count As Integer = Tables("打印设置").Compute("count(项目名称)", "项目名称='" & e.Button.Name & "'")
        If count = 0 Then
            Dim r As Foxtable.Row = Tables("打印设置").AddNew()
            r!项目名称 = e.Button.Name
        End If
        Forms!房产单据.Open()
    End Sub

    ''' <summary>
    ''' Runs each time the pointer enters the menu button, so its enabled state is recomputed on
    ''' every hover and follows a user switch without a restart.
    ''' </summary>
    Public Sub MouseEnter_45f0b126(ByVal e As RibbonMenuButtonEventArgs)
        If User.Name = "开发者" Then
            e.MenuButton.Enabled = True
        Else
            e.MenuButton.Enabled = False
        End If

    End Sub

    ''' <summary>
    ''' Saving the project is limited to 开发者; anyone else gets a message and nothing is saved.
    ''' </summary>
    Public Sub Click_30432116(ByVal e As RibbonButtonEventArgs)
        If User.Name = "开发者" Then
            Syscmd.Project.Save()
        Else
            MessageBox.Show("你无权使用!")
        End If
    End Sub

    ''' <summary>
    ''' Makes every table visible for 开发者; Click_08962ac1 is the counterpart that hides them all.
    ''' </summary>
    Public Sub Click_b7500380(ByVal e As RibbonButtonEventArgs)
        If User.Name = "开发者" Then
            For Each tb As Table In Tables
                tb.Visible = True
            Next
        Else
            MessageBox.Show("你无权使用!")
        End If

    End Sub

    Public Sub Click_b3960c26(ByVal e As RibbonButtonEventArgs)
        Forms!开发成本预测表.Open()
    End Sub

    ''' <summary>
    ''' Unlike the 房产 handlers, this sets 单据类型 to the button's Name instead of a concatenation and
    ''' never writes 行业, which therefore keeps the value from an earlier handler, for example "房产"
    ''' after a 房产 document was opened.
    ''' </summary>
    Public Sub Click_0d04e00f(ByVal e As RibbonButtonEventArgs)
        Vars!业务类型 = "采购"
        Vars!业务性质 = e.Button.Text
        Vars!单据名称 = Vars!业务类型 & e.Button.Text
        Vars!单据类型 = e.Button.Name

        DataTables("打印设置").LoadFilter = "[_Identify] is not null"
        DataTables("打印设置").Load

        Dim count As Integer = Tables("打印设置").Compute("count(项目名称)", "项目名称='" & e.Button.Name & "'")
        If count = 0 Then
            Dim r As Foxtable.Row = Tables("打印设置").AddNew()
            r!项目名称 = e.Button.Name
        End If
        Forms!工业单据.Open()
    End Sub

    ''' <summary>
    ''' Developer-only clearing of every DataTable: each is loaded in full and all its rows are
    ''' unlocked, so locks do not hold back the DeleteFor call. There is no confirmation prompt and
    ''' no Save inside this handler.
    ''' </summary>
    Public Sub Click_2dcd4a7d(ByVal e As RibbonButtonEventArgs)
        If User.Name = "开发者" Then
            For Each dt As DataTable In DataTables
                dt.LoadFilter = "[_Identify] is not null"
                dt.Load()
                For Each dr As DataRow In dt.DataRows
                    dr.Locked = False
                Next
                dt.DeleteFor("")
            Next
        Else
            MessageBox.Show("你无权使用!")
        End If

    End Sub

    ''' <summary>
    ''' Same as the 采购 handler for 工业单据, with 业务类型 生产.
    ''' </summary>
    Public Sub Click_73121daa(ByVal e As RibbonButtonEventArgs)
        Vars!业务类型 = "生产"
        Vars!业务性质 = e.Button.Text
        Vars!单据名称 = Vars!业务类型 & e.Button.Text
        Vars!单据类型 = e.Button.Name

        DataTables("打印设置").LoadFilter = "[_Identify] is not null"
        DataTables("打印设置").Load

        Dim count As Integer = Tables("打印设置").Compute("count(项目名称)", "项目名称='" & e.Button.Name & "'")
        If count = 0 Then
            Dim r As Foxtable.Row = Tables("打印设置").AddNew()
            r!项目名称 = e.Button.Name
        End If
        Forms!工业单据.Open()
    End Sub

    ''' <summary>
    ''' Same again with 销售; Click_27bb3640, Click_b7858513 and Click_2d8830ea share this body and
    ''' differ only in the calling button.
    ''' </summary>
    Public Sub Click_7db8f1a3(ByVal e As RibbonButtonEventArgs)
        Vars!业务类型 = "销售"
        Vars!业务性质 = e.Button.Text
        Vars!单据名称 = Vars!业务类型 & e.Button.Text
        Vars!单据类型 = e.Button.Name

        DataTables("打印设置").LoadFilter = "[_Identify] is not null"
        DataTables("打印设置").Load

        Dim count As Integer = Tables("打印设置").Compute("count(项目名称)", "项目名称='" & e.Button.Name & "'")
        If count = 0 Then
            Dim r As Foxtable.Row = Tables("打印设置").AddNew()
            r!项目名称 = e.Button.Name
        End If
        Forms!工业单据.Open()
    End Sub

    Public Sub Click_b11c5cdd(ByVal e As RibbonButtonEventArgs)

        Vars!业务类型 = "采购"
        Vars!业务性质 = e.Button.Text
        Vars!单据名称 = Vars!业务类型 & e.Button.Text
        Vars!单据类型 = e.Button.Name

        DataTables("打印设置").LoadFilter = "[_Identify] is not null"
        DataTables("打印设置").Load

        Dim count As Integer = Tables("打印设置").Compute("count(项目名称)", "项目名称='" & e.Button.Name & "'")
        If count = 0 Then
            Dim r As Foxtable.Row = Tables("打印设置").AddNew()
            r!项目名称 = e.Button.Name
        End If
        Forms!工业单据.Open()
    End Sub

    Public Sub Click_27bb3640(ByVal e As RibbonButtonEventArgs)

        Vars!业务类型 = "销售"
        Vars!业务性质 = e.Button.Text
        Vars!单据名称 = Vars!业务类型 & e.Button.Text
        Vars!单据类型 = e.Button.Name

        DataTables("打印设置").LoadFilter = "[_Identify] is not null"
        DataTables("打印设置").Load

        Dim count As Integer = Tables("打印设置").Compute("count(项目名称)", "项目名称='" & e.Button.Name & "'")
        If count = 0 Then
            Dim r As Foxtable.Row = Tables("打印设置").AddNew()
            r!项目名称 = e.Button.Name
        End If
        Forms!工业单据.Open()
    End Sub

    ''' <summary>
    ''' The 其他 variant of the 工业单据 handlers; Click_b865cd1b has the same body.
    ''' </summary>
    Public Sub Click_670f0ecc(ByVal e As RibbonButtonEventArgs)

        Vars!业务类型 = "其他"
        Vars!业务性质 = e.Button.Text
        Vars!单据名称 = Vars!业务类型 & e.Button.Text
        Vars!单据类型 = e.Button.Name

        DataTables("打印设置").LoadFilter = "[_Identify] is not null"
        DataTables("打印设置").Load

        Dim count As Integer = Tables("打印设置").Compute("count(项目名称)", "项目名称='" & e.Button.Name & "'")
        If count = 0 Then
            Dim r As Foxtable.Row = Tables("打印设置").AddNew()
            r!项目名称 = e.Button.Name
        End If
        Forms!工业单据.Open()
    End Sub

    Public Sub Click_b7858513(ByVal e As RibbonButtonEventArgs)
        Vars!业务类型 = "销售"
        Vars!业务性质 = e.Button.Text
        Vars!单据名称 = Vars!业务类型 & e.Button.Text
        Vars!单据类型 = e.Button.Name

        DataTables("打印设置").LoadFilter = "[_Identify] is not null"
        DataTables("打印设置").Load

        Dim count As Integer = Tables("打印设置").Compute("count(项目名称)", "项目名称='" & e.Button.Name & "'")
        If count = 0 Then
            Dim r As Foxtable.Row = Tables("打印设置").AddNew()
            r!项目名称 = e.Button.Name
        End If
        Forms!工业单据.Open()
    End Sub

    Public Sub Click_be76a600(ByVal e As RibbonButtonEventArgs)
        Syscmd.Project.Users()
    End Sub

    ''' <summary>
    ''' This inventory handler does set 行业 to 工业, unlike the 工业单据 handlers, so a 工业单据 handler run
    ''' after it inherits 工业.
    ''' </summary>
    Public Sub Click_89f67663(ByVal e As RibbonButtonEventArgs)
        Vars!行业 = "工业"
        Vars!业务类型 = "存货"
        Vars!业务性质 = e.Button.Text
        Vars!单据名称 = Vars!业务类型 & e.Button.Text
        Vars!单据类型 = Vars!业务类型 & e.Button.Text

        DataTables("打印设置").LoadFilter = "[_Identify] is not null"
        DataTables("打印设置").Load

        Dim count As Integer = Tables("打印设置").Compute("count(项目名称)", "项目名称='" & e.Button.Name & "'")
        If count = 0 Then
            Dim r As Foxtable.Row = Tables("打印设置").AddNew()
            r!项目名称 = e.Button.Name
        End If
        Forms!工业存货余额表.Open()
    End Sub

    Public Sub MouseEnter_c56e7bbc(ByVal e As RibbonMenuButtonEventArgs)
        ' Reads the first row of 限制, so that table must have at least one row loaded or Rows(0)
        ' fails. Only the text 否 disables the 房产 menu; any other value enables it.
        If Tables("限制").Rows(0)("房产") = "否" Then
            e.MenuButton.Enabled = False
        Else
            e.MenuButton.Enabled = True
        End If
    End Sub

    Public Sub MouseEnter_2c2237c0(ByVal e As RibbonMenuButtonEventArgs)
        ' Same rule, applied to the 工业 column of that first 限制 row.
        If Tables("限制").Rows(0)("工业") = "否" Then
            e.MenuButton.Enabled = False
        Else
            e.MenuButton.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Ledger handlers reverse the concatenation: a caption T gives 单据名称 and 单据类型 equal to T
    ''' followed by "明细账", whereas the document handlers put 业务类型 first.
    ''' </summary>
    Public Sub Click_8e9d1007(ByVal e As RibbonButtonEventArgs)
        Vars!行业 = "房产"
        Vars!业务类型 = "明细账"
        Vars!业务性质 = e.Button.Text
        Vars!单据名称 = e.Button.Text & Vars!业务类型
        Vars!单据类型 = e.Button.Text & Vars!业务类型

        DataTables("打印设置").LoadFilter = "[_Identify] is not null"
        DataTables("打印设置").Load

        Dim count As Integer = Tables("打印设置").Compute("count(项目名称)", "项目名称='" & e.Button.Name & "'")
        If count = 0 Then
            Dim r As Foxtable.Row = Tables("打印设置").AddNew()
            r!项目名称 = e.Button.Name
        End If
        Forms!房产明细账.Open()
    End Sub

    Public Sub Click_fd9af90a(ByVal e As RibbonButtonEventArgs)
        Vars!行业 = "房产"
        Vars!业务类型 = "明细账"
        Vars!业务性质 = e.Button.Text
        Vars!单据名称 = e.Button.Text & Vars!业务类型
        Vars!单据类型 = e.Button.Text & Vars!业务类型

        DataTables("打印设置").LoadFilter = "[_Identify] is not null"
        DataTables("打印设置").Load

        Dim count As Integer = Tables("打印设置").Compute("count(项目名称)", "项目名称='" & e.Button.Name & "'")
        If count = 0 Then
            Dim r As Foxtable.Row = Tables("打印设置").AddNew()
            r!项目名称 = e.Button.Name
        End If
        Forms!房产明细账.Open()
    End Sub

    Public Sub Click_7dbccd77(ByVal e As RibbonButtonEventArgs)
        Forms!房产按揭.Open()
    End Sub
    Public Sub Click_bf2cf717(ByVal e As RibbonButtonEventArgs)
        Vars!行业 = "房产"
        Vars!业务类型 = "销售"
        Vars!业务性质 = e.Button.Text
        Vars!单据名称 = Vars!业务类型 & e.Button.Text
        Vars!单据类型 = Vars!业务类型 & e.Button.Text

        DataTables("打印设置").LoadFilter = "[_Identify] is not null"
        DataTables("打印设置").Load

        Dim count As Integer = Tables("打印设置").Compute("count(项目名称)", "项目名称='" & e.Button.Name & "'")
        If count = 0 Then
            Dim r As Foxtable.Row = Tables("打印设置").AddNew()
            r!项目名称 = e.Button.Name
        End If
        Forms!房产单据.Open()
    End Sub

    Public Sub Click_8fd453aa(ByVal e As RibbonButtonEventArgs)
        Forms!混凝土产量月报表.Open()
    End Sub


    Public Sub Click_f1f1c140(ByVal e As RibbonButtonEventArgs)
        Vars!行业 = "房产"
        Vars!业务类型 = "开发"
        Vars!业务性质 = e.Button.Text
        Vars!单据名称 = Vars!业务类型 & e.Button.Text
        Vars!单据类型 = Vars!业务类型 & e.Button.Text

        DataTables("打印设置").LoadFilter = "[_Identify] is not null"
        DataTables("打印设置").Load

        Dim count As Integer = Tables("打印设置").Compute("count(项目名称)", "项目名称='" & e.Button.Name & "'")
        If count = 0 Then
            Dim r As Foxtable.Row = Tables("打印设置").AddNew()
            r!项目名称 = e.Button.Name
        End If
        Forms!房产单据.Open()
    End Sub

    Public Sub Click_3be9dfd2(ByVal e As RibbonButtonEventArgs)
        Vars!行业 = "房产"
        Vars!业务类型 = "销售"
        Vars!业务性质 = e.Button.Text
        Vars!单据名称 = Vars!业务类型 & e.Button.Text
        Vars!单据类型 = Vars!业务类型 & e.Button.Text

        DataTables("打印设置").LoadFilter = "[_Identify] is not null"
        DataTables("打印设置").Load

        Dim count As Integer = Tables("打印设置").Compute("count(项目名称)", "项目名称='" & e.Button.Name & "'")
        If count = 0 Then
            Dim r As Foxtable.Row = Tables("打印设置").AddNew()
            r!项目名称 = e.Button.Name
        End If
        Forms!房产单据.Open()
    End Sub

    Public Sub Click_c14b2501(ByVal e As RibbonButtonEventArgs)
        Vars!行业 = "房产"
        Vars!业务类型 = "销售"
        Vars!业务性质 = e.Button.Text
        Vars!单据名称 = Vars!业务类型 & e.Button.Text
        Vars!单据类型 = Vars!业务类型 & e.Button.Text

        DataTables("打印设置").LoadFilter = "[_Identify] is not null"
        DataTables("打印设置").Load

        Dim count As Integer = Tables("打印设置").Compute("count(项目名称)", "项目名称='" & e.Button.Name & "'")
        If count = 0 Then
            Dim r As Foxtable.Row = Tables("打印设置").AddNew()
            r!项目名称 = e.Button.Name
        End If
        Forms!房产单据.Open()
    End Sub

    Public Sub Click_38a742c9(ByVal e As RibbonButtonEventArgs)
        Vars!行业 = "房产"
        Vars!业务类型 = "开发"
        Vars!业务性质 = e.Button.Text
        Vars!单据名称 = Vars!业务类型 & e.Button.Text
        Vars!单据类型 = Vars!业务类型 & e.Button.Text

        DataTables("打印设置").LoadFilter = "[_Identify] is not null"
        DataTables("打印设置").Load

        Dim count As Integer = Tables("打印设置").Compute("count(项目名称)", "项目名称='" & e.Button.Name & "'")
        If count = 0 Then
            Dim r As Foxtable.Row = Tables("打印设置").AddNew()
            r!项目名称 = e.Button.Name
        End If
        Forms!房产单据.Open()
    End Sub

    ''' <summary>
    ''' Forecast handlers key the 打印设置 row on Vars!单据类型 instead of the button Name, so with caption
    ''' T the row's 项目名称 is "开发" followed by T, and buttons with the same caption share one row.
    ''' </summary>
    Public Sub Click_b3b57aaf(ByVal e As RibbonButtonEventArgs)
        Vars!行业 = "房产"
        Vars!业务类型 = "开发"
        Vars!业务性质 = e.Button.Text
        Vars!单据名称 = Vars!业务类型 & e.Button.Text
        Vars!单据类型 = Vars!业务类型 & e.Button.Text

        DataTables("打印设置").LoadFilter = "[_Identify] is not null"
        DataTables("打印设置").Load

        Dim count As Integer = Tables("打印设置").Compute("count(项目名称)", "项目名称='" & Vars!单据类型 & "'")
        If count = 0 Then
            Dim r As Foxtable.Row = Tables("打印设置").AddNew()
            r!项目名称 = Vars!单据类型
        End If
        Forms!房产预测.Open()
    End Sub

    Public Sub Click_6dc8d8b8(ByVal e As RibbonButtonEventArgs)
        Vars!行业 = "房产"
        Vars!业务类型 = "开发"
        Vars!业务性质 = e.Button.Text
        Vars!单据名称 = Vars!业务类型 & e.Button.Text
        Vars!单据类型 = Vars!业务类型 & e.Button.Text

        DataTables("打印设置").LoadFilter = "[_Identify] is not null"
        DataTables("打印设置").Load

        Dim count As Integer = Tables("打印设置").Compute("count(项目名称)", "项目名称='" & Vars!单据类型 & "'")
        If count = 0 Then
            Dim r As Foxtable.Row = Tables("打印设置").AddNew()
            r!项目名称 = Vars!单据类型
        End If
        Forms!房产预测.Open()
    End Sub

    Public Sub Click_850f0b0b(ByVal e As RibbonButtonEventArgs)
        Vars!行业 = "房产"
        Vars!业务类型 = "开发"
        Vars!业务性质 = e.Button.Text
        Vars!单据名称 = Vars!业务类型 & e.Button.Text
        Vars!单据类型 = Vars!业务类型 & e.Button.Text

        DataTables("打印设置").LoadFilter = "[_Identify] is not null"
        DataTables("打印设置").Load

        Dim count As Integer = Tables("打印设置").Compute("count(项目名称)", "项目名称='" & Vars!单据类型 & "'")
        If count = 0 Then
            Dim r As Foxtable.Row = Tables("打印设置").AddNew()
            r!项目名称 = Vars!单据类型
        End If
        Forms!房产预测.Open()
    End Sub

    Public Sub Click_5ddac6c1(ByVal e As RibbonButtonEventArgs)
        Vars!行业 = "房产"
        Vars!业务类型 = "销售"
        Vars!业务性质 = e.Button.Text
        Vars!单据名称 = Vars!业务类型 & e.Button.Text
        Vars!单据类型 = Vars!业务类型 & e.Button.Text

        DataTables("打印设置").LoadFilter = "[_Identify] is not null"
        DataTables("打印设置").Load

        Dim count As Integer = Tables("打印设置").Compute("count(项目名称)", "项目名称='" & e.Button.Name & "'")
        If count = 0 Then
            Dim r As Foxtable.Row = Tables("打印设置").AddNew()
            r!项目名称 = e.Button.Name
        End If
        Forms!房产单据.Open()
    End Sub

    Public Sub Click_4bb93584(ByVal e As RibbonButtonEventArgs)
        Vars!行业 = "房产"
        ' 房产交房 is closed before the Vars are rewritten, so the Open at the end always runs on a
        ' closed form rather than on one left from the previous click.
        If Forms!房产交房.Opened Then
            Forms!房产交房.Close()
        End If
        Vars!业务类型 = "销售"
        Vars!业务性质 = e.Button.Text
        Vars!单据名称 = Vars!业务类型 & e.Button.Text
        Vars!单据类型 = e.Button.Name

        DataTables("打印设置").LoadFilter = "[_Identify] is not null"
        DataTables("打印设置").Load

        Dim count As Integer = Tables("打印设置").Compute("count(项目名称)", "项目名称='" & e.Button.Name & "'")
        If count = 0 Then
            Dim r As Foxtable.Row = Tables("打印设置").AddNew()
            r!项目名称 = e.Button.Name
        End If
        Forms!房产交房.Open()
    End Sub

    Public Sub Click_0fd6eeeb(ByVal e As RibbonButtonEventArgs)
        Vars!行业 = "房产"
        If Forms!房产交房.Opened Then
            Forms!房产交房.Close()
        End If
        ' Same as Click_4bb93584 with 业务类型 开发; both key 单据类型 and the 打印设置 row on the button's
        ' Name.
        Vars!业务类型 = "开发"
        Vars!业务性质 = e.Button.Text
        Vars!单据名称 = Vars!业务类型 & e.Button.Text
        Vars!单据类型 = e.Button.Name

        DataTables("打印设置").LoadFilter = "[_Identify] is not null"
        DataTables("打印设置").Load

        Dim count As Integer = Tables("打印设置").Compute("count(项目名称)", "项目名称='" & e.Button.Name & "'")
        If count = 0 Then
            Dim r As Foxtable.Row = Tables("打印设置").AddNew()
            r!项目名称 = e.Button.Name
        End If
        Forms!房产交房.Open()
    End Sub

    Public Sub Click_ee860683(ByVal e As RibbonButtonEventArgs)
        Vars!行业 = "房产"
        Vars!业务类型 = "开发"
        Vars!业务性质 = e.Button.Text
        Vars!单据名称 = Vars!业务类型 & e.Button.Text
        Vars!单据类型 = Vars!业务类型 & e.Button.Text

        DataTables("打印设置").LoadFilter = "[_Identify] is not null"
        DataTables("打印设置").Load

        Dim count As Integer = Tables("打印设置").Compute("count(项目名称)", "项目名称='" & Vars!单据类型 & "'")
        If count = 0 Then
            Dim r As Foxtable.Row = Tables("打印设置").AddNew()
            r!项目名称 = Vars!单据类型
        End If
        Forms!房产预测.Open()
    End Sub

    Public Sub Click_e577ae00(ByVal e As RibbonButtonEventArgs)
        Vars!行业 = "房产"
        Vars!业务类型 = "开发"
        Vars!业务性质 = e.Button.Text
        Vars!单据名称 = Vars!业务类型 & e.Button.Text
        Vars!单据类型 = Vars!业务类型 & e.Button.Text

        DataTables("打印设置").LoadFilter = "[_Identify] is not null"
        DataTables("打印设置").Load

        Dim count As Integer = Tables("打印设置").Compute("count(项目名称)", "项目名称='" & e.Button.Name & "'")
        If count = 0 Then
            Dim r As Foxtable.Row = Tables("打印设置").AddNew()
            r!项目名称 = e.Button.Name
        End If
        Forms!房产单据.Open()
    End Sub

    Public Sub Click_6f8ccd77(ByVal e As RibbonButtonEventArgs)
        Vars!行业 = "房产"
        Vars!业务类型 = "明细账"
        Vars!业务性质 = e.Button.Text
        ' Same ledger concatenation as Click_8e9d1007, caption first and then 明细账.
        Vars!单据名称 = e.Button.Text & Vars!业务类型
        Vars!单据类型 = e.Button.Text & Vars!业务类型

        DataTables("打印设置").LoadFilter = "[_Identify] is not null"
        DataTables("打印设置").Load

        Dim count As Integer = Tables("打印设置").Compute("count(项目名称)", "项目名称='" & e.Button.Name & "'")
        If count = 0 Then
            Dim r As Foxtable.Row = Tables("打印设置").AddNew()
            r!项目名称 = e.Button.Name
        End If
        Forms!房产明细账.Open()
    End Sub


    Public Sub Click_d09ef2d1(ByVal e As RibbonButtonEventArgs)
        Forms!地块名称.Open()
    End Sub

    Public Sub Click_f26de915(ByVal e As RibbonButtonEventArgs)
        Vars!窗口名称 = e.Button.Text
        ' The form opens before Vars!filter is read, so a filter stored while 窗口名称 opens is the
        ' one used when 计量单位 is reloaded.
        Forms!窗口名称.Open()
        DataTables!计量单位.LoadFilter = Vars!filter
        DataTables!计量单位.Load()
    End Sub

    Public Sub Click_d4a713fe(ByVal e As RibbonButtonEventArgs)
        ' The 表结构 form opens only for 开发者; other users get no response.
        If User.Name = "开发者" Then
            Forms!表结构.Open()
        End If
    End Sub

    Public Sub Click_892a8e79(ByVal e As RibbonButtonEventArgs)
        Forms!单位性质.Open()
    End Sub

    Public Sub Click_b865cd1b(ByVal e As RibbonButtonEventArgs)
        Vars!业务类型 = "其他"
        Vars!业务性质 = e.Button.Text
        Vars!单据名称 = Vars!业务类型 & e.Button.Text
        Vars!单据类型 = e.Button.Name

        DataTables("打印设置").LoadFilter = "[_Identify] is not null"
        DataTables("打印设置").Load

        Dim count As Integer = Tables("打印设置").Compute("count(项目名称)", "项目名称='" & e.Button.Name & "'")
        If count = 0 Then
            Dim r As Foxtable.Row = Tables("打印设置").AddNew()
            r!项目名称 = e.Button.Name
        End If
        Forms!工业单据.Open()
    End Sub

    ''' <summary>
    ''' Counterpart of Click_b7500380: hides every table, again only for 开发者.
    ''' </summary>
    Public Sub Click_08962ac1(ByVal e As RibbonButtonEventArgs)
        If User.Name = "开发者" Then
            For Each tb As Table In Tables
                tb.Visible = False
            Next
        Else
            MessageBox.Show("你无权使用!")
        End If

    End Sub

    Public Sub Click_98624700(ByVal e As RibbonButtonEventArgs)
        Forms!存货类别.Open()
    End Sub


    Public Sub Click_2d8830ea(ByVal e As RibbonButtonEventArgs)
        Vars!业务类型 = "销售"
        Vars!业务性质 = e.Button.Text
        Vars!单据名称 = Vars!业务类型 & e.Button.Text
        Vars!单据类型 = e.Button.Name

        DataTables("打印设置").LoadFilter = "[_Identify] is not null"
        DataTables("打印设置").Load

        Dim count As Integer = Tables("打印设置").Compute("count(项目名称)", "项目名称='" & e.Button.Name & "'")
        If count = 0 Then
            Dim r As Foxtable.Row = Tables("打印设置").AddNew()
            r!项目名称 = e.Button.Name
        End If
        Forms!工业单据.Open()
    End Sub

    Public Sub Click_23d6df33(ByVal e As RibbonButtonEventArgs)
        If User.Name = "开发者" Then
            ' Adds a data column only for 开发者; other users get no response.
            Syscmd.Column.AddDataColumn()
        End If
    End Sub

    Public Sub Click_702c6887(ByVal e As RibbonButtonEventArgs)
        If User.Name = "开发者" Then
            ' SendKeys types Ctrl+Shift+F12 and then the letter y as two separate sends, into
            ' whichever window has focus at each moment.
            SendKeys.Send("^+{F12}")
            SendKeys.Send("y")
        Else
            MessageBox.Show("你无权使用!")
        End If
    End Sub


    Public Sub Click_785f69c0(ByVal e As RibbonButtonEventArgs)
        If User.Name = "开发者" Then
            Syscmd.Project.DesignRibbonMenu()
        Else
            MessageBox.Show("你无权使用!")
        End If
    End Sub

    Public Sub Click_703ba4a1(ByVal e As RibbonButtonEventArgs)
        If User.Name = "开发者" Then
            Syscmd.Filter.Advanced()
        End If
    End Sub

    Public Sub Click_fa3fa845(ByVal e As RibbonButtonEventArgs)
        Syscmd.Project.Update()
    End Sub

    ''' <summary>
    ''' Logs the current user out. It loads only the 日志 rows for this user on this computer and
    ''' clears 在线用户 on the first match. It then appends a 退出 record and saves.
    ''' </summary>
    Public Sub Click_7b87aef4(ByVal e As RibbonButtonEventArgs)
        Dim dr As DataRow
        Dim dt As DataTable = DataTables("日志")
        ' Single quotes in the user and computer names are doubled so such names still form a
        ' valid filter; the same expression is repeated for Find below.
        dt.LoadFilter = "[在线用户] = '" & Replace(User.Name, "'", "''") & "' and [计算机名称]='" & Replace(SysInfo.ComputerName, "'", "''") & "'"
        dt.Load()
        ' Find returns at most one row, so if several online rows exist for this user and
        ' computer, only the first is cleared.
        dr = DataTables("日志").Find("[在线用户] = '" & Replace(User.Name, "'", "''") & "' and [计算机名称]='" & Replace(SysInfo.ComputerName, "'", "''") & "'")
        If Not dr Is Nothing Then
            Dim p As Integer
            ' FindRow gives the row's position in the displayed table, or a negative value when
            ' the row is not shown there, which is why Position is set only for p >= 0.
            p = Tables("日志").FindRow(dr)
            If p >= 0 Then
                Tables("日志").Position = p
            End If
            dr("在线用户") = ""           '将用户退出置成功
        End If


        '机器名+在线用户作为登录在线的标志
        dr = DataTables("日志").AddNew
        dr("计算机名称") = SysInfo.ComputerName
        ' The status text is the user name immediately followed by 退出; 在线用户 is not filled on this
        ' new row, so it does not match the filter above on a later logout.
        dr("日志状态") = "" & User.Name & "退出"
        dr("时间") = Date.Now
        ' One Save writes both the cleared 在线用户 on the matched row and the new log row.
        DataTables("日志").Save()
    End Sub

    Public Sub Click_2bbe907e(ByVal e As RibbonButtonEventArgs)
        If User.Name = "开发者" Then
            Syscmd.Project.ModifyProperty()
        Else
            MessageBox.Show("你无权使用!")
        End If
    End Sub

    Public Sub Click_35facb2a(ByVal e As RibbonButtonEventArgs)
        If User.Name = "开发者" Then
            ' Same gate as the other developer commands, but the message says the user is not 开发者.
            Forms!授权计算机.Open()
        Else
            MessageBox.Show("你不是开发者,无权使用!")
        End If
    End Sub

    Public Sub Click_9a1c1be6(ByVal e As RibbonButtonEventArgs)
        Vars!行业 = "房产"
        Vars!业务类型 = "开发"
        Vars!业务性质 = e.Button.Text
        Vars!单据名称 = Vars!业务类型 & e.Button.Text
        Vars!单据类型 = Vars!业务类型 & e.Button.Text

        DataTables("打印设置").LoadFilter = "[_Identify] is not null"
        DataTables("打印设置").Load

        Dim count As Integer = Tables("打印设置").Compute("count(项目名称)", "项目名称='" & Vars!单据类型 & "'")
        If count = 0 Then
            Dim r As Foxtable.Row = Tables("打印设置").AddNew()
            r!项目名称 = Vars!单据类型
        End If
        ' Open without parentheses is the same call as Open() in the other handlers.
        Forms!房产预测.Open
    End Sub

    Public Sub Click_5bc03c8a(ByVal e As RibbonButtonEventArgs)
        ' Same caption-through-Vars pattern as Click_4abe407a, opening the form literally named
        ' 窗口名称.
        Vars!窗口名称 = e.Button.Text
        Forms!窗口名称.Open()
    End Sub

    Public Sub Click_e2461e56(ByVal e As RibbonButtonEventArgs)
        Vars!窗口名称 = e.Button.Text
        Forms!窗口名称.Open()
    End Sub

    Public Sub Click_0082e0bc(ByVal e As RibbonButtonEventArgs)
        Vars!行业 = "工业"
        Vars!业务类型 = "存货"
        Vars!业务性质 = e.Button.Text
        Vars!单据名称 = Vars!业务类型 & e.Button.Text
        ' Same as Click_89f67663, but it opens 工业存货明细账 instead of the balance form.
        Vars!单据类型 = Vars!业务类型 & e.Button.Text

        DataTables("打印设置").LoadFilter = "[_Identify] is not null"
        DataTables("打印设置").Load

        Dim count As Integer = Tables("打印设置").Compute("count(项目名称)", "项目名称='" & e.Button.Name & "'")
        If count = 0 Then
            Dim r As Foxtable.Row = Tables("打印设置").AddNew()
            r!项目名称 = e.Button.Name
        End If
        Forms!工业存货明细账.Open()
    End Sub

    Public Sub Click_0157f28f(ByVal e As RibbonButtonEventArgs)
        Vars!行业 = "房产"
        Vars!业务类型 = "销售"
        Vars!业务性质 = e.Button.Text
        Vars!单据名称 = Vars!业务类型 & e.Button.Text
        Vars!单据类型 = Vars!业务类型 & e.Button.Text

        DataTables("打印设置").LoadFilter = "[_Identify] is not null"
        DataTables("打印设置").Load

        Dim count As Integer = Tables("打印设置").Compute("count(项目名称)", "项目名称='" & e.Button.Name & "'")
        If count = 0 Then
            Dim r As Foxtable.Row = Tables("打印设置").AddNew()
            r!项目名称 = e.Button.Name
        End If
        Forms!房产单据.Open()
    End Sub

    Public Sub Click_040fdbf3(ByVal e As RibbonButtonEventArgs)
        Vars!行业 = "房产"
        Vars!业务类型 = "开发"
        Vars!业务性质 = e.Button.Text
        Vars!单据名称 = Vars!业务类型 & e.Button.Text
        Vars!单据类型 = Vars!业务类型 & e.Button.Text

        DataTables("打印设置").LoadFilter = "[_Identify] is not null"
        DataTables("打印设置").Load

        ' Another forecast handler keyed on Vars!单据类型 like Click_b3b57aaf, opening 房产预测.
        Dim count As Integer = Tables("打印设置").Compute("count(项目名称)", "项目名称='" & Vars!单据类型 & "'")
        If count = 0 Then
            Dim r As Foxtable.Row = Tables("打印设置").AddNew()
            r!项目名称 = Vars!单据类型
        End If
        Forms!房产预测.Open()
    End Sub

    Public Sub Click_1986facb(ByVal e As RibbonButtonEventArgs)
        Forms!房产名称.Open()
    End Sub

    Public Sub Click_25941bd3(ByVal e As RibbonButtonEventArgs)
        Vars!行业 = "房产"
        Vars!业务类型 = "明细账"
        Vars!业务性质 = e.Button.Text
        Vars!单据名称 = e.Button.Text & Vars!业务类型
        ' Ledger handler with the caption placed before 明细账, opening 房产明细账.
        Vars!单据类型 = e.Button.Text & Vars!业务类型

        DataTables("打印设置").LoadFilter = "[_Identify] is not null"
        DataTables("打印设置").Load

        Dim count As Integer = Tables("打印设置").Compute("count(项目名称)", "项目名称='" & e.Button.Name & "'")
        If count = 0 Then
            Dim r As Foxtable.Row = Tables("打印设置").AddNew()
            r!项目名称 = e.Button.Name
        End If
        Forms!房产明细账.Open()
    End Sub

    Public Sub Click_29cb6b46(ByVal e As RibbonButtonEventArgs)
        If User.Name = "开发者" Then
            Syscmd.Table.ModifyProperty()
        Else
            MessageBox.Show("你无权使用!")
        End If
    End Sub

    Public Sub Click_485c4a15(ByVal e As RibbonButtonEventArgs)
        If User.Name = "开发者" Then
            Syscmd.Project.FormDesigner()
        Else
            MessageBox.Show("你无权使用!")
        End If
    End Sub

    Public Sub Click_a75476c7(ByVal e As RibbonButtonEventArgs)
        If User.Name = "开发者" Then
            ' Like the other design commands, Redirect runs only for 开发者 and shows "你无权使用!"
            ' otherwise.
            Syscmd.Project.Redirect()
        Else
            MessageBox.Show("你无权使用!")
        End If
    End Sub

    Public Sub Click_add30dfb(ByVal e As RibbonButtonEventArgs)

    End Sub

    Public Sub Click_e2d37cc6(ByVal e As RibbonButtonEventArgs)
        Vars!业务类型 = "生产"
        Vars!业务性质 = e.Button.Text
        Vars!单据名称 = Vars!业务类型 & e.Button.Text
        ' Same body as Click_73121daa: 业务类型 生产, with 单据类型 and the 打印设置 key both taken from the
        ' button's Name.
        Vars!单据类型 = e.Button.Name

        DataTables("打印设置").LoadFilter = "[_Identify] is not null"
        DataTables("打印设置").Load

        Dim count As Integer = Tables("打印设置").Compute("count(项目名称)", "项目名称='" & e.Button.Name & "'")
        If count = 0 Then
            Dim r As Foxtable.Row = Tables("打印设置").AddNew()
            r!项目名称 = e.Button.Name
        End If
        Forms!工业单据.Open()
    End Sub

    Public Sub Click_f09e40fb(ByVal e As RibbonButtonEventArgs)
        ' Only 开发者 may open 公司名称; the message names this specific action instead of the generic
        ' refusal.
        If User.Name = "开发者" Then
            Forms!公司名称.Open()
        Else
            MessageBox.Show("你不是开发,不能增加公司名称!")
        End If
    End Sub
End Module
