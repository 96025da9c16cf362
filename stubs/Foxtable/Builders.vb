' Stands in for the host program, which is not here: the host's table builders (cross tables,
' grouped tables over SQL, DataTableBuilder), Filler, and ADOX over the replacement data source.
' Their SQL is built here with the given filters as they are written.
Imports System.Collections.Generic
Imports System.Linq

Namespace Foxtable

    ''' <summary>A list of column definitions of a builder.</summary>
    Public Class BuilderDefs
        Friend ReadOnly Items As New List(Of String())

        ''' <summary>A column; for totals also the result's name (or the aggregate), or a flag.</summary>
        Public Sub AddDef(col As Object, Optional second As Object = Nothing, Optional third As Object = Nothing)
            Dim agg = "Sum", name = CStr(col)
            If TypeOf second Is AggregateEnum Then agg = CType(second, AggregateEnum).ToString()
            If TypeOf second Is String Then name = CStr(second)
            If TypeOf third Is String Then name = CStr(third)
            Items.Add({CStr(col), name, agg})
        End Sub
    End Class

    ''' <summary>The rows a grouped query built, before they become a table.</summary>
    Public Class fxDataSource
        Friend ReadOnly Base As System.Data.DataTable

        Friend Sub New(t As System.Data.DataTable)
            Base = t
        End Sub

        ''' <summary>
        ''' Joins another source's columns onto this one, row by row where the key columns match;
        ''' rows of the other source with no match are added.
        ''' </summary>
        Public Sub Combine(keys As String(), other As fxDataSource, otherKeys As String())
            For Each c As System.Data.DataColumn In other.Base.Columns
                If Not otherKeys.Contains(c.ColumnName) AndAlso Not Base.Columns.Contains(c.ColumnName) Then Base.Columns.Add(c.ColumnName, c.DataType)
            Next
            For Each r As System.Data.DataRow In other.Base.Rows
                Dim match = Base.Rows.Cast(Of System.Data.DataRow)().FirstOrDefault(Function(x) keys.Select(Function(k, i) Object.Equals(x(k), r(otherKeys(i)))).All(Function(b) b))
                If match Is Nothing Then
                    match = Base.NewRow()
                    For i = 0 To keys.Length - 1
                        match(keys(i)) = r(otherKeys(i))
                    Next
                    Base.Rows.Add(match)
                End If
                For Each c As System.Data.DataColumn In other.Base.Columns
                    If Not otherKeys.Contains(c.ColumnName) Then match(c.ColumnName) = r(c)
                Next
            Next
        End Sub
    End Class

    Friend Module BuilderSql
        ''' <summary>Runs a grouped query and gives its rows, typed as the source's columns.</summary>
        Function Grouped(source As String, groups As IEnumerable(Of String), totals As IEnumerable(Of String()), filter As String) As System.Data.DataTable
            Dim cols = groups.Select(Function(g) "[" & g & "]").ToList()
            Dim sql = "SELECT " & String.Join(", ", cols.Concat(totals.Select(Function(t, i) t(2) & "([" & t(0) & "]) AS [t" & i & "]"))) &
                " FROM {" & source & "}" & If(String.IsNullOrEmpty(filter), "", " WHERE " & filter) &
                If(cols.Count = 0, "", " GROUP BY " & String.Join(", ", cols) & " ORDER BY " & String.Join(", ", cols))
            Dim raw = Database.Query(sql)
            Dim src = GlobalProperties.DataTables(source).Base
            Dim result As New System.Data.DataTable()
            For Each g In groups
                result.Columns.Add(g, If(src.Columns.Contains(g), src.Columns(g).DataType, GetType(String)))
            Next
            For Each t In totals
                result.Columns.Add(t(1), If(t(2) = "Sum" OrElse t(2) = "Count" OrElse t(2) = "Average" OrElse Not src.Columns.Contains(t(0)), GetType(Double), src.Columns(t(0)).DataType))
            Next
            For Each r As System.Data.DataRow In raw.Rows
                Dim n = result.NewRow()
                For i = 0 To result.Columns.Count - 1
                    n(i) = Database.FromStored(r(i), result.Columns(i).DataType)
                Next
                result.Rows.Add(n)
            Next
            Return result
        End Function

        ''' <summary>Puts a built table into DataTables (and its grid's Table) under its name.</summary>
        Function Publish(name As String, t As System.Data.DataTable) As DataTable
            Dim dt = Register(name, t)
            Dim shown = GlobalProperties.Tables.Items.Values.Where(Function(x) x.DataTable IsNot Nothing AndAlso x.DataTable.Name = name).ToList()
            For Each x In shown
                x.DataSource = dt
            Next
            Return dt
        End Function

        ''' <summary>A built table as a DataTable under its name, its rows numbered (_Identify), put into DataTables.</summary>
        Function Register(name As String, t As System.Data.DataTable) As DataTable
            Dim dt As New DataTable(name, t)
            For Each r As System.Data.DataRow In t.Rows
                r("_Identify") = dt.NextId
                dt.NextId += 1
            Next
            t.AcceptChanges()
            GlobalProperties.DataTables.Put(dt)
            Return dt
        End Function
    End Module

    ''' <summary>A table of the source's rows grouped by HGroups, with a column per value of VGroups.</summary>
    Public Class SQLCrossTableBuilder
        Private ReadOnly name, source As String
        Public Property ConnectionName As String
        Public Property Filter As String
        Public Property Decimals As Integer = -1
        ''' <summary>Adds a 合计 column of each row's figures.</summary>
        Public Property HorizontalTotal As Boolean
        ''' <summary>Adds a 合计 row of each column's figures.</summary>
        Public Property VerticalTotal As Boolean
        Public ReadOnly Property HGroups As New BuilderDefs
        Public ReadOnly Property VGroups As New BuilderDefs
        Public ReadOnly Property Totals As New BuilderDefs

        Public Sub New(name As String, source As String)
            Me.name = name
            Me.source = source
        End Sub

        Public Function BuildDataSource() As fxDataSource
            Dim h = HGroups.Items.Select(Function(x) x(0)).ToList(), v = VGroups.Items.Select(Function(x) x(0)).ToList()
            Dim rows = Grouped(source, h.Concat(v), Totals.Items, Filter)
            Dim result As New System.Data.DataTable()
            For Each g In h
                result.Columns.Add(g, rows.Columns(g).DataType)
            Next
            Dim keyOf = Function(r As System.Data.DataRow) String.Join("_", v.Select(Function(c) CStr(If(r(c) Is DBNull.Value, "", r(c)))))
            ' A column per total and vertical value, named <total>_<n> (n counts the values in
            ' their order), captioned with the value (and the total, when there are several).
            Dim sorted As New System.Data.DataView(rows) With {.Sort = String.Join(", ", v.Select(Function(c) "[" & c & "]"))}
            Dim values = sorted.Cast(Of System.Data.DataRowView)().Select(Function(x) keyOf(x.Row)).Distinct().ToList()
            Dim colOf = Function(r As System.Data.DataRow, t As String()) t(1) & "_" & (values.IndexOf(keyOf(r)) + 1)
            For Each value In values
                For Each t In Totals.Items
                    result.Columns.Add(t(1) & "_" & (values.IndexOf(value) + 1), GetType(Double)).Caption = value & If(Totals.Items.Count > 1, "_" & t(1), "")
                Next
            Next
            For Each r As System.Data.DataRow In rows.Rows
                Dim match = result.Rows.Cast(Of System.Data.DataRow)().FirstOrDefault(Function(x) h.All(Function(c) Object.Equals(x(c), r(c))))
                If match Is Nothing Then
                    match = result.NewRow()
                    For Each c In h
                        match(c) = r(c)
                    Next
                    result.Rows.Add(match)
                End If
                For Each t In Totals.Items
                    Dim col = colOf(r, t)
                    match(col) = If(match(col) Is DBNull.Value, 0, CDbl(match(col))) + If(r(t(1)) Is DBNull.Value, 0, CDbl(r(t(1))))
                Next
            Next
            Dim figures = result.Columns.Cast(Of System.Data.DataColumn)().Where(Function(c) Not h.Contains(c.ColumnName)).ToList()
            If HorizontalTotal Then
                ' 合计 (合计_<total> for each of several totals): the row's figures of that total.
                For Each t In Totals.Items
                    Dim own = figures.Where(Function(c) c.ColumnName.StartsWith(t(1) & "_")).ToList()
                    Dim total = result.Columns.Add("合计" & If(Totals.Items.Count > 1, "_" & t(1), ""), GetType(Double))
                    For Each r As System.Data.DataRow In result.Rows
                        r(total) = own.Sum(Function(c) If(r(c) Is DBNull.Value, 0, CDbl(r(c))))
                    Next
                    figures.Add(total)
                Next
            End If
            If VerticalTotal AndAlso result.Rows.Count > 0 Then
                Dim sum = result.NewRow()
                If h.Count > 0 AndAlso result.Columns(h(0)).DataType Is GetType(String) Then sum(h(0)) = "合计"
                For Each c In figures
                    sum(c) = result.Rows.Cast(Of System.Data.DataRow)().Sum(Function(r) If(r(c) Is DBNull.Value, 0, CDbl(r(c))))
                Next
                result.Rows.Add(sum)
            End If
            If Decimals >= 0 Then
                For Each r As System.Data.DataRow In result.Rows
                    For Each c In figures
                        If r(c) IsNot DBNull.Value Then r(c) = Math.Round(CDbl(r(c)), Decimals)
                    Next
                Next
            End If
            Return New fxDataSource(result)
        End Function

        Public Function Build() As DataTable
            Return Publish(name, BuildDataSource().Base)
        End Function
    End Class

    ''' <summary>A table of the source's rows grouped by Groups, with the Totals.</summary>
    Public Class SQLGroupTableBuilder
        Private ReadOnly name, source As String
        Public Property ConnectionName As String
        Public Property Filter As String
        Public ReadOnly Property Groups As New BuilderDefs
        Public ReadOnly Property Totals As New BuilderDefs

        Public Sub New(name As String, source As String)
            Me.name = name
            Me.source = source
        End Sub

        Public Function BuildDataSource() As fxDataSource
            Return New fxDataSource(Grouped(source, Groups.Items.Select(Function(x) x(0)), Totals.Items, Filter))
        End Function

        Public Function Build() As DataTable
            Return Publish(name, BuildDataSource().Base)
        End Function
    End Class

    ''' <summary>Builds an empty table from column definitions.</summary>
    Public Class DataTableBuilder
        Private ReadOnly name As String
        Private ReadOnly t As New System.Data.DataTable()

        Public Sub New(name As String)
            Me.name = name
        End Sub

        Public Sub AddDef(col As String, type As Type, Optional length As Integer = 0)
            Dim c = t.Columns.Add(col, type)
            If length > 0 AndAlso type Is GetType(String) Then c.MaxLength = length
        End Sub

        Public Function Build() As DataTable
            Return Publish(name, t)
        End Function
    End Class

    ''' <summary>Copies the distinct values of source columns into a table's columns.</summary>
    Public Class Filler
        Public Property SourceTable As DataTable
        Public Property SourceCols As String
        Public Property DataTable As DataTable
        Public Property DataCols As String
        Public Property Filter As String = ""
        Public Property Distinct As Boolean = True
        ''' <summary>Skips values the target already holds.</summary>
        Public Property ExcludeExistValue As Boolean

        Public Sub Fill()
            Dim src = Cols(SourceCols, SourceTable), dst = Cols(If(DataCols, SourceCols), DataTable)
            ' No columns given: the source's columns fill the target's columns of the same name.
            If String.IsNullOrEmpty(SourceCols) AndAlso String.IsNullOrEmpty(DataCols) Then
                src = src.Where(Function(c) DataTable.DataCols.Contains(c)).ToArray()
                dst = src
            End If
            Dim seen As New HashSet(Of String)
            If ExcludeExistValue Then
                For Each r In DataTable.DataRows
                    seen.Add(Key(r, dst))
                Next
            End If
            For Each r In SourceTable.Select(Filter)
                Dim k = Key(r, src)
                If (Distinct OrElse ExcludeExistValue) AndAlso seen.Contains(k) Then Continue For
                seen.Add(k)
                Dim n = DataTable.AddNew()
                For i = 0 To Math.Min(src.Length, dst.Length) - 1
                    If Not r.IsNull(src(i)) Then n(dst(i)) = r(src(i))
                Next
            Next
        End Sub

        Private Shared Function Cols(list As String, t As DataTable) As String()
            If String.IsNullOrEmpty(list) Then Return t.DataCols.Select(Function(c) c.Name).ToArray()
            Return list.Split(","c).Select(Function(s) s.Trim()).ToArray()
        End Function

        Private Shared Function Key(r As DataRow, cols As String()) As String
            Return String.Join(ChrW(1), cols.Select(Function(c) CStr(r(c) & "")))
        End Function
    End Class

    Public Enum ADOXType
        [String]
        Text
        [Integer]
        Integer16
        [Long]
        [Byte]
        [Double]
        [Single]
        [Decimal]
        DateTime
        [Boolean]
    End Enum

    ''' <summary>A table to create in the data source, or one of its tables (a column added to it is added at once).</summary>
    Public Class ADOXTable
        Public ReadOnly Property Name As String
        Friend ReadOnly Columns As New List(Of Tuple(Of String, ADOXType))
        Friend Appended As Boolean

        Friend Sub New(name As String)
            Me.Name = name
        End Sub

        Public Sub AddColumn(name As String, type As ADOXType, Optional length As Integer = 0)
            Columns.Add(Tuple.Create(name, type))
            If Appended Then ADOXBuilder.AddColumns(Me)
        End Sub
    End Class

    ''' <summary>Creates tables and columns in the data source.</summary>
    Public Class ADOXBuilder
        Public Sub Open()
        End Sub

        Public Sub Close()
        End Sub

        Public Function NewTable(name As String) As ADOXTable
            Return New ADOXTable(name)
        End Function

        ''' <summary>A table of the data source, to add columns to.</summary>
        Public Function Tables(name As String) As ADOXTable
            If Database.Query("PRAGMA table_info([" & name & "])").Rows.Count = 0 Then Throw New ArgumentException("数据源中没有表 " & name)
            Return New ADOXTable(name) With {.Appended = True}
        End Function

        Public Sub AddTable(table As ADOXTable, Optional x As Object = Nothing, Optional y As Boolean = False)
            AddColumns(table)
            table.Appended = True
        End Sub

        ' Creates the data source's table where it is absent, and adds the columns it does not have yet.
        Friend Shared Sub AddColumns(table As ADOXTable)
            Database.Ensure(table.Name, table.Columns.Select(Function(c) Tuple.Create(c.Item1, ColumnType(c.Item2))))
        End Sub

        ' The type of a column of the project's tables that is stored as the ADOX type is.
        Private Shared Function ColumnType(t As ADOXType) As Type
            Select Case t
                Case ADOXType.DateTime : Return GetType(Date)
                Case ADOXType.Boolean : Return GetType(Boolean)
                Case ADOXType.Double, ADOXType.Single, ADOXType.Decimal : Return GetType(Double)
                Case ADOXType.Integer, ADOXType.Integer16, ADOXType.Long, ADOXType.Byte : Return GetType(Integer)
                Case Else : Return GetType(String)
            End Select
        End Function
    End Class

End Namespace
