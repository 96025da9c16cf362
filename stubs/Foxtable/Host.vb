' Stands in for the host program, which is not here: it reads the project's definition
' (project/), connects the data source and loads the tables through the project's events, and
' calls the parts' UserCode procedures by name, passing the event's e, as the host does.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Reflection
Imports System.Xml.Linq

Namespace Foxtable

    Public NotInheritable Class Host
        Private Sub New()
        End Sub

        ''' <summary>The folder that holds the project's definition (tables.xml, forms.xml, ribbon.xml).</summary>
        Public Shared Property ProjectFolder As String
        ''' <summary>The setting that points the Windows drive the code names (C:\…) at a folder of this machine.</summary>
        Public Shared Property DriveFolder As String
        ''' <summary>What the host's commands did (the host's output window).</summary>
        Public Shared ReadOnly Property Log As New List(Of String)
        Public Shared Event Traced(line As String)
        Friend Shared TablesXml, FormsXml, RibbonXml As XElement
        ''' <summary>The colours of the cell styles tables.xml names (a part's DrawCell gives a cell one).</summary>
        Friend Shared ReadOnly Styles As New Dictionary(Of String, System.Drawing.Color)
        Private Shared ReadOnly types As New Dictionary(Of String, Type)(StringComparer.OrdinalIgnoreCase)
        Private Shared ReadOnly undone As New List(Of Object())
        Private Shared ReadOnly edits As New List(Of Object())

        Public Shared Sub Trace(line As String)
            Log.Add(line)
            Console.WriteLine(line)
            RaiseEvent Traced(line)
        End Sub

        ''' <summary>A Windows path of the code (C:\data\x.mdb) as a path of this machine.</summary>
        Public Shared Function MapPath(path As String) As String
            Dim m = Text.RegularExpressions.Regex.Match(path & "", "^[A-Za-z]:[\\/](.*)$")
            If Not m.Success Then Return path
            Return IO.Path.Combine(DriveFolder, m.Groups(1).Value.Replace("\"c, IO.Path.DirectorySeparatorChar))
        End Function

        ''' <summary>Finds the project/ folder above the program's own folder.</summary>
        Public Shared Function FindProject(start As String) As String
            Dim d = New IO.DirectoryInfo(start)
            While d IsNot Nothing
                If IO.File.Exists(IO.Path.Combine(d.FullName, "project", "tables.xml")) Then Return IO.Path.Combine(d.FullName, "project")
                d = d.Parent
            End While
            Throw New IO.DirectoryNotFoundException("project/ not found above " & start)
        End Function

        ''' <summary>
        ''' Opens the project as the host does: reads project/, connects the data source through
        ''' BeforeConnectOuterDataSource, loads the tables through BeforeLoadOuterTable, and calls
        ''' Initialize. The main window is shown by the start (MainWindow.Run).
        ''' </summary>
        Public Shared Sub Open(projectFolder As String, userName As String, driveFolder As String)
            WinForm.FormCollection.CloseAll()
            Host.ProjectFolder = projectFolder
            Host.DriveFolder = driveFolder
            GlobalProperties.User.Name = userName
            GlobalProperties.CurrentTable = Nothing
            Log.Clear()
            edits.Clear()
            undone.Clear()
            GlobalProperties.Vars.Clear()
            GlobalProperties.Tables.Items.Clear()
            GlobalProperties.DataTables.Items.Clear()
            GlobalProperties.Connections.Items.Clear()
            GlobalProperties.Forms.Items.Clear()
            TablesXml = XElement.Load(IO.Path.Combine(projectFolder, "tables.xml"))
            FormsXml = XElement.Load(IO.Path.Combine(projectFolder, "forms.xml"))
            RibbonXml = XElement.Load(IO.Path.Combine(projectFolder, "ribbon.xml"))
            RibbonMenu.Ribbon.Items.Clear()
            Styles.Clear()
            For Each x In TablesXml.Elements("style")
                If Not Styles.ContainsKey(x.@name) Then Styles(x.@name) = System.Drawing.Color.FromName(x.@color)
            Next
            Dim startPart = {CStr(TablesXml.@events)}

            For Each x In TablesXml.Elements("table")
                Dim t As New DataTable(x.@name) With {.SourceType = 1, .Stored = True, .Parts = Split(x.@events)}
                For Each c In Split(x.@cols)
                    Dim p = c.Split(":"c)
                    t.Base.Columns.Add(p(0), ColumnType(If(p.Length > 1, p(1), "String")))
                Next
                GlobalProperties.DataTables.Put(t)
            Next
            For Each x In TablesXml.Elements("connection")
                GlobalProperties.Connections.Items.Add(New Connection With {.Name = x.@name, .ConnectionString = TablesXml.@datasource})
            Next

            ' The start creates the data source from project/ where it is absent, with the settings rows it defines.
            Dim defined = Database.SourceFile(TablesXml.@datasource), created As String = Nothing
            If Not IO.File.Exists(defined) Then
                created = defined
                Database.Create(defined, GlobalProperties.DataTables)
                For Each x In TablesXml.Elements("table").Where(Function(t) t.Elements("row").Any())
                    Dim t = GlobalProperties.DataTables(x.@name)
                    t.Loading = True
                    For Each r In x.Elements("row")
                        Dim n = t.Base.NewRow()
                        For Each a In r.Attributes()
                            n(a.Name.LocalName) = a.Value
                        Next
                        t.Base.Rows.Add(n)
                    Next
                    t.Loading = False
                    t.Save()
                Next
            End If
            Dim connect As New BeforeConnectOuterDataSourceEventArgs
            Raise(startPart, "BeforeConnectOuterDataSource", connect)
            Dim file = Database.SourceFile(If(connect.ConnectionString, TablesXml.@datasource))
            Database.File = Nothing
            If Database.CanOpen(file) Then
                ' The file just created has its tables and columns already.
                If file = created Then Database.File = file Else Database.Create(file, GlobalProperties.DataTables)
            End If

            For Each t In GlobalProperties.DataTables
                Dim e As New BeforeLoadOuterTableEventArgs With {.DataTableName = t.Name}
                Raise(startPart, "BeforeLoadOuterTable", e)
                t.SelectString = e.SelectString
                t.Stored = Database.File IsNot Nothing
                t.Load()
            Next
            Raise(startPart, "Initialize", Nothing)
        End Sub

        Private Shared Function Split(s As String) As String()
            Return (s & "").Split({" "c, ","c}, StringSplitOptions.RemoveEmptyEntries)
        End Function

        Friend Shared Function ColumnType(name As String) As Type
            Select Case name
                Case "Date" : Return GetType(Date)
                Case "Double" : Return GetType(Double)
                Case "Integer" : Return GetType(Integer)
                Case "Boolean" : Return GetType(Boolean)
                Case Else : Return GetType(String)
            End Select
        End Function

        Private Shared Function UserCode(part As String) As Type
            Dim t As Type = Nothing
            If Not types.TryGetValue(part, t) Then
                t = Assembly.Load(part).GetTypes().First(Function(x) x.Name = "UserCode")
                types(part) = t
            End If
            Return t
        End Function

        ''' <summary>True when one of the parts has the procedure.</summary>
        Public Shared Function Serves(parts As IEnumerable(Of String), procedure As String) As Boolean
            Return parts.Any(Function(p) Find(p, procedure) IsNot Nothing)
        End Function

        ' The procedures found (Nothing where the part has none), by part and name: the parts do not change.
        Private Shared ReadOnly methods As New Dictionary(Of String, MethodInfo)(StringComparer.OrdinalIgnoreCase)

        Private Shared Function Find(part As String, procedure As String) As MethodInfo
            Dim m As MethodInfo = Nothing
            If Not methods.TryGetValue(part & "." & procedure, m) Then
                m = UserCode(part).GetMethod(procedure, BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static Or BindingFlags.IgnoreCase)
                methods(part & "." & procedure) = m
            End If
            Return m
        End Function

        ''' <summary>Calls the procedure of each part that has it, passing the event's e.</summary>
        Public Shared Sub Raise(parts As IEnumerable(Of String), procedure As String, e As Object)
            ' A table's event sees its table as the current one while it runs; after it, the current table
            ' is the one before again (unless the handlers moved it, e.g. to a grid they focused).
            Dim table = If(TypeOf e Is TableEventArgs, CType(e, TableEventArgs).Table, Nothing)
            Dim before = GlobalProperties.CurrentTable
            If table IsNot Nothing Then GlobalProperties.CurrentTable = table
            Try
                For Each p In parts
                    Dim m = Find(p, procedure)
                    If m IsNot Nothing Then Invoke(m, If(e Is Nothing, New Object() {}, New Object() {e}))
                Next
            Finally
                If table IsNot Nothing AndAlso GlobalProperties.CurrentTable Is table Then GlobalProperties.CurrentTable = before
            End Try
        End Sub

        ''' <summary>A new e of the type the handler takes.</summary>
        Friend Shared Function NewArgs(part As String, procedure As String) As Object
            Dim m = Find(part, procedure)
            If m Is Nothing Then Throw New MissingMethodException(part, procedure)
            Return Activator.CreateInstance(m.GetParameters()(0).ParameterType)
        End Function

        ''' <summary>Calls a part's public procedure by name (e.g. a custom function).</summary>
        Public Shared Function CallPart(part As String, procedure As String, ParamArray args As Object()) As Object
            Dim m = Find(part, procedure)
            If m Is Nothing Then Throw New MissingMethodException(part, procedure)
            Return Invoke(m, args)
        End Function

        ' Runs a part's procedure; an error in it reaches the caller as the procedure threw it.
        Private Shared Function Invoke(m As MethodInfo, args As Object()) As Object
            Try
                Return m.Invoke(Nothing, args)
            Catch ex As TargetInvocationException
                Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
                Return Nothing
            End Try
        End Function

        ''' <summary>Remembers a cell edit of a grid, for Undo.</summary>
        Friend Shared Sub Edited(row As System.Data.DataRow, col As String, old As Object, value As Object)
            edits.Add({row, col, old, value})
            undone.Clear()
        End Sub

        ''' <summary>Takes back the last cell edit (or, for Redo, makes again the last one taken back).</summary>
        Friend Shared Sub Undo(back As Boolean)
            Dim from = If(back, edits, undone), [to] = If(back, undone, edits)
            If from.Count = 0 Then Return
            Dim e = from(from.Count - 1)
            from.RemoveAt(from.Count - 1)
            Dim row = CType(e(0), System.Data.DataRow)
            If row.RowState = System.Data.DataRowState.Deleted OrElse row.RowState = System.Data.DataRowState.Detached Then Return
            row(CStr(e(1))) = If(back, e(2), e(3))
            [to].Add(e)
            Trace(If(back, "撤销", "重做"))
        End Sub
    End Class

End Namespace
