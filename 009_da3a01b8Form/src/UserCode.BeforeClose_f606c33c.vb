Imports Foxtable

Partial Public Module UserCode
    ''' <summary>
    ''' 当表单关闭之前发生
    ''' </summary>
    ''' <param name="e">事件参数，使用e.Form访问表单</param>
    ''' <remarks></remarks>
    Public Sub BeforeClose_f606c33c(ByVal e As Foxtable.FormEventArgs)
    End Sub
End Module
