' Wires up a Foxtable project's start-up events: one connects the external data source, one
' narrows which rows some external tables load, and one registers typed global variables. Option
' Compare Text makes the table-name tests in BeforeLoadOuterTable case-insensitive.
' BeforeConnectOuterDataSource sets a connection string only after a test connection succeeds.
' Initialize reads the 主表 and 数据库 tables when it runs, so they must already be loaded by then.
Option Compare Text

Imports Foxtable

Public Module UserCode

    ''' <summary>
    ''' 设置Foxtable打开时连接的外部数据源
    ''' </summary>
    ''' <param name="e">可对参数e中的属性进行赋值,以指定连接的数据源</param>
    ''' <remarks></remarks>
    Public Sub BeforeConnectOuterDataSource(ByVal e As Foxtable.BeforeConnectOuterDataSourceEventArgs)

        Dim s As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=C:\data\Northwind.mdb;Persist Security Info=False"

        ' The connection is tested first. On failure only a message appears and e.ConnectionString
        ' stays unassigned, so the event's own default applies.
        If GlobalProperties.Connections.TryConnect(s) = False Then
            MessageBox.Show("数据源无法连通!")
        Else
            ' Reached only when TryConnect returned True, so the string handed to Foxtable is one
            ' that connected a moment earlier.
            e.ConnectionString = s
        End If

    End Sub

    ''' <summary>
    ''' 加载外部表数据前
    ''' </summary>
    ''' <param name="e">包含事件数据的对象</param>
    Public Sub BeforeLoadOuterTable(ByVal e As BeforeLoadOuterTableEventArgs)
        ' Each name gets its own If rather than ElseIf, but the names are all different, so at
        ' most one block runs. A table not named here keeps its default SelectString and loads
        ' every row. For example, when e.DataTableName is "配比", the query becomes Select * From
        ' {配比} Where [_Identify] Is Null, so only rows with no _Identify value load.
        If e.DataTableName = "数据库" Then
            e.SelectString = "Select * From {数据库} Where [_Identify] Is Null"
        End If
        If e.DataTableName = "主表" Then
            e.SelectString = "Select * From {主表} Where [_Identify] Is Null"
        End If
        If e.DataTableName = "单位名称" Then
            e.SelectString = "Select * From {单位名称} Where [_Identify] Is Null"
        End If
        If e.DataTableName = "存货名称" Then
            e.SelectString = "Select * From {存货名称} Where [_Identify] Is Null"
        End If
        If e.DataTableName = "手册名称" Then
            e.SelectString = "Select * From {手册名称} Where [_Identify] Is Null"
        End If
        If e.DataTableName = "业务员" Then
            e.SelectString = "Select * From {业务员} Where [_Identify] Is Null"
        End If
        If e.DataTableName = "经办人" Then
            e.SelectString = "Select * From {经办人} Where [_Identify] Is Null"
        End If
        If e.DataTableName = "地区名称" Then
            e.SelectString = "Select * From {地区名称} Where [_Identify] Is Null"
        End If
        If e.DataTableName = "投入产出" Then
            e.SelectString = "Select * From {投入产出} Where [_Identify] Is Null"
        End If
        If e.DataTableName = "预算管理" Then
            e.SelectString = "Select * From {预算管理} Where [_Identify] Is Null"
        End If
        If e.DataTableName = "配比" Then
            e.SelectString = "Select * From {配比} Where [_Identify] Is Null"
        End If
        If e.DataTableName = "价格管理" Then
            e.SelectString = "Select * From {价格管理} Where [_Identify] Is Null"
        End If
        If e.DataTableName = "运费结算地点" Then
            e.SelectString = "Select * From {运费结算地点} Where [_Identify] Is Null"
        End If
    End Sub

    ''' <summary>
    ''' 自定义初始化
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Initialize()
        ' Each Vars.Add call gives a name and a type, plus an optional initial value. Later code
        ' reads these names, so renaming one means updating every lookup of it.
        GlobalProperties.Vars.Add("查询窗口", GetType(String))
        GlobalProperties.Vars.Add("录入窗口", GetType(String))
        GlobalProperties.Vars.Add("编辑窗口", GetType(String))
        GlobalProperties.Vars.Add("查询表", GetType(Table))
        GlobalProperties.Vars.Add("录入表", GetType(Table))
        GlobalProperties.Vars.Add("编辑表", GetType(Table))

        ' The 父表 and 子表 entries store the 主表 and 数据库 objects that exist at this moment. Those
        ' tables must be present when Initialize runs, or these lookups have nothing to return.
        GlobalProperties.Vars.Add("父表dt", GetType(Foxtable.DataTable), GlobalProperties.DataTables("主表"))
        GlobalProperties.Vars.Add("父表t", GetType(Table), GlobalProperties.Tables("主表"))
        GlobalProperties.Vars.Add("子表dt", GetType(Foxtable.DataTable), GlobalProperties.DataTables("数据库"))
        GlobalProperties.Vars.Add("子表t", GetType(Table), GlobalProperties.Tables("数据库"))
        GlobalProperties.Vars.Add("级数", GetType(Int32))
        GlobalProperties.Vars.Add("单据编号", GetType(String))
        GlobalProperties.Vars.Add("地块名称", GetType(String))
        GlobalProperties.Vars.Add("编辑名称", GetType(String))
        GlobalProperties.Vars.Add("查询名称", GetType(String))
        GlobalProperties.Vars.Add("合同编号", GetType(String))
        GlobalProperties.Vars.Add("合同名称", GetType(String))
        GlobalProperties.Vars.Add("地区名称", GetType(String))
        GlobalProperties.Vars.Add("员工姓名", GetType(String))
        GlobalProperties.Vars.Add("单位名称", GetType(String))
        GlobalProperties.Vars.Add("科目名称", GetType(String))
        GlobalProperties.Vars.Add("房产名称", GetType(String))
        GlobalProperties.Vars.Add("计量单位", GetType(String))
        GlobalProperties.Vars.Add("事业部选项", GetType(Boolean))
        GlobalProperties.Vars.Add("单据类型", GetType(String))
        GlobalProperties.Vars.Add("单据名称", GetType(String))
        GlobalProperties.Vars.Add("业务类型", GetType(String))
        GlobalProperties.Vars.Add("单位性质", GetType(String))
        GlobalProperties.Vars.Add("业务性质", GetType(String))
        GlobalProperties.Vars.Add("事业部", GetType(String))
        '新窗口名称
        GlobalProperties.Vars.Add("窗口名称", GetType(String))
        ' Its initial condition [_Identify] Is Not Null selects the opposite rows from the
        ' [_Identify] Is Null filter that BeforeLoadOuterTable applies when loading.
        GlobalProperties.Vars.Add("filter", GetType(String), "[_Identify] Is Not Null")
        GlobalProperties.Vars.Add("进度", GetType(String))
        GlobalProperties.Vars.Add("行业", GetType(String))
        '录入日期
        GlobalProperties.Vars.Add("统计日期", GetType(String))
        ' Only a name string is stored here. The connection itself comes from
        ' BeforeConnectOuterDataSource.
        GlobalProperties.Vars.Add("外部数据源", GetType(String), "erp")
        GlobalProperties.Vars.Add("日期", GetType(Date))
        GlobalProperties.Vars.Add("发生日期", GetType(Date))
        GlobalProperties.Vars.Add("录入日期", GetType(Date))
        ' Date.Today is read once, during Initialize, so the value stays fixed for the session
        ' even if the date changes while the program is open.
        GlobalProperties.Vars.Add("当前日期", GetType(Date), Date.Today)
        GlobalProperties.Vars.Add("起始日期", GetType(Date))
        GlobalProperties.Vars.Add("截止日期", GetType(Date))
        GlobalProperties.Vars.Add("测试截止日期", GetType(Date), #12/31/2011#)
        ' Both day-count variables start at 45. They are set separately, so changing one leaves
        ' the other as it was.
        GlobalProperties.Vars.Add("修改天数", GetType(Int32), 45)
        GlobalProperties.Vars.Add("增减天数", GetType(Int32), 45)
        GlobalProperties.Vars.Add("年", GetType(String))
        GlobalProperties.Vars.Add("月", GetType(String))
        GlobalProperties.Vars.Add("年月", GetType(Int32))
        GlobalProperties.Vars.Add("字体大小", GetType(Int32), "14")
        GlobalProperties.Vars.Add("打印机", GetType(String))
        GlobalProperties.Vars.Add("左边距", GetType(Int32))
        GlobalProperties.Vars.Add("右边距", GetType(Int32))
        GlobalProperties.Vars.Add("上边距", GetType(Int32))
        GlobalProperties.Vars.Add("行高", GetType(Double))
        GlobalProperties.Vars.Add("打印", GetType(String))
        GlobalProperties.Vars.Add("每页行数", GetType(Int32))
        GlobalProperties.Vars.Add("纵向打印", GetType(Boolean))
        GlobalProperties.Vars.Add("横向打印", GetType(Boolean))
        '20190723切换条件
        GlobalProperties.Vars.Add("filter1", GetType(String))
        GlobalProperties.Vars.Add("filter2", GetType(String))
        GlobalProperties.Vars.Add("filter3", GetType(String))
        GlobalProperties.Vars.Add("filter4", GetType(String))
        GlobalProperties.Vars.Add("filter5", GetType(String))

    End Sub

End Module
