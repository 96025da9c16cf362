Imports Foxtable
Imports Foxtable.Events

Partial Public Module UserCode
    ''' <summary>
    ''' 当文本更改时发生
    ''' </summary>
    ''' <param name="e">事件参数，使用e.Form访问表单，e.Sender访问触发事件的控件</param>
    ''' <remarks></remarks>
    Public Sub TextChanged_f45e416b(ByVal e As Foxtable.ControlEventArgs)
        Vars("字体大小") = e.Form.Controls("字体大小").text

        Dim t As Table = Vars("录入表")
        Dim f As System.Drawing.Font
        ' Keeps the grid's font name and style and changes only the size. Text that is not a
        ' number fails the conversion.
        f = New Font(t.Font.Name, (Vars("字体大小")), t.Font.Style)
        t.Font = f
    End Sub
End Module
