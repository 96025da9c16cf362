' Keeps a row's derived columns in step when a source column changes: seven product parts are
' joined into one backslash path, eight hierarchical name columns are split into numbered level
' columns, and two dates fill year, month and quarter columns.
Option Compare Text

Public Module UserCode
	Public Sub DataColChanged(ByVal e As Foxtable.DataColEventArgs)
		Select Case e.DataCol.Name
		Case "产品名称0", "产品名称1", "产品名称2", "产品名称3", "产品名称4", "产品名称5", "产品名称6"
			' Empty parts still keep their separators, so the joined value always has six
			' backslashes.
			e.DataRow("产品名称") = e.DataRow("产品名称0") & "\" & e.DataRow("产品名称1") & "\" & e.DataRow("产品名称2") & "\" & e.DataRow("产品名称3") & "\" & e.DataRow("产品名称4") & "\" & e.DataRow("产品名称5") & "\" & e.DataRow("产品名称6")
		End Select
		Select Case e.DataCol.Name
		Case "地区名称", "科目名称", "合同名称", "员工姓名", "项目名称", "房产名称", "地块名称", "单位名称"
			Dim _str() As String = e.DataRow(e.DataCol.Name).split("\")
			For Each _col As Foxtable.DataCol In e.DataTable.DataCols
				' Option Compare Text makes this Like test ignore case; clearing every longer
				' matching column first means a shorter new path, say "A\B" after "A\B\C", leaves
				' no stale 地区名称2.
				If _col.Name Like ("*" & e.DataCol.Name & "*") AndAlso _col.Name.Length > e.DataCol.Name.Length Then
					e.DataRow(_col.Name) = Nothing '若该行存在更细的
				End If
			Next
			For i As Integer = 0 To _str.Length - 1
				' Segment i goes into the column named by appending i, so "A\B" fills 地区名称0 and
				' 地区名称1.
				e.DataRow("" & e.DataCol.Name & "" & i & "") = _str(i)
			Next
		Case "录入日期"
			If e.DataRow("录入日期") <> Nothing Then
				e.DataRow("录入年") = e.DataRow("录入日期").year
				' The month is padded to two digits, so May 2023 gives "202305".
				e.DataRow("录入年月") = e.DataRow("录入日期").Year & CStr(e.DataRow("录入日期").month).PadLeft(2, "0")

				Dim Q As Integer = e.DataRow("录入日期").month
				Select Case Q
					Case 1, 2, 3
						' The year is followed by the quarter digit, so May 2023 gives "20232".
						e.DataRow("录入季度") = e.DataRow("录入日期").Year & 1
					Case 4, 5, 6
						e.DataRow("录入季度") = e.DataRow("录入日期").Year & 2
					Case 7, 8, 9
						e.DataRow("录入季度") = e.DataRow("录入日期").Year & 3
					Case 10, 11, 12
						e.DataRow("录入季度") = e.DataRow("录入日期").Year & 4
				End Select
			Else
				e.DataRow("录入年月") = Nothing
				e.DataRow("录入季度") = Nothing
			End If
		Case "发生日期"
			If e.DataRow("发生日期") <> Nothing Then
				e.DataRow("发生年") = e.DataRow("发生日期").year
				e.DataRow("发生月") = CStr(e.DataRow("发生日期").month).PadLeft(2, "0")
				e.DataRow("发生年月") = e.DataRow("发生日期").Year & CStr(e.DataRow("发生日期").month).PadLeft(2, "0")

				Select Case CInt(e.DataRow("发生日期").month)
					Case 1, 2, 3
						e.DataRow("发生季度") = e.DataRow("发生日期").Year & 1
					Case 4, 5, 6
						e.DataRow("发生季度") = e.DataRow("发生日期").Year & 2
					Case 7, 8, 9
						e.DataRow("发生季度") = e.DataRow("发生日期").Year & 3
					Case 10, 11, 12
						e.DataRow("发生季度") = e.DataRow("发生日期").Year & 4
				End Select
			Else
				e.DataRow("发生年月") = Nothing
				e.DataRow("发生年") = Nothing
				e.DataRow("发生月") = Nothing
				e.DataRow("发生季度") = Nothing
			End If
		End Select
	End Sub

End Module
