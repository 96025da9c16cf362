' Deletes an edited row when its company name now appears more than once in the 公司名称 table.
Option Compare Text

Imports Foxtable

Public Module UserCode
   Sub DataColChanged(ByVal e As DataColEventArgs)
      Dim r As DataRow = e.DataRow
      ' Single quotes are doubled so a name like O'Neil filters as 'O''Neil'.
      Dim NameC As Integer = GlobalProperties.Tables("公司名称").Compute("count(公司名称)", "公司名称='" & Replace(r("公司名称") & "", "'", "''") & "'")
      If NameC > 1 Then  '如果公司名称超过一个
         r.Delete()      '删除重复的公司名称
      End If

   End Sub
End Module
