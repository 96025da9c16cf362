Option Compare Text
Imports Foxtable

Partial Public Module UserCode

#Region " 表窗口代码 "

    '================================================================================
    ' 表窗口加载后将调用此函数，请在此函数中添加自己的代码。
    ' 参数e中包含的常用对象：
    ' e.Form            当前窗体
    ' e.Form.CurrentRow 当前行
    ' e.Form.CurrentTable 当前表
    ' e.Form.CurrentCol 当前列
    ' e.Form.CurrentCell 当前单元格
    ' e.Form.Table.DataTable 当前表所关联的数据表
    '================================================================================
    Public Sub AfterLoad_286e72fa(ByVal e As FormEventArgs)
        Dim dt As Foxtable.DataTable, filler As Foxtable.Filler
        Dim cmd As New SQLCommand, fields As String
        Dim t As Table, c As Col, con As Connection
        DataTables("临时表").DeleteFor("")
        Vars.Var("录入表") = Tables(e.Form.Name + "_table1")
        Vars.Var("录入窗口") = e.Form.Name
        ' The first 4 characters of the form name are dropped. For a form named "ABCD存货代码" this
        ' gives "存货代码" here and "存货名称" as 编辑名称.
        Vars.Var("编辑名称") = e.Form.Name.Remove(0, 4).Replace("代码", "名称") '显示代码的窗口名
        Vars.Var("编辑代码") = e.Form.Name.Remove(0, 4)

        t = Tables(e.Form.Name + "_table1")
        Dim r As Row = Vars.Var("父表t").current
        ' Only the columns listed below stay visible. The empty-cell check before opening a detail
        ' form tests visible columns only, so this list decides which cells must be filled.
        For Each c In t.Cols    '录入表表格隐藏
            c.Visible = False
        Next
        t.Cols("存货代码").Visible = True
        t.Cols("存货名称").Visible = True
        t.Cols("单位").Visible = True
        t.Cols("规格型号").Visible = True
        t.Cols("规格").Visible = True
        t.Cols("型号").Visible = True
        t.Cols("销售价格").Visible = True

        '给数据源赋值
        For Each con In Connections
            ' The connection name is set only when 外部数据源 matches a defined connection.
            If Vars.Var("外部数据源") = con.Name Then
                cmd.ConnectionName = Vars.Var("外部数据源")
            End If
        Next
        fields = "存货代码,存货名称,规格型号,单位,规格,型号"
        ' The where condition is Vars("filter") exactly as stored, so it must already be a valid
        ' condition.
        cmd.CommandText = "Select * From {存货名称} where " & Vars.Var("filter") & ""
        dt = cmd.ExecuteReader()
        filler = New Filler
        filler.SourceTable = dt
        ' Source and target use the same list, so the columns map one to one.
        filler.SourceCols = "" + fields + ""
        filler.DataTable = DataTables("临时表")
        filler.DataCols = "" + fields + ""
        filler.Fill()
        t.AutoSizeCols(2)
    End Sub

    '================================================================================
    ' 关闭表窗口后将调用此函数，请在此函数中添加自己的代码。
    ' 参数e中包含的常用对象：
    ' e.Form            当前窗体
    ' e.Form.CurrentRow 当前行
    ' e.Form.CurrentTable 当前表
    ' e.Form.CurrentCol 当前列
    ' e.Form.CurrentCell 当前单元格
    ' e.Form.Table.DataTable 当前表所关联的数据表
    '================================================================================
    Public Sub BeforeClose_286e72fa(ByVal e As FormEventArgs)
        ' 临时表 is cleared on close as well as on open, so rows from an earlier opening do not pile
        ' up.
        DataTables("临时表").DataRows.Clear(True)
        ' 工业单据, which opened this list, gets its own lines back as 录入表.
        Vars.Var("录入表") = Tables("工业单据_table1")
    End Sub
#End Region

#Region " 控件代码 "


    '================================================================================
    ' 当控件值改变后将自动调用此函数，请在此函数中添加自己的代码。
    ' 参数e中包含的常用对象：
    ' e.Control 当触发事件的控件
    ' e.Form            当前窗体
    ' e.Form.CurrentRow 当前行
    ' e.Form.CurrentTable 当前表
    ' e.Form.CurrentCol 当前列
    ' e.Form.CurrentCell 当前单元格
    ' e.Form.Table.DataTable 当前表所关联的数据表
    '================================================================================
    Public Sub TextChanged_28febd6b(ByVal e As ControlEventArgs)
        With Vars.Var("父表dt")
            ' The year and month texts are joined with no separator, so 录入年月 must be stored in
            ' that same joined form. Only this part has its apostrophes doubled; 单据类型 and filter
            ' go in as they are.
            .LoadFilter = "[单据类型] = '" & Vars.Var("单据类型") & "' and " & Vars("filter") & " And [录入年月]='" & Replace(CStr(e.Form.Controls("录入年").text) & CStr(e.Form.Controls("录入月").text), "'", "''") & "'"
            .Load()
        End With
        ' Sorting is set after Load because loading replaces the rows.
        Vars.Var("父表t").sort = "单据编号"
    End Sub


    '================================================================================
    ' 当控件被按下时将自动调用此函数，请在此函数中添加自己的代码。
    ' 参数e中包含的常用对象：
    ' e.Control 当触发事件的控件
    ' e.Form            当前窗体
    ' e.Form.CurrentRow 当前行
    ' e.Form.CurrentTable 当前表
    ' e.Form.CurrentCol 当前列
    ' e.Form.CurrentCell 当前单元格
    ' e.Form.Table.DataTable 当前表所关联的数据表
    '================================================================================
    Public Sub Click_296a91cd(ByVal e As ControlEventArgs)
        Dim r As Row = Vars.Var("父表t").current '保存时不允许空值
        Dim c As Col
        Dim rSub As Row
        ' 打印 is reset first so a failed check from an earlier click does not keep blocking
        ' printing.
        Vars.Var("打印") = "N"
        For Each rSub In Vars.Var("录入表").rows
            For Each c In Vars.Var("录入表").cols
                ' Only visible, editable cells are checked. The first empty one stops the whole
                ' save, so nothing is written.
                If c.Visible = True AndAlso rSub.IsNull(c.Name) = True AndAlso c.AllowEdit = True Then
                    MessageBox.Show(c.Name + "为空,先保存!")
                    Vars.Var("打印") = "Y" '不允许打印
                    Exit Sub
                End If
            Next
        Next
        ' Rows with an empty 单据类型 are removed before saving, so they are never written.
        Vars.Var("父表dt").deletefor("单据类型='' Or 单据类型 Is Null")
        ' The parent table is saved before the child table.
        Vars.Var("父表dt").Save()
        Vars.Var("子表dt").save()

    End Sub


    '================================================================================
    ' 当控件被按下时将自动调用此函数，请在此函数中添加自己的代码。
    ' 参数e中包含的常用对象：
    ' e.Control 当触发事件的控件
    ' e.Form            当前窗体
    ' e.Form.CurrentRow 当前行
    ' e.Form.CurrentTable 当前表
    ' e.Form.CurrentCol 当前列
    ' e.Form.CurrentCell 当前单元格
    ' e.Form.Table.DataTable 当前表所关联的数据表
    '================================================================================
    Public Sub Click_2980e919(ByVal e As ControlEventArgs)
        Dim r As Row = Tables(e.Form.Name & "_table1").current
        If r Is Nothing Then Return
        Dim result As DialogResult = MessageBox.Show("确认是否删除!", "提示", MessageBoxButtons.YesNo)
        If result = DialogResult.No Then
            Return
        End If
        ' The confirmation comes first. A locked row is never deleted, even after Yes.
        If r.Locked Then
            MessageBox.Show("该用户分组已使用,不能删除!")
            Return
        End If
        ' No Save follows, so the deletion stays pending until the table is saved.
        r.Delete()

    End Sub


    '================================================================================
    ' 当控件被按下时将自动调用此函数，请在此函数中添加自己的代码。
    ' 参数e中包含的常用对象：
    ' e.Control 当触发事件的控件
    ' e.Form            当前窗体
    ' e.Form.CurrentRow 当前行
    ' e.Form.CurrentTable 当前表
    ' e.Form.CurrentCol 当前列
    ' e.Form.CurrentCell 当前单元格
    ' e.Form.Table.DataTable 当前表所关联的数据表
    '================================================================================
    Public Sub Click_29a5ec7b(ByVal e As ControlEventArgs)
        Dim t As Table, headerRows As Integer
        t = Tables(e.Form.Name + "_table1")
        headerRows = t.HeaderRows

        Dim b As New Foxtable.XLS.Book
        Dim s As Foxtable.XLS.Sheet = b.Sheets(0)
        t.CreateSheetHeader(s) ' 把分组栏+表头复制到Sheet中
        ' sheetCol counts output columns. It grows only for visible columns, so hidden columns leave no
        ' gap in the sheet.
        Dim sheetCol As Integer = 0
        For c As Integer = 0 To t.Cols.Count - 1
            If t.Cols(c).Visible Then ' 只打印可见的列
                For r As Integer = 0 To t.Rows.Count - 1
                    ' 为了考虑分组栏的情况，所以行号加上headerRows。
                    s(r + headerRows, sheetCol).Value = t(r, c, False)
                Next
                sheetCol += 1
            End If
        Next
        ' Every export writes to this same file, so the previous export is replaced.
        b.Save("c:\reports\test.xls")

        Dim p As Foxtable.Process = New Foxtable.Process()
        ' Starting the file opens it with the program associated with .xls files.
        p.File = "c:\reports\test.xls"
        p.Start()
    End Sub


    '================================================================================
    ' 当控件被按下时将自动调用此函数，请在此函数中添加自己的代码。
    ' 参数e中包含的常用对象：
    ' e.Control 当触发事件的控件
    ' e.Form            当前窗体
    ' e.Form.CurrentRow 当前行
    ' e.Form.CurrentTable 当前表
    ' e.Form.CurrentCol 当前列
    ' e.Form.CurrentCell 当前单元格
    ' e.Form.Table.DataTable 当前表所关联的数据表
    '================================================================================
    Public Sub Click_2a96b193(ByVal e As ControlEventArgs)
        Dim r As Row = Tables(e.Form.Name & "_table1").current
        If r Is Nothing Then Return
        Dim result As DialogResult = MessageBox.Show("确认是否删除!", "提示", MessageBoxButtons.YesNo)
        If result = DialogResult.No Then
            Return
        End If
        ' A locked row is refused after confirmation and never deleted.
        If r.Locked Then
            MessageBox.Show("该用户分组已使用,不能删除!")
            Return
        End If
        r.Delete()
    End Sub


    '================================================================================
    ' 当控件被按下时将自动调用此函数，请在此函数中添加自己的代码。
    ' 参数e中包含的常用对象：
    ' e.Control 当触发事件的控件
    ' e.Form            当前窗体
    ' e.Form.CurrentRow 当前行
    ' e.Form.CurrentTable 当前表
    ' e.Form.CurrentCol 当前列
    ' e.Form.CurrentCell 当前单元格
    ' e.Form.Table.DataTable 当前表所关联的数据表
    '================================================================================
    Public Sub Click_2b341561(ByVal e As ControlEventArgs)
        Dim r As Row, c As Col
        For Each r In Vars.Var("录入表").rows
            For Each c In Vars.Var("录入表").cols
                ' Only visible, editable cells must be filled. The message uses the pressed
                ' button's caption.
                If c.Visible = True AndAlso r.IsNull(c.Name) = True AndAlso c.AllowEdit = True Then
                    MessageBox.Show(c.Name + "为空," & e.Sender.text & "失败!")
                    Exit Sub
                End If
            Next
        Next
        ' 合同 and 预定 share the contract form; any other value opens the document form.
        If Vars.Var("业务性质") = "合同" OrElse Vars.Var("业务性质") = "预定" Then
            Forms("房产合同信息").Open()
        ElseIf Vars.Var("业务性质") = "定价" Then
            Forms("房产定价").Open()
        Else
            Forms("房产单据信息").Open()
        End If
    End Sub

    Public Sub TextChanged_2b60221f(ByVal e As ControlEventArgs)
        Dim str1, str2 As String, t As Table
        str1 = e.Form.Controls("TextBox1").Text
        str2 = e.Form.Controls("TextBox2").Text
        t = Tables(e.Form.Name + "_table1")

        ' When both boxes are empty the filter is cleared and every row shows again.
        If str2 = "" Then
            If str1 = "" Then
                t.Filter = ""
            Else
                ' Doubling each apostrophe keeps the typed text inside the quoted literal, and the
                ' * on both sides matches it anywhere in the value.
                str1 = "'*" & str1.Replace("'", "''") & "*'"
                t.Filter = "合同编号 Like " & str1 & " Or 项目名称 Like " & str1
            End If
        Else
            str2 = "'*" & str2.Replace("'", "''") & "*'"
            If str1 = "" Then
                t.Filter = "存货代码 Like " & str2
            Else
                str1 = "'*" & str1.Replace("'", "''") & "*'"
                ' And binds tighter than Or, so this keeps a row when (合同编号 or 项目名称 contains the
                ' first text) and 存货代码 contains the second text in either case.
                t.Filter = "合同编号 Like " & str1 & " And 存货代码 Like " & str2 & " Or 项目名称 Like " & str1 & " And 存货代码 Like " & str2
            End If
        End If
    End Sub


    '================================================================================
    ' 当控件被按下时将自动调用此函数，请在此函数中添加自己的代码。
    ' 参数e中包含的常用对象：
    ' e.Control 当触发事件的控件
    ' e.Form            当前窗体
    ' e.Form.CurrentRow 当前行
    ' e.Form.CurrentTable 当前表
    ' e.Form.CurrentCol 当前列
    ' e.Form.CurrentCell 当前单元格
    ' e.Form.Table.DataTable 当前表所关联的数据表
    '================================================================================
    Public Sub Click_2cc284ba(ByVal e As ControlEventArgs)
        Dim r As Row, c As Col

        For Each r In Tables(e.Form.Name & "_table1").Rows
            For Each c In Tables(e.Form.Name & "_table1").cols
                ' Comparing an Object with = Nothing in VB also matches an empty string or a
                ' numeric 0, so those cells block the save too. This check ignores AllowEdit,
                ' unlike the other checks.
                If r(c.Name) = Nothing Then
                    If Tables(e.Form.Name & "_table1").cols(c.Name).visible = True Then
                        MessageBox.Show(c.Name + "为空,保存失败!")
                        Return
                    End If
                End If
            Next
        Next
        DataTables("用户分组").Save()
        MessageBox.Show("保存成功!")
    End Sub


    '================================================================================
    ' 当控件被按下时将自动调用此函数，请在此函数中添加自己的代码。
    ' 参数e中包含的常用对象：
    ' e.Control 当触发事件的控件
    ' e.Form            当前窗体
    ' e.Form.CurrentRow 当前行
    ' e.Form.CurrentTable 当前表
    ' e.Form.CurrentCol 当前列
    ' e.Form.CurrentCell 当前单元格
    ' e.Form.Table.DataTable 当前表所关联的数据表
    '================================================================================
    Public Sub Click_2cd793b1(ByVal e As ControlEventArgs)
        Dim t As Table = CurrentTable
        Dim str As String
        ' ColSel is the selected column. Only 存货名称 is barred from filling; every other column is
        ' filled.
        str = t.Cols(t.ColSel).Name
        If str = "存货名称" Then
            MessageBox.Show("本列只能逐个输入,不能填充!")
            Return
        End If
        Syscmd.Edit.RepeatFill()

    End Sub


    '================================================================================
    ' 当控件值改变后将自动调用此函数，请在此函数中添加自己的代码。
    ' 参数e中包含的常用对象：
    ' e.Control 当触发事件的控件
    ' e.Form            当前窗体
    ' e.Form.CurrentRow 当前行
    ' e.Form.CurrentTable 当前表
    ' e.Form.CurrentCol 当前列
    ' e.Form.CurrentCell 当前单元格
    ' e.Form.Table.DataTable 当前表所关联的数据表
    '================================================================================
    Public Sub TextChanged_2df7d7e3(ByVal e As ControlEventArgs)
        Dim str1 As String, t As Table
        str1 = e.Form.Controls("TextBox1").Text
        t = Tables(e.Form.Name + "_table1")
        If str1 = "" Then
            t.Filter = ""
        Else
            str1 = "'*" & str1.Replace("'", "''") & "*'"
            ' The column name comes from 窗口名称 without quotes, so it must be a bare column name of
            ' this table.
            t.Filter = "" & Vars.Var("窗口名称") & " Like " & str1
        End If
    End Sub


    '================================================================================
    ' 当控件被按下时将自动调用此函数，请在此函数中添加自己的代码。
    ' 参数e中包含的常用对象：
    ' e.Control 当触发事件的控件
    ' e.Form            当前窗体
    ' e.Form.CurrentRow 当前行
    ' e.Form.CurrentTable 当前表
    ' e.Form.CurrentCol 当前列
    ' e.Form.CurrentCell 当前单元格
    ' e.Form.Table.DataTable 当前表所关联的数据表
    '================================================================================
    Public Sub Click_2e5e99a1(ByVal e As ControlEventArgs)
        Forms("变量_地区名称").Open()
    End Sub


    '================================================================================
    ' 当控件被按下时将自动调用此函数，请在此函数中添加自己的代码。
    ' 参数e中包含的常用对象：
    ' e.Control 当触发事件的控件
    ' e.Form            当前窗体
    ' e.Form.CurrentRow 当前行
    ' e.Form.CurrentTable 当前表
    ' e.Form.CurrentCol 当前列
    ' e.Form.CurrentCell 当前单元格
    ' e.Form.Table.DataTable 当前表所关联的数据表
    '================================================================================
    Public Sub Click_2f5d7ec7(ByVal e As ControlEventArgs)
        Dim r As Row = Vars.Var("父表t").current '保存时不允许空值
        Dim c As Col
        Dim rSub As Row
        Vars.Var("打印") = "N"
        For Each rSub In Vars.Var("录入表").rows
            For Each c In Vars.Var("录入表").cols
                ' Same check as the other save button. Any empty visible, editable cell stops the
                ' save and blocks printing.
                If c.Visible = True AndAlso rSub.IsNull(c.Name) = True AndAlso c.AllowEdit = True Then
                    MessageBox.Show(c.Name + "为空,先保存!")
                    Vars.Var("打印") = "Y" '不允许打印
                    Exit Sub
                End If
            Next
        Next
        ' Rows with an empty 单据类型 are dropped, then the parent is saved before the child.
        Vars.Var("父表dt").deletefor("单据类型='' Or 单据类型 Is Null")
        Vars.Var("父表dt").Save()
        Vars.Var("子表dt").save()
    End Sub


    '================================================================================
    ' 当控件被按下时将自动调用此函数，请在此函数中添加自己的代码。
    ' 参数e中包含的常用对象：
    ' e.Control 当触发事件的控件
    ' e.Form            当前窗体
    ' e.Form.CurrentRow 当前行
    ' e.Form.CurrentTable 当前表
    ' e.Form.CurrentCol 当前列
    ' e.Form.CurrentCell 当前单元格
    ' e.Form.Table.DataTable 当前表所关联的数据表
    '================================================================================
    Public Sub Click_32462afc(ByVal e As ControlEventArgs)

    End Sub


    '================================================================================
    ' 当控件值改变后将自动调用此函数，请在此函数中添加自己的代码。
    ' 参数e中包含的常用对象：
    ' e.Control 当触发事件的控件
    ' e.Form            当前窗体
    ' e.Form.CurrentRow 当前行
    ' e.Form.CurrentTable 当前表
    ' e.Form.CurrentCol 当前列
    ' e.Form.CurrentCell 当前单元格
    ' e.Form.Table.DataTable 当前表所关联的数据表
    '================================================================================
    Public Sub TextChanged_32882828(ByVal e As ControlEventArgs)
        With DataTables("用户管理")
            .LoadFilter = "[公司名称] = '" & Replace(CStr(e.Form.Controls("公司名称").text), "'", "''") & "'"
            .Load()
        End With
    End Sub


    '================================================================================
    ' 当控件被按下时将自动调用此函数，请在此函数中添加自己的代码。
    ' 参数e中包含的常用对象：
    ' e.Control 当触发事件的控件
    ' e.Form            当前窗体
    ' e.Form.CurrentRow 当前行
    ' e.Form.CurrentTable 当前表
    ' e.Form.CurrentCol 当前列
    ' e.Form.CurrentCell 当前单元格
    ' e.Form.Table.DataTable 当前表所关联的数据表
    '================================================================================
    Public Sub Click_32990f3a(ByVal e As ControlEventArgs)
        Syscmd.Edit.Redo()
    End Sub


    '================================================================================
    ' 当控件被按下时将自动调用此函数，请在此函数中添加自己的代码。
    ' 参数e中包含的常用对象：
    ' e.Control 当触发事件的控件
    ' e.Form            当前窗体
    ' e.Form.CurrentRow 当前行
    ' e.Form.CurrentTable 当前表
    ' e.Form.CurrentCol 当前列
    ' e.Form.CurrentCell 当前单元格
    ' e.Form.Table.DataTable 当前表所关联的数据表
    '================================================================================
    Public Sub Click_32bb6dab(ByVal e As ControlEventArgs)
        Dim result As DialogResult
        ' Deleting needs a selected document. Without one it stops before any save.
        If Vars.Var("父表t").Current Is Nothing Then
            MessageBox.Show("没有选择单据")
            Exit Sub
        End If
        Dim sel As Row = Vars.Var("父表t").Current
        result = MessageBox.Show("确认是否删除!", "提示", MessageBoxButtons.YesNo)
        If result = DialogResult.Yes Then
            With Vars.Var("子表dt")
                ' Child rows of this document are loaded before DeleteFor, so they are all present
                ' and get deleted, not only those already loaded.
                .LoadFilter = "[单据编号] = '" & Replace(sel("单据编号") & "", "'", "''") & "' and " & Vars.Var("filter") & ""
                .Load()
            End With
            Vars.Var("子表dt").DeleteFor("[单据编号] = '" & Replace(sel("单据编号") & "", "'", "''") & "' and " & Vars.Var("filter") & "")
            sel.Delete()
        End If
        ' Both tables are saved whether or not the deletion was confirmed.
        Vars.Var("父表dt").save()
        Vars.Var("子表dt").Save()
        ' After a delete the current row moves, so the child table is reloaded for the new current
        ' document. If none is left, it stops here.
        sel = Vars.Var("父表t").current
        If sel Is Nothing Then Exit Sub
        With Vars.Var("子表dt")
            .LoadFilter = "[单据编号] = '" & Replace(sel("单据编号") & "", "'", "''") & "' and " & Vars.Var("filter") & ""
            .Load()
        End With
    End Sub


    '================================================================================
    ' 当控件被按下时将自动调用此函数，请在此函数中添加自己的代码。
    ' 参数e中包含的常用对象：
    ' e.Control 当触发事件的控件
    ' e.Form            当前窗体
    ' e.Form.CurrentRow 当前行
    ' e.Form.CurrentTable 当前表
    ' e.Form.CurrentCol 当前列
    ' e.Form.CurrentCell 当前单元格
    ' e.Form.Table.DataTable 当前表所关联的数据表
    '================================================================================
    Public Sub Click_3316a803(ByVal e As ControlEventArgs)
        Dim r As Row = Tables(e.Form.Name & "_table1").current
        If r Is Nothing Then Return
        Dim result As DialogResult = MessageBox.Show("确认是否删除!", "提示", MessageBoxButtons.YesNo)
        If result = DialogResult.No Then
            Return
        End If
        ' Locked rows cannot be deleted. An unlocked row is only marked deleted until the next
        ' save.
        If r.Locked Then
            MessageBox.Show("该币种已使用,不能删除!")
            Return
        End If
        r.Delete()

    End Sub


#End Region


End Module
