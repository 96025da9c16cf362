' Strips spaces from every non-boolean cell of the table named after the form plus _table1. It
' then copies 公司名称 from the last row of 编辑表 into the last 用户管理 row. When a name was given, it also
' deletes the empty rows of the edited table and saves that table and 用户管理.
Option Compare Text
Imports Foxtable

Partial Public Module UserCode
    ''' <summary>
    ''' 在控件被单击时发生
    ''' </summary>
    ''' <param name="e">事件参数，使用e.Form访问表单，e.Sender访问触发事件的控件</param>
    ''' <remarks></remarks>
    Public Sub Click_f7788cb6(ByVal e As Foxtable.ControlEventArgs)
        Dim ro, currowdb As Row
        Dim t As Table
        Dim col As Col

        ro = Vars("编辑表").Rows(Vars("编辑表").Rows.count - 1)

        t = Tables("" & e.Form.Name & "_table1")
        For Each currowdb In t.Rows
            For Each col In t.Cols
                If col.IsBoolean = False Then
                    currowdb.Item(col.Name) = currowdb.Item(col.Name).Replace(" ", "")
                End If
            Next
        Next

        currowdb = Tables("用户管理").Rows(Tables("用户管理").Rows.Count - 1)
        ' An empty 公司名称 equals Nothing in a string comparison, so it takes the failure branch and
        ' nothing is saved.
        If ro.Item("公司名称") <> Nothing Then
            currowdb.Item("公司名称") = ro.Item("公司名称")
            DataTables(Vars("编辑名称")).deletefor("[" & Vars("编辑名称") & "] Is null")
            DataTables(Vars("编辑名称")).save()
            DataTables("用户管理").Save()
            MessageBox.Show("保存成功!")
        Else
            MessageBox.Show("公司名称为空,保存失败!")
        End If
    End Sub
End Module
