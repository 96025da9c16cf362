' Shows the 单据编号 of the current 父表t row, prefixed with a label, on the form's 单据编号 control; with
' no current row it does nothing.
Imports Foxtable

Partial Public Module UserCode
    ''' <summary>
    ''' 在控件被单击时发生
    ''' </summary>
    ''' <param name="e">事件参数，使用e.Form访问表单，e.Sender访问触发事件的控件</param>
    ''' <remarks></remarks>
    Public Sub Click_f606c33c(ByVal e As Foxtable.ControlEventArgs)
        If Vars("父表t").current Is Nothing Then
            Return
        Else
            Dim r As Row = Vars("父表t").current

            e.Form.Controls("单据编号").text = "单据编号" & r.Item("单据编号")
        End If

    End Sub
End Module
