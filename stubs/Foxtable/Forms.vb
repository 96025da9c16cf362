' Stands in for the host program, which is not here: the project's forms (Foxtable.WinForm),
' built from project/forms.xml as real WinForms windows and controls. A control may be bound to
' a Vars entry (var="…") or to a column of a table's current row (field="table.column"); each
' event the definition names calls that 009 handler with e.Form and e.Sender.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Xml.Linq
Imports SWF = System.Windows.Forms

Namespace Foxtable.WinForm

    ''' <summary>
    ''' Builds project windows on demand from their definitions in Host.FormsXml and routes their
    ''' events back into the project's handlers. FormCollection creates a Form for a name the first
    ''' time it is asked for and caches it, even when no definition exists, so later lookups return
    ''' the same object. A Form builds its WinForms window with a FlowLayoutPanel the first time
    ''' BaseForm or Controls is read, and builds it again after the window has been disposed;
    ''' Control.Create turns each definition element into a Control subclass by element name,
    ''' falling back to a text box, then fills its list, binds its value and wires its events. Every
    ''' event goes through Form.Raise, which fills an args object from Host.NewArgs and passes it to
    ''' Host.Raise, then returns it so callers can read Cancel. An exception thrown during Load is
    ''' held in loadError and thrown again from Open once the window has been shown.
    ''' </summary>
    Public Class FormCollection
        Friend ReadOnly Items As New Dictionary(Of String, Form)(StringComparer.OrdinalIgnoreCase)

        Default Public ReadOnly Property Item(name As String) As Form
            Get
                Dim f As Form = Nothing
                If Not Items.TryGetValue(name, f) Then
                    Dim def = Host.FormsXml.Elements("form").FirstOrDefault(Function(x) String.Equals(x.@name, name, StringComparison.OrdinalIgnoreCase))
                    If def Is Nothing Then Host.Trace("窗口 " & name & " 未定义")
                    f = New Form(If(def?.@name, name), def)
                    Items(name) = f
                End If
                Return f
            End Get
        End Property

        Public Function Contains(name As String) As Boolean
            Return Host.FormsXml.Elements("form").Any(Function(x) String.Equals(x.@name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Shared Sub CloseAll()
            For Each f In GlobalProperties.Forms.Items.Values.ToList()
                If f.Opened Then f.Dispose()
            Next
        End Sub
    End Class

    Public Class Form
        Public ReadOnly Property Name As String
        Friend ReadOnly Def As XElement
        Private _base As SWF.Form
        Private ReadOnly list As New List(Of Control)
        Private timer As SWF.Timer
        Public Property DropDownBox As DropDownBox

        Friend Sub New(name As String, def As XElement)
            Me.Name = name
            Me.Def = def
        End Sub

        Friend ReadOnly Property Part As String()
            Get
                Return {CStr(Host.FormsXml.@part)}
            End Get
        End Property

        ''' <summary>The real window (built when first asked for, or on Open).</summary>
        Public ReadOnly Property BaseForm As SWF.Form
            Get
                If _base Is Nothing OrElse _base.IsDisposed Then Build()
                Return _base
            End Get
        End Property

        Public ReadOnly Property Opened As Boolean
            Get
                Return _base IsNot Nothing AndAlso Not _base.IsDisposed AndAlso _base.Visible
            End Get
        End Property

        Public ReadOnly Property Modal As Boolean
            Get
                Return Def IsNot Nothing AndAlso Def.@modal = "true"
            End Get
        End Property

        Public Property Text As String
            Get
                Return BaseForm.Text
            End Get
            Set(value As String)
                BaseForm.Text = value
            End Set
        End Property

        Public ReadOnly Property Controls As ControlCollection
            Get
                If _base Is Nothing OrElse _base.IsDisposed Then Build()
                Return New ControlCollection(Me, list)
            End Get
        End Property

        Private Sub Build()
            list.Clear()
            _base = New SWF.Form With {.Text = If(Def?.@text, Name), .Name = Name, .Width = 820, .Height = 560, .StartPosition = SWF.FormStartPosition.CenterScreen}
            Dim panel As New SWF.FlowLayoutPanel With {.Dock = SWF.DockStyle.Fill, .AutoScroll = True}
            _base.Controls.Add(panel)
            If Def IsNot Nothing Then
                For Each x In Def.Elements()
                    Control.Create(Me, x, panel.Controls, list)
                Next
                Dim f = Me
                AddHandler _base.Load, Sub()
                                           Try
                                               ' A box that shows its Vars value as the form loads raises its TextChanged, as when the user picks the value.
                                               For Each c In f.list.Where(Function(x) x.Def.@var IsNot Nothing AndAlso GlobalProperties.Vars(x.Def.@var) IsNot Nothing)
                                                   f.Raise(c.Def.@TextChanged, c)
                                               Next
                                               f.Raise(Def.@AfterLoad, New Object())
                                           Catch ex As Exception
                                               f.loadError = ex
                                           End Try
                                       End Sub
                AddHandler _base.FormClosing, Sub(s, a)
                                                  Dim e = f.Raise(Def.@BeforeClose, New Object())
                                                  If e IsNot Nothing AndAlso CType(e, FormEventArgs).Cancel Then a.Cancel = True
                                              End Sub
                AddHandler _base.FormClosed, Sub()
                                                 If f.timer IsNot Nothing Then f.timer.Stop()
                                                 f.Raise(Def.@AfterClose, New Object())
                                             End Sub
                For Each kind In {"Click", "DoubleClick", "MouseEnter"}
                    Dim handler = Def.Attribute(kind)?.Value
                    If handler Is Nothing Then Continue For
                    Select Case kind
                        Case "Click" : AddHandler _base.Click, Sub() f.Raise(handler, f)
                        Case "DoubleClick" : AddHandler _base.DoubleClick, Sub() f.Raise(handler, f)
                        Case "MouseEnter" : AddHandler _base.MouseEnter, Sub() f.Raise(handler, f)
                    End Select
                    ' The panel that lays out the controls covers the form: a click on its free area is a click on the form.
                    Select Case kind
                        Case "Click" : AddHandler panel.Click, Sub() f.Raise(handler, f)
                        Case "DoubleClick" : AddHandler panel.DoubleClick, Sub() f.Raise(handler, f)
                        Case "MouseEnter" : AddHandler panel.MouseEnter, Sub() f.Raise(handler, f)
                    End Select
                Next
                If Def.@TimerTick IsNot Nothing Then
                    timer = New SWF.Timer With {.Interval = CInt(If(Def.@interval, "1000"))}
                    ' The timer keeps the form's Vars current while it is the window in use: a form left behind another does not take them back.
                    AddHandler timer.Tick, Sub() If SWF.Form.ActiveForm Is f._base Then f.Raise(Def.@TimerTick, New Object())
                    AddHandler _base.Shown, Sub() f.timer.Start()
                End If
            End If
        End Sub

        ''' <summary>Calls the 009 handler an event of this form is bound to; returns its e.</summary>
        Friend Function Raise(handler As String, sender As Object, Optional extra As Dictionary(Of String, Object) = Nothing) As Object
            If String.IsNullOrEmpty(handler) Then Return Nothing
            Dim e = Host.NewArgs(Part(0), handler)
            Dim fe = CType(e, FormEventArgs)
            fe.Form = Me
            If TypeOf e Is ControlEventArgs Then CType(e, ControlEventArgs).Sender = sender
            If extra IsNot Nothing Then
                For Each kv In extra
                    e.GetType().GetProperty(kv.Key).SetValue(e, kv.Value)
                Next
            End If
            Host.Raise(Part, handler, e)
            Return e
        End Function

        ''' <summary>Shows the form (modal where the project says so), raising AfterLoad.</summary>
        Public Sub Open(Optional x As Integer = Integer.MaxValue, Optional y As Integer = Integer.MaxValue)
            Host.Trace("打开窗口 " & Name)
            If Opened Then
                BaseForm.Activate()
                Return
            End If
            Dim f = BaseForm
            If x <> Integer.MaxValue AndAlso y <> Integer.MaxValue Then
                f.StartPosition = SWF.FormStartPosition.Manual
                f.Location = New System.Drawing.Point(x, y)
            End If
            loadError = Nothing
            If Modal Then
                f.ShowDialog()
                f.Dispose()
            Else
                f.Show()
            End If
            ' An error in AfterLoad reaches the caller of Open, as an error of the handler that opened the form.
            If loadError IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(loadError).Throw()
        End Sub

        Private loadError As Exception

        ''' <summary>Closes the form, raising BeforeClose (which may cancel) and AfterClose.</summary>
        Public Sub Close()
            If Opened Then _base.Close()
        End Sub

        ''' <summary>Clicks the form itself (not one of its controls) as the user does.</summary>
        Public Sub PerformClick()
            If Def IsNot Nothing Then Raise(Def.@Click, Me)
        End Sub

        Friend Sub Dispose()
            If _base IsNot Nothing Then
                If timer IsNot Nothing Then timer.Stop()
                _base.Dispose()
            End If
        End Sub
    End Class

    ''' <summary>The cell editor a drop-down form (DropForm of a column) was opened for.</summary>
    Public Class DropDownBox
        Friend Form As Form
        Friend Row As Row
        Friend Col As String

        Public Property Value As Object
            Get
                Return Row(Col)
            End Get
            Set(value As Object)
                Row(Col) = value
            End Set
        End Property

        Public Sub CloseDropdown()
            Form.Close()
        End Sub
    End Class

    Public Class ControlCollection
        Implements IEnumerable(Of Control)
        Private ReadOnly owner As Form
        Private ReadOnly list As List(Of Control)

        Friend Sub New(f As Form, l As List(Of Control))
            owner = f
            list = l
        End Sub

        Default Public ReadOnly Property Item(name As String) As Object
            Get
                Dim c = list.FirstOrDefault(Function(x) String.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase))
                If c Is Nothing Then Throw New ArgumentException("窗口 " & owner.Name & " 没有控件 " & name)
                Return c
            End Get
        End Property

        Public Function Contains(name As String) As Boolean
            Return list.Any(Function(x) String.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return list.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of Control) Implements IEnumerable(Of Control).GetEnumerator
            Return list.ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ''' <summary>A control of a project form over a real WinForms control (BaseControl).</summary>
    Public Class Control
        Public ReadOnly Property Form As Form
        Public ReadOnly Property BaseControl As SWF.Control
        Friend Def As XElement
        Friend ReadOnly ChildList As New List(Of Control)

        Friend Sub Init(f As Form, c As SWF.Control, x As XElement)
            _Form = f
            _BaseControl = c
            Def = x
            c.Name = x.@name
            If x.@text IsNot Nothing Then c.Text = x.@text
            If x.@visible = "false" Then c.Visible = False
            shown = x.@visible <> "false"
            If x.@enabled = "false" Then c.Enabled = False
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return BaseControl.Name
            End Get
        End Property

        Public Overridable Property Text As String
            Get
                Return BaseControl.Text
            End Get
            Set(value As String)
                BaseControl.Text = value
            End Set
        End Property

        ''' <summary>The control's value: its text, unless the control holds another kind of value.</summary>
        Public Overridable Property Value As Object
            Get
                Return Text
            End Get
            Set(value As Object)
                Text = CStr(value & "")
            End Set
        End Property

        ' Whether the control shows on its form (the WinForms Visible is False while the form is hidden).
        Private shown As Boolean

        Public Property Visible As Boolean
            Get
                Return shown
            End Get
            Set(value As Boolean)
                BaseControl.Visible = value
                shown = value
            End Set
        End Property

        Public Property Enabled As Boolean
            Get
                Return BaseControl.Enabled
            End Get
            Set(value As Boolean)
                BaseControl.Enabled = value
            End Set
        End Property

        Public Property BackColor As System.Drawing.Color
            Get
                Return BaseControl.BackColor
            End Get
            Set(value As System.Drawing.Color)
                BaseControl.BackColor = value
            End Set
        End Property

        Public ReadOnly Property Children As List(Of Control)
            Get
                Return ChildList
            End Get
        End Property

        Public Sub [Select]()
            BaseControl.Select()
        End Sub

        ''' <summary>Clicks the control as the user does.</summary>
        Public Sub PerformClick()
            If TypeOf BaseControl Is SWF.Button Then
                CType(BaseControl, SWF.Button).PerformClick()
            ElseIf TypeOf BaseControl Is SWF.RadioButton Then
                ' A click checks a radio button before its Click is raised.
                CType(BaseControl, SWF.RadioButton).PerformClick()
            ElseIf TypeOf Me Is CheckBox Then
                ' A click toggles a check box before its Click is raised.
                CType(Me, CheckBox).Checked = Not CType(Me, CheckBox).Checked
                Form.Raise(Def.@Click, Me)
            Else
                Form.Raise(Def.@Click, Me)
            End If
        End Sub

        ''' <summary>Builds a control from its definition and binds its events.</summary>
        Friend Shared Function Create(f As Form, x As XElement, parent As SWF.Control.ControlCollection, list As List(Of Control)) As Control
            Dim c As Control
            Select Case x.Name.LocalName
                Case "Button" : c = New Button()
                Case "Label" : c = New Label()
                Case "CheckBox" : c = New CheckBox()
                Case "RadioButton" : c = New RadioButton()
                Case "ComboBox" : c = New ComboBox()
                Case "ListBox" : c = New ListBox()
                Case "CheckedListBox" : c = New CheckedListBox()
                Case "DateTimePicker" : c = New DateTimePicker()
                Case "MonthCalendar" : c = New MonthCalendar()
                Case "TreeView" : c = New TreeView()
                Case "ProgressBar" : c = New ProgressBar()
                Case "Table" : c = New TableControl()
                Case "GroupBox" : c = New GroupBox()
                Case "TopicBox" : c = New TopicBox()
                Case Else : c = New TextBox()
            End Select
            c.Setup(f, x)
            If x.@list IsNot Nothing Then c.Fill(x.@list)
            If Not TypeOf c Is Button AndAlso Not TypeOf c Is Label AndAlso Not TypeOf c Is TableControl AndAlso Not TypeOf c Is GroupBox AndAlso Not TypeOf c Is CheckBox AndAlso Not TypeOf c Is RadioButton Then
                parent.Add(New SWF.Label With {.Text = If(x.@label, x.@name), .AutoSize = True, .Margin = New SWF.Padding(6, 8, 0, 0)})
            End If
            parent.Add(c.BaseControl)
            list.Add(c)
            For Each child In x.Elements()
                c.ChildList.Add(Create(f, child, CType(c, GroupBox).Panel.Controls, list))
            Next
            c.Bind()
            Dim me1 = c
            For Each a In x.Attributes()
                Dim handler = a.Value
                Select Case a.Name.LocalName
                    Case "Click" : AddHandler c.BaseControl.Click, Sub() f.Raise(handler, me1)
                    Case "DoubleClick" : AddHandler c.BaseControl.DoubleClick, Sub() f.Raise(handler, me1)
                    Case "TextChanged" : AddHandler c.BaseControl.TextChanged, Sub() f.Raise(handler, me1)
                    Case "Enter" : AddHandler c.BaseControl.Enter, Sub() f.Raise(handler, me1)
                    Case "Leave" : AddHandler c.BaseControl.Leave, Sub() f.Raise(handler, me1)
                    Case "MouseEnter" : AddHandler c.BaseControl.MouseEnter, Sub() f.Raise(handler, me1)
                    Case "Validating"
                        AddHandler c.BaseControl.Validating, Sub(s, ev)
                                                                 Dim e = f.Raise(handler, me1)
                                                                 If CType(e, FormEventArgs).Cancel Then ev.Cancel = True
                                                             End Sub
                    Case Else
                        ' Event attributes are capitalised (Click, AfterSelectNode ...); the others (name, text, var ...) are not.
                        If Char.IsUpper(a.Name.LocalName(0)) Then c.BindEvent(a.Name.LocalName, handler)
                End Select
            Next
            Return c
        End Function

        Friend Overridable Sub Setup(f As Form, x As XElement)
        End Sub

        ' list="table.column": the items are the column's values in the table's loaded rows (anew when it loads).
        Friend Sub Fill(list As String)
            Dim p = list.Split("."c)
            Dim dt = GlobalProperties.DataTables(p(0)), c = BaseControl
            Dim items = CType(BaseControl.GetType().GetProperty("Items").GetValue(BaseControl), IList)
            Dim show = Sub()
                           items.Clear()
                           For Each v In dt.GetUniqueValues("", p(1))
                               items.Add(v)
                           Next
                       End Sub
            show()
            Dim reload As DataTable.LoadedEventHandler = Sub() If Not c.IsDisposed Then show()
            AddHandler dt.Loaded, reload
            AddHandler c.Disposed, Sub() RemoveHandler dt.Loaded, reload
        End Sub

        ''' <summary>Binds the control's value to a Vars entry or to a column of a table's current row.</summary>
        Friend Overridable Sub Bind()
            Dim v = Def.@var
            If v IsNot Nothing Then
                Dim me1 = Me
                If GlobalProperties.Vars(v) IsNot Nothing Then ShowVar(GlobalProperties.Vars(v))
                Dim changed As VarCollection.ChangedEventHandler = Sub(n)
                                                                       If String.Equals(n, v, StringComparison.OrdinalIgnoreCase) AndAlso Not me1.BaseControl.IsDisposed AndAlso Not me1.writing Then me1.ShowVar(GlobalProperties.Vars(v))
                                                                   End Sub
                AddHandler GlobalProperties.Vars.Changed, changed
                AddHandler BaseControl.Disposed, Sub() RemoveHandler GlobalProperties.Vars.Changed, changed
                AddHandler BaseControl.Validated, Sub() me1.WriteVar()
                ValueChangedHook(Sub() me1.WriteVar())
            End If
            Dim fld = Def.@field
            If fld IsNot Nothing Then
                Dim p = fld.Split("."c)
                BaseControl.DataBindings.Add(BoundProperty, GlobalProperties.Tables(p(0)).Binding, p(1), True, SWF.DataSourceUpdateMode.OnPropertyChanged)
            End If
        End Sub

        Private writing As Boolean

        Private Sub WriteVar()
            writing = True
            Try
                GlobalProperties.Vars(Def.@var) = Value
            Finally
                writing = False
            End Try
        End Sub

        Friend Overridable Sub ShowVar(v As Object)
            Value = v
        End Sub

        Friend Overridable Sub ValueChangedHook(a As Action)
            AddHandler BaseControl.TextChanged, Sub() a()
        End Sub

        Friend Overridable ReadOnly Property BoundProperty As String
            Get
                Return "Text"
            End Get
        End Property

        Friend Overridable Sub BindEvent(name As String, handler As String)
            Throw New NotSupportedException("窗口 " & Form.Name & " 的控件 " & Me.Name & " 没有事件 " & name)
        End Sub
    End Class

    Public Class Button
        Inherits Control
        Friend Overrides Sub Setup(f As Form, x As XElement)
            Init(f, New SWF.Button With {.AutoSize = True}, x)
        End Sub
    End Class

    Public Class Label
        Inherits Control
        Friend Overrides Sub Setup(f As Form, x As XElement)
            Init(f, New SWF.Label With {.AutoSize = True, .Margin = New SWF.Padding(6, 8, 6, 0)}, x)
        End Sub
    End Class

    Public Class TextBox
        Inherits Control
        Friend Overrides Sub Setup(f As Form, x As XElement)
            Init(f, New SWF.TextBox With {.Width = 140, .UseSystemPasswordChar = x.@password = "true"}, x)
        End Sub
    End Class

    Public Class GroupBox
        Inherits Control
        Friend Panel As SWF.FlowLayoutPanel
        Friend Overrides Sub Setup(f As Form, x As XElement)
            ' The box is as large as the controls it holds.
            Dim g = New SWF.GroupBox With {.AutoSize = True, .AutoSizeMode = SWF.AutoSizeMode.GrowAndShrink}
            Panel = New SWF.FlowLayoutPanel With {.Location = New System.Drawing.Point(3, 16), .AutoSize = True, .AutoSizeMode = SWF.AutoSizeMode.GrowAndShrink}
            g.Controls.Add(Panel)
            Init(f, g, x)
        End Sub
    End Class

    ''' <summary>A check box or a radio button: its value is Checked, and it raises CheckedChanged.</summary>
    Public MustInherit Class CheckControl
        Inherits Control

        Public MustOverride Property Checked As Boolean

        Public Overrides Property Value As Object
            Get
                Return Checked
            End Get
            Set(value As Object)
                Checked = CBool(If(value, False))
            End Set
        End Property

        Friend Overrides ReadOnly Property BoundProperty As String
            Get
                Return "Checked"
            End Get
        End Property

        Friend Overrides Sub BindEvent(name As String, handler As String)
            Dim me1 = Me
            Select Case name
                Case "CheckedChanged" : ValueChangedHook(Sub() me1.Form.Raise(handler, me1))
                Case Else : MyBase.BindEvent(name, handler)
            End Select
        End Sub
    End Class

    Public Class CheckBox
        Inherits CheckControl
        Friend Overrides Sub Setup(f As Form, x As XElement)
            Init(f, New SWF.CheckBox With {.AutoSize = True, .Checked = x.@checked = "true"}, x)
        End Sub

        Public Overrides Property Checked As Boolean
            Get
                Return CType(BaseControl, SWF.CheckBox).Checked
            End Get
            Set(value As Boolean)
                CType(BaseControl, SWF.CheckBox).Checked = value
            End Set
        End Property

        Friend Overrides Sub ValueChangedHook(a As Action)
            AddHandler CType(BaseControl, SWF.CheckBox).CheckedChanged, Sub() a()
        End Sub
    End Class

    Public Class RadioButton
        Inherits CheckControl
        Friend Overrides Sub Setup(f As Form, x As XElement)
            Init(f, New SWF.RadioButton With {.AutoSize = True, .Checked = x.@checked = "true"}, x)
        End Sub

        Public Overrides Property Checked As Boolean
            Get
                Return CType(BaseControl, SWF.RadioButton).Checked
            End Get
            Set(value As Boolean)
                CType(BaseControl, SWF.RadioButton).Checked = value
            End Set
        End Property

        Friend Overrides Sub ValueChangedHook(a As Action)
            AddHandler CType(BaseControl, SWF.RadioButton).CheckedChanged, Sub() a()
        End Sub
    End Class

    Public Class ComboBox
        Inherits Control
        Friend Overrides Sub Setup(f As Form, x As XElement)
            Init(f, New SWF.ComboBox With {.Width = 140}, x)
            If x.@items IsNot Nothing Then ComboList = x.@items
            Dim me1 = Me
            AddHandler Box.TextChanged, Sub() me1.shownText = me1.Box.Text
            AddHandler Box.SelectedIndexChanged, Sub() me1.Changed()
        End Sub

        Private ReadOnly Property Box As SWF.ComboBox
            Get
                Return CType(BaseControl, SWF.ComboBox)
            End Get
        End Property

        Public Overrides Property Text As String
            Get
                Return Box.Text
            End Get
            Set(value As String)
                Box.Text = value
                Changed()
            End Set
        End Property

        ' Mono's ComboBox does not report every change of its text (an item picked, or typed, anew
        ' after other text): the change is reported here as the host's box reports it.
        Private shownText As String = ""

        Private Sub Changed()
            If Box.Text <> shownText Then GetType(SWF.Control).GetMethod("OnTextChanged", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Box, {EventArgs.Empty})
        End Sub

        ''' <summary>The list to pick from, as "a|b|c".</summary>
        Public Property ComboList As String
            Get
                Return String.Join("|", Box.Items.Cast(Of Object)())
            End Get
            Set(value As String)
                Box.Items.Clear()
                Box.Items.AddRange((value & "").Split({"|"c}, StringSplitOptions.RemoveEmptyEntries))
            End Set
        End Property

        Public ReadOnly Property Items As SWF.ComboBox.ObjectCollection
            Get
                Return Box.Items
            End Get
        End Property

        Public Property SelectedIndex As Integer
            Get
                Return Box.SelectedIndex
            End Get
            Set(value As Integer)
                Box.SelectedIndex = value
            End Set
        End Property

        Public ReadOnly Property SelectedValue As Object
            Get
                Return Box.SelectedItem
            End Get
        End Property

        Friend Overrides Sub BindEvent(name As String, handler As String)
            Dim me1 = Me
            Select Case name
                Case "SelectedIndexChanged" : AddHandler Box.SelectedIndexChanged, Sub() me1.Form.Raise(handler, me1)
                Case Else : MyBase.BindEvent(name, handler)
            End Select
        End Sub
    End Class

    Public Class ListBox
        Inherits Control
        Friend Overrides Sub Setup(f As Form, x As XElement)
            Init(f, NewBox(), x)
            If x.@items IsNot Nothing Then Items.AddRange(x.@items.Split("|"c))
        End Sub

        Friend Overridable Function NewBox() As SWF.ListBox
            Return New SWF.ListBox With {.Width = 160, .Height = 160}
        End Function

        Protected ReadOnly Property Box As SWF.ListBox
            Get
                Return CType(BaseControl, SWF.ListBox)
            End Get
        End Property

        Public ReadOnly Property Items As SWF.ListBox.ObjectCollection
            Get
                Return Box.Items
            End Get
        End Property

        Public Property SelectedIndex As Integer
            Get
                Return Box.SelectedIndex
            End Get
            Set(value As Integer)
                Box.SelectedIndex = value
            End Set
        End Property

        Public ReadOnly Property SelectedValue As Object
            Get
                Return Box.SelectedItem
            End Get
        End Property

        Public Overrides Property Value As Object
            Get
                Return Box.SelectedItem
            End Get
            Set(value As Object)
                Box.SelectedItem = value
            End Set
        End Property

        Friend Overrides Sub ValueChangedHook(a As Action)
            AddHandler Box.SelectedIndexChanged, Sub() a()
        End Sub

        Friend Overrides Sub BindEvent(name As String, handler As String)
            Dim me1 = Me
            Select Case name
                Case "SelectedIndexChanged" : AddHandler Box.SelectedIndexChanged, Sub() me1.Form.Raise(handler, me1)
                Case Else : MyBase.BindEvent(name, handler)
            End Select
        End Sub
    End Class

    Public Class CheckedListBox
        Inherits ListBox

        Friend Overrides Function NewBox() As SWF.ListBox
            Return New SWF.CheckedListBox With {.Width = 180, .Height = 200, .CheckOnClick = True}
        End Function

        Private ReadOnly Property Checks As SWF.CheckedListBox
            Get
                Return CType(BaseControl, SWF.CheckedListBox)
            End Get
        End Property

        Public Sub SetItemChecked(index As Integer, value As Boolean)
            Checks.SetItemChecked(index, value)
        End Sub

        Friend Overrides Sub BindEvent(name As String, handler As String)
            If name <> "ItemCheck" Then
                MyBase.BindEvent(name, handler)
                Return
            End If
            Dim me1 = Me
            AddHandler Checks.ItemCheck, Sub(s, a)
                                             me1.Box.SelectedIndex = a.Index
                                             me1.Form.Raise(handler, me1, New Dictionary(Of String, Object) From {{"Checked", a.NewValue = SWF.CheckState.Checked}, {"Index", a.Index}})
                                         End Sub
        End Sub
    End Class

    ''' <summary>A date box: empty, or a date typed as yyyy-MM-dd.</summary>
    Public Class DateTimePicker
        Inherits Control
        Friend Overrides Sub Setup(f As Form, x As XElement)
            Init(f, New SWF.TextBox With {.Width = 100}, x)
        End Sub

        Public Overrides Property Value As Object
            Get
                Dim d As Date
                If Date.TryParse(Text, d) Then Return d
                Return Nothing
            End Get
            Set(value As Object)
                Text = If(value Is Nothing OrElse value Is DBNull.Value, "", CDate(value).ToString("yyyy-MM-dd"))
            End Set
        End Property
    End Class

    Public Class MonthCalendar
        Inherits Control
        Friend Overrides Sub Setup(f As Form, x As XElement)
            Init(f, New SWF.MonthCalendar With {.MaxSelectionCount = 1}, x)
        End Sub

        Public Overrides Property Value As Object
            Get
                Return CType(BaseControl, SWF.MonthCalendar).SelectionStart
            End Get
            Set(value As Object)
                CType(BaseControl, SWF.MonthCalendar).SetDate(CDate(value))
            End Set
        End Property

        Friend Overrides Sub BindEvent(name As String, handler As String)
            Dim me1 = Me
            Select Case name
                Case "DateSelected" : AddHandler CType(BaseControl, SWF.MonthCalendar).DateSelected, Sub() me1.Form.Raise(handler, me1)
                Case Else : MyBase.BindEvent(name, handler)
            End Select
        End Sub
    End Class

    Public Class ProgressBar
        Inherits Control
        Friend Overrides Sub Setup(f As Form, x As XElement)
            Init(f, New SWF.ProgressBar With {.Width = 300}, x)
        End Sub

        Private ReadOnly Property Bar As SWF.ProgressBar
            Get
                Return CType(BaseControl, SWF.ProgressBar)
            End Get
        End Property

        Public Property Minimum As Integer
            Get
                Return Bar.Minimum
            End Get
            Set(value As Integer)
                Bar.Minimum = value
            End Set
        End Property

        Public Property Maximum As Integer
            Get
                Return Bar.Maximum
            End Get
            Set(value As Integer)
                Bar.Maximum = value
            End Set
        End Property

        Public Overrides Property Value As Object
            Get
                Return Bar.Value
            End Get
            Set(value As Object)
                Bar.Value = Math.Max(Bar.Minimum, Math.Min(Bar.Maximum, CInt(value)))
            End Set
        End Property
    End Class

    ''' <summary>A grid on a form: the Table named "form_control" (e.g. 房产单据_Table1).</summary>
    Public Class TableControl
        Inherits Control
        Private _table As Foxtable.Table

        Friend Overrides Sub Setup(f As Form, x As XElement)
            Dim name = If(x.@source, "临时表")
            ' A builder's result (统计表1 ...) is an empty table until it is built.
            If Not GlobalProperties.DataTables.Contains(name) Then GlobalProperties.DataTables.Put(New DataTable(name))
            Dim source = GlobalProperties.DataTables(name)
            Dim parts = If(x.@events Is Nothing, source.Parts, x.@events.Split({" "c}, StringSplitOptions.RemoveEmptyEntries))
            _table = GlobalProperties.Tables.Put(New Foxtable.Table(f.Name & "_" & x.@name, source, parts))
            If x.@cols IsNot Nothing Then
                Dim shown = x.@cols.Split(" "c)
                For Each c In _table.Cols
                    c.Visible = shown.Contains(c.Name)
                Next
            End If
            For Each c In (x.@readonly & "").Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                _table.Cols(c).AllowEdit = False
            Next
            For Each c In (x.@buttons & "").Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                _table.Cols(c).ButtonVisible = True
            Next
            If x.@parent IsNot Nothing Then _table.LinkTo(GlobalProperties.Tables(x.@parent.Split("."c)(0)), x.@parent.Split("."c)(1))
            Dim grid As New TableGrid(_table) With {.Width = 780, .Height = 300}
            AddHandler grid.Disposed, Sub() _table.Unlink()
            Init(f, grid, x)
        End Sub

        Public ReadOnly Property Table As Foxtable.Table
            Get
                Return _table
            End Get
        End Property
    End Class

    ''' <summary>Shows a help topic's text; a [[topic]] in it is a link that raises TopicLinkClick.</summary>
    Public Class TopicBox
        Inherits Control
        Friend Overrides Sub Setup(f As Form, x As XElement)
            Init(f, New TopicLabel With {.Width = 500, .Height = 200, .AutoSize = False}, x)
            Dim me1 = Me
            AddHandler BaseControl.TextChanged, Sub() me1.ShowLinks()
        End Sub

        ' Mono's LinkLabel keeps the index of its focused link when the links change (a new topic), and
        ' then fails on losing the focus, which stops the next window from showing.
        Private Class TopicLabel
            Inherits SWF.LinkLabel
            Protected Overrides Sub OnLostFocus(e As EventArgs)
                Try
                    MyBase.OnLostFocus(e)
                Catch ex As IndexOutOfRangeException
                End Try
            End Sub
        End Class

        ' It shows its field's topic and writes nothing back (the row would stay in edit).
        Friend Overrides Sub Bind()
            Dim p = (Def.@field & ".").Split("."c)
            If p(1) <> "" Then BaseControl.DataBindings.Add("Text", GlobalProperties.Tables(p(0)).Binding, p(1), True, SWF.DataSourceUpdateMode.Never)
        End Sub

        Private Sub ShowLinks()
            Dim l = CType(BaseControl, SWF.LinkLabel)
            l.Links.Clear()
            For Each m As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(l.Text, "\[\[([^\]]+)\]\]")
                l.Links.Add(m.Index, m.Length, m.Groups(1).Value)
            Next
        End Sub

        ''' <summary>Follows a link of the topic as a click on it does.</summary>
        Public Sub ClickLink(topic As String)
            Form.Raise(Def.@TopicLinkClick, Me, New Dictionary(Of String, Object) From {{"Link", New TopicLink With {.Text = topic}}})
        End Sub

        Friend Overrides Sub BindEvent(name As String, handler As String)
            Dim me1 = Me
            Select Case name
                Case "TopicLinkClick" : AddHandler CType(BaseControl, SWF.LinkLabel).LinkClicked, Sub(s, a) me1.ClickLink(CStr(a.Link.LinkData))
                Case Else : MyBase.BindEvent(name, handler)
            End Select
        End Sub
    End Class

End Namespace
