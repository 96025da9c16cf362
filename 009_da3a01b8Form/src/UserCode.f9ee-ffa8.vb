' Handlers for Foxtable form and control events. They maintain name lists shown as a table or
' tree, filter those lists, check entry tables for blank cells, load parent and child document
' tables, change a table's font and export a table to Excel. Most state is shared through Vars
' entries: "编辑表", "编辑名称", "外部数据源", "filter", "录入表", "父表t", "父表dt" and "子表dt". The AfterLoad
' handlers set Vars("编辑表") and Vars("编辑名称"). Later handlers such as BeforeClose_f9ee7428,
' Click_fccd7517 and TextChanged_ff97cd31 read those entries, so each form's AfterLoad must run
' first.
Option Compare Text

Imports Foxtable
Imports Foxtable.XLS

Partial Public Module UserCode

    ''' <summary>
    ''' The form's name is used both as the suffix base of its table and as the name of the column
    ''' being edited. Rows whose value already appears in the external {数据库} are locked so names in
    ''' use cannot be edited. All other rows are unlocked.
    ''' </summary>
    Public Sub AfterLoad_f9ee7428(ByVal e As Foxtable.FormEventArgs)
        Vars("编辑表") = Tables(e.Form.Name & "_table1")
        Vars("编辑名称") = e.Form.Name
        With DataTables("公司名称")
            ' Only rows with a non-blank 公司名称 are loaded.
            .LoadFilter = "[公司名称] <>''"
            .Load()

        End With
        Vars("编辑表").autosizecols()
        Dim dt As DataTable
        Dim com As SQLCommand
        Dim dr As DataRow
        Dim con As Connection
        com = New SQLCommand
        ' ConnectionName is set only when Vars("外部数据源") matches an existing connection's name;
        ' otherwise it is left unset.
        For Each con In Connections
            If Vars("外部数据源") = con.Name Then
                com.ConnectionName = Vars("外部数据源")
            End If
        Next
        com.CommandText = "SELECT DISTINCT 公司名称 From {数据库}" '选择所有不重复的数据源
        dt = com.ExecuteReader()
        Dim r As Row
        For Each r In Vars("编辑表").Rows
            ' With form name 公司名称 and a row value ABC, the search expression becomes "公司名称=
            ' 'ABC'". Both branches assign Locked, so every row's lock reflects this load.
            dr = dt.Find(Vars("编辑名称") & "= '" & r.Item(Vars("编辑名称")) & "'")
            If Not dr Is Nothing Then
                r.Locked = True
            Else
                r.Locked = False
            End If
        Next
    End Sub


    Public Sub BeforeClose_f9ee7428(ByVal e As Foxtable.FormEventArgs)
        ' Removes rows whose name column is null, such as new rows left blank, and then saves.
        ' This assumes the DataTable has the same name as the form and that AfterLoad has set
        ' Vars("编辑名称").
        DataTables(Vars("编辑名称")).deletefor("[" & Vars("编辑名称") & "] Is null")
        DataTables(Vars("编辑名称")).save

    End Sub


    Public Sub Click_fa072803(ByVal e As Foxtable.ControlEventArgs)
        Dim name As String
        name = e.Form.Name
        Dim r As Row
        ' The current row is used both for the usage check and for the final deletion.
        r = Tables(name).Current
        ' Nothing is deleted while no node is chosen in the tree (an empty tree has none).
        If e.Form.Controls("TreeView1").SelectedNode Is Nothing Then Return
        Dim com As New SQLCommand
        Dim con As Connection
        For Each con In Connections
            If Vars("外部数据源") = con.Name Then
                com.ConnectionName = Vars("外部数据源")
            End If
        Next
        ' Counts rows in the external {数据库} that match Vars("filter") and carry this name; single
        ' quotes in the value are doubled. Any nonzero count stops the deletion.
        com.CommandText = "SELECT COUNT(*) FROM {数据库} WHERE " & Vars("filter") & " and " & name & "='" & Convert.ToString(r.Item(name)).Replace("'", "''") & "'"
        Dim n As Integer
        n = com.ExecuteScalar
        If n <> 0 Then
            MessageBox.Show("已使用,不能删除!")
            Return
        End If

        Dim tree As Foxtable.WinForm.TreeView = e.Form.Controls("TreeView1")
        Dim node As Foxtable.WinForm.TreeNode
        Dim i As Integer
        node = tree.SelectedNode
        ' The count includes the selected row itself, so a result above 1 means another name
        ' sits under this node's full path.
        i = Tables(name).Compute("count(公司名称)", "" & name & " = '" & node.FullPath & "' or " & name & " like '" & node.FullPath & "\*'")
        If i > 1 Then
            MessageBox.Show("有下级名称,不能删除!")
            Return
        End If

        Dim res As DialogResult = MessageBox.Show("确认是否删除?", "提示", _
        MessageBoxButtons.YesNo, MessageBoxIcon.Question)

        ' The tree node is removed first and the row after it; tree.Select() returns focus to the
        ' tree.
        If res = DialogResult.Yes Then
            tree = e.Form.Controls("TreeView1")
            Dim node1 As Foxtable.WinForm.TreeNode
            node1 = tree.SelectedNode
            If Not node1 Is Nothing Then
                node1.Delete()
            End If
            tree.Select()
            r.Delete()
        End If

    End Sub


    Public Sub Click_fb87799f(ByVal e As Foxtable.ControlEventArgs)
        Forms("变量_合同编号").Open()
    End Sub


    ''' <summary>
    ''' The first visible, editable, null cell found reports its column name together with the
    ''' clicked control's text, and the handler stops. The next form opens only when no such cell
    ''' exists, and which form opens depends on Vars("业务性质").
    ''' </summary>
    Public Sub Click_fbddcaea(ByVal e As Foxtable.ControlEventArgs)
        Dim r As Row
        Dim c As Col
        '如果录入表有空白的数据,就提示

        For Each r In Vars("录入表").rows
            For Each c In Vars("录入表").cols
                If c.Visible AndAlso r.IsNull(c.Name) AndAlso c.AllowEdit Then
                    MessageBox.Show(c.Name & "为空," & e.Sender.text & "失败!")
                    Return
                End If
            Next
        Next
        '录入表为空可以操作

        If Vars("业务性质") = "合同" Then
            Forms("合同信息").Open()
        Else
            Forms("主表_单据信息").Open()
        End If
    End Sub


    Public Sub TextChanged_fc6a9a8c(ByVal e As Foxtable.ControlEventArgs)
        Dim strText As String = e.Form.Controls("TextBox1").Text
        Dim t As Table
        t = Tables(e.Form.Name & "_table1")
        If strText = "" Then
            t.Filter = ""
        Else
            ' Typing 北 produces the filter "<form name> Like '*北*'", which matches values
            ' containing the text anywhere. An empty box clears the filter instead.
            strText = "'*" & strText & "*'"
            t.Filter = "" & e.Form.Name & " Like " & strText
        End If
    End Sub


    ''' <summary>
    ''' This follows the same pattern as AfterLoad_f9ee7428, applied to 单位性质. It loads with
    ''' Vars("filter"), shows or hides 事业部 according to Vars("事业部选项"), and locks values found in the
    ''' external {单位名称}.
    ''' </summary>
    Public Sub AfterLoad_fccd7517(ByVal e As Foxtable.FormEventArgs)
        Vars("编辑表") = Tables(e.Form.Name & "_table1")
        Vars("编辑名称") = e.Form.Name
        DataTables("单位性质").LoadFilter = Vars("filter")
        DataTables("单位性质").Load()
        If Vars("事业部选项") = True Then
            Vars("编辑表").cols("事业部").visible = True
        Else
            Vars("编辑表").cols("事业部").visible = False
        End If
        Dim dt As DataTable
        Dim com As SQLCommand
        Dim dr As DataRow
        Dim con As Connection
        com = New SQLCommand
        For Each con In Connections
            If Vars("外部数据源") = con.Name Then
                com.ConnectionName = Vars("外部数据源")
            End If
        Next
        com.CommandText = "SELECT DISTINCT 单位性质 From {单位名称}" '选择所有不重复的数据源
        dt = com.ExecuteReader()

        Dim r As Row

        For Each r In Vars("编辑表").Rows
            ' Here the lookup column is fixed as 单位性质 rather than taken from the form name.
            dr = dt.Find("单位性质= '" & r.Item("单位性质") & "'")
            If Not dr Is Nothing Then
                r.Locked = True
            Else
                r.Locked = False
            End If
        Next


        Vars("编辑表").autosizecols()

    End Sub


    Public Sub Click_fccd7517(ByVal e As Foxtable.ControlEventArgs)
        Vars("编辑表").autosizecols()

    End Sub


    Public Sub Click_fd79222e(ByVal e As Foxtable.ControlEventArgs)
        Forms("帮助").Open()
    End Sub


    Public Sub TextChanged_fd8baf6c(ByVal e As Foxtable.ControlEventArgs)
        Dim tree As Foxtable.WinForm.TreeView = e.Form.Controls("TreeView1")
        ' The tree is collapsed on every change; an empty box stops right after this.
        tree.CollapseAll()
        If e.Form.Controls("textbox1").text = Nothing Then
            tree.CollapseAll()
            Return
        End If
        Dim node As Foxtable.WinForm.TreeNode
        ' Every node whose text starts with the typed text is selected in turn, so the last match
        ' in AllNodes order stays selected.
        For Each node In tree.AllNodes

            ' IndexOf returning 0 means only a match at the very start of the node text counts.
            If node.Text.IndexOf(e.Form.Controls("textbox1").text) = 0 Then
                tree.SelectedNode = node
            End If

        Next


    End Sub


    Public Sub Click_fdd774d7(ByVal e As Foxtable.ControlEventArgs)

    End Sub


    Public Sub TextChanged_fea34750(ByVal e As Foxtable.ControlEventArgs)
        With Vars("父表dt")
            ' 录入年月 is matched as the year text and month text joined with no separator.
            .LoadFilter = "[单据类型] = '" & Vars("单据类型") & "' and " & Vars("filter") & " And [录入年月]='" & Convert.ToString(e.Form.Controls("年").text).Replace("'", "''") & "" & Convert.ToString(e.Form.Controls("月").text).Replace("'", "''") & "'"
            .Load()

        End With
        ' The parent table is re-sorted by 单据编号 after each reload, so stepping in Click_fed25aa4
        ' follows document-number order.
        Vars("父表t").sort = "单据编号"

    End Sub


    Public Sub Click_feaface0(ByVal e As Foxtable.ControlEventArgs)
        Syscmd.Edit.Undo()
    End Sub


    ''' <summary>
    ''' The handler requires Vars("年") and Vars("月"). A parent table with exactly one row only
    ''' triggers a notice and does not stop it. After the blank-cell check, it saves the parent and
    ''' child tables and then advances to the next parent record.
    ''' </summary>
    Public Sub Click_fed25aa4(ByVal e As Foxtable.ControlEventArgs)
        Dim r As Row
        Dim c As Col

        If Vars("年") = Nothing Then
            MessageBox.Show("选择年!")
            Return
        End If
        If Vars("月") = Nothing Then
            MessageBox.Show("选择月!")
            Return
        End If

        If Vars("父表t").Rows.count = 1 THEN
            MESSAGEBOX.SHOW("本月只有一张单据")
        end if
        For Each r In Vars("录入表")

            For Each c In Vars("录入表").cols

                If c.Visible And r.IsNull(c.Name) = True AndAlso c.AllowEdit = True Then
                    MessageBox.Show(c.Name & "为空")
                    Return

                End If

            Next

        Next
        Vars("父表dt").Save()
        Vars("子表dt").Save()
        r = Vars("父表t").current
        If Not r Is Nothing Then
            ' The child table is reloaded for whichever parent row is current after the move,
            ' filtered by its 单据编号 and Vars("filter").
            Vars("父表t").Position += 1
            r = Vars("父表t").current
            With Vars("子表dt")
                .LoadFilter = "[单据编号] = '" & Replace(r.Item("单据编号") & "", "'", "''") & "' and " & Vars("filter") & ""
                .Load()

            End With
        Else
            MessageBox.Show("本期无数据可查")

        End If

    End Sub


    Public Sub TextChanged_ff4b0197(ByVal e As Foxtable.ControlEventArgs)
        With DataTables("用户管理")
            ' Loads only the 用户管理 rows for the typed company name, with single quotes doubled.
            .LoadFilter = "[公司名称] = '" & Convert.ToString(e.Form.Controls("公司名称").text).Replace("'", "''") & "'"
            .Load()

        End With


    End Sub


    Public Sub TextChanged_ff97cd31(ByVal e As Foxtable.ControlEventArgs)
        ' Non-numeric or non-positive input is ignored, so partial typing leaves the font
        ' unchanged.
        If Not IsNumeric(e.Form.Controls("字体大小").text) OrElse Val(e.Form.Controls("字体大小").text) <= 0 Then Exit Sub
        Vars("字体大小") = e.Form.Controls("字体大小").text
        Dim t As Table = Vars("编辑表")
        ' The new font keeps the table's font name and style and changes only the size.
        Dim newFont As System.Drawing.Font = New System.Drawing.Font(t.Font.Name, Vars("字体大小"), t.Font.Style)
        t.Font = newFont
    End Sub


    Public Sub Click_ffa808cb(ByVal e As Foxtable.ControlEventArgs)
        '把表的标题,内容输出到excel中.
        Dim t As Table
        t = Vars("录入表")
        Dim col As Integer
        ' CreateSheetHeader fills the first t.HeaderRows sheet rows, so data starts right below
        ' the header.
        Dim rowPos As Integer = t.HeaderRows
        Dim book As New Book()
        Dim sheet As Sheet = book.Sheets(0)
        t.CreateSheetHeader(sheet, 0, 0, True)

        Dim j As Integer
        ' The sheet column counter advances only for visible table columns, which packs them
        ' together. If table column 1 is hidden, table column 2 lands in sheet column 1.
        For j = 0 To t.Cols.Count - 1
            If t.Cols(j).Visible Then
                Dim i As Integer
                For i = 0 To t.Rows.Count - 1
                    sheet(i + rowPos, col).Value = t(i, j)
                Next
                col = col + 1
            End If
        Next
        book.Save("c:\reports\test.xls")
        ' After saving, the workbook file is opened with its associated program.
        Dim p As New Foxtable.Process()
        p.File = "c:\reports\test.xls"
        p.Start()


    End Sub
End Module
