' Handles control and form events for Foxtable forms. The handlers show the current parent
' record's header fields, delete and resale-mark records, filter and resize a grid, and check a
' column for blanks and duplicates before saving. They share state only through Vars entries such
' as "父表t", "父表dt", "子表t", "子表dt", "窗口名称" and "查询名称", which must be filled before these events
' fire. Grids are found by the form's name plus "_table1". Option Compare Text makes the = and <>
' string tests below case-insensitive.
Option Compare Text

Imports Foxtable
Imports Foxtable.GlobalProperties

Partial Public Module UserCode

    Public Sub Click_e19817aa(ByVal e As Foxtable.ControlEventArgs)
        ' Exits when no parent row is selected, so the labels keep their previous text.
        If Vars("父表t").current Is Nothing Then
            Exit Sub
        End If
        Dim r As Row = Vars("父表t").current
        e.Form.Controls("单据编号").text = "单据编号:" & r.Item("单据编号")
        e.Form.Controls("单位名称").text = "单位名称:" & r.Item("单位名称")

        ' The "作废" label is shown in red only when the row's "作废" field equals "是"; any other
        ' value hides it.
        If Vars("父表t").current("作废") = "是" Then
            e.Form.Controls("作废").visible = True
            e.Form.Controls("作废").text = "作废"
            e.Form.Controls("作废").BackColor = Color.Red
        Else
            e.Form.Controls("作废").visible = False
        End If
    End Sub

    Public Sub Click_e28e2069(ByVal e As Foxtable.ControlEventArgs)
        Dim r As Row = Vars("录入表").Current
        If r Is Nothing Then Exit Sub
        ' Compares against Nothing, so an empty 审核 value passes while any filled one blocks
        ' deletion.
        If r.Item("审核") <> Nothing Then
            MessageBox.Show("已审核,不能删除行!")
            Exit Sub
        End If

        Dim dlgrslt As DialogResult
        dlgrslt = MessageBox.Show("确认是否删除!", "提示", MessageBoxButtons.YesNo)
        If dlgrslt = DialogResult.Yes Then
            ' Checked only after the user confirms: when the entry table holds a single row, that
            ' row is kept, so the document always keeps at least one row.
            If Vars("录入表").Rows.count = 1 Then
                MessageBox.Show("本单据只有一行,不能删除本行")
                Exit Sub
            End If
            r.Delete()
        End If
    End Sub

    Public Sub TextChanged_e2a5cfc9(ByVal e As Foxtable.ControlEventArgs)
        Dim strText As String

        strText = e.Form.Controls("TextBox1").text '得到玩家输入的内容
        Dim table As Table
        table = GlobalProperties.Tables("" & e.Form.Name & "_table1")
        ' An empty box clears the filter and shows all rows again.
        If strText = "" Then
            table.Filter = ""
        Else
            ' Quotes are doubled and the text is wrapped in wildcards, so typing ab gives the
            ' filter <col> Like '*ab*'. This matches ab anywhere in the column named by
            ' Vars("查询名称").
            strText = "'*" & strText.Replace("'", "''") & "*'"
            table.Filter = "" & Vars("查询名称") & " Like " & strText
        End If

    End Sub

    Public Sub TextChanged_e32ec3eb(ByVal e As Foxtable.ControlEventArgs)
        ' Ignores non-numeric, zero or negative sizes, so a half-typed or cleared box leaves the
        ' font unchanged; a valid value is also kept in Vars("字体大小").
        If Not IsNumeric(e.Form.Controls("字体大小").text) OrElse Val(e.Form.Controls("字体大小").text) <= 0 Then Exit Sub
        Vars("字体大小") = e.Form.Controls("字体大小").text
        Dim table As Table
        table = GlobalProperties.Tables("" & e.Form.Name & "_table1")
        ' A new Font is built because a Font's size cannot be changed in place; name and style are
        ' kept, and the columns are then resized to fit the new size.
        Dim font2 As New System.Drawing.Font(table.Font.Name, Vars("字体大小"), table.Font.Style)
        table.Font = font2
        table.AutoSizeCols(2)
    End Sub

    Public Sub BeforeClose_e3382f1b(ByVal e As Foxtable.FormEventArgs)
        ' count(col) counts only non-null values, so with 10 rows and 9 filled it returns 9. The
        ' close is then cancelled and the message names the column that has blanks.
        If Tables(e.Form.Name & "_table1").Compute("count(" & Vars("窗口名称") & ")") <> Tables(e.Form.Name & "_table1").Rows.count Then
            MessageBox.Show(Vars("窗口名称") & "有空")
            e.Cancel = True
            Exit Sub
        End If

        ' Rows still null in the key column are removed before saving, so blank rows are not
        ' saved.
        GlobalProperties.DataTables(Vars("窗口名称")).DeleteFor("[" & Vars("窗口名称") & "] Is null")
        GlobalProperties.DataTables(Vars("窗口名称")).save
    End Sub

    Public Sub Click_e3382f1b(ByVal e As Foxtable.ControlEventArgs)
        Dim table As Table
        Dim rw As Row
        Dim cl As Col

        table = GlobalProperties.Tables("" & e.Form.Name & "_table1")
        MessageBox.Show(table.Name)
        ' Strips every space from every cell of every column in the grid.
        For Each rw In table.Rows
            For Each cl In table.Cols
                rw.Item(cl.Name) = rw.Item(cl.Name).Replace(" ", "")
            Next
        Next
        table.AutoSizeCols(2)
    End Sub

    Public Sub DateSelected_e35bb73a(ByVal e As Foxtable.ControlEventArgs)
        ' Copies the picked date into the form's drop-down box and closes its drop-down.
        e.Form.DropDownBox.Value = e.Sender.Value
        e.Form.DropDownBox.CloseDropdown()
    End Sub


    Public Sub BeforeClose_e47d035c(ByVal e As Foxtable.FormEventArgs)

    End Sub

    Public Sub Click_e47d035c(ByVal e As Foxtable.ControlEventArgs)
        If Vars("父表t").current Is Nothing Then
            Exit Sub
        End If
        Dim r As Row = Vars("父表t").current
        e.Form.Controls("单据编号").text = "单据编号" & r.Item("单据编号")
    End Sub

    Public Sub Click_e55fb9c2(ByVal e As Foxtable.ControlEventArgs)
    End Sub

    Public Sub Click_e580333f(ByVal e As Foxtable.ControlEventArgs)
        ' Sets the five condition columns of every row in "查询" to empty.
        GlobalProperties.DataTables("查询").ReplaceFor("查询项目", "", "")
        GlobalProperties.DataTables("查询").ReplaceFor("查询内容", "", "")
        GlobalProperties.DataTables("查询").ReplaceFor("比较", "", "")
        GlobalProperties.DataTables("查询").ReplaceFor("逻辑", "", "")
        GlobalProperties.DataTables("查询").ReplaceFor("公式", "", "")
    End Sub

    Public Sub Click_e618eb87(ByVal e As Foxtable.ControlEventArgs)
        Dim dt As Foxtable.DataTable
        dt = GlobalProperties.DataTables(Vars("窗口名称"))

        Dim uniqueCount As Integer
        uniqueCount = 0

        ' Counts the distinct values. Fewer distinct values than rows means a duplicate, e.g. 5
        ' rows A,B,B,C,D give 4, so the save is refused. Values count as they are saved: without
        ' their spaces, and blank ones (deleted below) not at all.
        Dim names As New List(Of String)
        ' Blank or all-space values are excluded by the Trim filter, the same filter the count
        ' below uses, so both sides compare the same set of rows.
        For Each mysubname As String In dt.GetUniqueValues("Trim(" & Vars("窗口名称") & ") <> ''", Vars("窗口名称"))
            If Not names.Contains(mysubname.Replace(" ", "")) Then uniqueCount = uniqueCount + 1
            names.Add(mysubname.Replace(" ", ""))
        Next
        If dt.Compute("count(" & Vars("窗口名称") & ")", "Trim(" & Vars("窗口名称") & ") <> ''") <> uniqueCount Then
            MessageBox.Show("" & Vars("窗口名称") & "重复,不能保存!")
            Exit Sub
        End If
        ' Rows whose value contains both 个 and 体 are deleted before saving.
        GlobalProperties.DataTables(Vars("窗口名称")).deletefor("" & Vars("窗口名称") & " Like '%个%' and " & Vars("窗口名称") & " like '%体%'")

        Dim r As Row
        Dim cl As Col

        Dim table As Table
        table = GlobalProperties.Tables("" & e.Form.Name & "_table1")
        For Each r In table.Rows
            For Each cl In table.Cols
                ' Only non-numeric columns are stripped of spaces, since Replace applies to text.
                If cl.IsNumeric = False Then
                    r.Item(cl.Name) = r.Item(cl.Name).Replace(" ", "")
                End If
            Next
        Next

        ' Runs after the space stripping and before Save, so null rows are dropped from the saved
        ' data.
        GlobalProperties.DataTables(Vars("窗口名称")).DeleteFor("[" & Vars("窗口名称") & "] Is null")
        GlobalProperties.DataTables(Vars("窗口名称")).save
    End Sub

    Public Sub Click_e660a603(ByVal e As Foxtable.ControlEventArgs)
        Dim tree As Foxtable.WinForm.TreeView = e.Form.Controls("TreeView1")
        Dim selectNode As WinForm.TreeNode = tree.SelectedNode
        If selectNode Is Nothing Then Exit Sub
        Dim tablename As String
        tablename = e.Form.Name
        Dim xiaji As Integer
        ' Counts rows whose path equals the node's full path or starts with it plus a backslash.
        ' The node itself gives 1, so more than 1 means child nodes exist.
        xiaji = GlobalProperties.Tables(tablename).Compute("count(公司名称)", "" & tablename & " = '" & selectNode.FullPath & "' or " & tablename & " like '" & selectNode.FullPath & "\*'")

        If xiaji > 1 Then
            MessageBox.Show("有下级名称,不能重命名!")
            Exit Sub
        End If

        ' Focus is moved to the tree before BeginEdit starts in-place editing of the selected
        ' node's label.
        tree.Select()
        tree.BeginEdit()
    End Sub

    Public Sub Click_e6c6fb29(ByVal e As Foxtable.ControlEventArgs)
        ' Only the user named "开发者" can open the 帮助编辑 form.
        If GlobalProperties.User.Name = "开发者" Then
            GlobalProperties.Forms("帮助编辑").Open()
        End If
    End Sub

    Public Sub Click_e6f7a2b8(ByVal e As Foxtable.ControlEventArgs)
        If Vars("父表t").Current Is Nothing Then
            MessageBox.Show("没有选择单据")
            Exit Sub
        End If
        Dim r As Row = Vars("父表t").Current

        Dim dlgrslt As DialogResult
        dlgrslt = MessageBox.Show("确认是否删除!", "提示", MessageBoxButtons.YesNo)

        If dlgrslt = DialogResult.Yes Then
            ' Child rows are loaded by the parent's 单据编号 (quotes doubled) together with
            ' Vars("filter"), so every matching child is in memory before DeleteFor removes them.
            ' The parent row is deleted last.
            Vars("子表dt").LoadFilter = "[单据编号] = '" & Replace(r.Item("单据编号") & "", "'", "''") & "' and " & Vars("filter") & ""
            Vars("子表dt").Load
            Vars("子表dt").DeleteFor("[单据编号] = '" & Replace(r.Item("单据编号") & "", "'", "''") & "' and " & Vars("filter") & "")
            r.Delete()
        End If

        ' Both tables are saved whether or not deletion was confirmed. Afterwards the child table
        ' is reloaded for whichever parent row is now current.
        Vars("父表dt").Save
        Vars("子表dt").Save
        r = Vars("父表t").current
        If r Is Nothing = False Then
            Vars("子表dt").LoadFilter = "[单据编号] = '" & Replace(r.Item("单据编号") & "", "'", "''") & "' and " & Vars("filter") & ""
            Vars("子表dt").Load
        End If
    End Sub

    Public Sub Click_e7590007(ByVal e As Foxtable.ControlEventArgs)
        ' Stores the checked control's name in Vars("统计日期"); unchecking leaves the previous value.
        If e.Form.Controls(e.Sender.name).checked = True Then
            Vars("统计日期") = e.Sender.name
        End If
    End Sub

    Public Sub Click_e80c1334(ByVal e As Foxtable.ControlEventArgs)
        GlobalProperties.Forms("帮助").Open()
    End Sub

    Public Sub Click_e829ae20(ByVal e As Foxtable.ControlEventArgs)
        If Vars("父表t").current Is Nothing Then
            MessageBox.Show("没有单据,不能转售!")
            Exit Sub
        End If

        Dim r As Row = Vars("父表t").current
        ' A parent already marked 作废 or 转售 is refused; otherwise resale needs at least one child
        ' row.
        If r.Item("房产状态") = "作废" Then
            MessageBox.Show("已作废,不能再次转售!")
        ElseIf r.Item("房产状态") = "转售" Then
            MessageBox.Show("已转售,不能再次转售!")
        ElseIf Vars("子表t").Rows.count > 0 Then
            ' The parent and each child row get 房产状态 = 转售, the "作废" label is reused to show 转售 in
            ' red, and both tables are saved.
            Vars("父表t").current("房产状态") = "转售"
            e.Form.Controls("作废").visible = True
            e.Form.Controls("作废").text = "转售"
            e.Form.Controls("作废").BackColor = Color.Red
            For Each r In Vars("子表t").Rows
                r.Item("房产状态") = "转售"
            Next
            Vars("父表dt").Save()
            Vars("子表dt").save
        Else
            MessageBox.Show("没有单据!")
        End If

    End Sub
End Module
