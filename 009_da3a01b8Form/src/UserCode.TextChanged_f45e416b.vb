Imports Foxtable

Partial Public Module UserCode
    ''' <summary>
    ''' 当文本更改时发生
    ''' </summary>
    ''' <param name="e">事件参数，使用e.Form访问表单，e.Sender访问触发事件的控件</param>
    ''' <remarks></remarks>
    Public Sub TextChanged_f45e416b(ByVal e As Foxtable.ControlEventArgs)
        ' An empty box, a text that is not a number or 0 is no size: the font stays as it is.
        If Not IsNumeric(e.Form.Controls("字体大小").text) OrElse Val(e.Form.Controls("字体大小").text) <= 0 Then Exit Sub
        Vars("字体大小") = e.Form.Controls("字体大小").text

        Dim t As Table = Vars("录入表")
        Dim f As System.Drawing.Font
        ' Keeps the grid's font name and style and changes only the size.
        f = New Font(t.Font.Name, (Vars("字体大小")), t.Font.Style)
        t.Font = f
    End Sub
End Module
