' Event handlers for several Foxtable forms, sharing state through Vars entries such as 编辑表, 录入表,
' filter, 地块名称 and 外部数据源, which must be set before the handlers that read them run. The entry
' form's load handler stores its grid and locks rows whose 事业部 already appears in 主表. The tax
' button rebuilds the parcel's tax forecast in 数据库 from receipt forecasts and tax rates, then
' adjusts the latest quarter so the totals match the entered figures. The tree handlers build a
' path tree from a table keyed by a column with the table's own name, and return the chosen path
' through Vars. Option Compare Text makes string comparisons here, such as the data source name
' check, ignore case.
Option Compare Text
Imports Foxtable
Imports Foxtable.GlobalProperties

Partial Public Module UserCode

#Region "录入表"
    ''' <summary>
    ''' Later handlers reach the grid through 编辑表 rather than the form, so that variable has to be
    ''' set here first.
    ''' </summary>
    Public Sub AfterLoad_c12cbb15(ByVal e As Foxtable.FormEventArgs)
        '窗体加载完成后触发。
        Vars.Var("编辑表") = Tables(e.Form.Name & "_table1")
        Vars.Var("编辑名称") = e.Form.Name
        DataTables("事业部").LoadFilter = "[_Identify] is not null"
        DataTables("事业部").Load
    ' The 事业部 column is shown only when the 事业部选项 variable is True; any other value hides it.
    if vars.var("事业部选项") = true then
         vars.var("编辑表").cols("事业部").visible=true
    else
      vars.var("编辑表").cols("事业部").visible=false
    end if
        Dim Command As New SQLCommand '定义数据命令
        Dim dt As DataTable '定义数据命令执行的结果表
        Dim dr As DataRow, Connect As Connection
        ' The query uses the connection named as 外部数据源 if one exists; otherwise it uses the
        ' default source.
        For Each Connect In Connections
            If Vars.Var("外部数据源") = Connect.Name Then
                Command.ConnectionName = Vars.Var("外部数据源")
            End If
        Next
        Command.CommandText = "SELECT DISTINCT 事业部 From {主表}"
        dt = Command.ExecuteReader()
        ' A row is locked when its 事业部 is already used in 主表. For example, if 主表 holds 'A', the
        ' row for 'A' is locked and a new unit 'B' stays editable.
        For Each Row As Row In vars.var("编辑表").Rows
            dr = dt.Find("事业部= '" & Row("事业部") & "'")
            If dr IsNot Nothing Then
                Row.Locked = True
            Else
                Row.Locked = False
            End If
        Next 
     vars.var("编辑表").autosizecols
    End Sub

    Public Sub Click_c12cbb15(ByVal e As Foxtable.ControlEventArgs)
        '控件的Click事件中，主窗口或子窗体的控件被单击后触发。
        vars.var("编辑表").autosizecols
    End Sub

    ''' <summary>
    ''' Both tax totals must be entered first, because the last step of this method uses them to
    ''' true up the forecast.
    ''' </summary>
    Public Sub Click_c133f986(ByVal e As Foxtable.ControlEventArgs)
        '控件的Click事件中，主窗口或子窗体的控件被单击后触发。
        If e.Form.Controls("土地增值税").text = Nothing Then
            MessageBox.Show("先计算应交土地增值税!")
            Exit Sub
        End If
        If e.Form.Controls("企业所得税").text = Nothing Then
            MessageBox.Show("先计算应交企业所得税!")
            Exit Sub
        End If
        ' Rows without a document type, and this parcel's earlier tax forecast rows, are loaded
        ' and deleted first, so each run rebuilds the forecast from scratch rather than adding to
        ' old rows.
        DataTables("数据库").LoadFilter = "单据类型 is null"
        DataTables("数据库").Load
        DataTables("数据库").DeleteFor
        DataTables("数据库").LoadFilter = "" & vars.var("filter") & " And 地块名称='" & Replace(Vars.Var("地块名称"), "'", "''") & "' and 科目名称 like '%税费%' and 业务性质 like '%开发成本预测%'"
        DataTables("数据库").Load(true)
        DataTables("数据库").DeleteFor
        ' The tax names and rates loaded here are the source the Filler copies from, so their
        ' filter must match the parcel being forecast.
        DataTables("税费名称").LoadFilter  = "" & vars.var("filter") & " And 地块名称='" & Replace(Vars.Var("地块名称"), "'", "''") & "'"
        DataTables("税费名称").Load(true)
        Dim table as table = Tables(e.Form.Name & "_table1")
        table.sort =""
        Dim c as col
        ' Only 科目名称, 金额 and 季度 stay visible while the forecast is built.
        for each c in table.cols
         c.visible=false
        Next
        table.cols("科目名称").visible=true
        table.cols("金额").visible=true
        table.cols("季度").visible=true
        Dim Command As New SQLCommand '定义数据命令
        Dim dr As DataRow
        Dim dt As DataTable '定义数据命令执行的结果表
        Dim Connect As Connection
        For Each Connect In Connections
            If Vars.Var("外部数据源") = Connect.Name Then
                Command.ConnectionName = Vars.Var("外部数据源")
            End If            
        Next
        ' Each of this parcel's expected receipts, with its date and amount, drives one pass of the
        ' fill loop.
        Command.CommandText = "SELECT 日期,金额 From {数据库} where " & vars.var("filter") & " And 地块名称='" & Replace(Vars.Var("地块名称"), "'", "''") & "' and 单据类型 like '%收款预测%'"
        dt = Command.ExecuteReader()
        ' Redraw stays suspended across all passes and resumes only after the loop ends.
        DataTables("数据库").StopRedraw
        ' Each pass copies every 税费名称/税率 pair into 数据库 as new rows, with the rate in 单价, then
        ' fills in the receipt's date and amount.
        For Each dr in dt.datarows
           Dim f As New Filler
           f.SourceTable = DataTables("税费名称")
           f.SourceCols = "税费名称,税率" 
           f.DataTable = DataTables("数据库")
           f.DataCols = "科目名称,单价"
           f.Fill
           for each r as row in table.rows
              r("日期")=dr("日期")
              r("地块名称")=Vars.Var("地块名称")
              r("数量")=dr("金额")
              ' 金额 is the receipt times the rate: a receipt of 1,000,000 at a 单价 of 0.05 gives
              ' 50,000.
              r("金额")=r("数量")*r("单价")
              r("单据类型")="应交税费预测"
              r("业务性质")="开发成本预测"
           next
           DataTables("数据库").LoadFilter = "[_Identify] is null"
           DataTables("数据库").Load
        Next
        DataTables("数据库").ResumeRedraw
        Dim row as datarow
        DataTables("数据库").LoadFilter = "" & vars.var("filter") & " And 地块名称='" & Replace(Vars.Var("地块名称"), "'", "''") & "' and 科目名称 like '%税费%' and 业务性质 like '%开发成本预测%'"
        DataTables("数据库").Load(true)
        ' The row with the highest 季度 absorbs the difference. Its 金额 is cleared first so the sum
        ' covers only the other rows. For example, an entered total of 300,000 and other rows
        ' summing to 230,000 leave 70,000 in the last quarter.
        row = DataTables("数据库").Find("" & vars.var("filter") & " And 地块名称='" & Vars.Var("地块名称") & "' and 科目名称 like '%土地增值税%' and 业务性质 like '%开发成本预测%'","季度 Desc")
         if row is nothing then
         else
          row("金额")=nothing
          row("金额") = e.Form.Controls("土地增值税").text-table.compute("sum(金额)", "科目名称 like '%土地增值税%' and 业务性质 like '%开发成本预测%'")
         end if
         row = DataTables("数据库").Find("" & vars.var("filter") & " And 地块名称='" & Vars.Var("地块名称") & "' and 科目名称 like '%企业所得税%' and 业务性质 like '%开发成本预测%'","季度 Desc")
         if row is nothing then
         else
          row("金额")=nothing
          row("金额") = e.Form.Controls("企业所得税").text-table.compute("sum(金额)", "科目名称 like '%企业所得税%' and 业务性质 like '%开发成本预测%'")
         end if
         ' Saving writes the rebuilt rows and the adjusted last-quarter amounts. The grid is then
         ' re-sorted by quarter after the sort was cleared at the start.
         DataTables("数据库").save
         table.sort ="季度"
    End Sub
#End Region

#Region "TreeView"
    ''' <summary>
    ''' The table name is the form name minus its first three characters. The grid moves to the row
    ''' whose same-named column equals the node's full path.
    ''' </summary>
    Public Sub AfterSelectNode_c165b251(ByVal e As Foxtable.TreeViewEventArgs)
        '创建或选择节点后触发。
        Dim tablename As String = e.Form.Name.Remove(0, 3)
        Dim row = DataTables(tablename).Find("[" & tablename & "] = '" & e.Node.FullPath & "'")
        If row Is Nothing = False Then
            Dim index = Tables(tablename).FindRow(row)
            If index >= 0 Then
                Tables(tablename).Position = index
            End If
        End If

    End Sub

    ''' <summary>
    ''' The chosen path goes into a Vars entry named after the table, for the caller to read after
    ''' the form closes.
    ''' </summary>
    Public Sub NodeMouseDoubleClick_c165b251(ByVal e As Foxtable.TreeViewEventArgs)
        '双击节点后触发。
        Dim tablename As String = e.Form.Name.Remove(0, 3)
        Vars.Var(tablename & "") = e.Node.FullPath
        e.Form.Close
    End Sub
#End Region

    Public Sub Click_c1fcc67b(ByVal e As Foxtable.ControlEventArgs)
        '控件的Click事件中，主窗口或子窗体的控件被单击后触发。
        Forms("打印设置").Open
    End Sub

    ''' <summary>
    ''' Rows in 报表 are cleared each time this form closes.
    ''' </summary>
    Public Sub BeforeClose_c2eb92b6(ByVal e As Foxtable.FormEventArgs)
        '窗体即将关闭前触发，可以通过将参数e的Cancel属性设置为True(1)取消关闭窗体。注意如果处理完后用户放弃关闭窗体，您可以将参数e的Cancel属性设置为False(0)。
        DataTables("报表").DataRows.Clear(True)
    End Sub

    Public Sub Click_c2eb92b6(ByVal e As Foxtable.ControlEventArgs)
        '控件的Click事件中，主窗口或子窗体的控件被单击后触发。
        Dim table As Table = Tables(e.Form.Name & "_table1")
        table.AutoSizeCols(2)
    End Sub

    Public Sub BeforeClose_c437a993(ByVal e As Foxtable.FormEventArgs)
        '窗体即将关闭前触发，可以通过将参数e的Cancel属性设置为True(1)取消关闭窗体。注意如果处理完后用户放弃关闭窗体，您可以将参数e的Cancel属性设置为False(0)。
        DataTables("报表").DataRows.Clear(True)
    End Sub

    ''' <summary>
    ''' Sums the block of cells selected in the 录入表 grid, from TopRow/LeftCol to BottomRow/RightCol,
    ''' and shows the total.
    ''' </summary>
    Public Sub Click_c4d00a22(ByVal e As Foxtable.ControlEventArgs)
        '控件的Click事件中，主窗口或子窗体的控件被单击后触发。
        Dim Total As Double = vars.Var("录入表").Aggregate(AggregateEnum.Sum, vars.Var("录入表").TopRow, vars.Var("录入表").LeftCol, vars.Var("录入表").BottomRow, vars.Var("录入表").RightCol)
    MessageBox.Show(Total)

    End Sub


    Public Sub Click_c51171e4(ByVal e As Foxtable.ControlEventArgs)
        '控件的Click事件中，主窗口或子窗体的控件被单击后触发。

    End Sub

    ''' <summary>
    ''' 销售意向金 documents need no counterparty, and a date is required before the chooser opens. 窗口名称
    ''' tells the shared chooser form which value it is picking.
    ''' </summary>
    Public Sub Click_c67b6e96(ByVal e As Foxtable.ControlEventArgs)
        '控件的Click事件中，主窗口或子窗体的控件被单击后触发。
        If vars.var("单据名称") = "销售意向金" Then
            MessageBox.Show("不需要输入数据!")
            Exit Sub
        End If
        If vars.var("日期") = nothing Then
            MessageBox.Show("先输入日期!")
            Exit Sub
        End If
        vars.var("窗口名称") = "单位名称"
        forms("变量_单位名称").open()
    End Sub

    ''' <summary>
    ''' A child node named 新名称 is added under the selected node and put into label editing. A row
    ''' holding the new node's full path is added to the table named after the form. Nothing happens
    ''' if no node is selected.
    ''' </summary>
    Public Sub Click_c746e80e(ByVal e As Foxtable.ControlEventArgs)
        '控件的Click事件中，主窗口或子窗体的控件被单击后触发。
        Dim tablename As String = e.Form.Name
        Dim treeView1 = CType(e.Form.Controls("TreeView1"), Foxtable.WinForm.TreeView)
        Dim node As Foxtable.WinForm.TreeNode = treeView1.SelectedNode
        If node Is Nothing = False Then
            node = node.Nodes.Add("新名称")
            treeView1.SelectedNode = node
            treeView1.Select
            treeView1.BeginEdit
        End If
        If node Is Nothing Then Exit Sub
        Dim row as Row =Tables(tablename).AddNew
        Row(tablename)=node.FullPath
    End Sub

    ''' <summary>
    ''' The 辅助核算 check box shows or hides both auxiliary columns together.
    ''' </summary>
    Public Sub Click_c7dbfed5(ByVal e As Foxtable.ControlEventArgs)
        '控件的Click事件中，主窗口或子窗体的控件被单击后触发。
        dim t as table =tables(e.Form.Name & "_table1")
        if e.Form.Controls("辅助核算").checked = true then
            t.cols("辅助单位").Visible = true
            t.cols("辅助数量").Visible = true
        Else
            t.cols("辅助单位").Visible = false
            t.cols("辅助数量").Visible = false
        End If

    End Sub

    ''' <summary>
    ''' Writes the two signatory names into the current row of whichever table is current, not a
    ''' specific one.
    ''' </summary>
    Public Sub Click_c83d4a69(ByVal e As Foxtable.ControlEventArgs)
        '控件的Click事件中，主窗口或子窗体的控件被单击后触发。
        dim row as row = CurrentTable.Current

        row("公司负责人") = e.Form.Controls("公司负责人").text
        row("财务负责人") = e.Form.Controls("财务负责人").text

    End Sub

    ''' <summary>
    ''' Clears the three chooser results so values from an earlier selection are not reused.
    ''' </summary>
    Public Sub AfterLoad_c9454bc4(ByVal e As Foxtable.FormEventArgs)
        '窗体加载完成后触发。
        Vars.Var("合同名称") = nothing
        Vars.Var("单位名称") = nothing
        Vars.Var("员工姓名") = nothing
    End Sub

    ''' <summary>
    ''' Deletion is refused for audited rows (any non-empty 审核) and for the last remaining row, and
    ''' otherwise needs a Yes confirmation.
    ''' </summary>
    Public Sub Click_ca0eb7b2(ByVal e As Foxtable.ControlEventArgs)
        '控件的Click事件中，主窗口或子窗体的控件被单击后触发。
        Dim row As Row = Vars.Var("录入表").Current
        If row Is Nothing Then Exit Sub
        If row.Item("审核") <> Nothing Then
            MessageBox.Show("已审核,不能删除行!")
            Exit Sub
        End If
        Dim result As DialogResult = MessageBox.Show("确认是否删除!", "提示",MessageBoxButtons.YesNo)
        If result = DialogResult.Yes Then
        If Vars.Var("录入表").Rows.count = 1 then
           MessageBox.Show("本单据只有一行,不能删除本行")
         else
          row.Delete ()
        end if
        End If
    End Sub

    Public Sub Click_cad675ee(ByVal e As Foxtable.ControlEventArgs)
        '控件的Click事件中，主窗口或子窗体的控件被单击后触发。
        Forms("帮助").Open

    End Sub

    Public Sub Click_cb4738d1(ByVal e As Foxtable.ControlEventArgs)
        '控件的Click事件中，主窗口或子窗体的控件被单击后触发。
        Forms("查找").Open

    End Sub

    ''' <summary>
    ''' The tree is built from the column that has the table's own name, with "\" separating levels.
    ''' The first pass stores the full path in each matching node's Name. The second pass uses that
    ''' Name to find the row and shows its 标题 as the node text.
    ''' </summary>
    Public Sub AfterLoad_cd4dc691(ByVal e As Foxtable.FormEventArgs)
        '窗体加载完成后触发。
        Dim tablename As String = e.Form.Name

        DataTables(tablename).LoadFilter = Vars.Var("filter")
        DataTables(tablename).Load(True)

        Dim treeView1 As Foxtable.WinForm.TreeView = CType(e.Form.Controls("TreeView1"), Foxtable.WinForm.TreeView)

        Dim dt As DataTable = DataTables(tablename)
        treeView1.CreateTree(tablename, tablename, "\", "", "")
        For Each n1 In treeView1.AllNodes
            Dim row As DataRow = dt.Find("" & tablename & " = '" & n1.FullPath & "'")
            If row Is Nothing = False Then
                n1.Name = row.Item(tablename)
            End If
        Next

        For Each n1 In treeView1.AllNodes
            Dim row As DataRow = dt.Find("" & tablename & "= '" & n1.Name & "'")
            If row Is Nothing = False Then
                n1.Text = row.Item("标题")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Only visible columns are exported. cs counts them, so hidden columns leave no gaps: if only
    ''' columns 0 and 2 are visible, they go to sheet columns 0 and 1. Data starts below the
    ''' HeaderRows header rows written by CreateSheetHeader.
    ''' </summary>
    Public Sub Click_cd7c44c7(ByVal e As Foxtable.ControlEventArgs)
        '控件的Click事件中，主窗口或子窗体的控件被单击后触发。
        Dim t As Table = Tables(e.Form.Name & "_table1")
        Dim HeaderRows As Integer = t.HeaderRows

        Dim book As New Foxtable.XLS.Book
        Dim s As Foxtable.XLS.Sheet = book.Sheets(0)

        t.CreateSheetHeader(s, 0, 0, True)

        Dim i, j, cs As Integer
        For i = 0 To t.Cols.Count - 1
            If t.Cols(i).Visible = True Then
                For j = 0 To t.Rows.Count - 1
                    s(j + HeaderRows, cs).Value = t(j, i)
                Next
                cs += 1
            End If
        Next
        ' The workbook is saved to a fixed path, overwriting any earlier export, and then opened
        ' with the program the system associates with .xls files.
        book.save("c:\reports\test.xls")
        Dim PRO As New Foxtable.Process
        PRO.File = "c:\reports\test.xls"
        PRO.Start()
    End Sub
End Module
