Option Compare Text
Imports Foxtable.GlobalProperties

Public Module UserCode

'请不要修改或删除下面这行,UserCode.vb必须包含一个UserCode模块，否则功能将出现异常
Sub DataColChanged(ByVal e As Foxtable.DataColEventArgs)
	Select Case e.DataCol.Name
		Case "员工姓名0", "员工姓名1", "员工姓名2" '三个关键字段任意一个列值改变，都要重新汇总组成员工姓名
			e.DataRow("员工姓名")=e.DataRow("员工姓名0") & "\" & e.DataRow("员工姓名1") & "\" & e.DataRow("员工姓名2")
	End Select
	
	' A level change sets 员工姓名, whose own change checks the changed row.
	If e.DataCol.Name <> "员工姓名" Then Return
	Dim r As Foxtable.DataRow
	r = e.DataRow
	Dim rowCount As Integer
	' Apostrophes are doubled so names containing one keep the quoted filter valid.
	rowCount = Tables("员工姓名").Compute("count(员工姓名)", "员工姓名='" & Replace(r("员工姓名") & "", "'", "''") & "' and " & Vars.Var("filter") & "")
	' The count includes this row, so above one means a duplicate exists.
	If rowCount > 1 Then    '如果有相同的项那么就删除当前这个 与其他的不同的名称图表变成一个
		r.Delete()   '把相同的名称给删除
	End If
End Sub

End Module
