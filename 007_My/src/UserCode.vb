' Turns each row of a query table (a column of "数据库", a comparison, a value and a connector) into
' a filter expression stored in "公式". PrepareEdit runs before editing and DataColChanged after a
' cell changes. Text comparison makes tests such as = "Like" ignore case.
Option Compare Text

Imports Foxtable

Public Module UserCode
    Public Sub PrepareEdit(ByVal e As Foxtable.RowColEventArgs)
        ' The first condition has no earlier one to join, so its connector is locked.
        If e.Col.Name = "逻辑" And GlobalProperties.CurrentTable.Position = 0 Then
            e.Cancel = True
        End If

        If e.Col.Name = "查询内容" And e.Row("查询项目") <> Nothing Then
            Dim colName As String = e.Row("查询项目")
            If GlobalProperties.DataTables("数据库").DataCols(colName).IsDate Then
                GlobalProperties.Tables("查询").Cols("查询内容").DropForm = "万年历"
            Else
                GlobalProperties.Tables("查询").Cols("查询内容").DropForm = ""
            End If
        End If
    End Sub

    Public Sub DataColChanged(ByVal e As Foxtable.DataColEventArgs)
        Dim colName As String = e.DataRow("查询项目")
        If e.DataCol.Name = "查询项目" Or e.DataCol.Name = "比较" Or e.DataCol.Name = "查询内容" Or e.DataCol.Name = "逻辑" Then
            If e.DataRow("查询项目") <> Nothing And e.DataRow("查询内容") <> Nothing And e.DataRow("比较") <> Nothing Then
                ' For example, 名称, Like and a'b give [名称] Like '%a''b%', with the quote doubled.
                If e.DataRow("比较") = "Like" Then
                    e.DataRow("公式") = e.DataRow("逻辑") & "[" & e.DataRow("查询项目") & "] " & e.DataRow("比较") & " " & "'" & "%" & Replace(CStr(e.DataRow("查询内容")), "'", "''") & "%" & "'"
                ElseIf Not GlobalProperties.DataTables("数据库").DataCols(colName).IsDate Then
                    e.DataRow("公式") = e.DataRow("逻辑") & "[" & e.DataRow("查询项目") & "] " & e.DataRow("比较") & " " & "'" & Replace(CStr(e.DataRow("查询内容")), "'", "''") & "'"
                ElseIf GlobalProperties.DataTables("数据库").DataCols(colName).IsDate Then
                    ' Date values are wrapped in # delimiters rather than quotes.
                    e.DataRow("公式") = e.DataRow("逻辑") & "[" & e.DataRow("查询项目") & "] " & e.DataRow("比较") & " #" & e.DataRow("查询内容") & "#"
                End If
            End If
            ' An empty value replaces any formula with an is null test.
            If e.DataRow("查询内容") = Nothing Then
                e.DataRow("公式") = e.DataRow("逻辑") & "[" & e.DataRow("查询项目") & "] is null"
            End If
        End If
        ' Rows after the first default to And once a column is chosen.
        If e.DataCol.Name = "查询项目" And e.DataRow("逻辑") = Nothing And GlobalProperties.CurrentTable.Position <> 0 Then
            e.DataRow("逻辑") = "And"
        End If
    End Sub

End Module
