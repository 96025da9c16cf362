' Event handlers for Foxtable forms and controls, each tied to its event by its suffixed name,
' that pass state through the global Vars dictionary instead of parameters. Buttons set
' Vars("窗口名称") and then open a form, whose AfterLoad reads it together with Vars("filter") and
' Vars("外部数据源") to query, fill "临时表" and set up the "_table1" grid. Other handlers expect Vars
' keys such as "编辑表", "录入表", "父表t", "父表dt" and "子表dt" to already hold tables. Option Compare Text
' makes string comparisons in this file, including Like, case-insensitive.
Option Compare Text

Imports Foxtable
Imports Foxtable.GlobalProperties

Partial Public Module UserCode

    Public Sub Click_b7e28f6d(e As Foxtable.ControlEventArgs)
        '控件 Button1 的 Click 事件执行的代码
        Dim dt As Foxtable.DataTable = GlobalProperties.DataTables(e.Form.Name)
        ' Rows whose value in the column named after the form contains both "个" and "体" are
        ' deleted before the duplicate check, so they are neither counted nor kept.
        dt.DeleteFor("" + e.Form.Name + " Like '%个%' and " + e.Form.Name + " like '%体%'")
        Dim uniqueCount As Integer = 0
        ' Duplicates are found by comparing the number of distinct values with the row count: 5
        ' rows holding 4 distinct values gives 5 <> 4, and the add is refused.
        Dim lst As List(Of String) = dt.GetUniqueValues("", e.Form.Name)
        For Each v As String In lst
            uniqueCount += 1
        Next
        If dt.DataRows.Count <> uniqueCount Then
            MessageBox.Show("" + e.Form.Name + "重复,不能增加!")
            Return
        End If
        ' A row is added to the grid only after the check passes.
        Dim dr As Row = Tables(e.Form.Name & "_table1").AddNew
        Tables("单位名称").Position = Tables(e.Form.Name & "_table1").Rows.count
    End Sub

    Public Sub AfterLoad_b8179be2(e As Foxtable.FormEventArgs)
        '窗口 主窗口Form 的 AfterLoad 事件执行的代码
        Dim qt As Table = Tables("" + e.Form.Name + "_table1")
        ' These Vars entries let other handlers reach this grid and both window names; "录入窗口"
        ' copies the name set by the button that opened this form.
        Vars("查询表") = qt
        Vars("录入窗口") = Vars("窗口名称")
        Vars("查询窗口") = e.Form.Name
        DataTables("临时表").DeleteFor("")
        Dim com As New Foxtable.SQLCommand
        ' ConnectionName is set only when Vars("外部数据源") matches a defined connection's name;
        ' otherwise it stays unset.
        For Each conn As Connection In GlobalProperties.Connections
            If Vars("外部数据源") = conn.Name Then
                com.ConnectionName = Vars("外部数据源")
            End If
        Next
        ' Both branches select from the table named by Vars("窗口名称"), and Vars("filter") is
        ' inserted unchanged as the whole where clause, so it must already be valid condition
        ' text.
        If Vars("窗口名称") = "合同名称" Then
            com.CommandText = "Select * From {合同名称} where " & Vars("filter") & ""

        Else
            com.CommandText = "Select * From {" & Vars("窗口名称") & "} where " & Vars("filter") & ""
        End If
        Dim dt As Foxtable.DataTable = com.ExecuteReader()
        ' The Filler copies the column named by Vars("窗口名称") from the query result into the column
        ' of the same name in 临时表.
        Dim fl As New Filler()
        fl.SourceTable = dt
        fl.SourceCols = Vars("窗口名称")
        fl.DataTable = DataTables("临时表")
        fl.DataCols = Vars("窗口名称")
        fl.Fill()
        ' The grid is bound to the DataTable named by the window variable, not to 临时表.
        qt.DataSource = DataTables(Vars("窗口名称"))
        For Each c As Col In qt.Cols
            ' Not (A = False OrElse B = False) equals A And B. A column is hidden only when its
            ' name contains the window name and is longer than it. For window "单位名称", column
            ' "单位名称编号" is hidden, while "单位名称" itself stays visible.
            If Not (c.Name Like "*" & Vars("窗口名称") & "*" = False OrElse c.Name.Length > Vars("窗口名称").length = False) Then
                c.Visible = False
            End If
        Next

        ' These columns are shown again after the loop. 公司名称 and 事业部 are hidden for every window.
        If Vars("窗口名称") = "单位名称" Then
            qt.Cols("地区名称").Visible = True
        End If

        If Vars("窗口名称") = "合同名称" Then
            qt.Cols("单位名称").Visible = True
        End If
        qt.Cols("公司名称").Visible = False

        qt.Cols("事业部").Visible = False '令"事业部"列不可见
        qt.AutoSizeCols(2)

    End Sub

    ''' <summary>
    ''' Works with the refill in AfterLoad, so 临时表 carries no rows over from one opening to the
    ''' next.
    ''' </summary>
    Public Sub BeforeClose_b8179be2(e As Foxtable.FormEventArgs)
        '窗口 主窗口Form 的 BeforeClose 事件执行的代码
        DataTables("临时表").DataRows.Clear(True)

    End Sub

    ''' <summary>
    ''' Remove(0, 3) drops the first three characters and throws if the form name is shorter. Runs
    ''' on every tick, so these Vars keep pointing at this form while its timer runs.
    ''' </summary>
    Public Sub TimerTick_b8179be2(e As Foxtable.FormEventArgs)
        '窗口 主窗口Form 的 TimerTick 事件执行的代码
        Vars("编辑名称") = e.Form.Name.Remove(0, 3)
        Vars("查询窗口") = e.Form.Name
    End Sub

    Public Sub Click_b858144f(e As Foxtable.ControlEventArgs)
        '控件 Button6 的 Click 事件执行的代码
        For Each dr As Row In Vars("编辑表").Rows
            For Each col As Col In Vars("编辑表").cols
                ' The first empty visible cell in any row stops the save, so nothing is saved
                ' until every shown field is filled.
                If dr.IsNull(col.Name) AndAlso col.Visible = True Then
                    MessageBox.Show(col.Name + "为空,保存失败!")
                    Return
                End If
            Next
        Next
        ' Only 部门名称 is saved here, whichever table Vars("编辑表") holds.
        DataTables("部门名称").Save()
        MessageBox.Show("保存成功!")
    End Sub

    Public Sub Click_b88ae6d3(e As Foxtable.ControlEventArgs)
        '控件 Button7 的 Click 事件执行的代码
        Syscmd.Edit.Undo()
    End Sub

    Public Sub TextChanged_b8ef123d(e As Foxtable.ControlEventArgs)
        '控件 月名称 的 TextChanged 事件执行的代码
        With Vars("父表dt")
            ' Single quotes are doubled so a quote in 单据类型 or in the year or month text can't end
            ' the literal. 录入年月 must equal the year text followed directly by the month text.
            ' Vars("filter") is appended unescaped.
            .LoadFilter = "[单据类型] = '" & Replace(Vars("单据类型") & "", "'", "''") & "' and " & Vars("filter") & " And [录入年月]='" & Replace(e.Form.Controls("年").text & "", "'", "''") & "" & Replace(e.Form.Controls("月").text & "", "'", "''") & "'"
            .Load()
        End With
        ' Sorting after the load keeps documents ordered by 单据编号.
        Vars("父表t").sort = "单据编号"

    End Sub


    Public Sub Click_ba17f2c0(e As Foxtable.ControlEventArgs)
        '控件 Button5 的 Click 事件执行的代码
        Vars("窗口名称") = "单位名称"
        ' The variable is set before Open so the opened form's AfterLoad can read it.
        Forms("变量_单位名称").Open()
    End Sub

    Public Sub TextChanged_bac52d28(e As Foxtable.ControlEventArgs)
        '控件 var_用户分组 的 TextChanged 事件执行的代码
        With DataTables("用户管理")
            ' Only users matching both the company and the group text are loaded, with quotes
            ' escaped as above.
            .LoadFilter = "[公司名称] = '" & Replace(e.Form.Controls("公司名称").text & "", "'", "''") & "' and [用户分组] = '" & Replace(e.Form.Controls("用户分组").text & "", "'", "''") & "'"
            .Load()
        End With
    End Sub

    Public Sub Click_bbd0a2fd(e As Foxtable.ControlEventArgs)
        '控件 Button3 的 Click 事件执行的代码
        Dim tbl As Foxtable.Table = Vars("录入表")
        ' Data rows start below the header rows. c advances only for visible columns, so visible
        ' columns 0 and 2 land in sheet columns 0 and 1 with no gap.
        Dim header As Integer = tbl.HeaderRows
        Dim book As New Foxtable.XLS.Book
        Dim sheet As Foxtable.XLS.Sheet = book.Sheets(0)
        tbl.CreateSheetHeader(sheet, 0, 0, True)
        Dim c As Integer
        For j As Integer = 0 To tbl.Cols.Count - 1
            If tbl.Cols(j).Visible = True Then
                For i As Integer = 0 To tbl.Rows.Count - 1
                    sheet(i + header, c).Value = tbl(i, j)
                Next
                c += 1
            End If
        Next
        ' The fixed path's directory must exist for the save. The same file is then started as a
        ' process.
        book.Save("c:\reports\test.xls")
        '打开Excel文件
        Dim proc As New Foxtable.Process
        proc.File = "c:\reports\test.xls"
        proc.Start()
    End Sub

    Public Sub Click_bc1130c7(e As Foxtable.ControlEventArgs)
        '控件 查询 的 Click 事件执行的代码
        If Vars("年") = Nothing Then
            MessageBox.Show("选择年!")
            Return
        ElseIf Vars("月") = Nothing Then
            MessageBox.Show("选择月!")
            Return
        End If
        ' This only warns; the save still goes on.
        If Vars("父表t").Rows.count = 1 Then
            MessageBox.Show("本月只有一张单据")
        End If
        ' The first empty cell that is both visible and editable stops the handler before either
        ' save.
        For Each dr As Row In Vars("录入表")
            For Each cl As Col In Vars("录入表").cols
                If cl.Visible And dr.IsNull(cl.Name) = True AndAlso cl.AllowEdit = True Then
                    MessageBox.Show(cl.Name + "为空")
                    Return
                End If
            Next
        Next
        ' The parent table is saved before the child table.
        Vars("父表dt").Save()
        Vars("子表dt").Save()
        Dim drt As Row = Vars("父表t").current
        If drt Is Nothing = False Then
            ' The position jumps to the last row, so with 3 rows it becomes 2. Child rows are then
            ' loaded for that last 单据编号, not for the row that was current before.
            Vars("父表t").Position = Vars("父表t").Rows.Count - 1
            drt = Vars("父表t").current
            With Vars("子表dt")
                .LoadFilter = "[单据编号] = '" & Replace(drt("单据编号") & "", "'", "''") & "' and " & Vars("filter") & ""
                .Load()
            End With
        Else
            MessageBox.Show("本期无数据可查")
        End If

    End Sub

    ''' <summary>
    ''' Same export as Click_bbd0a2fd.
    ''' </summary>
    Public Sub Click_bc5b0509(e As Foxtable.ControlEventArgs)
        '控件 Button3 的 Click 事件执行的代码
        Dim tbl As Foxtable.Table = Vars("录入表")
        Dim header As Integer = tbl.HeaderRows
        Dim book As New Foxtable.XLS.Book
        Dim sheet As Foxtable.XLS.Sheet = book.Sheets(0)
        tbl.CreateSheetHeader(sheet, 0, 0, True)
        Dim c As Integer
        For j As Integer = 0 To tbl.Cols.Count - 1
            If tbl.Cols(j).Visible = True Then
                For i As Integer = 0 To tbl.Rows.Count - 1
                    sheet(i + header, c).Value = tbl(i, j)
                Next
                c += 1
            End If
        Next
        book.Save("c:\reports\test.xls")
        '打开Excel文件
        Dim proc As New Foxtable.Process
        proc.File = "c:\reports\test.xls"
        proc.Start()
    End Sub

    Public Sub Click_bc72a796(e As Foxtable.ControlEventArgs)
        '控件 Button5 的 Click 事件执行的代码
        Vars("窗口名称") = "科目名称"
        Forms("变量_窗口名称").Open()
        ' Runs after Open returns and strips trailing "\" characters from the stored 科目名称.
        Vars("科目名称") = Vars("科目名称").Trimend("\")
    End Sub

    Public Sub Click_bca0c962(e As Foxtable.ControlEventArgs)
        '控件 Button9 的 Click 事件执行的代码
        If Vars("父表t").current Is Nothing = False Then
            ' Clears 作废 on the current row and hides its control. Nothing happens when there is no
            ' current row.
            Vars("父表t").current("作废") = Nothing
            e.Form.Controls("作废").visible = False
        End If

    End Sub

    Public Sub AfterLoad_bd48b6ac(e As Foxtable.FormEventArgs)
        '窗口 主窗口 的 AfterLoad 事件执行的代码
        Dim n As String = e.Form.Name.Remove(0, 3)
        DataTables(n).LoadFilter = Vars("filter")
        DataTables(n).Load()

        With CType(e.Form.Controls("TreeView1"), Foxtable.WinForm.TreeView)
            Dim dt As Foxtable.DataTable = DataTables(n)
            ' Nodes are built from column n by splitting on "\". The first loop names each node
            ' after the row whose value equals its FullPath. The second loop uses those names to
            ' show 标题. Nodes with no matching row keep their defaults.
            .CreateTree(n, n, "\")
            For Each node As Foxtable.WinForm.TreeNode In .AllNodes
                Dim dr As Foxtable.DataRow = dt.Find("" + n + " = '" + node.FullPath + "'")
                If dr Is Nothing = False Then
                    node.Name = dr(n)
                End If
            Next
            For Each node As Foxtable.WinForm.TreeNode In .AllNodes
                Dim dr As Foxtable.DataRow = dt.Find("" + n + "= '" + node.Name + "'")
                If dr Is Nothing = False Then
                    node.Text = dr("标题")
                End If
            Next
        End With
    End Sub


    Public Sub Click_bdc5d1ad(e As Foxtable.ControlEventArgs)
        '控件 Button7 的 Click 事件执行的代码
        With CType(e.Form.Controls("权限设置"), Foxtable.WinForm.CheckedListBox)

            ' Each item is checked, and the column of the same name in the first row of 用户管理 is
            ' set True. This needs at least one row and one column per item.
            For i As Integer = 0 To .Items.Count - 1
                .SetItemChecked(i, True)
                Dim r As Row = Tables("用户管理").Rows(0)
                r.Item(.Items(i)) = True
            Next
        End With
    End Sub

    Public Sub Click_bf950c40(e As Foxtable.ControlEventArgs)
        '控件 var_科目口底 的 Click 事件执行的代码
        With Tables("" + e.Form.Name + "_table1")
            If e.Form.Controls("辅助核算").checked = True Then
                .Cols("辅助单位").Visible = True
                .Cols("辅助数量").Visible = True
            Else
                .Cols("辅助单位").Visible = False
                .Cols("辅助数量").Visible = False
            End If

        End With
    End Sub

    Public Sub Click_c045b2d4(e As Foxtable.ControlEventArgs)
        '控件 Button4 的 Click 事件执行的代码

    End Sub

    Public Sub Click_c073674c(e As Foxtable.ControlEventArgs)
        '控件 Button8 的 Click 事件执行的代码
        Syscmd.Edit.Redo()
    End Sub

    Public Sub Click_c10efe08(e As Foxtable.ControlEventArgs)
        '控件 Button1 的 Click 事件执行的代码
        Dim dt As Foxtable.DataTable = GlobalProperties.DataTables(Vars("窗口名称"))
        ' Same as Click_b7e28f6d, except the table comes from Vars("窗口名称") and the new row goes to
        ' Vars("编辑表").
        DataTables(Vars("窗口名称")).deletefor("" & Vars("窗口名称") & " Like '%个%' and " & Vars("窗口名称") & " like '%体%'")
        Dim uniqueCount As Integer = 0
        Dim lst As List(Of String) = dt.GetUniqueValues("", Vars("窗口名称"))
        For Each v As String In lst
            uniqueCount += 1
        Next
        If dt.DataRows.Count <> uniqueCount Then
            MessageBox.Show("" & Vars("窗口名称") & "重复,不能增加!")
            Return
        End If
        Dim dr As Row = Vars("编辑表").AddNew
    End Sub

End Module
