' Event handlers for Foxtable forms that validate and save an entry screen, clean, filter and
' total a per-form grid, toggle columns, and keep a tree view in step with a table. Most handlers
' find their grid as the table named after the form plus "_table1". Several handlers share state
' through Vars.Var, such as "窗口名称" for the key column and "录入表", "父表t", "父表dt" and "子表dt" for the
' entry screen. The tree handlers store each node's FullPath in a column named after the form, and
' selecting a node finds its row by that path. Option Compare Text makes the = and Like string
' comparisons here case-insensitive.
Option Compare Text

Imports Foxtable.GlobalProperties

Partial Public Module UserCode

    Public Sub Click_9e469f54(ByVal e As Foxtable.ControlEventArgs)
        If Vars.Var("年") = Nothing Then
            MessageBox.Show("选择年!")
            Exit Sub
        End If
        If Vars.Var("月") = Nothing Then
            MessageBox.Show("选择月!")
            Exit Sub
        End If
        ' A single-row parent table only produces a notice, and the handler carries on.
        If Vars.Var("父表t").Rows.count = 1 Then
            MessageBox.Show("本月只有一张单据")
        End If

        Dim r As Foxtable.Row
        Dim c As Foxtable.Col
        ' The save is refused at the first visible, editable column that is null in any row, and
        ' that column is named in the message.
        For Each r In Vars.Var("录入表")
            For Each c In Vars.Var("录入表").cols
                If c.Visible And r.IsNull(c.Name) AndAlso c.AllowEdit = True Then
                    MessageBox.Show(c.Name & "为空")
                    Exit Sub
                End If
            Next
        Next

        ' The parent is saved before the child. The child is then reloaded with the first parent
        ' row's 单据编号 combined with the shared filter.
        Vars.Var("父表dt").save
        Vars.Var("子表dt").save
        r = Vars.Var("父表t").current
        If r IsNot Nothing Then
            ' Moving to position 0 and re-reading current means the reload always uses the first
            ' parent row, not the one that was selected.
            Vars.Var("父表t").Position = 0
            r = Vars.Var("父表t").current

            With Vars.Var("子表dt")
                ' Single quotes in the key are doubled so it stays one literal, e.g. A'1 becomes
                ' 'A''1'.
                .LoadFilter = "[单据编号] = '" & ("" & r("单据编号")).Replace("'", "''") & "' and " & Vars.Var("filter") & ""
                .load()
            End With
        Else
            MessageBox.Show("本期无数据可查")
        End If
    End Sub

    Public Sub BeforeClose_a089cc8a(ByVal e As Foxtable.FormEventArgs)
        ' count(col) skips nulls, so a count below Rows.Count means some row lacks a value in the
        ' key column, and closing is cancelled.
        If Tables(e.Form.Name & "_table1").Compute("count(" & Vars.Var("窗口名称") & ")") <> Tables(e.Form.Name & "_table1").Rows.count Then
            MessageBox.Show(Vars.Var("窗口名称") & "有空")
            e.Cancel = True
            Exit Sub
        End If
        ' Rows with an empty key column are deleted and saved only when the form closes.
        DataTables(Vars.Var("窗口名称")).DeleteFor("[" & Vars.Var("窗口名称") & "] Is null")
        DataTables(Vars.Var("窗口名称")).save()
    End Sub

    Public Sub Click_a089cc8a(ByVal e As Foxtable.ControlEventArgs)
        With Tables("" & e.Form.Name & "_table1")
            ' Every space is stripped from each non-numeric cell, e.g. "A B " becomes "AB".
            For Each r In .rows
                For Each c In .cols
                    If c.IsNumeric = False Then
                        r.Item(c.Name) = r.Item(c.Name).Replace(" ", "")
                    End If
                Next
            Next
            .AutoSizeCols(2)
        End With
    End Sub

    Public Sub Click_a0a1aeed(ByVal e As Foxtable.ControlEventArgs)
        ' Only senders whose name contains 确定 go on, and the match ignores case.
        If e.Sender.name Like "*确定*" = False Then
            Exit Sub
        End If

        With Tables("" & e.Form.Name & "_table1")
            Dim GroupCount As Integer
            ' The visible-column count is used only to stop when no column is shown.
            For Each col As Foxtable.Col In .cols
                If col.Visible = True Then
                    GroupCount += 1
                End If
            Next
            If GroupCount = 0 Then
                Exit Sub
            End If

            ' Old groups are cleared, and one grand-total group (GroupOn "*") is built that sums
            ' the numeric columns. It appears below the data with the tree hidden.
            .SubtotalGroups.Clear()
            .GroupAboveData = False
            .TreeVisible = False
            .SpillNode = True
            Dim g As New Foxtable.SubtotalGroup
            g.Aggregate = Foxtable.AggregateEnum.Sum
            g.GroupOn = "*"
            Dim totalon As String
            For Each col As Foxtable.Col In .cols
                If col.IsNumeric = True Then
                    ' TotalOn becomes a list with a leading comma, e.g. numeric columns 数量 and 金额
                    ' give ",数量,金额".
                    totalon = totalon & "," & col.Name
                End If
            Next
            g.TotalOn = totalon
            g.Caption = "总计"
            .SubtotalGroups.Add(g)
            .Subtotal(False)
        End With
    End Sub

    Public Sub TextChanged_a1851036(ByVal e As Foxtable.ControlEventArgs)
        For Each r As Foxtable.Row In Vars.Var("录入表").Rows
            ' Every row takes the current text of the 运费结算地点 box on each keystroke.
            r.Item("运费结算地点") = e.Form.Controls("运费结算地点").text
        Next
    End Sub

    Public Sub TextChanged_a24583d4(ByVal e As Foxtable.ControlEventArgs)
        Dim s As String = e.Form.Controls("TextBox1").Text
        With Tables("" & e.Form.Name & "_table1")
            If s = "" Then
                .Filter = ""
            Else
                ' The text is wrapped in wildcards so it matches anywhere in the key column, e.g.
                ' typing ab gives Like '*ab*'.
                s = "'*" & s & "*'"
                .Filter = "" & Vars.Var("窗口名称") & " Like " & s
            End If
        End With
    End Sub

    Public Sub Click_a344cc17(ByVal e As Foxtable.ControlEventArgs)
        Forms("存货名称").Open()
    End Sub

    Public Sub Click_a34a9029(ByVal e As Foxtable.ControlEventArgs)
        Dim name As String = e.Form.Name
        Dim TreeView1 As Foxtable.WinForm.TreeView
        TreeView1 = e.Form.Controls("TreeView1")
        Dim n As Foxtable.WinForm.TreeNode
        n = TreeView1.SelectedNode
        If n IsNot Nothing Then
            ' A 新名称 child is added under the selected node and opened for editing. With no
            ' selection, nothing is added.
            n = n.Nodes.Add("新名称")
            TreeView1.SelectedNode = n
            TreeView1.Select()
            TreeView1.BeginEdit()
        End If
        If n Is Nothing Then Exit Sub
        Dim r As Foxtable.Row
        ' The new row stores the node's FullPath in the column named after the form, and
        ' AfterEditNode later overwrites it.
        r = Tables(name).AddNew()
        r.Item(name) = n.FullPath
    End Sub

    Public Sub CheckedChanged_a4a7e7ea(ByVal e As Foxtable.ControlEventArgs)
        With Tables("" & e.Form.Name & "_table1")
            If e.Form.Controls("外币结算").Checked = True Then
                .Cols("币种").Visible = True
                .Cols("汇率").Visible = True
                .Cols("原币金额").Visible = True
            Else
                .Cols("币种").Visible = False
                .Cols("汇率").Visible = False
                .Cols("原币金额").Visible = False
            End If
        End With
    End Sub

    Public Sub Click_a4d0fc13(ByVal e As Foxtable.ControlEventArgs)
        ' The sender's name is stored as 统计日期 only when that control is checked.
        If e.Form.Controls(e.Sender.name).checked = True Then
            Vars.Var("统计日期") = e.Sender.name
        End If
    End Sub

    Public Sub Click_a55483d4(ByVal e As Foxtable.ControlEventArgs)
        Vars.Var("科目名称") = Nothing

    End Sub

    Public Sub AfterSelectNode_a5e11437(ByVal e As Foxtable.TreeViewEventArgs)
        Dim name As String = e.Form.Name
        Dim r As Foxtable.DataRow
        ' The row is found by FullPath and mapped to its index in the grid. A negative index
        ' leaves the position unchanged.
        r = DataTables(name).Find("[" & name & "] = '" & e.Node.FullPath & "'")
        If r IsNot Nothing Then
            Dim i As Integer
            i = Tables(name).FindRow(r)
            If i >= 0 Then
                Tables(name).Position = i
            End If
        End If
    End Sub


    Public Sub AfterEditNode_a5e11437(ByVal e As Foxtable.TreeNodeEditEventArgs)
        Dim name As String = e.Form.Name
        ' The node is renamed first so that FullPath carries the new text into the duplicate
        ' check.
        If e.NewText <> Nothing Then
            e.Node.Name = e.NewText
            e.Node.Text = e.NewText
        End If

        Dim i As Integer
        ' An existing row with this path cancels the edit. Otherwise the current row takes the
        ' path and the new text as 标题, and is saved at once.
        i = CInt(Tables(name).Compute("count(公司名称)", "" & name & " = '" & e.Node.FullPath & "'"))
        If i > 0 Then
            MessageBox.Show("名称不能重复!")
            e.Cancel = True
        Else
            Tables(name).Current.Item(name) = e.Node.FullPath
            Tables(name).Current.Item("标题") = e.NewText
            DataTables(name).Save()
        End If
        Dim TreeView1 As Foxtable.WinForm.TreeView
        TreeView1 = e.Form.Controls("TreeView1")
        Dim n As Foxtable.WinForm.TreeNode
        n = TreeView1.SelectedNode
        ' The selected node's text is reset from the current row's stored 标题.
        n.Text = Tables(name).Current.Item("标题")
    End Sub

    Public Sub Click_a61c97ac(ByVal e As Foxtable.ControlEventArgs)
        Tables("" & e.Form.Name & "_table1").AddNew()
    End Sub

    Public Sub TextChanged_a63d15e2(ByVal e As Foxtable.ControlEventArgs)
        Dim s As String = e.Form.Controls("TextBox1").Text
        With Tables("" & e.Form.Name & "_table1")
            If s = "" Then
                .Filter = ""
            Else
                s = "'*" & s & "*'"
                ' This matches the search above but filters on the column named after the form.
                .Filter = "" & e.Form.Name & " Like " & s
            End If
        End With
    End Sub

End Module
