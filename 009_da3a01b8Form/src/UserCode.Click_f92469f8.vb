Imports Foxtable

Partial Public Module UserCode
    ''' <summary>
    ''' 在控件或单元格被单击时发生
    ''' </summary>
    ''' <param name="e">事件参数</param>
    ''' <remarks></remarks>
    Public Sub Click_f92469f8(ByVal e As Foxtable.ControlEventArgs)
        ' Each click clears the chosen 地块名称.
        Vars("地块名称") = Nothing
    End Sub
End Module
