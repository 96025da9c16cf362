' Opens the 帮助 form at its own default position.
Imports Foxtable

Partial Public Module UserCode
    ''' <summary>
    ''' 在控件被单击时发生
    ''' </summary>
    ''' <param name="e">事件参数，使用e.Form访问表单，e.Sender访问触发事件的控件</param>
    ''' <remarks></remarks>
    Public Sub Click_f7dd5aaf(ByVal e As Foxtable.ControlEventArgs)
        Forms("帮助").Open(Integer.MaxValue, Integer.MaxValue)

    End Sub
End Module
