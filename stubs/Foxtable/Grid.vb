' Stands in for the host program, which is not here: the grid that shows a Table (a real
' DataGridView). Its edits, keys, cell buttons, double-clicks and painting raise the table's
' events in the parts that serve it, as the host's grid does.
Imports System.Collections.Generic
Imports System.Linq
Imports SWF = System.Windows.Forms

Namespace Foxtable

    Public Class TableGrid
        Inherits SWF.DataGridView
        Public ReadOnly Property Table As Table
        Private editOld As Object

        Public Sub New(t As Table)
            Table = t
            t.Grid = Me
            AllowUserToAddRows = False
            AutoGenerateColumns = True
            Font = t.Font
            DataSource = t.Binding
            Build()
        End Sub

        ''' <summary>Shows the table's columns as its Cols say (visible, editable, caption, frozen).</summary>
        Friend Sub Build()
            If Columns.Count = 0 Then Return
            Dim cols = Table.Cols
            For Each c As SWF.DataGridViewColumn In Columns
                Dim i = cols.IndexOf(c.DataPropertyName)
                c.Visible = i >= 0 AndAlso cols(i).Visible
                If i >= 0 Then
                    c.HeaderText = cols(i).Caption
                    c.ReadOnly = Not Table.CanEdit(cols(i))
                    c.Frozen = i < Table.FrozenCols
                End If
            Next
            Invalidate()
        End Sub

        Protected Overrides Sub OnDataBindingComplete(e As SWF.DataGridViewBindingCompleteEventArgs)
            MyBase.OnDataBindingComplete(e)
            Build()
        End Sub

        Private Function ColAt(index As Integer) As Col
            If index < 0 Then Return Nothing
            Dim cols = Table.Cols, i = cols.IndexOf(Columns(index).DataPropertyName)
            Return If(i >= 0, cols(i), Nothing)
        End Function

        Private Function RowAt(index As Integer) As Row
            Return If(index >= 0 AndAlso index < Table.Rows.Count, Table.Rows(index), Nothing)
        End Function

        Private Function Raise(procedure As String, e As TableEventArgs) As Boolean
            e.Table = Table
            Host.Raise(Table.Parts, procedure, e)
            Return e.Cancel
        End Function

        Protected Overrides Sub OnEnter(e As EventArgs)
            GlobalProperties.CurrentTable = Table
            MyBase.OnEnter(e)
        End Sub

        Protected Overrides Sub OnCurrentCellChanged(e As EventArgs)
            MyBase.OnCurrentCellChanged(e)
            If CurrentCell IsNot Nothing Then
                Dim c = ColAt(CurrentCell.ColumnIndex)
                If c IsNot Nothing Then Table.ColSel = c.Index
            End If
        End Sub

        Protected Overrides Sub OnSelectionChanged(e As EventArgs)
            MyBase.OnSelectionChanged(e)
            ' Each selected cell's row and its column's index in Cols (cells of columns not in Cols left out).
            Dim cols = Table.Cols
            Dim cells = SelectedCells.Cast(Of SWF.DataGridViewCell)().Select(Function(c) New With {c.RowIndex, .Col = cols.IndexOf(Columns(c.ColumnIndex).DataPropertyName)}).Where(Function(c) c.Col >= 0).ToList()
            If cells.Count = 0 Then Return
            Table.TopRow = cells.Min(Function(c) c.RowIndex)
            Table.BottomRow = cells.Max(Function(c) c.RowIndex)
            Table.LeftCol = cells.Min(Function(c) c.Col)
            Table.RightCol = cells.Max(Function(c) c.Col)
        End Sub

        ''' <summary>Selects a block of cells as the user does with the mouse (row and Cols indexes).</summary>
        Public Sub SelectCells(top As Integer, left As Integer, bottom As Integer, right As Integer)
            ' The current row moves first: moving it later would make its cell the whole selection.
            If top < Table.Rows.Count Then Table.Position = top
            ClearSelection()
            Dim cols = Table.Cols
            For r = top To bottom
                For c = left To right
                    Dim gc = Columns.Cast(Of SWF.DataGridViewColumn)().FirstOrDefault(Function(x) x.DataPropertyName = cols(c).Name)
                    If gc IsNot Nothing AndAlso r < Rows.Count Then Rows(r).Cells(gc.Index).Selected = True
                Next
            Next
            Table.TopRow = top : Table.BottomRow = bottom : Table.LeftCol = left : Table.RightCol = right
            Table.ColSel = left
            GlobalProperties.CurrentTable = Table
        End Sub

        Protected Overrides Sub OnCellBeginEdit(e As SWF.DataGridViewCellCancelEventArgs)
            Dim row = RowAt(e.RowIndex), col = ColAt(e.ColumnIndex)
            If row Is Nothing OrElse col Is Nothing OrElse row.Locked OrElse Not Table.CanEdit(col) OrElse BeginEdit(row, col) Then
                e.Cancel = True
            Else
                editOld = row.DataRow.Base(col.Name)
                ' The editor's value waits in the row until OnCellEndEdit: a handler that deletes the row then does it after Mono's grid is done with the cell.
                Table.View(e.RowIndex).BeginEdit()
            End If
            MyBase.OnCellBeginEdit(e)
        End Sub

        ''' <summary>Starts editing a cell: PrepareEdit may refuse it; a drop-down form opens.</summary>
        Public Function BeginEdit(row As Row, col As Col) As Boolean
            GlobalProperties.CurrentTable = Table
            If row.Index >= 0 AndAlso Table.Position <> row.Index Then Table.Position = row.Index
            If Raise("PrepareEdit", New RowColEventArgs With {.Row = row, .Col = col}) Then Return True
            ' A form's grid on a table opens the drop-down form set on that table's column, as its tab does.
            Dim drop = col.DropForm
            If drop = "" AndAlso GlobalProperties.Tables.Contains(Table.DataTable.Name) Then drop = GlobalProperties.Tables(Table.DataTable.Name).Cols(col.Name).DropForm
            If drop <> "" Then
                Dim f = GlobalProperties.Forms(drop)
                f.DropDownBox = New WinForm.DropDownBox With {.Form = f, .Row = row, .Col = col.Name}
                f.Open()
                Return True
            End If
            Return False
        End Function

        Protected Overrides Sub OnCellEndEdit(e As SWF.DataGridViewCellEventArgs)
            MyBase.OnCellEndEdit(e)
            Dim row = RowAt(e.RowIndex), col = ColAt(e.ColumnIndex)
            ' The host's grid puts a finished cell edit into the row at once (DataColChanged runs, a save sees it).
            Table.Binding.EndEdit()
            ' A handler may have deleted the row (a duplicate name): its edit went with it.
            If row IsNot Nothing AndAlso col IsNot Nothing AndAlso DataTable.Live(row.Base) AndAlso Not Object.Equals(editOld, row.DataRow.Base(col.Name)) Then
                Host.Edited(row.DataRow.Base, col.Name, editOld, row.DataRow.Base(col.Name))
            End If
        End Sub

        ''' <summary>Sets a cell as the user's edit does (refused for a locked row or a read-only column).</summary>
        Public Sub EditCell(row As Integer, col As String, value As Object)
            Dim r = Table.Rows(row), c = Table.Cols(col)
            Table.Position = row
            If r.Locked OrElse Not Table.CanEdit(c) OrElse BeginEdit(r, c) Then Return
            Dim old = r.DataRow.Base(col)
            r(col) = value
            ' A handler may have deleted the row (a duplicate name): its edit went with it.
            If Not DataTable.Live(r.Base) Then Return
            If Not Object.Equals(old, r.DataRow.Base(col)) Then Host.Edited(r.DataRow.Base, col, old, r.DataRow.Base(col))
        End Sub

        Protected Overrides Sub OnEditingControlShowing(e As SWF.DataGridViewEditingControlShowingEventArgs)
            MyBase.OnEditingControlShowing(e)
            RemoveHandler e.Control.KeyPress, AddressOf EditKeyPress
            RemoveHandler e.Control.KeyDown, AddressOf EditKeyDown
            AddHandler e.Control.KeyPress, AddressOf EditKeyPress
            AddHandler e.Control.KeyDown, AddressOf EditKeyDown
        End Sub

        Private Sub EditKeyPress(sender As Object, e As SWF.KeyPressEventArgs)
            If CurrentCell IsNot Nothing AndAlso TypeEdit(CurrentCell.RowIndex, ColAt(CurrentCell.ColumnIndex), e.KeyChar) Then e.Handled = True
        End Sub

        Private Sub EditKeyDown(sender As Object, e As SWF.KeyEventArgs)
            If CurrentCell IsNot Nothing AndAlso KeyDownEdit(CurrentCell.RowIndex, ColAt(CurrentCell.ColumnIndex), e.KeyCode) Then e.SuppressKeyPress = True : e.Handled = True
        End Sub

        ''' <summary>A character typed into a cell being edited; True when the part refuses it.</summary>
        Public Function TypeEdit(row As Integer, col As Col, c As Char) As Boolean
            Return col IsNot Nothing AndAlso Raise("KeyPressEdit", New KeyPressEditEventArgs With {.Row = RowAt(row), .Col = col, .KeyChar = c})
        End Function

        ''' <summary>A key pressed in a cell being edited; True when the part refuses it.</summary>
        Public Function KeyDownEdit(row As Integer, col As Col, k As SWF.Keys) As Boolean
            Return col IsNot Nothing AndAlso Raise("KeyDownEdit", New KeyEditEventArgs With {.Row = RowAt(row), .Col = col, .KeyCode = k})
        End Function

        Protected Overrides Sub OnKeyDown(e As SWF.KeyEventArgs)
            ' Insert adds a row, standing in for the host grid's new-row line (Mono's grid cannot add one on its last
            ' line), so no KeyDown handler sees it; a parent's line takes its key (none without a parent row).
            If e.KeyCode = SWF.Keys.Insert AndAlso (Table.ParentTable Is Nothing OrElse Table.ParentTable.Current IsNot Nothing) AndAlso Table.CanEdit() Then
                Table.AddNew()
                e.Handled = True
                Return
            End If
            If PressKey(e.KeyCode) Then
                e.Handled = True
                e.SuppressKeyPress = True
                Return
            End If
            MyBase.OnKeyDown(e)
        End Sub

        Protected Overrides Sub OnKeyUp(e As SWF.KeyEventArgs)
            If ReleaseKey(e.KeyCode) Then e.Handled = True : Return
            MyBase.OnKeyUp(e)
        End Sub

        ''' <summary>A key pressed on the grid; True when the part cancels it.</summary>
        Public Function PressKey(k As SWF.Keys) As Boolean
            Return Raise("KeyDown", New KeyEventArgs With {.KeyCode = k})
        End Function

        Public Function ReleaseKey(k As SWF.Keys) As Boolean
            Return Raise("KeyUp", New KeyEventArgs With {.KeyCode = k})
        End Function

        Protected Overrides Sub OnCellDoubleClick(e As SWF.DataGridViewCellEventArgs)
            MyBase.OnCellDoubleClick(e)
            If e.RowIndex >= 0 AndAlso Not pressedTwice Then DoubleClickCell(e.RowIndex, ColAt(e.ColumnIndex))
        End Sub

        ' Mono starts editing a cell pressed a second time and reports no double-click: a second
        ' press of the same cell within the double-click time is one.
        Private lastPress As Date, lastRow As Integer = -1, lastCol As Integer = -1, pressedTwice As Boolean

        Protected Overrides Sub OnCellMouseDown(e As SWF.DataGridViewCellMouseEventArgs)
            MyBase.OnCellMouseDown(e)
            pressedTwice = e.Button = SWF.MouseButtons.Left AndAlso e.RowIndex >= 0 AndAlso e.RowIndex = lastRow AndAlso e.ColumnIndex = lastCol AndAlso
                (Date.Now - lastPress).TotalMilliseconds <= SWF.SystemInformation.DoubleClickTime
            lastPress = If(pressedTwice, Date.MinValue, Date.Now) : lastRow = e.RowIndex : lastCol = e.ColumnIndex
            If pressedTwice Then
                ' After the grid has done with the press (the handler may close the form or empty the rows).
                Dim row = e.RowIndex, col = ColAt(e.ColumnIndex)
                BeginInvoke(Sub()
                                If IsCurrentCellInEditMode Then CancelEdit() : EndEdit()
                                DoubleClickCell(row, col)
                            End Sub)
            End If
        End Sub

        ''' <summary>A double-click on a cell.</summary>
        Public Sub DoubleClickCell(row As Integer, col As Col)
            Table.Position = row
            Raise("DoubleClick", New RowColEventArgs With {.Row = RowAt(row), .Col = col})
        End Sub

        ''' <summary>A click on a cell's button (the right end of a cell of a column with ButtonVisible).</summary>
        Public Sub ClickCellButton(row As Integer, col As Col)
            Table.Position = row
            Raise("CellButtonClick", New RowColEventArgs With {.Row = RowAt(row), .Col = col})
        End Sub

        Protected Overrides Sub OnCellMouseClick(e As SWF.DataGridViewCellMouseEventArgs)
            MyBase.OnCellMouseClick(e)
            Dim col = ColAt(e.ColumnIndex)
            If e.RowIndex >= 0 AndAlso col IsNot Nothing AndAlso col.ButtonVisible AndAlso e.X > Columns(e.ColumnIndex).Width - 18 Then ClickCellButton(e.RowIndex, col)
        End Sub

        ''' <summary>The style a part gives a cell in DrawCell (Nothing for the plain style).</summary>
        Public Function CellStyle(row As Integer, col As Col) As String
            Dim e As New DrawCellEventArgs With {.Row = RowAt(row), .Col = col}
            Raise("DrawCell", e)
            Return e.Style
        End Function

        Protected Overrides Sub OnCellFormatting(e As SWF.DataGridViewCellFormattingEventArgs)
            MyBase.OnCellFormatting(e)
            Dim col = ColAt(e.ColumnIndex)
            If e.RowIndex < 0 OrElse col Is Nothing OrElse Not Host.Serves(Table.Parts, "DrawCell") Then Return
            Dim style = CellStyle(e.RowIndex, col), color As System.Drawing.Color
            If style IsNot Nothing AndAlso Host.Styles.TryGetValue(style, color) Then e.CellStyle.ForeColor = color
        End Sub

        Protected Overrides Sub OnCellPainting(e As SWF.DataGridViewCellPaintingEventArgs)
            MyBase.OnCellPainting(e)
            Dim col = ColAt(e.ColumnIndex)
            If e.RowIndex >= 0 AndAlso col IsNot Nothing AndAlso col.ButtonVisible Then
                e.Paint(e.CellBounds, SWF.DataGridViewPaintParts.All)
                SWF.ControlPaint.DrawButton(e.Graphics, e.CellBounds.Right - 18, e.CellBounds.Top + 1, 17, e.CellBounds.Height - 3, SWF.ButtonState.Normal)
                e.Handled = True
            End If
        End Sub

        ' The subtotal and total rows Subtotal made are drawn below the data rows.
        Protected Overrides Sub OnPaint(e As SWF.PaintEventArgs)
            MyBase.OnPaint(e)
            If Table.Subtotals.Count = 0 Then Return
            Dim y = ColumnHeadersHeight
            If Rows.Count > 0 Then
                Dim last = GetRowDisplayRectangle(Rows.Count - 1, False)
                If last.Height = 0 Then Return
                y = last.Bottom
            End If
            Dim cols = Table.Cols
            Using bold As New System.Drawing.Font(Font, System.Drawing.FontStyle.Bold)
                For i = 0 To Table.Subtotals.Count - 1
                    Dim row = Table.Rows(Table.Rows.Count + i, True)
                    For Each c As SWF.DataGridViewColumn In Columns
                        Dim rect = GetColumnDisplayRectangle(c.Index, False)
                        If Not c.Visible OrElse rect.Width = 0 OrElse Not cols.Contains(c.DataPropertyName) Then Continue For
                        Dim cell As New System.Drawing.Rectangle(rect.X, y, rect.Width - 1, RowTemplate.Height - 1)
                        e.Graphics.FillRectangle(System.Drawing.Brushes.LightYellow, cell)
                        e.Graphics.DrawRectangle(System.Drawing.Pens.Gray, cell)
                        SWF.TextRenderer.DrawText(e.Graphics, CStr(row(c.DataPropertyName) & ""), bold, cell, ForeColor, SWF.TextFormatFlags.VerticalCenter)
                    Next
                    y += RowTemplate.Height
                Next
            End Using
        End Sub

        Protected Overrides Sub OnDataError(displayErrorDialogIfNoHandler As Boolean, e As SWF.DataGridViewDataErrorEventArgs)
            e.ThrowException = False
        End Sub
    End Class

End Namespace
