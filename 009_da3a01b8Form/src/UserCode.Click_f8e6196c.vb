Imports Foxtable

Partial Public Module UserCode
    ''' <summary>
    ''' 在控件被单击时发生
    ''' </summary>
    ''' <param name="e">事件参数，使用e.Form访问表单，e.Sender访问触发事件的控件</param>
    ''' <remarks></remarks>
    Public Sub Click_f8e6196c(ByVal e As Foxtable.ControlEventArgs)
        ' Undoes the last edit through the built-in edit command.
        Syscmd.Edit.Undo()
    End Sub
End Module
