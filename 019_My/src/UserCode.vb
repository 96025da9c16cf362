Option Compare Text
Imports Foxtable

'-----------------------------------------------------------------------------
'命名为UserCode的模块，其中的过程将被视为自定义事件并加入到Foxtable的自定义代码列表中
'-----------------------------------------------------------------------------
Public Module UserCode

    Sub KeyDown(ByVal e As KeyEventArgs)
        Dim r = CurrentTable.Current
        If r Is Nothing Then Return
        ' A key press unlocks the current record only while 审核 is empty: an audited record stays locked.
        If (r("审核") = Nothing) Then r.Locked = False

    End Sub
    Sub KeyUp(ByVal e As KeyEventArgs)
        Dim r = CurrentTable.Current
        If r Is Nothing Then Return
        ' An empty 审核 field leaves the record editable after release; any value locks it again.
        If (r("审核") = Nothing) Then

            r.Locked = False
        Else

            r.Locked = True
        End If

    End Sub


End Module
