' Keeps a row's combined 房产名称 in step with its seven part columns, and pushes edits of 房产名称, 计量单位
' or 数量 to matching child rows through SQL UPDATE commands. The child table, base filter and data
' source name come from shared global variables, which must be set before these handlers run. Each
' UPDATE matches rows on that filter plus the row's 地块名称 and 房产名称.
Option Compare Text

Public Module UserCode

    Sub DataColChanged(e As Foxtable.DataColEventArgs)

        Select Case e.DataCol.Name
            Case "房产名称0", "房产名称1", "房产名称2", "房产名称3", "房产名称4", "房产名称5", "房产名称6"
                ' Blank parts still add separators, so "A", "B" and five empty parts give
                ' "A\B\\\\\", which the next line trims to "A\B"; an empty middle part leaves "\\"
                ' inside.
                e.DataRow("房产名称")=e.DataRow("房产名称0")&"\"& e.DataRow("房产名称1")&"\"& e.DataRow("房产名称2")&"\"& e.DataRow("房产名称3")&"\"& e.DataRow("房产名称4")&"\"& e.DataRow("房产名称5")&"\"& e.DataRow("房产名称6")
                e.DataRow("房产名称") = e.DataRow("房产名称").Trimend("\")
            Case "房产名称","计量单位"
                Dim Filter As String
                ' Child rows still hold the previous name, so a rename matches them on e.OldValue.
                Filter = "" & Foxtable.GlobalProperties.Vars.Var("filter") & " And 地块名称='" & SqlText(e.DataRow("地块名称")) & "' and 房产名称='" & SqlText(If(e.DataCol.Name = "房产名称", e.OldValue, e.DataRow("房产名称"))) & "'"
                Dim cmd1 As New Foxtable.SQLCommand
                ' Only a connection whose name matches 外部数据源 is used, compared case-insensitively
                ' under Option Compare Text; with no match, ConnectionName stays unset.
                For Each conn As Foxtable.Connection In Foxtable.GlobalProperties.Connections
                    If Foxtable.GlobalProperties.Vars.Var("外部数据源") = conn.Name Then
                        cmd1.ConnectionName = Foxtable.GlobalProperties.Vars.Var("外部数据源")
                    End If
                Next
                cmd1.CommandText = "UPDATE {" & Foxtable.GlobalProperties.Vars.Var("子表t").name & "} SET " & e.DataCol.Name & " = '" & SqlText(e.DataRow(e.DataCol.Name)) & "' WHERE " & Filter & ""
                cmd1.ExecuteNonQuery()
            Case "数量"
                Dim fil As String
                fil = "" & Foxtable.GlobalProperties.Vars.Var("filter") & " And 地块名称='" & SqlText(e.DataRow("地块名称")) & "' and 房产名称='" & SqlText(e.DataRow("房产名称")) & "'"
                Dim cm As New Foxtable.SQLCommand
                For Each conn As Foxtable.Connection In Foxtable.GlobalProperties.Connections
                    If Foxtable.GlobalProperties.Vars.Var("外部数据源") = conn.Name Then
                        cm.ConnectionName = Foxtable.GlobalProperties.Vars.Var("外部数据源")
                    End If
                Next
                ' A cleared quantity writes 0 rather than a quoted empty value.
                If e.NewValue = Nothing Then
                    cm.CommandText = "UPDATE {" & Foxtable.GlobalProperties.Vars.Var("子表t").name & "} SET " & e.DataCol.Name & " = 0 WHERE " & fil & ""
                Else
                    cm.CommandText = "UPDATE {" & Foxtable.GlobalProperties.Vars.Var("子表t").name & "} SET " & e.DataCol.Name & " = '" & SqlText(e.NewValue) & "' WHERE " & fil & ""
                End If
                cm.ExecuteNonQuery()
        End Select
    End Sub

    Private Function SqlText(value As Object) As String
        ' Concatenating with "" turns Nothing into an empty string, and doubling quotes keeps
        ' O'Neil as 'O''Neil' inside the literal.
        Return CStr("" & value).Replace("'", "''")
    End Function

    Sub CellButtonClick(e As Foxtable.RowColEventArgs)
          Foxtable.GlobalProperties.Forms("产品名称_地块名称").Open(Integer.MaxValue, Integer.MaxValue)
    End Sub
End Module
