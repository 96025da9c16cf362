Imports Foxtable

Partial Public Module UserCode
    ''' <summary>
    ''' 在控件被单击时发生
    ''' </summary>
    ''' <param name="e">事件参数，使用e.Form访问表单，e.Sender访问触发事件的控件</param>
    ''' <remarks></remarks>
    Public Sub Click_f811d72e(ByVal e As Foxtable.ControlEventArgs)
        ' Integer.MaxValue for both coordinates (Open's default) leaves the help form at its own
        ' position, like the other helper forms.
        Forms("帮助").Open(Integer.MaxValue, Integer.MaxValue)
    End Sub
End Module
