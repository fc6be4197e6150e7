' Shows inspector rows in a data-bound grid, decides which of their cells may be edited, and
' floats a small up/down stepper panel over the name column of the current editable row. Edits,
' expand/collapse, selection and stepping are passed to shared manager classes, with the form
' given to Initialize as context, so Initialize must run before grid events arrive. The
' _interactionState field gates the work: while stepping, the stepper stays where it is, and
' SelectionChanged pushes nothing back while the helper reports the state as busy. Custom painting
' layers parent, target and stepper-focus tints beneath each cell's content.
Imports System.ComponentModel

Public Class InspectorControl
    ''' <summary>
    ''' Records which stepper button was pressed last, so that Tab navigation can move the mouse
    ''' pointer onto the same button after the panel has moved.
    ''' </summary>
    Private Enum ActiveStepper
        None
        Up
        Down
    End Enum

    ''' <summary>
    ''' Assigned only by Initialize and used as the context for selection, status bar, edit and
    ''' stepping calls.
    ''' </summary>
    Private _parentForm As Form1
    Private ReadOnly _bindingSource As New BindingSource()
    ''' <summary>
    ''' The cell filled with the stepper focus colour in CellPainting, matched by row and column
    ''' index; SetCellHighlight sets it and HideStepper clears it.
    ''' </summary>
    Private _currentHighlightedCell As DataGridViewCell = Nothing
    Private ReadOnly _stepperFocusColor As Color = Color.LightCoral
    Private ReadOnly _centerBtnColor As Color = Color.Gainsboro
    ''' <summary>
    ''' Moves between Idle, Refreshing (bracketed rebuilds and the cell restore after stepping) and
    ''' StepperActive (while a stepper button is held).
    ''' </summary>
    Private _interactionState As InspectorInteractionState = InspectorInteractionState.Idle
    Private _currentStepper As ActiveStepper = ActiveStepper.None

    Public ReadOnly Property Grid As DataGridView
        Get
            Return Me.dgvInspector
        End Get
    End Property

    Public ReadOnly Property CurrentInteractionState As InspectorInteractionState
        Get
            Return _interactionState
        End Get
    End Property

    Public Sub Initialize(mainForm As Form1)
        _parentForm = mainForm
        ' Typed before binding: under Mono, columns bound to an empty source never read their values.
        _bindingSource.DataSource = GetType(InspectorGridManager.InspectorRow)
        dgvInspector.DataSource = _bindingSource
        pnlStepper.BringToFront()
    End Sub

    ''' <summary>
    ''' BeginRefresh and EndRefresh keep no nesting count, so any EndRefresh returns the state to
    ''' Idle. That includes ending a StepperActive state set by a stepper press.
    ''' </summary>
    Public Sub BeginRefresh()
        _interactionState = InspectorInteractionState.Refreshing
    End Sub

    Public Sub EndRefresh()
        _interactionState = InspectorInteractionState.Idle
    End Sub

    Private Sub InspectorControl_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Selected cells keep their normal colours, so the tints drawn in CellPainting are the
        ' only visible selection cue.
        dgvInspector.DefaultCellStyle.SelectionBackColor = dgvInspector.DefaultCellStyle.BackColor
        dgvInspector.DefaultCellStyle.SelectionForeColor = dgvInspector.DefaultCellStyle.ForeColor
    End Sub

    ''' <summary>
    ''' Acts as a whitelist keyed by row type and bound property name; any unlisted pair, including
    ''' an unknown row type, is cancelled. IsCellEditable repeats the same table and the two must
    ''' change together.
    ''' </summary>
    Private Sub dgvInspector_CellBeginEdit(sender As Object, e As DataGridViewCellCancelEventArgs) Handles dgvInspector.CellBeginEdit
        If e.RowIndex < 0 Then Return ' Header row check

        Dim row As InspectorGridManager.InspectorRow = TryCast(dgvInspector.Rows(e.RowIndex).DataBoundItem, InspectorGridManager.InspectorRow)
        Dim column As DataGridViewColumn = dgvInspector.Columns(e.ColumnIndex)

        ' Rows whose bound item is not an InspectorRow refuse editing.
        If row Is Nothing OrElse column Is Nothing Then
            e.Cancel = True
            Return
        End If

        Dim isEditable As Boolean = False
        Dim propertyName As String = column.DataPropertyName
        Dim rowType As String = row.Type

        Select Case rowType
            Case "Segment"
                Select Case propertyName
                    Case "Length", "Angle", "StartX", "StartY", "EndX", "EndY"
                        isEditable = True
                End Select
            Case "Vertex"
                Select Case propertyName
                    Case "Radius", "TangentDistance", "BulgeFactor"
                        isEditable = True
                End Select
            ' This empty case leaves isEditable False, so shape and super-group rows stay
            ' read-only.
            Case "PolylineShape", "VirtualSuperGroup"
                ' Shapes/SuperGroups are not directly editable
        End Select

        If Not isEditable Then
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' The row and column indexes are captured in the lambda, so the deferred call receives the
    ''' edited cell and not the cell the grid has moved to.
    ''' </summary>
    Private Sub dgvInspector_CellEndEdit(sender As Object, e As DataGridViewCellEventArgs) Handles dgvInspector.CellEndEdit
        ' Run once the grid has moved its current cell: rebuilding the rows inside that move (Enter
        ' or Tab after an edit) crashes Mono's grid.
        BeginInvoke(New Action(Sub() InspectorManager.HandleGridEdit(dgvInspector, e.RowIndex, e.ColumnIndex, _parentForm)))
    End Sub

    ''' <summary>
    ''' Tab moves to the next editable cell and Shift+Tab to the previous one, wrapping round the
    ''' grid. The key is marked handled even when no target is found, so the grid's own Tab movement
    ''' never runs.
    ''' </summary>
    Private Sub dgvInspector_KeyDown(sender As Object, e As KeyEventArgs) Handles dgvInspector.KeyDown
        If e.KeyCode <> Keys.Tab OrElse dgvInspector.CurrentCell Is Nothing Then Return
        e.Handled = True
        e.SuppressKeyPress = True
        ' _currentStepper is set by the MouseDown handlers and never set back to None in this
        ' class, so after any press this depends only on the panel being visible.
        Dim wasStepperActive = pnlStepper.Visible AndAlso _currentStepper <> ActiveStepper.None
        Dim currentRow = dgvInspector.CurrentCell.RowIndex
        Dim currentCol = dgvInspector.CurrentCell.ColumnIndex
        Dim shiftPressed = e.Shift
        Dim nextCell = FindNextEditableCell(currentRow, currentCol, Not shiftPressed)
        If nextCell Is Nothing Then Return
        dgvInspector.CurrentCell = nextCell
        If Not wasStepperActive Then Return
        Dim stepperToFocus = If(_currentStepper = ActiveStepper.Up, btnStepperUp, btnStepperDown)
        ' Puts the pointer at the centre of the same button using integer halves (a 20x12 button
        ' gives client point 10,6), converted to screen coordinates.
        Cursor.Position = stepperToFocus.PointToScreen(New Point(stepperToFocus.Width \ 2, stepperToFocus.Height \ 2))
    End Sub

    ''' <summary>
    ''' Mono's grid moves on Tab before it raises KeyDown, so Tab is handed to the KeyDown handler here.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        ' Masking with KeyCode lets Shift+Tab match as well, and the built KeyEventArgs carries
        ' the Shift flag through to the handler. Returning True stops the key from reaching the
        ' grid.
        If (keyData And Keys.KeyCode) = Keys.Tab AndAlso dgvInspector.ContainsFocus Then
            Dim args As New KeyEventArgs(keyData)
            dgvInspector_KeyDown(dgvInspector, args)
            If args.Handled Then Return True
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ''' <summary>
    ''' Walks the cells in row-major order starting after the given cell, wrapping from the last
    ''' cell to the first (or the reverse). The loop runs limit+1 times, so after a full wrap the
    ''' start cell itself is tested too. Example with 3 rows and 4 columns: forward from (1,3) gives
    ''' (2,0), and backward from (0,0) gives (2,3). Returns Nothing when no cell qualifies.
    ''' </summary>
    Private Function FindNextEditableCell(startRow As Integer, startCol As Integer, moveForward As Boolean) As DataGridViewCell
        Dim totalRows = dgvInspector.RowCount
        Dim totalCols = dgvInspector.ColumnCount
        If totalRows = 0 OrElse totalCols = 0 Then Return Nothing
        Dim currentRow = startRow
        Dim currentCol = startCol
        Dim limit = totalRows * totalCols
        For i = 0 To limit
            If moveForward Then
                currentCol += 1
                If currentCol >= totalCols Then
                    currentCol = 0
                    currentRow += 1
                    If currentRow >= totalRows Then currentRow = 0
                End If
            Else
                currentCol -= 1
                If currentCol < 0 Then
                    currentCol = totalCols - 1
                    currentRow -= 1
                    If currentRow < 0 Then currentRow = totalRows - 1
                End If
            End If
            Dim cell = dgvInspector.Rows(currentRow).Cells(currentCol)
            If IsCellEditable(cell) Then Return cell
        Next
        Return Nothing
    End Function

    Private Function IsCellEditable(cell As DataGridViewCell) As Boolean
        If cell Is Nothing OrElse Not cell.Visible OrElse cell.ReadOnly Then Return False
        ' A cell showing the empty placeholder, matched without regard to case, is skipped even
        ' when its property is whitelisted.
        If String.Equals(Convert.ToString(cell.Value), DataConstants.EMPTY_PLACEHOLDER, StringComparison.OrdinalIgnoreCase) Then Return False
        Dim row = TryCast(dgvInspector.Rows(cell.RowIndex).DataBoundItem, InspectorGridManager.InspectorRow)
        If row Is Nothing Then Return False
        Dim propertyName = dgvInspector.Columns(cell.ColumnIndex).DataPropertyName
        Select Case row.Type
            Case "Segment"
                Select Case propertyName
                    Case "Length", "Angle", "StartX", "StartY", "EndX", "EndY"
                        Return True
                End Select
            Case "Vertex"
                Select Case propertyName
                    Case "Radius", "TangentDistance", "BulgeFactor"
                        Return True
                End Select
            Case "PolylineShape", "VirtualSuperGroup"
        End Select
        Return False
    End Function

    Private Sub dgvInspector_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs) Handles dgvInspector.CellPainting
        ' Header cells keep the grid's default painting.
        If e.RowIndex < 0 Then Return

        Dim inspectorRow = TryCast(dgvInspector.Rows(e.RowIndex).DataBoundItem, InspectorGridManager.InspectorRow)
        If inspectorRow Is Nothing Then
            e.Paint(e.CellBounds, DataGridViewPaintParts.All)
            Return
        End If

        Dim isTargetSelected = False
        Dim isParentSelected = False
        Dim targetObject = inspectorRow.TargetObject
        Dim parentObject = inspectorRow.ParentRow?.TargetObject

        ' A selected shape or super group sets both flags, which makes its own row bold. A row
        ' whose parent is selected gets only the background fill.
        If TypeOf targetObject Is PolylineShape AndAlso SelectionManager.IsShapeSelected(DirectCast(targetObject, PolylineShape)) Then
            isTargetSelected = True
            isParentSelected = True
        ElseIf TypeOf targetObject Is SuperGroup AndAlso SelectionManager.AllSelectedSuperGroups.Contains(DirectCast(targetObject, SuperGroup)) Then
            isTargetSelected = True
            isParentSelected = True
        ElseIf parentObject IsNot Nothing AndAlso TypeOf parentObject Is PolylineShape AndAlso SelectionManager.IsShapeSelected(DirectCast(parentObject, PolylineShape)) Then
            isParentSelected = True
        ElseIf parentObject IsNot Nothing AndAlso TypeOf parentObject Is SuperGroup AndAlso SelectionManager.AllSelectedSuperGroups.Contains(DirectCast(parentObject, SuperGroup)) Then
            isParentSelected = True
        End If

        Dim targetHighlight As Nullable(Of Color) = Nothing
        Dim primarySelectedItem = SelectionManager.InspectorFocusComponent
        Dim isTargetHighlightApplicable As Boolean = False

        ' A segment counts as the focused item when it is the same object, or when its start and
        ' end vertices are the same objects as those of the focused segment.
        If inspectorRow.TargetObject Is primarySelectedItem Then
            isTargetHighlightApplicable = True
        ElseIf TypeOf inspectorRow.TargetObject Is Segment AndAlso TypeOf primarySelectedItem Is Segment Then
            Dim row = DirectCast(inspectorRow.TargetObject, Segment)
            Dim selected = DirectCast(primarySelectedItem, Segment)
            If row.StartVertex Is selected.StartVertex AndAlso row.EndVertex Is selected.EndVertex Then
                isTargetHighlightApplicable = True
            End If
        End If

        ' Only vertices and segments receive a tint (alpha 60); other focused types get none.
        If isTargetHighlightApplicable Then
            If TypeOf inspectorRow.TargetObject Is Vertex Then
                targetHighlight = Color.FromArgb(60, Color.MediumPurple)
            ElseIf TypeOf inspectorRow.TargetObject Is Segment Then
                targetHighlight = Color.FromArgb(60, Color.DodgerBlue)
            End If
        End If

        ' Layer order: default background, then the opaque parent fill, then the translucent
        ' target tint, then the opaque stepper-focus fill, which hides both tints beneath it.
        e.PaintBackground(e.CellBounds, True)

        If isParentSelected Then
            Using parentBrush As New SolidBrush(Color.FromArgb(240, 248, 255))
                e.Graphics.FillRectangle(parentBrush, e.CellBounds)
            End Using
        End If

        If targetHighlight.HasValue Then
            Using highlightBrush As New SolidBrush(targetHighlight.Value)
                e.Graphics.FillRectangle(highlightBrush, e.CellBounds)
            End Using
        End If

        If _currentHighlightedCell IsNot Nothing AndAlso e.RowIndex = _currentHighlightedCell.RowIndex AndAlso e.ColumnIndex = _currentHighlightedCell.ColumnIndex Then
            Using focusBrush As New SolidBrush(_stepperFocusColor)
                e.Graphics.FillRectangle(focusBrush, e.CellBounds)
            End Using
        End If

        ' The shared CellStyle font is swapped for a bold copy only while this cell paints.
        ' Finally restores the original and disposes the copy, including on the early return for
        ' the expander column.
        Dim originalFont As Font = e.CellStyle.Font
        Dim boldFont As Font = Nothing
        Try
            If isTargetSelected Then
                boldFont = New Font(originalFont, FontStyle.Bold)
                e.CellStyle.Font = boldFont
            End If

            ' Expander cells are painted by the grid manager; e.Handled is not set here for them.
            If dgvInspector.Columns.Contains("colExpander") AndAlso e.ColumnIndex = dgvInspector.Columns("colExpander").Index Then
                InspectorGridManager.HandleCellPainting(dgvInspector, e)
                Return
            End If
            e.PaintContent(e.CellBounds)
            e.Handled = True
        Finally
            e.CellStyle.Font = originalFont
            If boldFont IsNot Nothing Then boldFont.Dispose()
        End Try
    End Sub

    Private Sub dgvInspector_CellClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles dgvInspector.CellClick
        InspectorGridManager.HandleCellClick(dgvInspector, e)
    End Sub

    ''' <summary>
    ''' Only rows with children toggle, and the whole inspector is then rebuilt to show or hide
    ''' them.
    ''' </summary>
    Private Sub dgvInspector_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgvInspector.CellDoubleClick
        If e.RowIndex < 0 Then Return

        Dim clickedRow = TryCast(dgvInspector.Rows(e.RowIndex).DataBoundItem, InspectorGridManager.InspectorRow)
        If clickedRow IsNot Nothing AndAlso clickedRow.Children.Count > 0 Then
            clickedRow.IsExpanded = Not clickedRow.IsExpanded
            InspectorManager.RefreshInspector(Me)
        End If
    End Sub

    Private Sub dgvInspector_SelectionChanged(sender As Object, e As EventArgs) Handles dgvInspector.SelectionChanged
        ' Skipped while busy, so that selection changes caused by rebuilds or stepping do not
        ' select the component again.
        If InspectorInteractionStateHelper.IsBusy(_interactionState) Then Return

        If dgvInspector.SelectedRows.Count > 0 Then
            ' Only the first selected row drives the selection.
            Dim selectedRow = TryCast(dgvInspector.SelectedRows(0).DataBoundItem, InspectorGridManager.InspectorRow)
            If selectedRow IsNot Nothing Then
                SelectionManager.SelectComponent(selectedRow.TargetObject, _parentForm.DrawingModel, _parentForm)
            End If
        End If

        StatusManager.UpdateStatusBar(_parentForm)
        ' Both the grid and the canvas are invalidated because the selection state changes how
        ' each of them paints.
        dgvInspector.Invalidate()
        _parentForm?.CanvasControl1?.Panel.Invalidate()
        UpdateStepperPosition()
    End Sub

    Private Sub dgvInspector_CellEnter(sender As Object, e As DataGridViewCellEventArgs) Handles dgvInspector.CellEnter
        UpdateStepperPosition()
    End Sub

    Private Sub dgvInspector_Leave(sender As Object, e As EventArgs) Handles dgvInspector.Leave
        ' Pressing a stepper button takes focus from the grid; keeping the highlight while the
        ' pointer is over the panel stops it vanishing on every press.
        If pnlStepper.RectangleToScreen(pnlStepper.ClientRectangle).Contains(Cursor.Position) Then Return
        HideStepper()
    End Sub

    ''' <summary>
    ''' Does nothing while stepping, so the panel cannot move under a held button. In every other
    ''' case it clears the old highlight first, then shows the panel only for an editable current
    ''' cell.
    ''' </summary>
    Private Sub UpdateStepperPosition()
        If _interactionState = InspectorInteractionState.StepperActive Then
            Return
        End If

        HideStepper()

        If dgvInspector.CurrentCell Is Nothing OrElse dgvInspector.CurrentRow Is Nothing Then
            pnlStepper.Visible = False
            Return
        End If

        Dim currentCell = dgvInspector.CurrentCell
        If Not IsCellEditable(currentCell) Then
            pnlStepper.Visible = False
            Return
        End If

        SetCellHighlight(currentCell)

        Dim nameColumn As Integer = dgvInspector.Columns("colName").Index
        Dim nameCellRect As Rectangle = dgvInspector.GetCellDisplayRectangle(nameColumn, currentCell.RowIndex, False)
        ' The panel sits 2 pixels inside the right edge of the name cell and is centred
        ' vertically. Example: cell Right 150 and panel width 30 give Left 118. Top 40, height 23
        ' and panel height 18 give 42.5, which CInt rounds to 42 by banker's rounding.
        Dim desiredLeft As Integer = nameCellRect.Right - pnlStepper.Width - 2
        Dim desiredTop As Double = nameCellRect.Top + (nameCellRect.Height - pnlStepper.Height) / 2

        pnlStepper.Location = New Point(desiredLeft, CInt(desiredTop))
        pnlStepper.Visible = True
    End Sub

    ''' <summary>
    ''' The state is set before BeginStepping, so the cell events raised during stepping leave the
    ''' panel alone. The Up button passes +1 and the Down button passes -1.
    ''' </summary>
    Private Sub btnStepperUp_MouseDown(sender As Object, e As MouseEventArgs) Handles btnStepperUp.MouseDown
        _currentStepper = ActiveStepper.Up
        _interactionState = InspectorInteractionState.StepperActive
        pnlStepper.BackColor = _stepperFocusColor
        StepperManager.BeginStepping(dgvInspector, _parentForm, 1, dgvInspector.CurrentCell)
    End Sub

    Private Sub btnStepperDown_MouseDown(sender As Object, e As MouseEventArgs) Handles btnStepperDown.MouseDown
        _currentStepper = ActiveStepper.Down
        _interactionState = InspectorInteractionState.StepperActive
        pnlStepper.BackColor = _stepperFocusColor
        StepperManager.BeginStepping(dgvInspector, _parentForm, -1, dgvInspector.CurrentCell)
    End Sub

    Private Sub btnStepper_MouseUp(sender As Object, e As MouseEventArgs) Handles btnStepperUp.MouseUp, btnStepperDown.MouseUp
        ' The current cell's position is read before EndStepping and set again afterwards, after
        ' checking the indexes against the grid's current size.
        Dim cellRow As Integer = -1
        Dim cellColumn As Integer = -1
        If dgvInspector.CurrentCell IsNot Nothing Then
            cellRow = dgvInspector.CurrentCell.RowIndex
            cellColumn = dgvInspector.CurrentCell.ColumnIndex
        End If
        StepperManager.EndStepping()
        _interactionState = InspectorInteractionState.Idle
        pnlStepper.BackColor = SystemColors.Control
        If cellRow >= 0 AndAlso cellColumn >= 0 AndAlso cellRow < dgvInspector.RowCount AndAlso cellColumn < dgvInspector.ColumnCount Then
            Try
                ' Marked as Refreshing during the assignment, so the resulting cell change is
                ' handled as a refresh and not as a user selection. Any failure still returns the
                ' state to Idle.
                _interactionState = InspectorInteractionState.Refreshing
                dgvInspector.CurrentCell = dgvInspector(cellColumn, cellRow)
                _interactionState = InspectorInteractionState.Idle
            Catch ex As Exception
                _interactionState = InspectorInteractionState.Idle
            End Try
        End If
        ' With the state back at Idle the panel can be repositioned, and focus goes back to the
        ' grid for keyboard use.
        UpdateStepperPosition()
        dgvInspector.Focus()
    End Sub

    Private Sub SetCellHighlight(cell As DataGridViewCell)
        If cell Is Nothing Then Return
        _currentHighlightedCell = cell
        ' Only the affected row is invalidated, so CellPainting redraws it with the focus fill.
        dgvInspector.InvalidateRow(_currentHighlightedCell.RowIndex)
    End Sub

    ''' <summary>
    ''' Clears only the highlight; the callers set the panel's visibility.
    ''' </summary>
    Private Sub HideStepper()
        If _currentHighlightedCell Is Nothing Then Return
        Dim previousRowIndex = _currentHighlightedCell.RowIndex
        _currentHighlightedCell = Nothing
        ' The stored row may no longer exist if the grid has shrunk since the highlight was set,
        ' so it is only invalidated when still in range.
        If previousRowIndex < 0 OrElse previousRowIndex >= dgvInspector.RowCount Then Return
        dgvInspector.InvalidateRow(previousRowIndex)
    End Sub
End Class
