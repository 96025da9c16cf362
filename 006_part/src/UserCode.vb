' Table event handlers that keep several lookup columns pick-only, open a per-column window from
' cell buttons, and validate edits to price, date, amount and property-name columns on property
' sales rows. KeyPressEdit and KeyDownEdit act while a cell is being edited, and KeyDown acts
' outside edit mode; all three repeat the same column list, so that list must be kept in step
' across them. DataColChanging queries the latest contract, reservation or pricing date for the
' same plot and property, and cancels changes that would fall on or before it. Each query is
' scoped by the shared Vars("filter") and may run on the connection named in Vars("外部数据源"). Option
' Compare Text makes every Like test and column-name match here case-insensitive.
Option Compare Text
Imports System.Windows.Forms
Imports Foxtable
Public Module UserCode


    ''' <summary>
    ''' Cancelling every key press while a listed column is being edited stops typed text from
    ''' reaching the cell. Back and Delete are cancelled separately in KeyDownEdit and KeyDown.
    ''' </summary>
    Public Sub KeyPressEdit(ByVal e As KeyPressEditEventArgs)
        '控制只能从已有列表中选择
        Select Case e.Col.Name
            Case "合同名称"
                e.Cancel = True
            Case "单位名称"
                e.Cancel = True
            Case "员工姓名"
                e.Cancel = True
            Case "科目名称"
                e.Cancel = True
            Case "手册名称"
                e.Cancel = True
            Case "地区名称"
                e.Cancel = True
            Case "房产名称"
                e.Cancel = True
        End Select
    End Sub


    ''' <summary>
    ''' Only Back and Delete are cancelled here, so erasing a listed cell's content is blocked in
    ''' edit mode while other keys pass through.
    ''' </summary>
    Public Sub KeyDownEdit(ByVal e As KeyEditEventArgs)
        '控制只能从已有列表中选择
        Select Case e.Col.Name
            Case "合同名称"
                If e.KeyCode = Keys.Back Or e.KeyCode = Keys.Delete Then e.Cancel = True
            Case "单位名称"
                If e.KeyCode = Keys.Back Or e.KeyCode = Keys.Delete Then e.Cancel = True
            Case "员工姓名"
                If e.KeyCode = Keys.Back Or e.KeyCode = Keys.Delete Then e.Cancel = True
            Case "科目名称"
                If e.KeyCode = Keys.Back Or e.KeyCode = Keys.Delete Then e.Cancel = True
            Case "手册名称"
                If e.KeyCode = Keys.Back Or e.KeyCode = Keys.Delete Then e.Cancel = True
            Case "地区名称"
                If e.KeyCode = Keys.Back Or e.KeyCode = Keys.Delete Then e.Cancel = True
            Case "房产名称"
                If e.KeyCode = Keys.Back Or e.KeyCode = Keys.Delete Then e.Cancel = True
        End Select
    End Sub

    Public Sub CellButtonClick(ByVal e As RowColEventArgs)
        Select Case e.Col.Name

            ' Case e.Col.Name always matches the clicked column, so every cell button in the table
            ' runs this branch. The column name is stored in Vars("窗口名称") before the form 主表_ plus
            ' that column name is opened.
            Case e.Col.Name
                e.Cancel = True
                Vars.Var("窗口名称") = e.Col.Name
                Forms("主表_" & e.Col.Name & "").Open(Integer.MaxValue, Integer.MaxValue)
                '{根据单元格窗口列表选择窗口显示单据}

        End Select
    End Sub


    Public Sub DataColChanging(ByVal e As DataColEventArgs)
        If e.DataCol.Name = "单价" Then '如果列名为"单价"
            If e.NewValue < 0 Then   '当输入内容小于零
                MessageBox.Show("单价必须大于或等于零!")
                e.Cancel = True   '输入无效
            End If
        End If
        Select Case e.DataCol.Name
            Case "发生日期"
                '如果某房产当前日期小于上一次合同或工商预定的最后一次交易的日期,且不为空时,发生日期不能修改
                If (e.DataRow("单据类型") Like "*销售*" And e.DataRow("行业") Like "*房产*") And (Not e.DataRow("单据类型") Like "*合同*" And Not e.DataRow("单据类型") Like "*预定*" And Not e.DataRow("单据类型") Like "*定价*") Then
                    Dim comm As New SQLCommand
                    ' The external connection is set only when Vars("外部数据源") matches an existing
                    ' connection's name. Otherwise the command keeps its default connection.
                    For Each cnn As Connection In Connections
                        If Vars.Var("外部数据源") = cnn.Name Then
                            comm.ConnectionName = Vars.Var("外部数据源")  '设置外部数据源
                        End If
                    Next


                    Dim dt As DataTable
                    dt = DataTables("数据库")

                    If e.OldValue = Nothing Then
                        ' With no previous date, the query covers all matching documents. Plot and
                        ' property names are concatenated into the SQL with single quotes doubled,
                        ' so an apostrophe in a name does not end the literal.
                        comm.CommandText = "Select Max(发生日期) From {数据库} Where " & Vars.Var("filter") & " and 地块名称='" & Replace(e.DataRow("地块名称") & "", "'", "''") & "' and 房产名称='" & Replace(e.DataRow("房产名称") & "", "'", "''") & "' And (单据类型 Like '%合同%' Or 单据类型 Like '%预定%' Or 单据类型 Like '%定价%') and 房产状态 is null"
                    Else
                        ' Once a date existed, documents dated on the old value are left out of
                        ' the maximum. The date literal is wrapped in # for SourceType 1 and in
                        ' single quotes for SourceType 2.
                        If dt.SourceType = 1 Then
                            comm.CommandText = "Select Max(发生日期) From {数据库} Where " & Vars.Var("filter") & " and 地块名称='" & Replace(e.DataRow("地块名称") & "", "'", "''") & "' and 房产名称='" & Replace(e.DataRow("房产名称") & "", "'", "''") & "' And (单据类型 Like '%合同%' Or 单据类型 Like '%预定%' Or 单据类型 Like '%定价%') And 房产状态 is null And 发生日期 <> #" & e.OldValue & "#"
                        ElseIf dt.SourceType = 2 Then
                            comm.CommandText = "Select Max(发生日期) From {数据库} Where " & Vars.Var("filter") & " and 地块名称='" & Replace(e.DataRow("地块名称") & "", "'", "''") & "' and 房产名称='" & Replace(e.DataRow("房产名称") & "", "'", "''") & "' And (单据类型 Like '%合同%' Or 单据类型 Like '%预定%' Or 单据类型 Like '%定价%') and 房产状态 is null and 发生日期 <> '" & e.OldValue & "'"
                        End If
                    End If


                    Dim lastdate As Date = comm.ExecuteScalar

                    ' The >= test rejects a new date equal to the latest document date. The later
                    ' check uses > and lets an equal date through.
                    If lastdate >= e.NewValue And e.NewValue <> Nothing Then
                        MessageBox.Show("" & lastdate & "之后有交易记录,不能修改!")
                        e.Cancel = True
                        Exit Sub
                    End If

                    ' Clearing the date is refused only for rows already saved; a row still in the
                    ' Added state may have its date removed.
                    If e.NewValue = Nothing And Not e.DataRow.RowState = DataRowState.Added Then  '如果要删除发生日期
                        MessageBox.Show("不能删除日期!")
                        e.Cancel = True
                        Exit Sub
                    End If
                End If


                ' This check also covers contract, reservation and pricing rows, and it runs after
                ' the first one. Pricing entries are not searched, and the document's own lines are
                ' excluded.
                If (e.DataRow("单据类型") Like "*销售*" And e.DataRow("行业") Like "*房产*") And (Not e.DataRow("单据类型") Like "*收款*" And Not e.DataRow("单据类型") Like "*发票*") Then
                    '如果某房产当前日期小于上一次的合同或预定的日期,发生日期不能修改
                    Dim comm As New SQLCommand
                    For Each cnn As Connection In Connections
                        If Vars.Var("外部数据源") = cnn.Name Then
                            comm.ConnectionName = Vars.Var("外部数据源")  '设置外部数据源
                        End If
                    Next

                    Dim dt As DataTable
                    dt = DataTables("数据库")

                    ' For a non-contract row that passed the first check, this second query runs
                    ' too. It leaves pricing documents out, so it can only give an equal or
                    ' earlier limit.
                    If dt.SourceType = 1 Then

                        comm.CommandText = "Select Max(发生日期) From {数据库} Where " & Vars.Var("filter") & " and 地块名称='" & Replace(e.DataRow("地块名称") & "", "'", "''") & "' and 房产名称='" & Replace(e.DataRow("房产名称") & "", "'", "''") & "' And (单据类型 Like '%合同%' Or 单据类型 Like '%预定%') And 房产状态 is null And 单据编号 <> '" & Replace(e.DataRow("单据编号") & "", "'", "''") & "'"

                    ElseIf dt.SourceType = 2 Then

                        comm.CommandText = "Select Max(发生日期) From {数据库} Where " & Vars.Var("filter") & " and 地块名称='" & Replace(e.DataRow("地块名称") & "", "'", "''") & "' and 房产名称='" & Replace(e.DataRow("房产名称") & "", "'", "''") & "' And (单据类型 Like '%合同%' Or 单据类型 Like '%预定%') and 房产状态 is null and 单据编号 <> '" & Replace(e.DataRow("单据编号") & "", "'", "''") & "'"

                    End If


                    Dim lastdate As Date = comm.ExecuteScalar

                    ' Here a date equal to the latest contract or reservation date is accepted;
                    ' only a strictly earlier date is refused.
                    If lastdate > e.NewValue And e.NewValue <> Nothing Then
                        MessageBox.Show("日期不能早于" & lastdate & "!")
                        e.Cancel = True
                        Exit Sub
                    ElseIf e.NewValue = Nothing And Not e.DataRow.RowState = DataRowState.Added Then  '如果要删除发生日期
                        MessageBox.Show("不能删除日期!")
                        e.Cancel = True
                        Exit Sub
                    End If

                End If


            Case "金额"
                ' In this branch e.OldValue and e.NewValue hold amounts, so the exclusion and the
                ' comparison use the row's current 发生日期 instead. Documents dated on that same day
                ' are left out of the maximum.
                If (e.DataRow("单据类型") Like "*销售*" And e.DataRow("行业") Like "*房产*") And (Not e.DataRow("单据类型") Like "*合同*" And Not e.DataRow("单据类型") Like "*预定*" And Not e.DataRow("单据类型") Like "*定价*") Then
                    '如果某房产当前日期小于上一次合同或工商预定的最后一次交易的日期,且不为空时,金额不能修改
                    Dim comm As New SQLCommand
                    For Each cnn As Connection In Connections
                        If Vars.Var("外部数据源") = cnn.Name Then
                            comm.ConnectionName = Vars.Var("外部数据源")  '设置外部数据源
                        End If
                    Next


                    Dim dt As DataTable
                    dt = DataTables("数据库")

                    ' The old amount being empty, not the date, decides whether the same-day
                    ' exclusion is added.
                    If e.OldValue = Nothing Then
                        comm.CommandText = "Select Max(发生日期) From {数据库} Where " & Vars.Var("filter") & " and 地块名称='" & Replace(e.DataRow("地块名称") & "", "'", "''") & "' and 房产名称='" & Replace(e.DataRow("房产名称") & "", "'", "''") & "' And (单据类型 Like '%合同%' Or 单据类型 Like '%预定%' Or 单据类型 Like '%定价%') and 房产状态 is null"
                    Else
                        If dt.SourceType = 1 Then
                            comm.CommandText = "Select Max(发生日期) From {数据库} Where " & Vars.Var("filter") & " and 地块名称='" & Replace(e.DataRow("地块名称") & "", "'", "''") & "' and 房产名称='" & Replace(e.DataRow("房产名称") & "", "'", "''") & "' And (单据类型 Like '%合同%' Or 单据类型 Like '%预定%' Or 单据类型 Like '%定价%') And 房产状态 is null And 发生日期 <> #" & e.DataRow("发生日期") & "#"
                        ElseIf dt.SourceType = 2 Then
                            comm.CommandText = "Select Max(发生日期) From {数据库} Where " & Vars.Var("filter") & " and 地块名称='" & Replace(e.DataRow("地块名称") & "", "'", "''") & "' and 房产名称='" & Replace(e.DataRow("房产名称") & "", "'", "''") & "' And (单据类型 Like '%合同%' Or 单据类型 Like '%预定%' Or 单据类型 Like '%定价%') and 房产状态 is null and 发生日期 <> '" & e.DataRow("发生日期") & "'"
                        End If
                    End If


                    Dim lastdate As Date = comm.ExecuteScalar

                    ' The amount is locked only when a matching document is dated strictly after
                    ' this row. The new amount's value is not examined in this branch.
                    If lastdate > e.DataRow("发生日期") Then
                        MessageBox.Show("" & lastdate & "之后有交易记录,不能修改!")
                        e.Cancel = True

                    End If
                End If

            Case "房产名称"
                ' Unlike the Like tests above, 行业 must equal 房产 exactly. The property name can
                ' change only while the row has no 发生日期.
                If e.DataRow("行业") = "房产" Then
                    If Not e.DataRow.IsNull("发生日期") Then
                        MessageBox.Show("发生日期为空才能修改!")
                        e.Cancel = True
                    End If
                End If
        End Select
    End Sub

    Public Sub KeyDown(ByVal e As Foxtable.KeyEventArgs)
        ' The column is found from the table's selected column index ColSel, so the check applies
        ' to whichever column holds the selection.
        Dim colName As String = e.Table.Cols(e.Table.ColSel).Name
        ' 控制只能从已有列表中选择
        Select Case colName
            Case "合同名称"
                If e.KeyCode = Keys.Back Or e.KeyCode = Keys.Delete Then e.Cancel = True
            Case "单位名称"
                If e.KeyCode = Keys.Back Or e.KeyCode = Keys.Delete Then e.Cancel = True
            Case "员工姓名"
                If e.KeyCode = Keys.Back Or e.KeyCode = Keys.Delete Then e.Cancel = True
            Case "科目名称"
                If e.KeyCode = Keys.Back Or e.KeyCode = Keys.Delete Then e.Cancel = True
            Case "手册名称"
                If e.KeyCode = Keys.Back Or e.KeyCode = Keys.Delete Then e.Cancel = True
            Case "地区名称"
                If e.KeyCode = Keys.Back Or e.KeyCode = Keys.Delete Then e.Cancel = True
            Case "房产名称"
                If e.KeyCode = Keys.Back Or e.KeyCode = Keys.Delete Then e.Cancel = True
        End Select
    End Sub

End Module
