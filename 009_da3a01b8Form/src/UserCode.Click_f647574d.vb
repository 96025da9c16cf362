Imports Foxtable

Partial Public Module UserCode
    ''' <summary>
    ''' 在控件或单元格被单击时发生
    ''' </summary>
    ''' <param name="e">事件参数</param>
    ''' <remarks></remarks>
    Public Sub Click_f647574d(ByVal e As Foxtable.ControlEventArgs)
        ' Opens the helper form with both coordinates set to Integer.MaxValue, as the other helper
        ' forms do.
        Forms("变量_房产名称").Open(Integer.MaxValue, Integer.MaxValue)
    End Sub
End Module
