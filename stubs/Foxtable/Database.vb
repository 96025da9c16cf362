' Stands in for the host program, which is not here. The host's Access and SQL Server sources
' cannot be had here: the replacement data source is an SQLite file (Debian's Mono.Data.Sqlite),
' opened at the path the code's connection string names, with its drive pointed at a folder of
' this machine (Host.DriveFolder). Connections, SQLCommand.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Foxtable

    Public NotInheritable Class Database
        Private Sub New()
        End Sub

        ''' <summary>The SQLite file of the data source; Nothing until connected.</summary>
        Public Shared Property File As String

        Private Shared Function Open() As SqliteConnection
            If File Is Nothing Then Throw New InvalidOperationException("数据源未连接")
            Dim cn As New SqliteConnection("Data Source=" & File & ";Version=3")
            cn.Open()
            Return cn
        End Function

        ''' <summary>The file a Jet or SQLite connection string names, mapped to this machine.</summary>
        Public Shared Function SourceFile(connectionString As String) As String
            Dim m = Regex.Match(connectionString & "", "Data Source\s*=\s*([^;]+)", RegexOptions.IgnoreCase)
            Return If(m.Success, Host.MapPath(m.Groups(1).Value.Trim()), Nothing)
        End Function

        ''' <summary>True when the file exists and opens as the data source's database.</summary>
        Public Shared Function CanOpen(path As String) As Boolean
            If path Is Nothing OrElse Not IO.File.Exists(path) Then Return False
            Try
                Using cn As New SqliteConnection("Data Source=" & path & ";Version=3;FailIfMissing=True")
                    cn.Open()
                    Using cmd = cn.CreateCommand()
                        cmd.CommandText = "Select count(*) From sqlite_master"
                        cmd.ExecuteScalar()
                    End Using
                End Using
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Private Shared Function SqlType(t As Type) As String
            If t Is GetType(Date) Then Return "DATETIME"
            If t Is GetType(Double) OrElse t Is GetType(Decimal) OrElse t Is GetType(Single) Then Return "REAL"
            If t Is GetType(Integer) OrElse t Is GetType(Long) Then Return "INTEGER"
            If t Is GetType(Boolean) Then Return "BOOLEAN"
            Return "TEXT"
        End Function

        ''' <summary>Creates the file where it is absent, and every table and column the project defines.</summary>
        Public Shared Sub Create(path As String, tables As IEnumerable(Of DataTable))
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(path))
            File = path
            For Each t In tables
                Ensure(t.Name, t.Base.Columns.Cast(Of System.Data.DataColumn)().Select(Function(c) Tuple.Create(c.ColumnName, c.DataType)))
            Next
        End Sub

        ''' <summary>Creates the table where the data source lacks it, and adds the columns (name, type) it does not have yet.</summary>
        Friend Shared Sub Ensure(table As String, cols As IEnumerable(Of Tuple(Of String, Type)))
            Using cn = Open()
                Dim have As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                Using cmd = cn.CreateCommand()
                    cmd.CommandText = "PRAGMA table_info([" & table & "])"
                    Using r = cmd.ExecuteReader()
                        While r.Read()
                            have.Add(CStr(r("name")))
                        End While
                    End Using
                End Using
                Using cmd = cn.CreateCommand()
                    If have.Count = 0 Then
                        cmd.CommandText = "CREATE TABLE [" & table & "] ([_Identify] INTEGER PRIMARY KEY)"
                        cmd.ExecuteNonQuery()
                        have.Add("_Identify")
                    End If
                    For Each c In cols
                        If Not have.Contains(c.Item1) Then
                            cmd.CommandText = "ALTER TABLE [" & table & "] ADD COLUMN [" & c.Item1 & "] " & SqlType(c.Item2)
                            cmd.ExecuteNonQuery()
                        End If
                    Next
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Given SQL as the host runs it: {name} names a table, and #date# literals (Access) are
        ''' turned into the stored date text.
        ''' </summary>
        Public Shared Function Translate(sql As String) As String
            sql = Regex.Replace(sql, "\{([^{}]+)\}", "[$1]")
            sql = Regex.Replace(sql, "#([^#']+)#", Function(m) "'" & ToText(ParseDate(m.Groups(1).Value)) & "'")
            ' A date the code writes in quotes (as CStr gives it) compares as a date, as in Access.
            Return Regex.Replace(sql, "'(\d{1,2}/\d{1,2}/\d{4}|\d{4}[-/]\d{1,2}[-/]\d{1,2})( \d{1,2}:\d{2}(:\d{2})?)?'", Function(m) "'" & ToText(ParseDate(m.Value.Trim("'"c))) & "'")
        End Function

        Private Shared ReadOnly Stamp As New Regex("^\d{4}-\d{2}-\d{2} \d{2}:\d{2}:\d{2}$")

        ' A value read back: a stored date text (of an expression such as Max(日期)) is a date.
        Private Shared Function Read(v As Object) As Object
            If TypeOf v Is String AndAlso Stamp.IsMatch(CStr(v)) Then Return ParseDate(CStr(v))
            Return v
        End Function

        Friend Shared Function ParseDate(s As String) As Date
            Dim d As Date
            If Date.TryParse(s, Globalization.CultureInfo.CurrentCulture, Globalization.DateTimeStyles.None, d) Then Return d
            Return Date.Parse(s, Globalization.CultureInfo.InvariantCulture)
        End Function

        Friend Shared Function ToText(d As Date) As String
            Return d.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
        End Function

        Private Shared Function Param(v As Object) As Object
            If v Is Nothing OrElse v Is DBNull.Value Then Return DBNull.Value
            If TypeOf v Is Date Then Return ToText(CDate(v))
            Return v
        End Function

        ''' <summary>A value read from the file, made to fit the column's type.</summary>
        Friend Shared Function FromStored(v As Object, t As Type) As Object
            If v Is Nothing OrElse v Is DBNull.Value Then Return DBNull.Value
            If t Is GetType(Date) AndAlso TypeOf v Is String Then Return ParseDate(CStr(v))
            If t Is GetType(String) Then Return If(TypeOf v Is Date, ToText(CDate(v)), CStr(v))
            If t Is GetType(Boolean) AndAlso Not TypeOf v Is Boolean Then Return Convert.ToInt64(v) <> 0
            Return Convert.ChangeType(v, t)
        End Function

        Public Shared Function Query(sql As String) As System.Data.DataTable
            Using cn = Open(), cmd = cn.CreateCommand()
                cmd.CommandText = Translate(sql)
                Dim result As New System.Data.DataTable()
                Using r = cmd.ExecuteReader()
                    For i = 0 To r.FieldCount - 1
                        Dim name = r.GetName(i), n = 1
                        While result.Columns.Contains(name)
                            name = r.GetName(i) & n
                            n += 1
                        End While
                        result.Columns.Add(name, GetType(Object))
                    Next
                    While r.Read()
                        Dim values(r.FieldCount - 1) As Object
                        For i = 0 To r.FieldCount - 1
                            Try
                                values(i) = Read(r.GetValue(i))
                                ' A REAL column comes as Single; its stored value is a Double.
                                If TypeOf values(i) Is Single Then values(i) = r.GetDouble(i)
                            Catch ex As FormatException
                                values(i) = r.GetString(i)
                            End Try
                        Next
                        result.Rows.Add(values)
                    End While
                End Using
                Return result
            End Using
        End Function

        Public Shared Function Execute(sql As String) As Integer
            Using cn = Open(), cmd = cn.CreateCommand()
                cmd.CommandText = Translate(sql)
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Public Shared Function Scalar(sql As String) As Object
            Using cn = Open(), cmd = cn.CreateCommand()
                cmd.CommandText = Translate(sql)
                Dim v = cmd.ExecuteScalar()
                Return If(v Is DBNull.Value, Nothing, Read(v))
            End Using
        End Function

        Friend Shared Function NextId(table As String) As Long
            Dim v = Scalar("Select Max([_Identify]) From [" & table & "]")
            Return If(v Is Nothing, 1, Convert.ToInt64(v) + 1)
        End Function

        ''' <summary>Writes a table's added, changed and deleted rows (or only the deleted ones).</summary>
        Friend Shared Sub Save(t As DataTable, Optional deletedOnly As Boolean = False)
            Dim cols = t.Base.Columns.Cast(Of System.Data.DataColumn)().Where(Function(c) c.Expression = "").ToList()
            Using cn = Open(), tx = cn.BeginTransaction()
                For Each r As System.Data.DataRow In t.Base.Rows
                    Using cmd = cn.CreateCommand()
                        cmd.Transaction = tx
                        Select Case r.RowState
                            Case System.Data.DataRowState.Deleted
                                cmd.CommandText = "DELETE FROM [" & t.Name & "] WHERE [_Identify] = @id"
                                cmd.Parameters.AddWithValue("@id", r("_Identify", System.Data.DataRowVersion.Original))
                            Case System.Data.DataRowState.Added
                                If deletedOnly Then Continue For
                                cmd.CommandText = "INSERT INTO [" & t.Name & "] (" & String.Join(",", cols.Select(Function(c) "[" & c.ColumnName & "]")) &
                                    ") VALUES (" & String.Join(",", cols.Select(Function(c, i) "@p" & i)) & ")"
                                For i = 0 To cols.Count - 1
                                    cmd.Parameters.AddWithValue("@p" & i, Param(r(cols(i))))
                                Next
                            Case System.Data.DataRowState.Modified
                                If deletedOnly Then Continue For
                                cmd.CommandText = "UPDATE [" & t.Name & "] SET " & String.Join(",", cols.Select(Function(c, i) "[" & c.ColumnName & "] = @p" & i)) &
                                    " WHERE [_Identify] = @id"
                                For i = 0 To cols.Count - 1
                                    cmd.Parameters.AddWithValue("@p" & i, Param(r(cols(i))))
                                Next
                                cmd.Parameters.AddWithValue("@id", r("_Identify", System.Data.DataRowVersion.Original))
                            Case Else
                                Continue For
                        End Select
                        cmd.ExecuteNonQuery()
                    End Using
                Next
                tx.Commit()
            End Using
        End Sub
    End Class

    Public Class Connection
        Public Property Name As String
        Public Property ConnectionString As String
    End Class

    Public Class ConnectionCollection
        Implements IEnumerable(Of Connection)
        Friend ReadOnly Items As New List(Of Connection)

        Default Public ReadOnly Property Item(name As String) As Connection
            Get
                Return Items.FirstOrDefault(Function(c) String.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property

        ''' <summary>True when the data source a connection string names can be opened.</summary>
        Public Function TryConnect(connectionString As String) As Boolean
            Return Database.CanOpen(Database.SourceFile(connectionString))
        End Function

        Public Function GetEnumerator() As IEnumerator(Of Connection) Implements IEnumerable(Of Connection).GetEnumerator
            Return Items.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ''' <summary>Runs given SQL on a connection of the project (all on the replacement data source).</summary>
    Public Class SQLCommand
        Public Property ConnectionName As String
        Public Property CommandText As String

        Public Function ExecuteNonQuery() As Integer
            Return Database.Execute(CommandText)
        End Function

        ''' <summary>The first value of the first row; a NULL or no row answers Nothing.</summary>
        Public Function ExecuteScalar() As Object
            Return Database.Scalar(CommandText)
        End Function

        ''' <summary>The rows the query returns, as a table of the host.</summary>
        Public Function ExecuteReader(Optional keep As Boolean = False) As DataTable
            Dim raw = Database.Query(CommandText)
            Dim t As New DataTable("SQLCommand")
            t.SourceType = 1
            For Each c As System.Data.DataColumn In raw.Columns
                Dim type As Type = GetType(String)
                For Each r As System.Data.DataRow In raw.Rows
                    If r(c) IsNot DBNull.Value Then type = r(c).GetType() : Exit For
                Next
                If type Is GetType(Long) OrElse type Is GetType(Integer) Then type = GetType(Double)
                If Not t.Base.Columns.Contains(c.ColumnName) Then t.Base.Columns.Add(c.ColumnName, type)
            Next
            t.Loading = True
            For Each r As System.Data.DataRow In raw.Rows
                Dim n = t.Base.NewRow()
                For Each c As System.Data.DataColumn In raw.Columns
                    n(c.ColumnName) = Database.FromStored(r(c), t.Base.Columns(c.ColumnName).DataType)
                Next
                t.Base.Rows.Add(n)
            Next
            t.Base.AcceptChanges()
            t.Loading = False
            Return t
        End Function
    End Class

End Namespace
