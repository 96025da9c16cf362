' Stores the clicked control's name in 统计日期 while that control is checked; clicking it while
' unchecked leaves the variable unchanged.
Option Compare Text
Imports Foxtable

Partial Public Module UserCode
    ''' <summary>
    ''' 在控件被单击时发生
    ''' </summary>
    ''' <param name="e">事件参数，使用e.Form访问表单，e.Sender访问触发事件的控件</param>
    ''' <remarks></remarks>
    Public Sub Click_f86e6c4a(ByVal e As Foxtable.ControlEventArgs)
        If e.Form.Controls(e.Sender.name).checked = True Then
            Vars("统计日期") = e.Sender.name
        End If

    End Sub
End Module
