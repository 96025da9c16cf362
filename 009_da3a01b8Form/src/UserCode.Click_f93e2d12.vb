' Requires 年 and 月 to be chosen, then stops at the first visible, editable empty cell of 录入表.
' After that it saves 父表dt and 子表dt, steps 父表t back one row, and reloads 子表dt with that record's
' 单据编号 combined with Vars("filter").
Option Compare Text
Imports Foxtable

Partial Public Module UserCode
    ''' <summary>
    ''' 在控件被单击时发生
    ''' </summary>
    ''' <param name="e">事件参数，使用e.Form访问表单，e.Sender访问触发事件的控件</param>
    ''' <remarks></remarks>
    Public Sub Click_f93e2d12(ByVal e As Foxtable.ControlEventArgs)
        Dim r, rzb As Row
        Dim c As Col
        If Vars("年") = Nothing Then
            MessageBox.Show("选择年!")
            Return
        End If
        If Vars("月") = Nothing Then
            MessageBox.Show("选择月!")
            Return
        End If
        ' This is only a notice: with a single record the procedure still continues.
        If Vars("父表t").Rows.count = 1 Then
            MessageBox.Show("本月只有一张单据")
        End If
        '非必选项
        For Each r In Vars("录入表")
            For Each c In Vars("录入表").cols
                If c.Visible And r.IsNull(c.Name) AndAlso c.AllowEdit Then

                    MessageBox.Show(c.Name & "为空")
                    Return
                End If
            Next
        Next

        Vars("父表dt").Save()
        Vars("子表dt").Save()
        r = Vars("父表t").current
        If r Is Nothing Then
            MessageBox.Show("本期无数据可查")
        Else
            Vars("父表t").Position = Vars("父表t").Position - 1
            r = Vars("父表t").current
            With Vars("子表dt")
                ' Single quotes in 单据编号 are doubled so the value stays inside the quoted filter
                ' literal.
                .LoadFilter = "[单据编号] = '" & Replace(r.Item("单据编号") & "", "'", "''") & "' and " & Vars("filter") & ""
                .Load()
            End With
        End If
    End Sub
End Module
