Imports System.Windows.Forms
Imports System.Linq

''' <summary>
''' Manages the hierarchical state system that determines the current drawing mode and interaction context.
''' Implements priority-based state detection based on current user interaction and global input state.
''' Provides centralized state management for the interaction flow.
''' </summary>
Public Module DrawingStateManager

    ''' <summary>
    ''' Module-level state is shared by the whole application, so a single form owns the mode at any
    ''' one time.
    ''' </summary>
    Private _currentMode As DrawingMode = DrawingMode.NormalDraw
    Private _formReference As Form1 = Nothing  ' Reference to form for context tracking
    Private _currentContext As InteractionContext = InteractionContext.Normal

    ''' <summary>
    ''' Initializes the state machine with a reference to the main form.
    ''' Sets the form reference for context tracking and performs initial state detection.
    ''' </summary>
    ''' <param name="form">The main form that owns this state machine</param>
    Public Sub Initialize(form As Form1)
        _formReference = form
        ' Until Initialize runs, _formReference is Nothing, so SetMode and SetContext change state
        ' without updating the toolbar or redrawing.
        UpdateDrawingMode() ' Initial state calculation
    End Sub

    ''' <summary>
    ''' Gets the current drawing mode (read-only access to internal state).
    ''' Tools can check the mode but cannot modify it directly to maintain state machine integrity.
    ''' </summary>
    Public ReadOnly Property CurrentMode As DrawingMode
        Get
            Return _currentMode
        End Get
    End Property

    ''' <summary>
    ''' Gets the current interaction context showing what section of the UI the user has last clicked on.
    ''' </summary>
    Public ReadOnly Property CurrentContext As InteractionContext
        Get
            Return _currentContext
        End Get
    End Property

    ''' <summary>
    ''' Sets the interaction context and triggers toolbar updates and redraws.
    ''' </summary>
    ''' <param name="newContext">The new interaction context</param>
    Friend Sub SetContext(newContext As InteractionContext)
        ' Setting the same context again does nothing, so repeated calls do not cause repeated
        ' toolbar updates or redraws.
        If _currentContext <> newContext Then
            _currentContext = newContext
            UpdateToolbarIndicator()

            ' Also request a redraw so the canvas can apply/remove highlighting
            If _formReference?.CanvasControl1 IsNot Nothing Then
                _formReference.CanvasControl1.RequestFullRedraw()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets the drawing mode - internal use only.
    ''' External callers should not directly control mode to maintain state machine integrity.
    ''' </summary>
    ''' <param name="newMode">The new drawing mode to transition to</param>
    Friend Sub SetMode(newMode As DrawingMode)
        ' SetMode updates the toolbar but never requests a redraw; callers that change visuals
        ' must request one themselves.
        If _currentMode <> newMode Then
            _currentMode = newMode
            UpdateToolbarIndicator()
        End If
    End Sub

    ''' <summary>
    ''' Calculates the correct mode by examining the current state of all modifier keys and interaction flags.
    ''' Implements priority-based state detection where higher priority modes override lower ones.
    ''' Triggers toolbar updates and redraws when state changes occur.
    ''' </summary>
    Public Sub UpdateDrawingMode()
        ' Only update mode if not in special drag mode (protect active drag operations)
        ' New priority order:
        ' 1. Measurement modes (always active)
        ' 2. Library drag-drop mode (manual activation only)
        ' 3. Drawing and panning mode (when drawing + middle click)
        ' 4. Special drags (preserve current state)
        ' 5. Normal modes based on keys and selection
        '
        ' Library drag-drop mode is manually activated/deactivated by the library panel code
        ' and is not automatically detected by modifier keys
        If _currentMode = DrawingMode.LibraryDragDrop Then
            ' This check comes before the drag check, so an active drag can never pull the app out
            ' of LibraryDragDrop. Only the library panel code exits it.
            Return ' Don't change mode - library drag-drop controls it explicitly
        End If
        ' While a drag is active, modifier key changes leave the mode frozen. The mode is
        ' recomputed only after the drag state is cleared.
        If InteractionState.DragMode <> DragModeType.None Then
            Return ' Don't change mode if in active drag operation
        End If

        ' Check for combined drawing and panning mode first (middle click + drawing)
        If InteractionState.MouseButtonsDown = MouseButtonState.Middle Then
            ' If middle click happens while drawing, enter combined mode
            If InteractionState.Phase = InteractionPhase.Drawing Then
                ' A middle click when not drawing does not enter the combined mode. It falls
                ' through to the key-based rules below.
                SetMode(DrawingMode.DrawingAndPanning)
            End If

            ' If we're in DrawingAndPanning mode, maintain it while middle button is down
            If _currentMode = DrawingMode.DrawingAndPanning Then
                ' While the middle button stays down, modifier keys are ignored and the combined
                ' mode is kept.
                Return
            End If
        Else
            ' If middle button released and we were in DrawingAndPanning mode, exit it
            If _currentMode = DrawingMode.DrawingAndPanning Then
                ' This intermediate NormalDraw is compared against newMode below, so a redraw is
                ' requested here for leaving the combined mode.
                SetMode(DrawingMode.NormalDraw) ' Will be adjusted below based on other keys
                If _formReference?.CanvasControl1 IsNot Nothing Then
                    _formReference.CanvasControl1.RequestFullRedraw()
                End If
            End If
        End If

        ' Sticky right-click modes persist until ClearRightClickMode is called
        If _currentMode = DrawingMode.NormalRightClick OrElse _currentMode = DrawingMode.CtrlSelect Then
            Return
        End If

        ' Calculate current modifier states
        Dim isShiftHeld As Boolean = (Control.ModifierKeys And Keys.Shift) = Keys.Shift
        ' The keys are read live from Control.ModifierKeys, not from event arguments, so the
        ' result reflects the keyboard at the time of the call.
        Dim isCtrlHeld As Boolean = (Control.ModifierKeys And Keys.Control) = Keys.Control
        Dim isAltHeld As Boolean = (Control.ModifierKeys And Keys.Alt) = Keys.Alt

        ' Priority order for mode determination:
        ' 1. Measurement modes (highest priority - always active)
        ' 2. Special drags (preserve current state)
        ' 3. Normal modes based on keys and selection

        Dim newMode As DrawingMode

        ' Check for Alt+Drag mode (priority after drawing, before other modes)
        If _currentMode = DrawingMode.AltAdjustRadius Then
            ' Special case: We are currently IN the special mode (we are in the special drag phase)
            ' Only exit if ALT is released
            If Not isAltHeld Then
                ' Once in AltAdjustRadius, only releasing Alt leaves it. The drawing phase is no
                ' longer checked.
                newMode = DrawingMode.NormalDraw
            Else
                Return ' Stay in AltAdjustRadius mode
            End If
        ElseIf _currentMode >= DrawingMode.MeasureMode AndAlso _currentMode < DrawingMode.AltAdjustRadius Then
            ' We are currently in a measurement mode - stay in it
            If isCtrlHeld Then
                newMode = DrawingMode.MeasureEditMode
            ElseIf isShiftHeld Then
                newMode = DrawingMode.MeasureSnapMode
            Else
                newMode = DrawingMode.MeasureMode
            End If
        ElseIf isAltHeld AndAlso InteractionState.Phase = InteractionPhase.Drawing Then
            ' Entering the special mode (priority after drawing, before other modes)
            newMode = DrawingMode.AltAdjustRadius
        ElseIf isShiftHeld AndAlso isCtrlHeld Then
            newMode = DrawingMode.ShiftCtrlMode
        ElseIf isShiftHeld Then
            newMode = DrawingMode.ShiftSnap
        ElseIf isCtrlHeld OrElse SelectionManager.HasSelection Then
            newMode = DrawingMode.CtrlMove
        Else
            newMode = DrawingMode.NormalDraw
        End If

        ' Only update if mode actually changed
        If newMode <> _currentMode Then
            SetMode(newMode)

            ' Trigger global redraw - modes affect visual appearance of everything
            If _formReference?.CanvasControl1 IsNot Nothing Then
                ' A redraw happens only when the final mode differs from the mode after the
                ' middle-button step above.
                _formReference.CanvasControl1.RequestFullRedraw()
            End If
        End If


    End Sub

    ''' <summary>
    ''' Handles sticky right-click mode activation (does not exit on mouse up).
    ''' Transitions to right-click modes when right mouse button is clicked.
    ''' </summary>
    Public Sub SetRightClickMode()
        ' Only these three modes switch. Any other mode, including measurement modes, is left
        ' unchanged. CtrlMove and ShiftCtrlMode both end in CtrlSelect.
        Select Case _currentMode
            Case DrawingMode.NormalDraw
                SetMode(DrawingMode.NormalRightClick)
            Case DrawingMode.CtrlMove
                SetMode(DrawingMode.CtrlSelect)
            Case DrawingMode.ShiftCtrlMode
                SetMode(DrawingMode.CtrlSelect)
        End Select

    End Sub

    ''' <summary>
    ''' Handles sticky right-click mode deactivation (exits when Escape is pressed).
    ''' Returns from right-click modes to their corresponding left-click equivalents.
    ''' </summary>
    Public Sub ClearRightClickMode()
        ' NormalRightClick returns to NormalDraw and CtrlSelect returns to CtrlMove. Every other
        ' mode is left unchanged.
        Select Case _currentMode
            Case DrawingMode.NormalRightClick
                SetMode(DrawingMode.NormalDraw)
            Case DrawingMode.CtrlSelect
                If SelectionManager.HasGeometricSelection Then
                    SetMode(DrawingMode.CtrlMove)
                Else
                    SetMode(DrawingMode.CtrlMove)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Explicitly transitions to measurement mode via the measurement button click handler.
    ''' Activates basic measurement mode when no modifier keys are held.
    ''' </summary>
    Public Sub EnterMeasurementMode()
        ' This relies on enum order: modes numbered at or above MeasureMode are left as they are.
        If _currentMode < DrawingMode.MeasureMode Then
            SetMode(DrawingMode.MeasureMode)
        End If
    End Sub

    ''' <summary>
    ''' Exits all measurement modes and returns to normal drawing mode.
    ''' </summary>
    Public Sub ExitMeasurementMode()
        If _currentMode >= DrawingMode.MeasureMode AndAlso _currentMode < DrawingMode.AltAdjustRadius Then
            ' The tool is shut down before the mode changes. UpdateDrawingMode then re-derives the
            ' mode from held keys, so holding Shift while exiting lands in ShiftSnap rather than
            ' NormalDraw.
            MeasurementTool_Core.ExitMeasurementMode()

            ' Always return to NormalDraw mode
            SetMode(DrawingMode.NormalDraw)
            UpdateDrawingMode() ' Re-check modifier state and update if needed
        End If
    End Sub

    ''' <summary>
    ''' Updates the status text of the toolbar to reflect the current drawing mode configuration.
    ''' Ensures the toolbar always displays the current mode for user feedback.
    ''' </summary>
    Private Sub UpdateToolbarIndicator()
        If _formReference IsNot Nothing AndAlso _formReference.ToolbarControl1 IsNot Nothing Then
            ' The enum's numeric value is shown, so renumbering DrawingMode changes the displayed
            ' text.
            _formReference.ToolbarControl1.UpdateModeIndicator($"Mode: {CInt(_currentMode)}")
        End If
    End Sub

    ''' <summary>
    ''' Gets descriptive text for the current drawing mode including active modifier keys.
    ''' Implements smart text generation to show all currently active modifier keys with highest priority operation.
    ''' </summary>
    ''' <returns>A descriptive string including the mode and all active modifier keys</returns>
    Public ReadOnly Property DynamicStatusText As String
        Get
            ' Priority-based status text that ignores stale selection states
            ' Check vertex dragging FIRST - before checking DragMode
            If InteractionState.DragMode = DragModeType.Vertex_Standard OrElse InteractionState.DragMode = DragModeType.Vertex_GeometricRigid Then
                ' Vertex drag text wins over every mode, because UpdateDrawingMode leaves the mode
                ' unchanged while DragMode is set.
                Dim isShiftHeld = (Control.ModifierKeys And Keys.Shift) = Keys.Shift
                If isShiftHeld Then
                    Return "Shape Vertex Drag - Ctrl Hold - Ctrl (transform) - Shift (equal angles) - Alt (rotate entire shape)"
                Else
                    Return "Shape Vertex Drag - Ctrl Hold - Snap (Axis Locking; Alignment) - Hold Ctrl to Drag Entire Shape"
                End If
            End If

            ' Fall back to mode-based status text
            Return GetBaseModeStatusText()
        End Get
    End Property


    ''' <summary>
    ''' Gets the base status description for the current drawing mode (without modifier key text).
    ''' Generates brief descriptive text indicating what tool is being used.
    ''' </summary>
    ''' <returns>A brief descriptive string indicating the base input mode</returns>
    Private Function GetBaseModeStatusText() As String
        ' For NormalDraw, CtrlMove and CtrlSelect, the Inspector context is tested before
        ' selection state, so an open inspector hides the selection-specific text.
        Select Case _currentMode
            Case DrawingMode.NormalDraw
                If _currentContext = InteractionContext.Inspector Then
                    Return "Selection Tool (Inspector Open - Right-click for commands) ◄"
                ElseIf SelectionManager.HasSelection Then
                    Return "Selection Tool ◄"
                ElseIf InteractionState.Phase = InteractionPhase.Drawing Then
                    Return "Drawing - Shift for Snap/Resume"
                Else
                    Return "Ready to Draw - Click to start or Shift+Click to resume"
                End If
            Case DrawingMode.DrawingAndPanning
                Return "Drawing and Panning"
            Case DrawingMode.NormalRightClick
                Return "Shape Locking Mode"
            Case DrawingMode.ShiftSnap
                Return "Drawing - Snap Lock"
            Case DrawingMode.CtrlMove
                If _currentContext = InteractionContext.Inspector Then
                    Return "Selection Tool (Inspector Open - Right-click for commands) ◄"
                ElseIf SelectionManager.HasGeometricSelection Then
                    Return "Advanced Selection Tool - Transforms - Right click to refine ◄"
                ElseIf SelectionManager.HasSelection Then
                    Return "Selection Tool ◄"
                Else
                    Return "Advanced Selection Tool - Move Shapes"
                End If
            Case DrawingMode.CtrlSelect
                If _currentContext = InteractionContext.Inspector Then
                    Return "Lockshape Tool (Inspector Open - Right-click for commands)"
                ElseIf SelectionManager.HasGeometricSelection Then
                    Return "Lockshape - Right click to refine"
                Else
                    Return "Lockshape Tool"
                End If
            Case DrawingMode.ShiftCtrlMode
                Return "Shape Creation Tool + Adjust Shape Twist"
            Case DrawingMode.MeasureMode
                Return "Measurement Mode - Click a shape to measure"
            Case DrawingMode.MeasureSnapMode
                Return "Measuring - Snap to threads"
            Case DrawingMode.MeasureEditMode
                Return "Measuring - Edit displayed measurements"
            Case DrawingMode.AltAdjustRadius
                Return "Alt+Drag - Adjust all Bend Radii"
            Case DrawingMode.LibraryDragDrop
                Return "Ready to Draw - drag and drop shape from library"
            Case Else
                Return "Unknown Mode"
        End Select
    End Function


    ' ===== CONVENIENCE METHODS FOR TOOL QUERIES =====

    ''' <summary>
    ''' Checks if drawing operations are currently allowed.
    ''' </summary>
    ''' <returns>True if the current mode allows drawing operations</returns>
    Public Function CanDraw() As Boolean
        ' Only the exact NormalDraw mode allows drawing. ShiftSnap, DrawingAndPanning and
        ' AltAdjustRadius return False here.
        Return _currentMode = DrawingMode.NormalDraw
    End Function

    ''' <summary>
    ''' Checks if snap or resume operations are currently allowed (Shift-based modes).
    ''' Allows drawing modes that support snapping to alignment lines or resuming interrupted drawings.
    ''' </summary>
    ''' <returns>True if the current mode supports shift-based snap or resume behavior</returns>
    Public Function CanSnapOrResume() As Boolean
        ' Only ShiftSnap qualifies; ShiftCtrlMode does not.
        Return _currentMode = DrawingMode.ShiftSnap
    End Function


    ''' <summary>
    ''' Checks if vertex dragging/movement is currently allowed (Ctrl-based modes).
    ''' Vertex movement is available in Ctrl modes or when shapes are selected.
    ''' </summary>
    ''' <returns>True if the current mode allows vertex movement</returns>
    Public Function CanMoveVertex() As Boolean
        ' Any selection allows vertex movement in every mode, including the measurement modes.
        Return _currentMode = DrawingMode.CtrlMove OrElse
               SelectionManager.HasSelection
    End Function

    ''' <summary>
    ''' Checks if the current interaction state allows geometric refinement.
    ''' Geometric refinement is now available when a geometric selection exists.
    ''' </summary>
    ''' <returns>True if geometric refinement tools should be available</returns>
    Public Function CanRefineGeometricSelection() As Boolean
        ' A geometric selection outside CtrlMove or CtrlSelect returns False.
        Return (_currentMode = DrawingMode.CtrlMove OrElse _currentMode = DrawingMode.CtrlSelect) AndAlso
               SelectionManager.HasGeometricSelection
    End Function

    ' ===== DEBUG MODE HISTORY TRACKING =====

    ''' <summary>
    ''' Debug utility hook for logging the current state.
    ''' </summary>
    ''' <param name="context">The context where this debugging call was made</param>
    Public Sub DebugCurrentState(context As String)

    End Sub

End Module
