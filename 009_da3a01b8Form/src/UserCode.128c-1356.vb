' Event handlers for the 编辑 form, which share state through the global Vars dictionary: the parent
' table and its DataTable, the child DataTable, the entry table and a filter string. A timer
' writes the form name into Vars and the form title. The save and new-document handlers reject
' incomplete entry rows, then save the parent before the child. The text-change handlers either
' select tree nodes or filter the table named after the form plus "_table1".
Option Compare Text
Imports Foxtable
Imports Foxtable.GlobalProperties

Partial Public Module UserCode

    Public Sub TimerTick_128c9d99(ByVal e As Foxtable.FormEventArgs)    '浮动窗口1计时器,窗口名称:编辑,计时器间隔:500, 毫秒

        ' Remove(0, 3) drops the first three characters, so a form named "abcXYZ" gives "XYZ"; a
        ' name shorter than three characters throws.
        Vars("编辑名称") = e.Form.Name.Remove(0, 3)

        Vars("查询窗口") = e.Form.Name

        e.Form.Text = Vars("编辑名称") & "   " & Vars("查询窗口")


    End Sub
    Public Sub Click_12c944da(ByVal e As Foxtable.ControlEventArgs)    '保存,窗口名称:编辑
        If Vars("父表t").current Is Nothing Then Exit Sub '没有当前行则返回

        '检查非空
        Dim cc As Foxtable.Col
        ' Checking stops at the first visible, editable null cell, so nothing is saved while any
        ' entry row is incomplete.
        For Each r As Foxtable.Row In Vars("录入表").rows
            For Each cc In Vars("录入表").cols
                If cc.Visible = True AndAlso r.IsNull(cc.Name) = True AndAlso cc.AllowEdit = True Then
                    MessageBox.Show(cc.Name & "为空,保存失败!")
                    Exit Sub
                End If
            Next


        Next


        ' Parent rows with an empty or null 单据类型 are deleted here, so the following Save removes
        ' them from storage.
        Vars("父表dt").deletefor("单据类型='' Or 单据类型 Is Null")


        Vars("父表dt").Save

        Vars("子表dt").save
        MessageBox.Show("保存成功!")

    End Sub
    Public Sub TextChanged_13120f9c(ByVal e As Foxtable.ControlEventArgs)    '查询变化,窗口名称:编辑,控件名称:textbox1
        Dim tree As Foxtable.WinForm.TreeView = e.Form.Controls("TreeView1")
        tree.CollapseAll() '分组同级折叠
        ' In VB an empty string equals Nothing, so clearing the box leaves the tree collapsed with
        ' no search.
        If e.Form.Controls("textbox1").text = Nothing Then
            tree.CollapseAll() '分组同级折叠
            Exit Sub
        End If


        For Each tn As Foxtable.WinForm.TreeNode In tree.AllNodes

            ' IndexOf = 0 means the node text starts with the query; each match is selected in
            ' turn, so the last match in AllNodes order stays selected.
            If tn.text.IndexOf(e.Form.Controls("textbox1").text) = 0 Then
                tree.SelectedNode = tn
            End If
        Next
    End Sub
    Public Sub Click_13123c78(ByVal e As Foxtable.ControlEventArgs)    '取菜单,窗口名称:编辑
        Dim tb As Foxtable.DataTable, s As Integer
        tb = DataTables(e.Form.Name)

        If Vars("地块名称") = Nothing Then
            MessageBox.Show("地块名称不能为空!")
            Exit Sub
        End If

        ' Removes rows whose column named after the form contains both 个 and 体.
        DataTables(e.Form.Name).DeleteFor("" & e.Form.Name & " Like '%个%' and " & e.Form.Name & " like '%体%'")
        s = 0
        '取字段唯一值
        Dim vs As List(Of String) = tb.GetUniqueValues("", e.Form.Name)

        For Each v As String In vs
            s = s + 1
        Next
        If tb.DataRows.Count <> s Then

        End If


        '询问增加的行数
        Dim num As Integer '定义整数变量num
        If InputValue(num, "行数", "请输入行数:") Then '询问增加的行数并赋值给num，如果返回True说明用户按的是确认（如果按的是取消则立即退出）
            Output.Show(num) '窗口输出num

        End If

        ' num stays 0 if the prompt is cancelled.
        Tables(e.Form.Name & "_table1").AddNew(num)


    End Sub

    Public Sub Click_13461e30(ByVal e As Foxtable.ControlEventArgs)    '新增单据,窗口名称:编辑
        Dim r As Foxtable.Row

        If Vars("年") = Nothing Then
            MessageBox.Show("选择年!")
            Exit Sub
        End If

        If Vars("月") = Nothing Then
            MessageBox.Show("选择月!")
            Exit Sub
        End If
        '判断一个月之内能否添加多个单据 

        If Vars("父表t").Rows.count = 1 Then
            MessageBox.Show("本月只有一张单据")
        End If


        '检查非空
        For Each r In Vars("录入表")
            For Each c As Foxtable.Col In Vars("录入表").cols
                If c.Visible And r.IsNull(c.Name) AndAlso c.AllowEdit Then
                    MessageBox.Show(c.Name & "为空")
                    Exit Sub
                End If
            Next
        Next
        Vars("父表dt").Save

        Vars("子表dt").Save

        '定位到最新一行

        r = Vars("父表t").current
        If r Is Nothing Then
            MessageBox.Show("本期无数据可查")
        Else
            ' After moving one row forward, the child table reloads only rows with the new current
            ' row's 单据编号, with quotes doubled, and Vars("filter") appended.
            Vars("父表t").Position = Vars("父表t").Position + 1
            r = Vars("父表t").current
            Dim dt As Object
            dt = Vars("子表dt")
            dt.LoadFilter = "[单据编号] = '" & (r("单据编号") & "").Replace("'", "''") & "' and " & Vars("filter") & ""
            dt.Load()
            dt = Nothing


        End If


    End Sub
    Public Sub TextChanged_1356e72a(ByVal e As Foxtable.ControlEventArgs)    '编辑名称更新筛选器,窗口名称:编辑,控件名称:TextBox1

        Dim t As Foxtable.Table, sv As String

        sv = e.Form.Controls("TextBox1").Text
        t = Foxtable.GlobalProperties.Tables(e.Form.Name & "_table1")

        If sv = "" Then
            '清空文本
            t.Filter = ""
        Else
            ' Typing O'Neil gives '*O''Neil*', matched against the column named in Vars("窗口名称").
            sv = "'*" & sv.Replace("'", "''") & "*'"
            t.Filter = Vars("窗口名称") & " Like " & sv

        End If

    End Sub

End Module
