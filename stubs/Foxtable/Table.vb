' Stands in for the host program, which is not here: the host's Table, the grid's view of a
' DataTable (its rows as filtered and sorted, the current row, the columns as shown), with Row
' and Col.
Imports System.Collections.Generic
Imports System.Linq

Namespace Foxtable

    Public Class Table
        Implements IEnumerable

        Public ReadOnly Property Name As String
        Friend Parts As String() = {}
        Friend ReadOnly Binding As New System.Windows.Forms.BindingSource
        Friend View As System.Data.DataView
        Private dt As DataTable
        Private ReadOnly info As New Dictionary(Of String, Col)(StringComparer.OrdinalIgnoreCase)
        Private _visible As Boolean = True
        Private _font As System.Drawing.Font = New System.Drawing.Font(System.Drawing.SystemFonts.DefaultFont.FontFamily, 9)
        Friend Grid As TableGrid
        Friend FrozenCols As Integer
        Friend Subtotals As New List(Of Object())

        ' The grid that shows the table (made when first asked for).
        Public ReadOnly Property DataGrid As TableGrid
            Get
                Return If(Grid, New TableGrid(Me))
            End Get
        End Property

        Public Property AllowEdit As Boolean = True

        ''' <summary>True where the user may edit: the column (if given), this table and its DataTable allow it.</summary>
        Friend Function CanEdit(Optional c As Col = Nothing) As Boolean
            Return (c Is Nothing OrElse c.AllowEdit) AndAlso AllowEdit AndAlso dt.AllowEdit
        End Function

        Public Property GroupAboveData As Boolean = True
        Public Property TreeVisible As Boolean = True
        Public Property SpillNode As Boolean
        Public ReadOnly Property SubtotalGroups As New List(Of SubtotalGroup)
        Public ReadOnly Property HeaderRows As Integer = 1

        ''' <summary>The selected cell block (row and column indexes in Rows and Cols).</summary>
        Public Property ColSel As Integer
        Public Property TopRow As Integer
        Public Property BottomRow As Integer
        Public Property LeftCol As Integer
        Public Property RightCol As Integer

        Public Sub New(name As String, source As DataTable, Optional parts As String() = Nothing)
            Me.Name = name
            Me.Parts = If(parts, source.Parts)
            DataSource = source
            ' Binding the grid to its source is no move of the current row: the grid events start after.
            moved = Sub() Host.Raise(Me.Parts, "PositionChanged", New TableEventArgs With {.Table = Me})
            currentMoved = Sub() Host.Raise(Me.Parts, "CurrentChanged", New TableEventArgs With {.Table = Me})
            AddHandler Binding.PositionChanged, moved
            AddHandler Binding.CurrentChanged, currentMoved
        End Sub

        ' The handlers this table attaches, to take them off when its form's grid is gone.
        Private moved, currentMoved, parentMoved As EventHandler
        Private parentChanged As System.ComponentModel.ListChangedEventHandler

        ''' <summary>Takes off the handlers a form's table attached (its grid was disposed with the form).</summary>
        Friend Sub Unlink()
            RemoveHandler Binding.PositionChanged, moved
            RemoveHandler Binding.CurrentChanged, currentMoved
            RemoveHandler dt.Base.RowChanged, AddressOf RowAdded
            If ParentTable IsNot Nothing Then
                RemoveHandler ParentTable.Binding.CurrentChanged, parentMoved
                RemoveHandler ParentTable.Binding.ListChanged, parentChanged
            End If
            Binding.DataSource = Nothing
        End Sub

        Public ReadOnly Property DataTable As DataTable
            Get
                Return dt
            End Get
        End Property

        ' A DataTable, or a builder's fxDataSource (which becomes the DataTable named after this table).
        Public Property DataSource As Object
            Get
                Return dt
            End Get
            Set(value As Object)
                If TypeOf value Is fxDataSource Then value = BuilderSql.Register(Name, CType(value, fxDataSource).Base)
                If dt IsNot Nothing Then RemoveHandler dt.Base.RowChanged, AddressOf RowAdded
                dt = CType(value, DataTable)
                AddHandler dt.Base.RowChanged, AddressOf RowAdded
                kept.Clear()
                If ParentTable Is Nothing Then userFilter = ""
                Dim filter = If(View Is Nothing, "", View.RowFilter), sort = If(View Is Nothing, "", View.Sort)
                View = New System.Data.DataView(dt.Base)
                If dt.Base.Columns.Contains(sort.Split(" "c)(0)) Then View.Sort = sort
                ' The grid takes the new columns only when bound anew.
                If Grid IsNot Nothing Then Grid.DataSource = Nothing
                Binding.DataSource = View
                If Grid IsNot Nothing Then Grid.DataSource = Binding
                Refresh()
            End Set
        End Property

        ''' <summary>Takes in columns the DataTable gained, and shows the rows anew.</summary>
        Friend Sub Refresh()
            Dim gained = False
            For Each c As System.Data.DataColumn In dt.Base.Columns
                If Not c.ColumnName.StartsWith("_") AndAlso Not info.ContainsKey(c.ColumnName) Then
                    info(c.ColumnName) = New Col(Me, c.ColumnName)
                    gained = True
                End If
            Next
            ' The grid shows a column added to its table only when bound anew.
            If gained AndAlso Grid IsNot Nothing AndAlso Grid.DataSource IsNot Nothing Then
                Grid.DataSource = Nothing
                Grid.DataSource = Binding
            End If
            For Each k In info.Keys.ToList()
                If Not dt.Base.Columns.Contains(k) Then info.Remove(k)
            Next
            Subtotals.Clear()
            If Grid IsNot Nothing Then Grid.Build()
        End Sub

        Friend Function BaseColumn(name As String) As System.Data.DataColumn
            Return dt.Base.Columns(name)
        End Function

        Public ReadOnly Property Cols As ColCollection
            Get
                Return New ColCollection(Me, dt.Base.Columns.Cast(Of System.Data.DataColumn)().Where(Function(c) info.ContainsKey(c.ColumnName)).Select(Function(c) info(c.ColumnName)).ToList())
            End Get
        End Property

        Public ReadOnly Property Rows As RowCollection
            Get
                Return New RowCollection(Me)
            End Get
        End Property

        ' Rows added after the filter was set: they stay shown until the filter is set again.
        Private ReadOnly kept As New HashSet(Of Long)

        Public Property Filter As String
            Get
                Return userFilter
            End Get
            Set(value As String)
                userFilter = If(value, "")
                kept.Clear()
                If ParentTable Is Nothing Then View.RowFilter = userFilter Else ShowChildren()
                Subtotals.Clear()
            End Set
        End Property

        ' A form grid over the lines of a parent table's current row (parent="表.列" in forms.xml):
        ' the host shows the rows whose key column matches it and gives a row added here that key.
        Friend ParentTable As Table
        Friend ParentKey As String
        Private userFilter As String = ""

        Friend Sub LinkTo(parent As Table, key As String)
            ParentTable = parent
            ParentKey = key
            parentMoved = Sub() ShowChildren()
            parentChanged = Sub() ShowChildren()
            AddHandler parent.Binding.CurrentChanged, parentMoved
            AddHandler parent.Binding.ListChanged, parentChanged
            ShowChildren()
        End Sub

        Private Sub ShowChildren()
            Dim p = ParentTable.Current
            Dim f = "[" & ParentKey & "] = '" & If(p Is Nothing, "", CStr(p(ParentKey) & "").Replace("'", "''")) & "'"
            If userFilter <> "" Then f = "(" & f & ") And (" & userFilter & ")"
            If View.RowFilter <> f Then View.RowFilter = f
        End Sub

        Private Sub RowAdded(sender As Object, e As System.Data.DataRowChangeEventArgs)
            If e.Action <> System.Data.DataRowAction.Add OrElse userFilter = "" OrElse ParentTable IsNot Nothing OrElse dt.Loading OrElse e.Row("_Identify") Is DBNull.Value Then Return
            kept.Add(CLng(e.Row("_Identify")))
            View.RowFilter = "(" & userFilter & ") Or [_Identify] In (" & String.Join(",", kept) & ")"
        End Sub

        Public Property Sort As String
            Get
                Return View.Sort
            End Get
            Set(value As String)
                View.Sort = value
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(value As Boolean)
                _visible = value
                Host.Trace("表 " & Name & If(value, " 显示", " 隐藏"))
                MainWindow.ShowTable(Me)
            End Set
        End Property

        Public Property Font As System.Drawing.Font
            Get
                Return _font
            End Get
            Set(value As System.Drawing.Font)
                _font = value
                If Grid IsNot Nothing Then Grid.Font = value
            End Set
        End Property

        Public Property Position As Integer
            Get
                Return Binding.Position
            End Get
            Set(value As Integer)
                Binding.Position = value
            End Set
        End Property

        Public ReadOnly Property Current As Row
            Get
                Dim v = TryCast(Binding.Current, System.Data.DataRowView)
                Return If(v Is Nothing, Nothing, New Row(Me, v.Row))
            End Get
        End Property

        Friend Function RowAt(i As Integer) As Row
            Return New Row(Me, View(i).Row)
        End Function

        Public Function FindRow(row As DataRow) As Integer
            For i = 0 To View.Count - 1
                If View(i).Row Is row.Base Then Return i
            Next
            Return -1
        End Function

        Public Function AddNew(Optional count As Integer = 1) As Row
            Dim r As DataRow = Nothing
            For i = 1 To count
                r = dt.AddNew()
                If ParentTable IsNot Nothing AndAlso ParentTable.Current IsNot Nothing Then r(ParentKey) = ParentTable.Current(ParentKey)
            Next
            If r Is Nothing Then Return Nothing
            Dim p = FindRow(r)
            If p >= 0 Then Position = p
            Return New Row(Me, r.Base)
        End Function

        Private Function Within(filter As String) As String
            If String.IsNullOrEmpty(View.RowFilter) Then Return filter
            If String.IsNullOrEmpty(filter) Then Return View.RowFilter
            Return "(" & View.RowFilter & ") And (" & filter & ")"
        End Function

        Public Function Compute(expression As String, Optional filter As String = "") As Object
            Return dt.Compute(expression, Within(filter))
        End Function

        ''' <summary>Sum, average, … of a block of cells given by row and column indexes.</summary>
        Public Function Aggregate(kind As AggregateEnum, top As Integer, left As Integer, bottom As Integer, right As Integer) As Double
            Dim values As New List(Of Double)
            Dim cl = Cols
            For r = Math.Min(top, bottom) To Math.Max(top, bottom)
                For c = Math.Min(left, right) To Math.Max(left, right)
                    If r >= 0 AndAlso r < View.Count AndAlso c >= 0 AndAlso c < cl.Count AndAlso cl(c).IsNumeric Then
                        Dim v = View(r).Row(cl(c).Name)
                        If v IsNot DBNull.Value Then values.Add(Convert.ToDouble(v))
                    End If
                Next
            Next
            If values.Count = 0 Then Return 0
            Select Case kind
                Case AggregateEnum.Average : Return values.Average()
                Case AggregateEnum.Count : Return values.Count
                Case AggregateEnum.Max : Return values.Max()
                Case AggregateEnum.Min : Return values.Min()
                Case Else : Return values.Sum()
            End Select
        End Function

        ''' <summary>The value of a cell by row and column index (subtotal rows too, when asked).</summary>
        Default Public ReadOnly Property Item(row As Integer, col As Object, Optional withSubtotals As Boolean = False) As Object
            Get
                Dim name = If(TypeOf col Is String, CStr(col), Cols(CInt(col)).Name)
                Return Rows(row, withSubtotals)(name)
            End Get
        End Property

        Public Sub AutoSizeCols(Optional mode As Integer = 0)
            If Grid IsNot Nothing Then Grid.AutoResizeColumns()
        End Sub

        ''' <summary>Writes the captions of the shown columns into a sheet's row.</summary>
        Public Sub CreateSheetHeader(sheet As XLS.Sheet, Optional row As Integer = 0, Optional col As Integer = 0, Optional visibleOnly As Boolean = True)
            For Each c In Cols
                If c.Visible OrElse Not visibleOnly Then
                    sheet(row, col).Value = c.Caption
                    col += 1
                End If
            Next
        End Sub

        ''' <summary>Adds subtotal rows for the SubtotalGroups (GroupOn "*" gives the grand total).</summary>
        Public Sub Subtotal(Optional keep As Boolean = True)
            Subtotals.Clear()
            For Each g In SubtotalGroups
                Dim groups As New List(Of String)
                If g.GroupOn <> "*" Then
                    For i = 0 To View.Count - 1
                        Dim k = g.Key(View(i).Row(g.GroupOn))
                        If Not groups.Contains(k) Then groups.Add(k)
                    Next
                Else
                    groups.Add("*")
                End If
                For Each k In groups
                    Dim key = k
                    Dim rows = Enumerable.Range(0, View.Count).Select(Function(i) View(i).Row).Where(Function(r) key = "*" OrElse g.Key(r(g.GroupOn)) = key).ToList()
                    Dim values(dt.Base.Columns.Count - 1) As Object
                    For Each total In g.TotalOn.Split(","c).Select(Function(s) s.Trim()).Where(Function(s) dt.Base.Columns.Contains(s) AndAlso New DataCol(dt.Base.Columns(s)).IsNumeric)
                        Dim nums = rows.Where(Function(r) r(total) IsNot DBNull.Value).Select(Function(r) Convert.ToDouble(r(total))).ToList()
                        values(dt.Base.Columns(total).Ordinal) = If(g.Aggregate = AggregateEnum.Average, If(nums.Count = 0, 0, nums.Average()), nums.Sum())
                    Next
                    If g.GroupOn <> "*" Then values(dt.Base.Columns(g.GroupOn).Ordinal) = String.Format(g.Caption, key)
                    Dim first = dt.Base.Columns(If(Cols.FirstOrDefault(Function(c) c.Visible), Cols(0)).Name).Ordinal
                    values(first) = If(values(first), String.Format(g.Caption, key))
                    Subtotals.Add(values)
                Next
            Next
            If Grid IsNot Nothing Then Grid.Build()
        End Sub

        Public Sub ClearSubtotal()
            Subtotals.Clear()
            If Grid IsNot Nothing Then Grid.Build()
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Rows.GetEnumerator()
        End Function
    End Class

    Public Class SubtotalGroup
        Public Property Aggregate As AggregateEnum
        Public Property GroupOn As String = "*"
        Public Property TotalOn As String = ""
        Public Property Caption As String = "{0} 小计"
        Public Property DateGroup As DateGroupEnum

        Friend Function Key(v As Object) As String
            If v Is DBNull.Value Then Return ""
            If TypeOf v Is Date Then
                Dim d = CDate(v)
                Select Case DateGroup
                    Case DateGroupEnum.Year : Return CStr(d.Year)
                    Case DateGroupEnum.Quarter : Return d.Year & "-" & ((d.Month - 1) \ 3 + 1)
                    Case DateGroupEnum.Month : Return d.Month.ToString()
                End Select
                Return d.ToShortDateString()
            End If
            Return CStr(v)
        End Function
    End Class

    Public Class TableCollection
        Implements IEnumerable(Of Table)
        Friend ReadOnly Items As New Dictionary(Of String, Table)(StringComparer.OrdinalIgnoreCase)

        Default Public ReadOnly Property Item(name As String) As Table
            Get
                Dim t = Find(name)
                If t Is Nothing Then Throw New ArgumentException("表 " & name & " 不存在")
                Return t
            End Get
        End Property

        Public Function Contains(name As String) As Boolean
            Return Items.ContainsKey(name)
        End Function

        Friend Function Find(name As String) As Table
            Dim t As Table = Nothing
            If Items.TryGetValue(name, t) Then Return t
            If GlobalProperties.DataTables.Contains(name) Then Return Put(New Table(name, GlobalProperties.DataTables(name)))
            Return Nothing
        End Function

        Friend Function Put(t As Table) As Table
            Items(t.Name) = t
            Return t
        End Function

        Friend Sub Refresh(dt As DataTable)
            For Each t In Items.Values
                If t.DataSource Is dt Then t.Refresh()
            Next
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of Table) Implements IEnumerable(Of Table).GetEnumerator
            Return Items.Values.ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class Row
        Public ReadOnly Property Table As Table
        Friend ReadOnly Base As System.Data.DataRow
        Friend ReadOnly SubtotalValues As Object()

        Friend Sub New(t As Table, r As System.Data.DataRow, Optional subtotal As Object() = Nothing)
            Table = t
            Base = r
            SubtotalValues = subtotal
        End Sub

        Public ReadOnly Property DataRow As DataRow
            Get
                Return New DataRow(Table.DataTable, Base)
            End Get
        End Property

        Public ReadOnly Property Index As Integer
            Get
                Return Table.FindRow(DataRow)
            End Get
        End Property

        Private Function ColName(col As Object) As String
            If TypeOf col Is Integer OrElse TypeOf col Is Short OrElse TypeOf col Is Long Then Return Table.Cols(CInt(col)).Name
            If TypeOf col Is Col Then Return CType(col, Col).Name
            Return CStr(col)
        End Function

        Default Public Property Item(col As Object) As Object
            Get
                If SubtotalValues IsNot Nothing Then
                    Dim c = Table.BaseColumn(ColName(col))
                    Return SubtotalValues(c.Ordinal)
                End If
                Return DataRow(ColName(col))
            End Get
            Set(value As Object)
                If SubtotalValues IsNot Nothing Then
                    SubtotalValues(Table.BaseColumn(ColName(col)).Ordinal) = value
                    Return
                End If
                DataRow(ColName(col)) = value
            End Set
        End Property

        Public Function IsNull(col As Object) As Boolean
            If SubtotalValues IsNot Nothing Then Return Item(col) Is Nothing
            Return DataRow.IsNull(ColName(col))
        End Function

        Public Property Locked As Boolean
            Get
                Return SubtotalValues Is Nothing AndAlso DataRow.Locked
            End Get
            Set(value As Boolean)
                DataRow.Locked = value
            End Set
        End Property

        Public Sub Delete()
            Base.Delete()
        End Sub
    End Class

    Public Class RowCollection
        Implements IEnumerable(Of Row)
        Private ReadOnly owner As Table

        Friend Sub New(t As Table)
            owner = t
        End Sub

        ''' <summary>The rows shown; with True, the subtotal rows too.</summary>
        Public ReadOnly Property Count(Optional withSubtotals As Boolean = False) As Integer
            Get
                Return owner.View.Count + If(withSubtotals, owner.Subtotals.Count, 0)
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer, Optional withSubtotals As Boolean = False) As Row
            Get
                If index >= owner.View.Count AndAlso withSubtotals Then Return New Row(owner, Nothing, owner.Subtotals(index - owner.View.Count))
                Return owner.RowAt(index)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of Row) Implements IEnumerable(Of Row).GetEnumerator
            Return Enumerable.Range(0, owner.View.Count).Select(Function(i) owner.RowAt(i)).ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class Col
        Public ReadOnly Property Table As Table
        Public ReadOnly Property Name As String
        Private _visible As Boolean = True
        Private _caption As String

        Friend Sub New(t As Table, name As String)
            Table = t
            Me.Name = name
        End Sub

        Public Property Caption As String
            Get
                Return If(_caption, Table.BaseColumn(Name).Caption)
            End Get
            Set(value As String)
                _caption = value
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(value As Boolean)
                _visible = value
                If Table.Grid IsNot Nothing Then Table.Grid.Build()
            End Set
        End Property

        Private _allowEdit As Boolean = True

        Public Property AllowEdit As Boolean
            Get
                Return _allowEdit
            End Get
            Set(value As Boolean)
                _allowEdit = value
                If Table.Grid IsNot Nothing Then Table.Grid.Build()
            End Set
        End Property

        ''' <summary>The drop-down form the cell editor shows (e.g. 万年历).</summary>
        Public Property DropForm As String = ""
        ''' <summary>True where a button in the cell raises CellButtonClick.</summary>
        Public Property ButtonVisible As Boolean
        Public Property Width As Integer = 100

        Private ReadOnly Property DataCol As DataCol
            Get
                Return New DataCol(Table.BaseColumn(Name))
            End Get
        End Property

        Public ReadOnly Property IsNumeric As Boolean
            Get
                Return DataCol.IsNumeric
            End Get
        End Property

        Public ReadOnly Property IsDate As Boolean
            Get
                Return DataCol.IsDate
            End Get
        End Property

        Public ReadOnly Property IsBoolean As Boolean
            Get
                Return DataCol.IsBoolean
            End Get
        End Property

        Public ReadOnly Property Index As Integer
            Get
                Return Table.Cols.IndexOf(Name)
            End Get
        End Property

        ''' <summary>Moves the column to another place among the shown columns.</summary>
        Public Sub Move(index As Integer)
            ' It takes the place of the column now shown at that index.
            Table.BaseColumn(Name).SetOrdinal(Table.BaseColumn(Table.Cols(Math.Min(index, Table.Cols.Count - 1)).Name).Ordinal)
            ' The grid reads the columns in their new order only when bound anew.
            If Table.Grid IsNot Nothing Then Table.Grid.DataSource = Nothing : Table.Grid.DataSource = Table.Binding
        End Sub
    End Class

    Public Class ColCollection
        Implements IEnumerable(Of Col)
        Private ReadOnly owner As Table
        Private ReadOnly list As List(Of Col)

        Friend Sub New(t As Table, cols As List(Of Col))
            owner = t
            list = cols
        End Sub

        Default Public ReadOnly Property Item(col As Object) As Col
            Get
                If TypeOf col Is Integer OrElse TypeOf col Is Short OrElse TypeOf col Is Long Then Return list(CInt(col))
                Dim c = list.FirstOrDefault(Function(x) String.Equals(x.Name, CStr(col), StringComparison.OrdinalIgnoreCase))
                If c Is Nothing Then Throw New ArgumentException("列 " & CStr(col) & " 不存在")
                Return c
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return list.Count
            End Get
        End Property

        Public Function Contains(name As String) As Boolean
            Return IndexOf(name) >= 0
        End Function

        Friend Function IndexOf(name As String) As Integer
            Return list.FindIndex(Function(x) String.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>How many columns from the left stay in place when the grid scrolls.</summary>
        Public Property Frozen As Integer
            Get
                Return owner.FrozenCols
            End Get
            Set(value As Integer)
                owner.FrozenCols = value
                If owner.Grid IsNot Nothing Then owner.Grid.Build()
            End Set
        End Property

        Public Function GetEnumerator() As IEnumerator(Of Col) Implements IEnumerable(Of Col).GetEnumerator
            Return list.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

End Namespace
