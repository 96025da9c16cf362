' Event handlers for several forms, all sharing state through GlobalProperties.Vars: filter text
' boxes narrow each form's "_Table1" table, tree views pick records or hand a node path back
' through a variable, and buttons save, reload, export or build database tables. The save and
' query buttons expect other code to have put a parent table ("父表t"), its data tables ("父表dt",
' "子表dt"), the entry table ("录入表") and a filter expression ("filter") into Vars first. Option
' Compare Text makes string comparisons case-insensitive, which the column-type Select Case below
' depends on.
Option Compare Text

Imports Foxtable

Partial Public Module UserCode


    ''' <summary>
    ''' Opens whichever form has its name stored in the "编辑名称" variable, so the target form is
    ''' chosen elsewhere at run time.
    ''' </summary>
    Sub Click_eacdffb1(ByVal e As Foxtable.ControlEventArgs)


        '打开表单"编辑弹出窗口"
        GlobalProperties.Forms(GlobalProperties.Vars.Var("编辑名称")).Open()


    End Sub
    Sub TextChanged_ead87a83(ByVal e As Foxtable.ControlEventArgs)
        ' The name box is matched exactly, together with the company and group boxes; an empty
        ' name drops the whole filter, not only the name condition.
        Dim strText As String = e.Form.Controls("用户姓名").Text
        '得到关联的表对象,表名为窗体名称+_Table1，如果不存在就返回Null
        Dim t As Table = GlobalProperties.Tables(e.Form.Name & "_Table1")

        '处理文本为空及其它特殊情况
        If strText = "" Then
            ' Clearing the filter shows every row again, even when the company and group boxes
            ' still hold text.
            t.Filter = ""
        Else
            '为文本添加引号
            strText = "'" & strText & "'"
            '设置过滤条件
            t.Filter = "[公司名称] = '" & e.Form.Controls("公司名称").text & "' and [用户分组] = '" & e.Form.Controls("用户分组").text & "' and [用户姓名] = " & strText

        End If
    End Sub
    ''' <summary>
    ''' Turns the selected node's full path into a lookup key and moves the entry table's current
    ''' position to the matching row.
    ''' </summary>
    Sub AfterSelectNode_eb647792(ByVal e As Foxtable.TreeViewEventArgs)


        '把光标移到录入窗体相应的数据源上

        '得到表对象的名称
        Dim tn As String = e.Form.Name.Remove(0, 3)

        '在数据表中查找相应记录
        Dim row As Foxtable.DataRow = DataTables(tn).Find("[" & tn & "] = '" & e.Node.FullPath & "'")

        '将记录移到录入窗体的当前数据源
        If row IsNot Nothing Then
            ' Find works on the DataTable, so FindRow maps that row to its index in the visible
            ' Table; a row hidden by the current filter gives a negative index and the position
            ' stays put.
            Dim i As Integer = Tables(tn).FindRow(row)
            If i >= 0 Then Tables(tn).Position = i
        End If


    End Sub
    ''' <summary>
    ''' Returns the double-clicked node's path to the caller through a global variable named after
    ''' the form, minus its first three characters, then closes the picker.
    ''' </summary>
    Sub NodeMouseDoubleClick_eb647792(ByVal e As Foxtable.TreeViewEventArgs)

        '双击赋值
        '得到表对象的名称
        Dim vn As String = e.Form.Name.Remove(0, 3)
        '得到选中节点的全名，并赋值到相应的全局变量
        GlobalProperties.Vars.Var("" & vn & "") = e.Node.FullPath

        '关闭窗体
        e.Form.Close()

    End Sub
    Sub Click_ecad1b10(ByVal e As Foxtable.ControlEventArgs)


        Syscmd.Edit.Undo()


    End Sub
    Sub Click_ed6a2faa(ByVal e As Foxtable.ControlEventArgs)


        ' The connection name is set only when the "外部数据源" variable matches an existing
        ' connection's name; otherwise it is left unset.
        Dim cmd As New Foxtable.SQLCommand
        For Each conn As Connection In GlobalProperties.Connections
            If GlobalProperties.Vars.Var("外部数据源") = conn.Name Then
                cmd.ConnectionName = GlobalProperties.Vars.Var("外部数据源")
            End If
        Next

        cmd.CommandText = "SELECT DISTINCT * From {数据库} where 单据类型='销售合同'"
        Dim dt As Foxtable.DataTable = cmd.ExecuteReader
        Dim dr As Foxtable.DataRow
        For Each r As Row In GlobalProperties.Tables(e.Form.Name & "_table1").Rows
            ' Combines the shared "filter" expression with this row's 房产名称 and copies 单位名称 from
            ' the first matching contract row; rows with no match keep their value.
            dr = dt.Find("" & GlobalProperties.Vars.Var("filter") & " and 房产名称='" & r.item("房产名称") & "'")
            If dr Is Nothing = False Then
                r.item("单位名称") = dr("单位名称")
            End If
        Next


    End Sub

    ''' <summary>
    ''' Clears both variables on load so values left from an earlier session do not carry over.
    ''' </summary>
    Sub AfterLoad_ee154a42(ByVal e As Foxtable.FormEventArgs)


        '给全局变量赋值
        GlobalProperties.Vars.Var("单位名称") = ""
        GlobalProperties.Vars.Var("合同名称") = ""


    End Sub
    Sub Click_eea92300(ByVal e As Foxtable.ControlEventArgs)


        ' With no current parent row there is nothing to save.
        If GlobalProperties.Vars.Var("父表t").current Is Nothing Then Exit Sub

        Dim r1 As Row
        r1 = GlobalProperties.Vars.Var("父表t").current
        For Each r2 As Row In GlobalProperties.Vars.Var("录入表").rows
            For Each c As Col In GlobalProperties.Vars.Var("录入表").cols
                ' Only visible, editable columns are mandatory; the first empty one found stops
                ' the save before anything is written.
                If c.Visible = True AndAlso r2.IsNull(c.Name) = True AndAlso c.AllowEdit = True Then
                    MessageBox.Show(c.Name & "为空,保存失败!")
                    Exit Sub

                End If
            Next
        Next


        ' Parent rows whose 单据类型 is empty or null are deleted before saving, so blank documents
        ' never reach the database.
        GlobalProperties.Vars.Var("父表dt").deletefor("单据类型='' Or 单据类型 Is Null")

        GlobalProperties.Vars.Var("父表dt").Save()
        GlobalProperties.Vars.Var("子表dt").save()
        MessageBox.Show("保存成功!")
    End Sub

    Sub AfterLoad_ef32540d(ByVal e As Foxtable.FormEventArgs)

        e.Form.BaseForm.WindowState = FormWindowState.Maximized


    End Sub

    Sub Click_efdd0597(ByVal e As Foxtable.ControlEventArgs)


    End Sub

    Sub Click_f031ab55(ByVal e As Foxtable.ControlEventArgs)


        ' Both year and month must be chosen before the query runs.
        If GlobalProperties.Vars.Var("年") = Nothing Then
            MessageBox.Show("选择年!")
            Exit Sub
        End If


        If GlobalProperties.Vars.Var("月") = Nothing Then
            MessageBox.Show("选择月!")
            Exit Sub
        End If
        ' A lone document is only reported; the handler carries on.
        If GlobalProperties.Vars.Var("父表t").Rows.count = 1 Then
            MessageBox.Show("本月只有一张单据")
        End If
        Dim r1 As Row

        For Each r As Row In GlobalProperties.Vars.Var("录入表")
            For Each c As Col In GlobalProperties.Vars.Var("录入表").cols
                ' Same mandatory-cell check as the save button: a visible, editable, null cell
                ' stops the handler before saving.
                If c.Visible And r.IsNull(c.Name) = True AndAlso c.AllowEdit = True Then
                    MessageBox.Show(c.Name & "为空")
                    Exit Sub
                End If
            Next

        Next

        GlobalProperties.Vars.Var("父表dt").Save()
        GlobalProperties.Vars.Var("子表dt").Save()

        r1 = GlobalProperties.Vars.Var("父表t").current
        If r1 Is Nothing = False Then

            '子表的当前行更改了,iPosition属性返回的是父表的加入到子表的筛选公式中,
            '这样子表的当前单据的明细就显示到了表单的明细录入表中,起着平滑过渡的作用
            GlobalProperties.Vars.Var("父表t").Position = 0
            r1 = GlobalProperties.Vars.Var("父表t").current

            ' Single quotes in the document number are doubled, so A'1 becomes 'A''1' inside the
            ' LoadFilter string.
            GlobalProperties.Vars.Var("子表dt").LoadFilter = "[单据编号] = '" & Replace(r1.item("单据编号") & "", "'", "''") & "' and " & GlobalProperties.Vars.Var("filter") & ""
            '设置完记得要一定要重新加载
            GlobalProperties.Vars.Var("子表dt").Load()
        Else
            MessageBox.Show("本期无数据可查")
        End If


    End Sub

    Sub Click_f03e6e7c(ByVal e As Foxtable.ControlEventArgs)


        GlobalProperties.Forms("打印设置").Open()


    End Sub

    Sub TextChanged_f1c508a7(ByVal e As Foxtable.ControlEventArgs)
        Dim strText As String = e.Form.Controls("TextBox1").Text
        Dim t As Table = GlobalProperties.Tables(e.Form.Name & "_Table1")

        '处理文本为空及其它特殊情况
        If strText = "" Then
            t.Filter = ""
        Else
            '为文本添加通配符和引号
            strText = "'*" & strText & "*'"

            '设置过滤条件
            t.Filter = "单位名称 Like " & strText & " Or 结算方式 Like " & strText & _
            " Or  项目名称 Like " & strText & " Or 承兑号码 Like " & strText

        End If
    End Sub

    Sub Click_f1df73d0(ByVal e As Foxtable.ControlEventArgs)

        Dim tb As Table = GlobalProperties.Tables(e.Form.Name & "_table1")
        Dim colCount As Integer = 0  '记录列数
        ' Data rows start under the header rows written by CreateSheetHeader, so the header row
        ' count is the first data row index.
        Dim rowCount As Integer = tb.HeaderRows  '记录行数
        '新建一个XLS.Book
        Dim book As New Foxtable.XLS.Book

        '得到第一个Sheet对象
        Dim sheet As Foxtable.XLS.Sheet = book.Sheets(0)

        '输出列标题，即前面两行，第1行是总标题，第2行是各列标题
        tb.CreateSheetHeader(sheet, 0)

        '遍历所有在表中可见的列，加入到Sheet中
        For i As Integer = 0 To tb.Cols.Count - 1

            ' Hidden columns are skipped and colCount only advances on visible ones, so if column
            ' 1 is hidden, column 2 lands in sheet column 1.
            If tb.Cols(i).Visible = True Then

                '行数从第3行(i=rowcount)开始加入
                For j As Integer = 0 To tb.Rows.Count - 1

                    sheet(j + rowCount, colCount).Value = tb(j, i)
                Next
                '合计列数
                colCount = colCount + 1
            End If
        Next
        '保存文件
        book.Save("c:\reports\test.xls")

        '作为简单示例，这里在创建文件后自动尝试打开此文件
        Dim pro As New Foxtable.Process
        pro.File = "c:\reports\test.xls"
        pro.Start()


    End Sub

    Sub Click_f2774b61(ByVal e As Foxtable.ControlEventArgs)

        ' Only a checked control records its own name as the chosen statistics date.
        If e.Form.Controls(e.Sender.name).checked = True Then
            GlobalProperties.Vars.var("统计日期") = e.Sender.name
        End If

    End Sub
    Sub Click_f3568c1e(ByVal e As Foxtable.ControlEventArgs)

        Dim t As Table
        t = GlobalProperties.Tables("表结构")
        For i = 0 To Foxtable.GlobalProperties.Tables("表结构").Rows.Count - 1
            ' Strings longer than 255 become "text"; Option Compare Text lets this match Case
            ' "Text", and "String" match Case "string".
            If t.Rows(i).Item("列类型") = "String" And t.Rows(i).Item("列长度") > 255 Then
                t.Rows(i).Item("列类型") = "text"
            End If
            '创建新的ADOXBuilder
            Dim b As New Foxtable.ADOXBuilder

            ' A fresh builder is opened for every row of 表结构, which is expected to list each
            ' table's columns on consecutive rows.
            b.Open()

            '创建新的表对象
            Dim tb As Foxtable.ADOXTable
            ' The first row, or a table name differing from the previous row's, starts a new
            ' table; otherwise the table already in the builder is reused.
            If i = 0 Then
                tb = b.NewTable(t.Rows(0).Item("表名称"))
            ElseIf t.Rows(i).Item("表名称") <> t.Rows(i - 1).Item("表名称") Then
                tb = b.NewTable(t.Rows(i).Item("表名称"))
            Else
                tb = b.Tables(t.Rows(i).Item("表名称"))
            End If
            With tb
                '添加列
                Select Case t.Rows(i).Item("列类型")
                    Case "string"
                        .AddColumn(t.Rows(i).Item("列名称"), Foxtable.ADOXType.String, t.Rows(i).Item("列长度"))
                    Case "datetime"
                        .AddColumn(t.Rows(i).Item("列名称"), Foxtable.ADOXType.DateTime, t.Rows(i).Item("列长度"))
                    Case "Boolean"
                        .AddColumn(t.Rows(i).Item("列名称"), Foxtable.ADOXType.Boolean, t.Rows(i).Item("列长度"))
                    Case "Text"
                        .AddColumn(t.Rows(i).Item("列名称"), Foxtable.ADOXType.Text, t.Rows(i).Item("列长度"))
                    Case "Int32"
                        .AddColumn(t.Rows(i).Item("列名称"), Foxtable.ADOXType.Integer, t.Rows(i).Item("列长度"))
                    Case "Int16"
                        .AddColumn(t.Rows(i).Item("列名称"), Foxtable.ADOXType.Integer16, t.Rows(i).Item("列长度"))
                    Case "Long"
                        .AddColumn(t.Rows(i).Item("列名称"), Foxtable.ADOXType.Long, t.Rows(i).Item("列长度"))
                    Case "Short"
                        .AddColumn(t.Rows(i).Item("列名称"), Foxtable.ADOXType.Integer16, t.Rows(i).Item("列长度"))
                    Case "Byte"
                        .AddColumn(t.Rows(i).Item("列名称"), Foxtable.ADOXType.Byte, t.Rows(i).Item("列长度"))
                    Case "Double"
                        .AddColumn(t.Rows(i).Item("列名称"), Foxtable.ADOXType.Double, t.Rows(i).Item("列长度"))
                    Case "Single"
                        .AddColumn(t.Rows(i).Item("列名称"), Foxtable.ADOXType.Single, t.Rows(i).Item("列长度"))
                    Case "Decimal"
                        .AddColumn(t.Rows(i).Item("列名称"), Foxtable.ADOXType.Decimal, t.Rows(i).Item("列长度"))
                End Select
            End With
            ''''''如果是第一行，两行就要提交一次，否则表会重复'''''''
            If i = 0 Then
                ' AddTable is called only when a new table was started; rows that add to an
                ' existing table just close the builder.
                b.AddTable(tb, , False)
                b.Close()

            ElseIf t.Rows(i).Item("表名称") <> t.Rows(i - 1).Item("表名称") Then
                b.AddTable(tb, , False)
                b.Close()
            Else
                b.Close()
            End If
            ''''''使滚动条动'''
            Dim p As Foxtable.WinForm.ProgressBar = e.Form.Controls("ProgressBar1")
            ' The bar is reset on every pass and then set to the current row index, so it tracks
            ' progress through 表结构.
            p.Maximum = Foxtable.GlobalProperties.Tables("表结构").Rows.Count
            p.Minimum = 0
            p.Value = 0
            If i Mod 1 = 0 Then
                p.Value = i
            End If
            If i = Foxtable.GlobalProperties.Tables("表结构").Rows.Count Then
                p.Value = Foxtable.GlobalProperties.Tables("表结构").Rows.Count
            End If

        Next

    End Sub


End Module
