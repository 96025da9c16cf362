' Stands in for the host program, which is not here: the host's tables (DataTable, DataRow,
' DataCol) over System.Data, read from and written to the replacement data source (Database.vb).
Imports System.Collections.Generic
Imports System.Linq

Namespace Foxtable

    Public Class DataTable
        Friend Base As System.Data.DataTable
        Friend Parts As String() = {}
        Friend Stored As Boolean
        Friend Loading As Boolean
        Friend NextId As Long = 1

        Public Property Name As String
        Public Property SourceType As Integer
        Public Property LoadFilter As String = ""
        Public Property SelectString As String
        Public Property AllowEdit As Boolean = True
        Public ReadOnly Property DataCols As DataColCollection
        Public ReadOnly Property DataRows As DataRowCollection

        Public Sub New(name As String, Optional base As System.Data.DataTable = Nothing)
            Me.Name = name
            Me.Base = If(base, New System.Data.DataTable(name))
            If Not Me.Base.Columns.Contains("_Identify") Then Me.Base.Columns.Add("_Identify", GetType(Long))
            If Not Me.Base.Columns.Contains("_Locked") Then Me.Base.Columns.Add("_Locked", GetType(Boolean))
            DataCols = New DataColCollection(Me)
            DataRows = New DataRowCollection(Me)
            AddHandler Me.Base.TableNewRow, Sub(s, a)
                                                 a.Row("_Identify") = NextId
                                                 NextId += 1
                                             End Sub
            AddHandler Me.Base.ColumnChanging, AddressOf OnChanging
            AddHandler Me.Base.ColumnChanged, AddressOf OnChanged
            AddHandler Me.Base.RowChanged, Sub(s, a) Flush(a.Row)
        End Sub

        ''' <summary>The grid of this table in the main window.</summary>
        Public ReadOnly Property Table As Table
            Get
                Return GlobalProperties.Tables.Find(Name)
            End Get
        End Property

        ' The changes under way: the value each had before, for DataColChanged's OldValue.
        Private ReadOnly pending As New Dictionary(Of Tuple(Of System.Data.DataRow, String), Object)

        Private Sub OnChanging(sender As Object, a As System.Data.DataColumnChangeEventArgs)
            If Loading OrElse a.Column.ColumnName.StartsWith("_") Then Return
            Dim old As Object = a.Row(a.Column)
            Dim key = Tuple.Create(a.Row, a.Column.ColumnName)
            pending.Remove(key)
            If New DataRow(Me, a.Row).Locked Then
                a.ProposedValue = old
                Return
            End If
            If Object.Equals(old, a.ProposedValue) Then Return
            Dim e As New DataColEventArgs With {.DataTable = Me, .DataRow = New DataRow(Me, a.Row), .DataCol = DataCols(a.Column.ColumnName),
                .OldValue = Value(old, a.Column), .NewValue = Value(a.ProposedValue, a.Column)}
            Host.Raise(Parts, "DataColChanging", e)
            If e.Cancel Then
                a.ProposedValue = old
            Else
                pending(key) = e.OldValue
            End If
        End Sub

        Private ReadOnly changed As New List(Of Object())

        Private Sub OnChanged(sender As Object, a As System.Data.DataColumnChangeEventArgs)
            Dim key = Tuple.Create(a.Row, a.Column.ColumnName)
            If Not pending.ContainsKey(key) Then Return
            changed.Add({a.Row, a.Column.ColumnName, pending(key)})
            pending.Remove(key)
        End Sub

        ''' <summary>Whether a row is still in its table (a handler may have deleted it).</summary>
        Friend Shared Function Live(row As System.Data.DataRow) As Boolean
            Return row.RowState <> System.Data.DataRowState.Detached AndAlso row.RowState <> System.Data.DataRowState.Deleted
        End Function

        ' Raises DataColChanged for a row's changes once the row holds them (after the change is
        ' complete, so Compute and Select already see the new value).
        Friend Sub Flush(row As System.Data.DataRow)
            Dim i = changed.FindIndex(Function(c) c(0) Is row)
            While i >= 0
                Dim c = changed(i)
                changed.RemoveAt(i)
                If Live(row) Then
                    Dim col = Base.Columns(CStr(c(1)))
                    Host.Raise(Parts, "DataColChanged", New DataColEventArgs With {.DataTable = Me, .DataRow = New DataRow(Me, row), .DataCol = DataCols(col.ColumnName),
                        .OldValue = c(2), .NewValue = Value(row(col), col)})
                End If
                i = changed.FindIndex(Function(x) x(0) Is row)
            End While
        End Sub

        ''' <summary>A stored value as the code reads it: Nothing for a null, "" for a null text.</summary>
        Friend Shared Function Value(v As Object, c As System.Data.DataColumn) As Object
            If v Is Nothing OrElse v Is DBNull.Value Then Return If(c.DataType Is GetType(String), "", Nothing)
            Return v
        End Function

        ''' <summary>A value as the code writes it, made to fit the column's type (an empty text is Null).</summary>
        Friend Shared Function ToStored(v As Object, c As System.Data.DataColumn) As Object
            If v Is Nothing OrElse v Is DBNull.Value Then Return DBNull.Value
            If c.DataType Is GetType(String) Then Return If(CStr(v) = "", DBNull.Value, CObj(CStr(v)))
            If TypeOf v Is String AndAlso CStr(v).Trim() = "" Then Return DBNull.Value
            If c.DataType.IsInstanceOfType(v) Then Return v
            If c.DataType Is GetType(Date) Then Return CDate(v)
            If c.DataType Is GetType(Boolean) Then Return CBool(v)
            Return Convert.ChangeType(v, c.DataType)
        End Function

        Public Sub Load()
            Load(False)
        End Sub

        Public Sub Load(all As Boolean)
            If Not Stored Then Return
            ' Changes not yet saved are saved before the rows are read anew.
            If Base.GetChanges() IsNot Nothing Then Save()
            Dim sql As String
            If Not String.IsNullOrEmpty(LoadFilter) Then
                sql = "Select * From {" & Name & "} Where " & LoadFilter
            ElseIf Not String.IsNullOrEmpty(SelectString) Then
                sql = SelectString
            Else
                sql = "Select * From {" & Name & "}"
            End If
            Dim rows = Database.Query(sql)
            Loading = True
            Try
                Base.BeginLoadData()
                Base.Rows.Clear()
                For Each r As System.Data.DataRow In rows.Rows
                    Dim n = Base.NewRow()
                    For Each c As System.Data.DataColumn In Base.Columns
                        If rows.Columns.Contains(c.ColumnName) Then n(c) = Database.FromStored(r(c.ColumnName), c.DataType)
                    Next
                    Base.Rows.Add(n)
                Next
                Base.EndLoadData()
                Base.AcceptChanges()
            Finally
                Loading = False
            End Try
            NextId = Math.Max(NextId, Database.NextId(Name))
            GlobalProperties.Tables.Refresh(Me)
            RaiseEvent Loaded()
        End Sub

        ''' <summary>The rows were loaded anew (lists over a column show them).</summary>
        Friend Event Loaded()

        Public Sub Save()
            If Stored Then Database.Save(Me)
            Base.AcceptChanges()
        End Sub

        ''' <summary>Deletes the loaded rows that fit the filter, in the data source too.</summary>
        Public Sub DeleteFor(Optional filter As String = "")
            Dim gone = Base.Select(filter).ToList()
            For Each r In gone
                r("_Locked") = False
                r.Delete()
            Next
            If Stored Then Database.Save(Me, True)
            ' Only the deletions are done; the table's other unsaved changes wait for its Save.
            For Each r In gone
                If r.RowState = System.Data.DataRowState.Deleted Then r.AcceptChanges()
            Next
        End Sub

        Public Sub ReplaceFor(col As String, value As Object, Optional filter As String = "")
            For Each r In Base.Select(filter).ToList()
                r(col) = ToStored(value, Base.Columns(col))
            Next
        End Sub

        Public Function [Select](filter As String, Optional sort As String = "") As List(Of DataRow)
            Return Base.Select(filter, sort).Select(Function(r) New DataRow(Me, r)).ToList()
        End Function

        Public Function Find(filter As String, Optional sort As String = "", Optional index As Integer = 0) As DataRow
            Dim found = Base.Select(filter, sort)
            Return If(index < found.Length, New DataRow(Me, found(index)), Nothing)
        End Function

        Public Function Compute(expression As String, Optional filter As String = "") As Object
            Dim v = Base.Compute(expression, filter)
            Return If(v Is DBNull.Value, Nothing, v)
        End Function

        Public Function AddNew() As DataRow
            Dim r = Base.NewRow()
            Base.Rows.Add(r)
            Return New DataRow(Me, r)
        End Function

        Public Function GetUniqueValues(filter As String, col As String) As List(Of String)
            Return Base.Select(filter, col).Select(Function(r) CStr(Value(r(col), Base.Columns(col)) & "")).Distinct().ToList()
        End Function

        Public Function GetComboListString(col As String, Optional filter As String = "", Optional sort As String = "") As String
            Return String.Join("|", GetUniqueValues(filter, col))
        End Function

        ''' <summary>
        ''' This stub does nothing here. In the host program, StopRedraw stops the table's grid from
        ''' being redrawn until ResumeRedraw is called, so a batch of changes is drawn only once.
        ''' </summary>
        Public Sub StopRedraw()
        End Sub

        ''' <summary>
        ''' This stub does nothing here. In the host program, ResumeRedraw starts redrawing the grid
        ''' again after StopRedraw.
        ''' </summary>
        Public Sub ResumeRedraw()
        End Sub
    End Class

    Public Class DataTableCollection
        Implements IEnumerable(Of DataTable)
        Friend ReadOnly Items As New Dictionary(Of String, DataTable)(StringComparer.OrdinalIgnoreCase)

        Default Public ReadOnly Property Item(name As String) As DataTable
            Get
                Dim t As DataTable = Nothing
                If Items.TryGetValue(name, t) Then Return t
                Throw New ArgumentException("表 " & name & " 不存在")
            End Get
        End Property

        Public Function Contains(name As String) As Boolean
            Return Items.ContainsKey(name)
        End Function

        Friend Sub Put(t As DataTable)
            Items(t.Name) = t
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of DataTable) Implements IEnumerable(Of DataTable).GetEnumerator
            Return Items.Values.ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class DataRow
        Friend ReadOnly Base As System.Data.DataRow
        Public ReadOnly Property DataTable As DataTable

        Public Sub New(table As DataTable, row As System.Data.DataRow)
            DataTable = table
            Base = row
        End Sub

        Private Function Column(col As Object) As System.Data.DataColumn
            If TypeOf col Is DataCol Then Return Base.Table.Columns(CType(col, DataCol).Name)
            If TypeOf col Is Integer Then Return Base.Table.Columns(CInt(col))
            Dim c = Base.Table.Columns(CStr(col))
            If c Is Nothing Then Throw New ArgumentException("列 " & CStr(col) & " 不存在")
            Return c
        End Function

        Default Public Property Item(col As Object) As Object
            Get
                Dim c = Column(col)
                Return DataTable.Value(Base(c), c)
            End Get
            Set(value As Object)
                Dim c = Column(col)
                Base(c) = DataTable.ToStored(value, c)
                DataTable.Flush(Base)
            End Set
        End Property

        Public Function IsNull(col As Object) As Boolean
            Return Base.IsNull(Column(col))
        End Function

        Public Property Locked As Boolean
            Get
                Return Base("_Locked") IsNot DBNull.Value AndAlso CBool(Base("_Locked"))
            End Get
            Set(value As Boolean)
                Base("_Locked") = value
            End Set
        End Property

        Public ReadOnly Property RowState As System.Data.DataRowState
            Get
                Return Base.RowState
            End Get
        End Property

        Public Sub Delete()
            Base.Delete()
        End Sub

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is DataRow AndAlso CType(obj, DataRow).Base Is Base
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return Base.GetHashCode()
        End Function
    End Class

    Public Class DataRowCollection
        Implements IEnumerable(Of DataRow)
        Private ReadOnly owner As DataTable

        Friend Sub New(t As DataTable)
            owner = t
        End Sub

        Private Function Live() As List(Of System.Data.DataRow)
            Return owner.Base.Rows.Cast(Of System.Data.DataRow)().Where(Function(r) r.RowState <> System.Data.DataRowState.Deleted).ToList()
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return Live().Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As DataRow
            Get
                Return New DataRow(owner, Live()(index))
            End Get
        End Property

        ''' <summary>Empties the loaded rows; the data source keeps them.</summary>
        Public Sub Clear(Optional keep As Boolean = False)
            owner.Base.Rows.Clear()
            owner.Base.AcceptChanges()
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of DataRow) Implements IEnumerable(Of DataRow).GetEnumerator
            Return Live().Select(Function(r) New DataRow(owner, r)).GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class DataCol
        Friend ReadOnly Base As System.Data.DataColumn

        Friend Sub New(c As System.Data.DataColumn)
            Base = c
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return Base.ColumnName
            End Get
        End Property

        Public ReadOnly Property DataType As Type
            Get
                Return Base.DataType
            End Get
        End Property

        Public ReadOnly Property MaxLength As Integer
            Get
                Return Base.MaxLength
            End Get
        End Property

        Public ReadOnly Property IsDate As Boolean
            Get
                Return Base.DataType Is GetType(Date)
            End Get
        End Property

        Public ReadOnly Property IsBoolean As Boolean
            Get
                Return Base.DataType Is GetType(Boolean)
            End Get
        End Property

        Public ReadOnly Property IsNumeric As Boolean
            Get
                Return {GetType(Double), GetType(Integer), GetType(Long), GetType(Decimal), GetType(Single), GetType(Short)}.Contains(Base.DataType)
            End Get
        End Property
    End Class

    Public Class DataColCollection
        Implements IEnumerable(Of DataCol)
        Private ReadOnly owner As DataTable

        Friend Sub New(t As DataTable)
            owner = t
        End Sub

        Private Function Visible() As IEnumerable(Of System.Data.DataColumn)
            Return owner.Base.Columns.Cast(Of System.Data.DataColumn)().Where(Function(c) Not c.ColumnName.StartsWith("_"))
        End Function

        Default Public ReadOnly Property Item(name As Object) As DataCol
            Get
                If TypeOf name Is Integer Then Return New DataCol(Visible().ElementAt(CInt(name)))
                Dim c = owner.Base.Columns(CStr(name))
                If c Is Nothing Then Throw New ArgumentException("列 " & CStr(name) & " 不存在")
                Return New DataCol(c)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return Visible().Count
            End Get
        End Property

        Public Function Contains(name As String) As Boolean
            Return owner.Base.Columns.Contains(name)
        End Function

        ''' <summary>Adds a column; the third argument is a text length or an expression.</summary>
        Public Function Add(name As String, type As Type, Optional extra As Object = Nothing) As DataCol
            Dim c = owner.Base.Columns.Add(name, type)
            If TypeOf extra Is String Then c.Expression = CStr(extra)
            If TypeOf extra Is Integer AndAlso type Is GetType(String) Then c.MaxLength = CInt(extra)
            GlobalProperties.Tables.Refresh(owner)
            Return New DataCol(c)
        End Function

        Public Function GetEnumerator() As IEnumerator(Of DataCol) Implements IEnumerable(Of DataCol).GetEnumerator
            Return Visible().Select(Function(c) New DataCol(c)).ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

End Namespace
