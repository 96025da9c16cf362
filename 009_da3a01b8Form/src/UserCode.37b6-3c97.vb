Option Compare Text
Imports Foxtable
Imports Foxtable.GlobalProperties
Imports Foxtable.Syscmd.Edit

Partial Public Module UserCode
    ''' <summary>
    ''' These handlers cover entry grids, tree-based name lists and document voiding, sharing Vars
    ''' entries such as 录入表, 父表t, 子表t and filter. Delete and rename on a tree node first count
    ''' matching rows by the node's full path: usage in 数据库 blocks deletion, and any descendant path
    ''' blocks both deletion and renaming. Voiding marks a document and all its detail rows, then
    ''' saves the parent and detail tables. The save handler checks required cells, saves, and then
    ''' reloads 子表dt for the last document of the period. The other handlers filter grids, rebuild
    ''' the 表结构 listing, or lock and save registration data.
    ''' </summary>
    Public Sub Click_37b6abbb(ByVal e As Foxtable.ControlEventArgs)
        '宏记录于 2013-05-17
        Dim Re As Double
        With Vars("录入表")

            ' Averages the currently selected block of 录入表, from its top-left to bottom-right
            ' cell.
            Re = .Aggregate(Foxtable.AggregateEnum.average, .TopRow, .LeftCol, .BottomRow, .RightCol)
        End With
        MessageBox.Show(CStr(Re))
    End Sub
    Public Sub Click_392587f5(ByVal e As Foxtable.ControlEventArgs)
        '删除
        Dim tableName As String = e.Form.Name '获取表的物理名称
        Dim t, Cnt As Integer
        Dim Current As Row = Tables(tableName).Current '获取当前行
        ' Nothing is deleted while no node is chosen in the tree (an empty tree has none).
        If e.Form.Controls("TreeView1").SelectedNode Is Nothing Then Exit Sub
        Dim sql As New SQLCommand
        Dim drr As DialogResult
        For Each c In Connections
            If Vars("外部数据源") = c.Name Then
                sql.ConnectionName = CStr(Vars("外部数据源"))
            End If
        Next
        ' Counts rows in 数据库, within filter, whose column named after the form holds the current
        ' value. Any count above zero means the name is in use, so it is not deleted.
        sql.CommandText = "SELECT COUNT(*) FROM {数据库} WHERE " & Vars("filter") & " and " & tableName & "='" & Replace(Current.Item(tableName) & "", "'", "''") & "'"
        t = sql.ExecuteScalar()
        If t <> 0 Then
            MessageBox.Show("已使用,不能删除!")
            Exit Sub
        End If

        Dim tr As Foxtable.WinForm.TreeView = e.Form.Controls("TreeView1")
        Dim currentnode As Foxtable.WinForm.TreeNode = tr.SelectedNode
        ' Counts the node's own row plus rows whose path starts with the node path and a
        ' backslash. For example, rows A and A\B give 2 for node A, so any count above 1 means
        ' descendants exist.
        Cnt = Tables(tableName).Compute("count(公司名称)", "" & tableName & " = '" & currentnode.FullPath & "' or " & tableName & " like '" & currentnode.FullPath & "\*'")
        If Cnt > 1 Then
            MessageBox.Show("有下级名称,不能删除!")
            Exit Sub
        End If

        drr = MessageBox.Show("确认是否删除?", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If drr = Windows.Forms.DialogResult.Yes Then

            Dim tree As Foxtable.WinForm.TreeView = e.Form.Controls("TreeView1")
            Dim node As Foxtable.WinForm.TreeNode = tree.SelectedNode
            If node IsNot Nothing Then
                ' The tree node is removed first. The row captured as Current at the start is
                ' deleted afterwards.
                node.Delete()
            End If
            e.Form.Controls("TreeView1").Select()

            Current.Delete()
        Else
            Exit Sub
        End If
    End Sub
    Public Sub TextChanged_3a0cb238(ByVal e As Foxtable.ControlEventArgs)
        '宏记录于 2013-05-22
        With DataTables("用户管理")
            .LoadFilter = "[公司名称] = '" & Replace(e.Form.Controls("公司名称").text & "", "'", "''") & "'"
            .Load()
        End With
        Dim lst As Foxtable.WinForm.ListBox = e.Form.Controls("ListBox1")
        ' Selects the first user after a reload when the list is not empty.
        If lst.Items.Count > 0 Then
            lst.SelectedIndex = 0
        End If
    End Sub
    Public Sub Click_3a100c9a(ByVal e As Foxtable.ControlEventArgs)
        '宏记录于 2013-05-21
        Dim t As Table = CurrentTable
        Dim v = t.Cols(t.ColSel).Name
        ' 存货名称 is excluded from repeat-fill. Any other selected column runs RepeatFill on the
        ' current table.
        If v = "存货名称" Then
            MessageBox.Show("本列只能逐个输入,不能填充!")
            Exit Sub
        End If
        RepeatFill()
    End Sub

    Public Sub Click_3a5e0177(ByVal e As Foxtable.ControlEventArgs)
        ' 表结构 is cleared and refilled with one row per column of every other table. It skips
        ' itself because its own rows are being added during the loop.
        DataTables("表结构").DeleteFor()
        Dim ro As Foxtable.Row
        For Each dt As Foxtable.DataTable In DataTables
            If dt.Name = "表结构" Then Continue For
            For Each d As Foxtable.DataCol In dt.DataCols
                ro = Tables("表结构").AddNew()
                ro("表名称") = dt.Name
                ro("列名称") = d.Name
                ro("列类型") = d.DataType.Name
                ro("列长度") = d.MaxLength
            Next
        Next
    End Sub

    Public Sub Click_3abc056c(ByVal e As Foxtable.ControlEventArgs)
        Dim ro As Foxtable.Row
        If Vars("父表t").current Is Nothing Then
            MessageBox.Show("没有单据,不能作废!")
            Exit Sub
        End If

        ro = Vars("父表t").current
        ' A document already marked 作废 is refused. Otherwise, marking happens only when it has
        ' detail rows, and then the parent row, the red label and every detail row all change
        ' together.
        If ro("房产状态") = "作废" Then
            MessageBox.Show("已作废,不能再次作废!")
            Exit Sub
        End If
        If Vars("子表t").Rows.count > 0 Then

            Vars("父表t").current("房产状态") = "作废"

            e.Form.Controls("作废").visible = True
            e.Form.Controls("作废").text = "作废"
            e.Form.Controls("作废").BackColor = Color.Red
            For Each ro In Vars("子表t").Rows
                ro("房产状态") = "作废"
            Next
            Vars("父表dt").Save()
            Vars("子表dt").save()
        Else
            MsgBox("没有单据!")
        End If
    End Sub
    Public Sub AfterLoad_3af546d5(ByVal e As Foxtable.FormEventArgs)
        With Tables(e.Form.Name & "_table1")
            ' These registration columns are shown read-only. The table is saved when the form
            ' closes.
            .Cols("机器码").AllowEdit = False
            .Cols("IP").AllowEdit = False
            .Cols("计算机名称").AllowEdit = False
        End With
    End Sub

    Public Sub BeforeClose_3af546d5(ByVal e As Foxtable.FormEventArgs)
        DataTables("注册").save
    End Sub
    Public Sub TextChanged_3b880e6d(ByVal e As Foxtable.ControlEventArgs)
        '宏记录于 2013-05-23
        Dim tr As Foxtable.WinForm.TreeView = e.Form.Controls("TreeView1")
        ' Collapses the tree, then selects each node whose text contains the search text. The
        ' selection ends on the last match in AllNodes order, and empty text only collapses the
        ' tree.
        tr.CollapseAll()
        If e.Form.Controls("textbox1").text = Nothing Then
            tr.CollapseAll()
            Exit Sub
        End If
        For Each n As Foxtable.WinForm.TreeNode In tr.AllNodes
            If n.Text.IndexOf(e.Form.Controls("textbox1").text) >= 0 Then
                tr.SelectedNode = n
            End If
        Next

    End Sub
    Public Sub Click_3bd8a556(ByVal e As Foxtable.ControlEventArgs)
        '处理
        Dim ro As Foxtable.Row
        If Vars("年") = Nothing Then
            MsgBox("选择年!")
            Exit Sub
        End If
        If Vars("月") = Nothing Then
            MsgBox("选择月!")
            Exit Sub
        End If
        ' With a single document for the month, the handler exits before the checks and the save.
        If Vars("父表t").Rows.count = 1 Then
            MessageBox.Show("本月只有一张单据")
            Exit Sub
        End If
        For Each ro In Vars("录入表")
            For Each column As Foxtable.Col In Vars("录入表").cols
                If column.Visible And ro.IsNull(column.Name) = True _
                    And column.AllowEdit = True Then
                    MessageBox.Show(column.Name + "为空")
                    Exit Sub
                End If
            Next

        Next

        Vars("父表dt").Save()
        Vars("子表dt").Save()
        ro = Vars("父表t").current
        If ro Is Nothing = False Then '避免当父表无记录时此脚本仍执行，否则会将自动筛选到第一个月。
            ' Moves to the last document, then reloads 子表dt with only that document's rows within
            ' filter.
            Vars("父表t").Position = Vars("父表t").Rows.Count - 1
            ro = Vars("父表t").current
            With Vars("子表dt")
                .LoadFilter = "[单据编号] = '" & Replace(ro("单据编号") & "", "'", "''") & "' and " & Vars("filter") & ""
                .Load()
            End With
        Else
            MessageBox.Show("本期无数据可查")
        End If

    End Sub
    Public Sub Click_3bf31937(ByVal e As Foxtable.ControlEventArgs)
        Dim tableName As String '获取表的物理名称
        Dim Cnt As Integer
        Dim tr As Foxtable.WinForm.TreeView = e.Form.Controls("TreeView1")
        Dim currentnode As Foxtable.WinForm.TreeNode = tr.SelectedNode
        If currentnode Is Nothing Then Exit Sub
        tableName = e.Form.Name
        ' This uses the same descendant count as deletion, so only leaf names can be renamed
        ' through inline editing.
        Cnt = Tables(tableName).Compute("count(公司名称)", "" & tableName & " = '" & currentnode.FullPath & "' or " & tableName & " like '" & currentnode.FullPath & "\*'")
        If Cnt > 1 Then
            MessageBox.Show("有下级名称,不能重命名!")
            Exit Sub
        End If

        tr.Select()
        tr.BeginEdit()
    End Sub
    Public Sub TextChanged_3c97933f(ByVal e As Foxtable.ControlEventArgs)
        Dim n1 As String = e.Form.Controls("TextBox1").Text
        Dim n2 As String = e.Form.Controls("TextBox2").Text
        Dim t As Table = Tables("" & e.Form.Name & "_table1")
        ' TextBox1 matches 合同编号 or 项目名称, and TextBox2 matches 存货代码. With both filled, And binds
        ' tighter than Or: inputs A and X give (合同编号 Like '*A*' And 存货代码 Like '*X*') Or (项目名称 Like
        ' '*A*' And 存货代码 Like '*X*').
        If n2 = "" Then
            If n1 = "" Then
                t.Filter = ""
            Else
                n1 = "'*" & n1 & "*'"
                t.Filter = "合同编号 Like " & n1 & " Or 项目名称 Like " & n1 & ""
            End If
        Else
            n2 = "'*" & n2 & "*'"
            If n1 = "" Then
                t.Filter = "存货代码 Like " & n2 & ""
            Else
                n1 = "'*" & n1 & "*'"
                t.Filter = "合同编号 Like " & n1 & " And 存货代码 Like " & n2 & " Or 项目名称 Like " & n1 & " And 存货代码 Like " & n2 & ""
            End If
        End If

    End Sub
End Module
