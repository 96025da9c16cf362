' Test helper: opens the project as the start does, on a thread of its own, and answers the
' modal windows (MessageBox, modal project forms) the code opens, recording what they said.
Imports System.Reflection
Imports System.Threading
Imports SWF = System.Windows.Forms

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public NotInheritable Class Ui
    Private Sub New()
    End Sub

    ''' <summary>The texts of the message boxes shown, in order.</summary>
    Public Shared ReadOnly Messages As New List(Of String)
    Private Shared ReadOnly answers As New Queue(Of SWF.DialogResult)
    Private Shared ReadOnly onForm As New Dictionary(Of String, Action(Of Foxtable.WinForm.Form))

    ''' <summary>The answer to the next message box that asks (Yes/No).</summary>
    Public Shared Sub Answer(result As SWF.DialogResult)
        answers.Enqueue(result)
    End Sub

    ''' <summary>What to do in a modal project form when it opens (it is closed after).</summary>
    Public Shared Sub WhenOpen(form As String, action As Action(Of Foxtable.WinForm.Form))
        onForm(form) = action
    End Sub

    ''' <summary>Opens the project on a new data folder as the given user, then runs the test body.</summary>
    Public Shared Sub Run(body As Action, Optional user As String = "开发者")
        Dim failure As Exception = Nothing
        Dim t As New Thread(Sub()
                                Dim timer As New SWF.Timer With {.Interval = 30}
                                AddHandler timer.Tick, AddressOf Tick
                                ' Message boxes get a timer of their own: a timer does not tick again while
                                ' its handler runs, and a form's action may show a message box.
                                Dim boxTimer As New SWF.Timer With {.Interval = 30, .Tag = "boxes"}
                                AddHandler boxTimer.Tick, AddressOf Tick
                                boxTimer.Start()
                                ' A handler that throws inside a window's event fails the test.
                                Dim thrown As Threading.ThreadExceptionEventHandler = Sub(s, e) If tickFailure Is Nothing Then tickFailure = e.Exception
                                AddHandler SWF.Application.ThreadException, thrown
                                timer.Start()
                                Dim drive = IO.Path.Combine(IO.Path.GetTempPath(), "fxtest-" & Guid.NewGuid().ToString("N"))
                                Try
                                    Messages.Clear()
                                    answers.Clear()
                                    onForm.Clear()
                                    tickFailure = Nothing
                                    Host.Open(Host.FindProject(AppDomain.CurrentDomain.BaseDirectory), user, drive)
                                    tickFailure = Nothing
                                    body()
                                    If tickFailure IsNot Nothing Then failure = tickFailure
                                Catch ex As Exception
                                    ' A window event that failed first is the cause of what failed after.
                                    failure = If(tickFailure, ex)
                                Finally
                                    timer.Stop()
                                    boxTimer.Stop()
                                    Foxtable.WinForm.FormCollection.CloseAll()
                                    RemoveHandler timer.Tick, AddressOf Tick
                                    RemoveHandler boxTimer.Tick, AddressOf Tick
                                    RemoveHandler SWF.Application.ThreadException, thrown
                                    Try
                                        IO.Directory.Delete(drive, True)
                                    Catch ex As Exception
                                    End Try
                                End Try
                            End Sub)
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
        t.Join()
        If failure IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(failure).Throw()
    End Sub

    ' The steps the test files share (the test project imports Ui, so they call these by name).

    ''' <summary>Clicks a control of a form as the user does.</summary>
    Public Shared Sub Click(f As Foxtable.WinForm.Form, name As String)
        Ctl(f, name).PerformClick()
    End Sub

    ''' <summary>Clicks a ribbon button or menu entry (found by its Name in ribbon.xml).</summary>
    Public Shared Sub Click(ribbonItem As String)
        RibbonMenu.Ribbon.Click(RibbonMenu.Ribbon.Find(ribbonItem))
    End Sub

    Public Shared Function Ctl(f As Foxtable.WinForm.Form, name As String) As Foxtable.WinForm.Control
        Return CType(f.Controls(name), Foxtable.WinForm.Control)
    End Function

    ''' <summary>The Table of a form's grid Table1.</summary>
    Public Shared Function Grid(f As Foxtable.WinForm.Form) As Foxtable.Table
        Return CType(f.Controls("Table1"), Foxtable.WinForm.TableControl).Table
    End Function

    ''' <summary>Rows of a table, each given as column/value pairs, saved to the data source.</summary>
    Public Shared Sub Seed(table As String, ParamArray rows As Object()())
        For Each values In rows
            Dim r = DataTables(table).AddNew()
            For i = 0 To values.Length - 1 Step 2
                r(values(i)) = values(i + 1)
            Next
        Next
        DataTables(table).Save()
    End Sub

    Private Shared tickFailure As Exception

    Private Shared Sub Tick(sender As Object, e As EventArgs)
        Try
            AnswerOpenWindows(CType(sender, SWF.Timer).Tag IsNot Nothing)
        Catch ex As Exception
            If tickFailure Is Nothing Then tickFailure = ex
        End Try
    End Sub

    Private Shared Sub AnswerOpenWindows(boxes As Boolean)
        For Each f In SWF.Application.OpenForms.Cast(Of SWF.Form)().ToList()
            Dim text = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
            If text IsNot Nothing Then
                If Not boxes Then Continue For
                Messages.Add(CStr(text.GetValue(f)))
                f.DialogResult = If(answers.Count > 0, answers.Dequeue(), SWF.DialogResult.OK)
            ElseIf Not boxes AndAlso f.Modal AndAlso f.Visible AndAlso GlobalProperties.Forms.Contains(f.Name) Then
                ' A project form (not another modal window, such as an input box).
                Dim form = GlobalProperties.Forms(f.Name)
                Dim act As Action(Of Foxtable.WinForm.Form) = Nothing
                Try
                    If onForm.TryGetValue(f.Name, act) Then
                        onForm.Remove(f.Name)
                        act(form)
                    End If
                Finally
                    If form.Opened Then form.Close()
                End Try
            End If
        Next
    End Sub
End Class
