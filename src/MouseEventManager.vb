Imports System.Drawing.Drawing2D
Imports Microsoft.VisualBasic.Logging
Imports System.Security.Cryptography
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports LineBendDrawer.Shared
Imports System.Threading
Imports System.ComponentModel

Public Module MouseEventManager
    ' Singleton instances for stateful handlers
    Private ReadOnly _drawingHandler As New DrawingHandler()
    ''' <summary>
    ''' One shared instance per handler keeps state set on a press available on the later moves and
    ''' the release.
    ''' </summary>
    Private ReadOnly _marqueeHandler As New MarqueeSelectionHandler()
    Private ReadOnly _measurementHandler As New MeasurementHandler()

    Public Sub Handle_DrawingPanel_MouseDown(form As Form1, e As MouseEventArgs)
        Dim screenPoint = form.CanvasControl1.Panel.PointToClient(Cursor.Position)
        InteractionState.CurrentMouseWorldPosition = ViewManager.ScreenToWorld(screenPoint)
        InteractionState.MouseButtonsDown = ConvertMouseButtonsToState(e)
        InteractionState.MouseDownScreenPoint = screenPoint
        ' Check for Ctrl key by checking ModifierKeys directly.
        Dim isCtrlDown As Boolean = (Control.ModifierKeys And Keys.Control) = Keys.Control

        ' Ctrl+Middle must be tested before plain Middle, or the press would start panning instead
        ' of measurement. Both branches return before drag capture and handler dispatch.
        If e.Button = MouseButtons.Middle AndAlso (isCtrlDown) Then
            DrawingStateManager.EnterMeasurementMode()
            form.ShowNotification(MessageCatalog.Message.Measurement_Start, NotificationType.Info)
            Return
        ElseIf e.Button = MouseButtons.Middle Then
            PanManager.StartPanning(e.Location)
            form.CanvasControl1.Panel.Cursor = Cursors.Hand
            form.CanvasControl1.RequestFullRedraw()
            Return
        End If

        If InteractionState.DragMode = DragMode.None Then
            If e.Button = MouseButtons.Left Then
                DragInitiationHandler.CapturePotentialDragTarget(form)
            End If

            ' DragMode is checked again because CapturePotentialDragTarget can set it. When a drag
            ' target was captured, the mode handler is not called for this press.
            If InteractionState.DragMode = DragMode.None Then
                If e.Button = MouseButtons.Left Then
                    ' Store the click position in world coordinates.
                    ' This is the primary position for this click action.
                    InteractionState.AccurateClickWorldPosition = ViewManager.ScreenToWorld(screenPoint)
                End If
                GetCurrentHandler.HandleMouseDown(form, e)
                ' Update paints synchronously, so the handler's changes show before the next event
                ' arrives.
                form.CanvasControl1.Panel.Update()
            End If
        End If
    End Sub

    Public Sub Handle_DrawingPanel_MouseMove(form As Form1, e As MouseEventArgs)
        InteractionState.CurrentMouseWorldPosition = ViewManager.ScreenToWorld(e.Location)
        ' While the middle button is held, a move only pans; hover, handler and status updates are
        ' skipped.
        If InteractionState.MouseButtonsDown = MouseButtonState.Middle Then
            PanManager.UpdatePan(e.Location, form.CanvasControl1.Panel)
            Return
        ElseIf InteractionState.MouseButtonsDown = MouseButtonState.Left AndAlso InteractionState.DragMode = DragMode.None Then
            ' A drag can start here, and when it does, the hover block below is skipped for this
            ' same move.
            DragInitiationHandler.CheckAndInitiateDrag(form, e)
        End If

        If InteractionState.DragMode = DragMode.None Then ' Logic for hover state (when not dragging)
            DrawingStateManager.UpdateDrawingMode()
            HitDetection.UpdateHoverState(form.DrawingModel, InteractionState.DraggedVertex)
            GetCurrentHandler.HandleMouseMove(form, e)

            ' Update status and request redraw only if not dragging
            UpdateMouseInteractionStatus(form)
            form.CanvasControl1.RequestRedraw()
        Else ' During a drag only hover and snap follow, so a Shift snap can merge the dragged vertex
            HitDetection.UpdateHoverState(form.DrawingModel, InteractionState.DraggedVertex)
        End If
    End Sub

    Public Sub Handle_DrawingPanel_MouseUp(form As Form1, e As MouseEventArgs)
        If e.Button = MouseButtons.Middle Then
            PanManager.StopPanning()
            form.CanvasControl1.Panel.Cursor = Cursors.Default
        ElseIf InteractionState.DragMode <> DragMode.None Then ' A simple move drag (left mouse)
            DragManager.HandleDragEnd(form)
        Else
            GetCurrentHandler.HandleMouseUp(form, e)
        End If

        ' Final cleanup for all actions. The drag state is cleared by DragManager.HandleDragEnd, so
        ' a drag that this release starts (a double-click detach) keeps following the mouse.
        InteractionState.ClearMouseDownState()

        ' The mode is recomputed after the state is cleared, so the status text reflects the
        ' released state.
        DrawingStateManager.UpdateDrawingMode()
        InspectorManager.RefreshInspector(form.InspectorControl)
        form.ToolbarControl1.UpdateDrawingStatus(DrawingStateManager.DynamicStatusText)

        form.CanvasControl1.Panel.Update()
    End Sub

    ''' <summary>
    ''' Updates the application's interaction state and status bar label based on the current mouse position,
    ''' active drawing mode, and hover state. This is the central point for determining context-sensitive
    ''' behaviors like tangent snapping.
    ''' </summary>
    Private Sub UpdateMouseInteractionStatus(form As Form1)
        ' When a library shape is being dragged, do not perform any drawing-related status updates.
        ' The custom preview handles its own status text.
        If DrawingStateManager.CurrentMode = DrawingMode.LibraryDragDrop Then
            form.ToolbarControl1.UpdateDrawingStatus(DrawingStateManager.DynamicStatusText)
            Return
        End If

        ' Tangent snap data is recomputed only in the Drawing phase and is left as it is in other
        ' phases. SnapPoint is set only for a valid bridge and is not cleared on the other paths
        ' here.
        If InteractionState.Phase = InteractionPhase.Drawing Then
            ' Use the centralized logic to check for a valid snap target.
            Dim snapResult = TangentSnapLogic.GetCorrectCircleForSnap(form.DrawingModel)

            If snapResult.IsValid Then
                Dim startVertex = InteractionState.ActionableVertex
                If startVertex IsNot Nothing Then
                    Dim bridge = TangentConnectionGeometry.CalculateTangentBridge(
                    startVertex.Position, snapResult.TargetSegmentVector,
                    snapResult.LineStartPoint, snapResult.CorrectCircleCenter,
                    snapResult.CircleRadius)

                    If bridge.IsValid Then
                        ' This is a definite tangent snap.
                        ' Update the central interaction state with the calculated snap data.
                        InteractionState.TangentSnapData = New InteractionState.TangentSnapInfo() With {
                        .StartPoint = snapResult.LineStartPoint,
                        .EndPoint = bridge.IncomingLineContactPoint
                    }
                        InteractionState.SnapPoint = bridge.IncomingLineContactPoint
                    Else
                        InteractionState.TangentSnapData = Nothing
                    End If
                Else
                    InteractionState.TangentSnapData = Nothing
                End If
            Else
                InteractionState.TangentSnapData = Nothing
            End If
        End If

        ' If we are in a drawing operation, restart the timer to request a debounced inspector refresh.
        If InteractionState.Phase = InteractionPhase.Drawing Then
            ' Stopping and restarting resets the interval, so the refresh fires only after the
            ' mouse stays still for a full interval.
            form.inspectorUpdateTimer.Stop()
            form.inspectorUpdateTimer.Start()
        End If

        ' Always update the status bar text with the definitive state.
        StatusManager.UpdateStatusBar(form)
        form.ToolbarControl1.UpdateDrawingStatus(DrawingStateManager.DynamicStatusText)
    End Sub
    ''' <summary>
    ''' Gets the appropriate mouse handler based on the drawing mode.
    ''' </summary>
    Private Function GetCurrentHandler() As IMouseInteractionHandler
        Select Case DrawingStateManager.CurrentMode
            Case DrawingMode.NormalDraw, DrawingMode.NormalRightClick, DrawingMode.ShiftSnap, DrawingMode.AltAdjustRadius,
                 DrawingMode.CtrlMove, DrawingMode.CtrlSelect
                Return _drawingHandler
            Case DrawingMode.ShiftCtrlMode
                Return _marqueeHandler
            Case DrawingMode.MeasureMode, DrawingMode.MeasureSnapMode,
                 DrawingMode.MeasureEditMode
                Return _measurementHandler
            ' Modes not listed fall back to the drawing handler.
            Case Else
                Return _drawingHandler
        End Select
    End Function

    Public Sub HandleRadiusAdjustTick(form As Form1)
        ' Delegate the tick handling to the drawing handler,
        ' the only handler that supports radius adjustment.
        _drawingHandler.HandleRadiusAdjustTick(form)
    End Sub

    ''' <summary>
    ''' Snaps the direction from cornerPoint to the mouse to the nearest multiple of 45 degrees,
    ''' then projects the mouse onto that direction so the length still follows the mouse. Example:
    ''' corner (0,0) and mouse (10,8) give about 38.7 degrees, which rounds to 45; the projection is
    ''' (10+8)*0.707 = 12.73, so the result is about (9,9).
    ''' </summary>
    Public Function ConstrainToProjectedSnapAngles(
    cornerPoint As PointF,
    previousPoint As PointF?,
    currentMousePoint As PointF
) As PointF

        Dim dx As Single = currentMousePoint.X - cornerPoint.X

        ' Snap angle to 0, 45, 90, etc. degrees
        Dim rawAngle As Double = Math.Atan2(currentMousePoint.Y - cornerPoint.Y, dx)
        ' Math.Round uses banker's rounding, so an angle exactly halfway between two snap
        ' directions goes to the even multiple of 45 degrees. The snapped direction is always
        ' within 22.5 degrees of the mouse direction, so the projection below is never negative,
        ' and a mouse on the corner returns the corner.
        Dim snapAngle As Double = Math.Round(rawAngle / (Math.PI / 4)) * (Math.PI / 4)

        ' Direction unit vector
        Dim directionUnit As New PointF(CSng(Math.Cos(snapAngle)), CSng(Math.Sin(snapAngle)))

        ' Vector from corner to actual mouse point
        Dim fromCornerToMouse As New PointF(
        currentMousePoint.X - cornerPoint.X,
        currentMousePoint.Y - cornerPoint.Y
    )

        ' Project onto snapped direction
        Dim projectionLength As Single =
        (fromCornerToMouse.X * directionUnit.X + fromCornerToMouse.Y * directionUnit.Y)

        Return New PointF(
        cornerPoint.X + projectionLength * directionUnit.X,
        cornerPoint.Y + projectionLength * directionUnit.Y
    )
    End Function

    ''' <summary>
    ''' Converts System.Windows.Forms.MouseEventArgs to MouseButtonState.
    ''' </summary>
    Private Function ConvertMouseButtonsToState(e As MouseEventArgs) As MouseButtonState
        ' Select Case compares the whole flag value, so chorded buttons such as Left+Right map to
        ' None.
        Select Case e.Button
            Case MouseButtons.Left
                Return MouseButtonState.Left
            Case MouseButtons.Right
                Return MouseButtonState.Right
            Case MouseButtons.Middle
                Return MouseButtonState.Middle
            Case Else
                Return MouseButtonState.None
        End Select
    End Function
End Module
''' <summary>
''' Handles mouse interactions specific to drawing new shapes and bends.
''' </summary>
Public Class DrawingHandler
    Implements IMouseInteractionHandler

    Private _constraintType As DrawingConstraintType = DrawingConstraintType.None
    Private _originalRadius As Single? = Nothing
    Private _adjustmentStep As Single = 0.0F ' Store the step used by the radius adjustment
    Public Sub HandleMouseDown(form As Form1, e As MouseEventArgs) Implements IMouseInteractionHandler.HandleMouseDown
        _constraintType = DrawingConstraintType.None ' Reset at the beginning

        If DrawingStateManager.CurrentMode = DrawingMode.AltAdjustRadius Then
            ' The radius is captured before the first step so that the release can register one
            ' undoable change from this value. With no active vertices it stays Nothing, and no
            ' undo entry is made.
            _originalRadius = Nothing
            ' Start an Alt-based radius adjustment
            If form.DrawingModel.ActiveVertices.Count > 0 Then
                _originalRadius = form.DrawingModel.ActiveVertices.Last().BendRadius
            End If

            _constraintType = DrawingConstraintType.RadiusAdjust
            ' Left-click decreases, Right-click increases.
            _adjustmentStep = If(e.Button = MouseButtons.Right, 1.0F, -1.0F)

            ' Perform the initial click
            HandleRadiusAdjustment(form, _adjustmentStep)

            ' Start timers for continuous adjustment
            form.stepperTimer.Start()
            Return

        ElseIf e.Button = MouseButtons.Right Then
            DrawingStateManager.SetRightClickMode()
        End If
    End Sub

    Public Sub HandleMouseMove(form As Form1, e As MouseEventArgs) Implements IMouseInteractionHandler.HandleMouseMove
        If Not DrawingConstraintTypeHelper.IsRadiusAdjust(_constraintType) Then _constraintType = DrawingConstraintType.None ' Re-evaluate constraints on every move, except during a radius adjustment

        ' Grid snapping happens before the angle constraint. The constraint therefore projects
        ' from a grid point, and its result may be off the grid.
        Dim currentPosition As PointF = ViewManager.GetSnapToGridPoint(ViewManager.ScreenToWorld(e.Location))

        ' Apply angle constraint if active
        If InteractionState.Phase = InteractionPhase.Drawing AndAlso (Control.ModifierKeys And Keys.Control) = Keys.Control Then
            Dim constrainedPosition = GetConstrainedPreviewPosition(form.DrawingModel.ActiveVertices, currentPosition)
            InteractionState.CurrentMouseWorldPosition = constrainedPosition
            ' FinalizeRightClickAdjustment uses this as its second choice on release.
            InteractionState.ConstrainedPreviewPosition = constrainedPosition
            _constraintType = DrawingConstraintType.AngleConstrained
        Else
            InteractionState.CurrentMouseWorldPosition = currentPosition
            ' This is cleared when Ctrl is not held, so that a release does not reuse a stale
            ' constrained point.
            InteractionState.ConstrainedPreviewPosition = Nothing
        End If

        HitDetection.UpdateHoverState(form.DrawingModel, Nothing)
    End Sub

    Public Sub HandleMouseUp(form As Form1, e As MouseEventArgs) Implements IMouseInteractionHandler.HandleMouseUp
        Dim wasRadiusAdjust As Boolean = DrawingConstraintTypeHelper.IsRadiusAdjust(_constraintType)
        If wasRadiusAdjust Then
            FinalizeRadiusAdjustment(form)
        End If

        If e.Button = MouseButtons.Left AndAlso Not wasRadiusAdjust Then
            FinalizeRightClickAdjustment(form, e)
        ElseIf e.Button = MouseButtons.Right Then
            ClickManager.HandleRightClick(form)
        End If

        ' Right-click mode is cleared only after HandleRightClick has run, so that call still sees
        ' it.
        If e.Button = MouseButtons.Right Then
            DrawingStateManager.ClearRightClickMode()
        End If
        ' This is cleared so that the next click cannot fall back to this press's position.
        InteractionState.AccurateClickWorldPosition = Nothing ' Clear the stored click position
        InteractionState.ConstrainedPreviewPosition = Nothing ' Clear constrained preview on mouse up
    End Sub
    ''' <summary>
    ''' Handles the timer tick for radius adjustment initiated by AltMove.
    ''' </summary>
    Public Sub HandleRadiusAdjustTick(form As Form1)
        ' Ticks that arrive after FinalizeRadiusAdjustment has reset the constraint type do
        ' nothing.
        If DrawingConstraintTypeHelper.IsRadiusAdjust(_constraintType) Then
            HandleRadiusAdjustment(form, _adjustmentStep)
        End If
    End Sub
    ''' <summary>
    ''' Handles the completion of a drawing click.
    ''' </summary>
    Private Sub FinalizeRightClickAdjustment(form As Form1, e As MouseEventArgs)
        Dim clickPosition As PointF
        If Not DrawingConstraintTypeHelper.IsRadiusAdjust(_constraintType) Then
            ' Priority 1: Use snapped point if available (e.g., from shift-snap).
            If InteractionState.SnapPoint.HasValue Then
                clickPosition = InteractionState.SnapPoint.Value
                ' Priority 2: Use constrained preview position (e.g., from angle constraint).
            ElseIf InteractionState.ConstrainedPreviewPosition.HasValue Then
                clickPosition = InteractionState.ConstrainedPreviewPosition.Value
                ' Priority 3: Use the click position stored on mouse down, snapped to grid.
            ElseIf InteractionState.AccurateClickWorldPosition.HasValue Then
                clickPosition = ViewManager.GetSnapToGridPoint(InteractionState.AccurateClickWorldPosition.Value)
                ' Priority 4: Fallback to the current mouse position, snapped to grid.
            Else
                clickPosition = ViewManager.GetSnapToGridPoint(InteractionState.CurrentMouseWorldPosition)
            End If

            ' Set the current mouse world position to the one used for the click, so other operations
            ' that happen immediately after (like adding an action point) use the correct value.
            InteractionState.CurrentMouseWorldPosition = clickPosition

            ' Record the point for the cross overlay if it's enabled.
            If form.ToolbarControl1.ShowClickCross AndAlso (InteractionState.Phase = InteractionPhase.Drawing OrElse InteractionState.CurrentDrawingPhase = DrawingPhase.WaitingForFirstPoint) Then
                ' Cross points are recorded only while drawing or while choosing the start point.
                form.DrawingModel.AddClickPoint(clickPosition)
            End If
        End If
        ' ClickHandler now determines phase and performs actions
        ClickManager.HandleLeftClick(form)
    End Sub

    ''' <summary>
    ''' Adjusts the radius by the given step, used by the initial click and the timer tick.
    ''' </summary>
    Private Sub HandleRadiusAdjustment(form As Form1, stepValue As Single)
        Dim newValue = form.ToolbarControl1.RadiusValue + CDec(stepValue)
        ' The toolbar value is clamped to [-500, 500]; for example, 499.5 plus a step of 1 gives
        ' 500. The vertex is changed only in the Drawing phase with at least one active vertex;
        ' otherwise only the toolbar value moves.
        If newValue > 500 Then newValue = 500
        If newValue < -500 Then newValue = -500
        form.ToolbarControl1.RadiusValue = newValue

        If InteractionState.Phase = InteractionPhase.Drawing AndAlso form.DrawingModel.ActiveVertices.Count > 0 Then
            Dim v = form.DrawingModel.ActiveVertices.Last()
            v.BendRadius = CSng(newValue)
            form.DrawingModel.UpdateBendConnections(v)
            form.CanvasControl1.Panel.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Handles the completion of a radius adjustment.
    ''' </summary>
    Private Sub FinalizeRadiusAdjustment(form As Form1)
        ' The timer stops first so that no late tick changes the radius after the undo values are
        ' read.
        form.stepperTimer.Stop()
        If _originalRadius.HasValue AndAlso form.DrawingModel.ActiveVertices.Count > 0 Then
            Dim v = form.DrawingModel.ActiveVertices.Last()
            Dim newRadius = v.BendRadius
            Dim originalValue = _originalRadius.Value

            ' Set the state to the original for the command constructor.
            v.BendRadius = originalValue

            ' If the value actually changed, create and execute the command to register it for undo.
            If Math.Abs(newRadius - originalValue) > 0.01F Then
                UndoManager.RegisterAndExecute(New ChangePropertyCommand(v, My.Resources.PropertyName_BendRadius, originalValue, newRadius, form.DrawingModel))
            End If
        End If
        _originalRadius = Nothing
        _constraintType = DrawingConstraintType.None
        _adjustmentStep = 0.0F
    End Sub

    ''' <summary>
    ''' Returns the mouse position unchanged when there are no active vertices. With one vertex, the
    ''' constraint pivots on that vertex. With more, the path is traced with its bends, and the end
    ''' of the last bend becomes the pivot.
    ''' </summary>
    Private Function GetConstrainedPreviewPosition(activeVertices As IReadOnlyList(Of Vertex), currentMousePosition As PointF) As PointF
        If activeVertices.Count > 0 Then
            Dim cornerPoint As PointF

            ' If there is only one vertex, the "corner" is the vertex itself.
            ' The angle constraint is applied around this starting point.
            If activeVertices.Count < 2 Then
                cornerPoint = activeVertices.Last.Position
            Else
                ' If there are two or more vertices, find the path corner (the most recent actual bend).
                Using fullConnectionPath As New GraphicsPath()
                    Dim currentCornerPoint As PointF = activeVertices.First.Position

                    For i As Integer = 1 To activeVertices.Count - 1
                        Dim previousVertex As Vertex = activeVertices(i - 1)
                        Dim currentVertex As Vertex = activeVertices(i)

                        ' The last point in the path is a special case: it's the incoming line's start, which should not create a bend.
                        ' For all other points, create the bend to advance the corner.
                        Dim nextVertexForBend As Vertex
                        ' The final active vertex bends toward the mouse, which is wrapped as a
                        ' zero-radius vertex.
                        If i = activeVertices.Count - 1 Then
                            ' The last point in the path should not create a bend, as the next point is just the start of the incoming line.
                            nextVertexForBend = New Vertex(currentMousePosition, 0F)
                        Else
                            ' This is an intermediate vertex, so use the actual next one to create and measure the bend.
                            nextVertexForBend = activeVertices(i + 1)
                        End If
                        currentCornerPoint = PathBuilder_Helpers.AddLineWithBendGeometry(fullConnectionPath, currentCornerPoint, previousVertex, currentVertex, nextVertexForBend)
                    Next
                    cornerPoint = currentCornerPoint
                End Using
            End If

            ' Apply the angle constraint around the corner point.
            Return MouseEventManager.ConstrainToProjectedSnapAngles(cornerPoint, Nothing, currentMousePosition)
        End If
        Return currentMousePosition
    End Function

End Class

''' <summary>
''' Handles mouse interactions for marquee selection using the ShiftCtrl+Move shortcut.
''' </summary>
Public Class MarqueeSelectionHandler
    Implements IMouseInteractionHandler

    Public Sub HandleMouseDown(form As Form1, e As MouseEventArgs) Implements IMouseInteractionHandler.HandleMouseDown
        If e.Button = MouseButtons.Left Then
            ' Set the start point in world coordinates
            InteractionState.SelectionRectangleStartPoint = InteractionState.CurrentMouseWorldPosition
            ' Transition to selecting marquee phase
            InteractionState.Phase = InteractionPhase.SelectingMarquee
        End If
    End Sub

    Public Sub HandleMouseMove(form As Form1, e As MouseEventArgs) Implements IMouseInteractionHandler.HandleMouseMove
        If InteractionState.Phase = InteractionPhase.SelectingMarquee Then
            ' Update the selection rectangle in world coordinates
            Dim startWorld = InteractionState.SelectionRectangleStartPoint
            Dim currentWorld = InteractionState.CurrentMouseWorldPosition
            ' The rectangle is normalised so that width and height are non-negative in any drag
            ' direction. Example: start (10,20) and current (4,25) give X 4, Y 20, W 6, H 5.
            InteractionState.SelectionRectangle = New RectangleF(
            Math.Min(startWorld.X, currentWorld.X),
            Math.Min(startWorld.Y, currentWorld.Y),
            Math.Abs(startWorld.X - currentWorld.X),
            Math.Abs(startWorld.Y - currentWorld.Y))
        End If
    End Sub

    Public Sub HandleMouseUp(form As Form1, e As MouseEventArgs) Implements IMouseInteractionHandler.HandleMouseUp
        ' The phase returns to Idle on any button release.
        InteractionState.Phase = InteractionPhase.Idle
        If InteractionState.SelectionRectangle.HasValue Then
            Dim worldRect = InteractionState.SelectionRectangle.Value
            ' Both sides must exceed one world unit, so a click or a purely horizontal or vertical
            ' drag selects nothing.
            If worldRect.Width > 1.0F AndAlso worldRect.Height > 1.0F Then
                ' Valid selection: Convert world rectangle to geometric selection state
                SelectionManager.SelectGeometricRegion(InteractionState.SelectionRectangle.Value, form.DrawingModel)
                selectionpivot.UpdateSelectionPivot(form)
            End If
        End If
        ' Clear the selection rectangle
        InteractionState.SelectionRectangle = Nothing
    End Sub
End Class
''' <summary>
''' Handles mouse interactions for measurement tools.
''' </summary>
Public Class MeasurementHandler
    Implements IMouseInteractionHandler

    Private _isDraggingGhostPoint As Boolean = False

    Public Sub HandleMouseDown(form As Form1, e As MouseEventArgs) Implements IMouseInteractionHandler.HandleMouseDown
        _isDraggingGhostPoint = False
        If DrawingStateManager.CurrentMode = DrawingMode.MeasureEditMode Then
            ' The hit test needs a Graphics, which Using disposes.
            Using g As Graphics = form.CanvasControl1.Panel.CreateGraphics()
                If MeasurementMouseHandler_Core.HandleLabelDragStart(InteractionState.CurrentMouseWorldPosition, g) Then
                    _isDraggingGhostPoint = True
                End If
            End Using
        End If
    End Sub

    Public Sub HandleMouseMove(form As Form1, e As MouseEventArgs) Implements IMouseInteractionHandler.HandleMouseMove
        Using g As Graphics = form.CanvasControl1.Panel.CreateGraphics()
            ' A drag starts on the first move after a press on a measurement, not on the press
            ' itself, so a click without movement never starts one.
            If _isDraggingGhostPoint AndAlso Not MeasurementMouseHandler_Core.IsDragging Then
                MeasurementMouseHandler_Core.BeginPendingLabelDrag(form)
            End If
            MeasurementMouseHandler_Core.HandleLabelDrag(InteractionState.CurrentMouseWorldPosition, g)
        End Using
    End Sub

    Public Sub HandleMouseUp(form As Form1, e As MouseEventArgs) Implements IMouseInteractionHandler.HandleMouseUp
        ' A release after pressing on a measurement skips click and right-click handling.
        If Not _isDraggingGhostPoint Then
            If e.Button = MouseButtons.Left Then
                HandleMeasurementClick(form)
            ElseIf e.Button = MouseButtons.Right Then
                ' A right click that the tool does not consume exits measurement mode.
                If Not MeasurementMouseHandler_Core.HandleMouseDownOnLabel(form, InteractionState.CurrentMouseWorldPosition, e.Location) Then
                    DrawingStateManager.ExitMeasurementMode()
                    form.ShowNotification(MessageCatalog.Message.Measurement_Stop, NotificationType.Info)
                End If
            End If
        End If
        ' EndDragging is called on every release, dragged or not.
        MeasurementMouseHandler_Core.HandleLabelDragEnd(InteractionState.CurrentMouseWorldPosition)
        _isDraggingGhostPoint = False
    End Sub

    Private Sub HandleMeasurementClick(form As Form1)
        Dim worldPoint = InteractionState.CurrentMouseWorldPosition
        Dim hoveredVertex As Vertex = Nothing
        ' The snapped point and hovered vertex are used only in snap mode with a snap point;
        ' otherwise the raw position is used with no vertex.
        If DrawingStateManager.CurrentMode = DrawingMode.MeasureSnapMode AndAlso InteractionState.SnapPoint.HasValue Then
            worldPoint = InteractionState.SnapPoint.Value
            hoveredVertex = InteractionState.HoveredVertex
        End If
        MeasurementTool_Core.HandleMeasurementClick(worldPoint, hoveredVertex)
    End Sub
End Class
''' <summary>
''' Handles mouse interactions for panning the view.
''' </summary>
Public Class PanHandler
    Implements IMouseInteractionHandler

    Public Sub HandleMouseDown(form As Form1, e As MouseEventArgs) Implements IMouseInteractionHandler.HandleMouseDown
        If e.Button = MouseButtons.Middle Then
            PanManager.StartPanning(e.Location)
            form.CanvasControl1.Panel.Cursor = Cursors.Hand
        End If
    End Sub

    Public Sub HandleMouseMove(form As Form1, e As MouseEventArgs) Implements IMouseInteractionHandler.HandleMouseMove
        PanManager.UpdatePan(e.Location, form.CanvasControl1.Panel)

    End Sub

    Public Sub HandleMouseUp(form As Form1, e As MouseEventArgs) Implements IMouseInteractionHandler.HandleMouseUp
        PanManager.StopPanning()
        form.CanvasControl1.Panel.Cursor = Cursors.Default
    End Sub
End Class
