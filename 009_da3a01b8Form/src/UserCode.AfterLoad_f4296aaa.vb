Imports Foxtable

Partial Public Module UserCode
    ''' <summary>
    ''' 在“表单事件”中添加这一行代码
    ''' AfterLoad(sender, e)
    ''' </summary>
    ''' <param name="e">事件参数，使用e.Form访问表单</param>
    ''' <remarks></remarks>
    Public Sub AfterLoad_f4296aaa(ByVal e As Foxtable.FormEventArgs)
        Dim dt As DataTable = DataTables("用户管理")
        ' Loads only rows whose 用户姓名 is empty rather than the whole user table.
        dt.LoadFilter = "[用户姓名]=''"
        dt.Load(True)

    End Sub
End Module
