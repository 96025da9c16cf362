' Event handlers for the table stored in Vars under "编辑表": changing the current row resizes its
' columns, and a key pressed on a locked current row shows a message naming that row.
Option Compare Text

Imports System.Windows.Forms
Imports Foxtable.GlobalProperties

''' <summary>
''' 表单的UserCode中包含表单的事件代码。
''' </summary>
Public Module UserCode

    Public Sub CurrentChanged(ByVal e As Foxtable.TableEventArgs)
        '此事件在当前行发生改变后发生

        Vars.Var("编辑表").autosizecols()
    End Sub
    Public Sub PositionChanged(ByVal e As Foxtable.TableEventArgs)
        '此事件在当前行发生改变后发生

        Vars.Var("编辑表").autosizecols()

    End Sub

    Public Sub KeyDown(ByVal e As Foxtable.KeyEventArgs)
        '此事件在表格中触发键盘的某个键按下时发生
        Dim r As Foxtable.Row = Vars.Var("编辑表").current

        ' The row's name comes from the column named in Vars "编辑名称"; the handler only warns and
        ' sets nothing on e.
        If r IsNot Nothing AndAlso r.Locked Then MessageBox.Show("" & r.Item(Vars.Var("编辑名称")) & "已使用,不能修改!")

    End Sub

End Module
