''' <summary>
''' Module-level state is shared by every form and persists between clicks.
''' </summary>
Public Module ClickManager

    ' Double-click detection constants
    Private Const DoubleClickTimeMs As Integer = 500
    Private _lastClickTime As DateTime = DateTime.MinValue
    Private _lastClickedVertex As Vertex = Nothing

    Public Sub HandleLeftClick(form As Form1)
        ' Check for double-click on vertex
        Dim vertexUnderMouse = HitDetection.FindVertexAtPoint(form.DrawingModel)
        Dim currentTime = DateTime.Now

        If vertexUnderMouse IsNot Nothing AndAlso vertexUnderMouse Is _lastClickedVertex Then
            Dim timeDiff = (currentTime - _lastClickTime).TotalMilliseconds
            ' The second click of a pair skips the single-click handler, while the first click has
            ' already run through it.
            If timeDiff < DoubleClickTimeMs Then
                ' With nothing selected, the first click of the pair started a line on the vertex;
                ' that line and its undo step are dropped.
                If InteractionState.Phase = InteractionPhase.Drawing AndAlso form.DrawingModel.ActiveVertices.Count = 1 Then
                    form.DrawingModel.DiscardActiveLine()
                    UndoManager.DiscardActiveLine()
                    InteractionState.Phase = InteractionPhase.Idle
                    InteractionState.CurrentDrawingPhase = DrawingPhase.WaitingForFirstPoint
                End If
                ' Double-click detected on vertex - detach or split directly
                HandleVertexDoubleClick(form, vertexUnderMouse)
                ' The reset makes a third quick click start a new pair instead of firing another
                ' double-click.
                _lastClickTime = DateTime.MinValue
                _lastClickedVertex = Nothing
                Return
            End If
        End If

        ' Track this click for double-click detection
        _lastClickTime = currentTime
        ' A click on empty space stores Nothing, which can never match because of the IsNot
        ' Nothing check above.
        _lastClickedVertex = vertexUnderMouse

        ' Normal single-click handling
        Dim handler = DetermineClickHandler(form)
        handler.HandleLeftClick(form)
    End Sub

    Public Sub HandleRightClick(form As Form1)
        Dim handler = DetermineClickHandler(form)
        handler.HandleRightClick(form)
    End Sub

    Private Sub HandleVertexDoubleClick(form As Form1, vertex As Vertex)
        ' Double-click on vertex detaches or splits at the vertex
        Dim analysis = DetachLogic.AnalyzeDetachOptions(form.DrawingModel, vertex, Nothing)

        ' Any other preferred action makes a double-click do nothing.
        Select Case analysis.PreferredAction
            Case DetachActionKind.Detach
                ' Direct detach without menu - find the other shape to detach from
                Dim otherShape = HitTestManager.FindClosestSegmentToPointAtJunction(form.DrawingModel, vertex, InteractionState.CurrentMouseWorldPosition)
                ' When no shape is found near the mouse, nothing is detached and no notification
                ' is shown.
                If otherShape IsNot Nothing Then
                    DetachLogic.ExecuteDetachAndMove(form, vertex, otherShape)
                    form.ShowNotification(MouseNotifications.Instance.DragPointBetweenShapesToJoin, NotificationType.Success)
                End If

            Case DetachActionKind.Split
                ' Direct split at the segment the user is hovering over
                Dim shapeToSplit = analysis.ConnectedShapes.FirstOrDefault()
                If shapeToSplit IsNot Nothing Then
                    ' Find the segment the user is actually hovering over
                    Dim closestSegment = HitTestManager.FindClosestSegmentAtJunction(form.DrawingModel, vertex, InteractionState.CurrentMouseWorldPosition)
                    If closestSegment IsNot Nothing Then
                        DetachLogic.ExecuteSplitAndMove(form, shapeToSplit, vertex, closestSegment)
                        InspectorManager.RefreshInspector(form.InspectorControl)
                        form.ShowNotification(MouseNotifications.Instance.ShapeSplitByDeletingPoint, NotificationType.Success)
                    End If
                End If

        End Select
    End Sub

    ''' <summary>
    ''' The checks run in priority order and the first match wins, so reordering them changes what a
    ''' click does. Each call returns a fresh handler instance.
    ''' </summary>
    Private Function DetermineClickHandler(form As Form1) As IClickHandler
        ' Check independent bend placement mode first
        If InteractionState.Phase = InteractionPhase.PlacingIndependentBend Then
            Return New IndependentBendClickHandler()
        End If

        ' Check for ctrl+click bend creation during fillet preview
        Dim ctrlPressed = (Control.ModifierKeys And Keys.Control) = Keys.Control
        If SimpleShapeCloser.HasValidClosingGeometry AndAlso ctrlPressed AndAlso InteractionState.Phase = InteractionPhase.Drawing Then
            Return New TangentSnapClickHandler()
        End If

        ' Check for tangent snap active (legacy handling)
        If InteractionState.TangentSnapData.HasValue Then
            Return New TangentSnapClickHandler()
        End If

        ' Get context for other checks
        Dim context = DrawingStateManager.CurrentContext
        Dim shiftPressed = (Control.ModifierKeys And Keys.Shift) = Keys.Shift

        ' Check for geometric selection refinement (smart geometry cycling - left click only)
        If DrawingStateManager.CanRefineGeometricSelection() Then
            Return New GeometricSelectionRefinementHandler()
        End If

        ' Check for component context menu (hovering over vertex/segment + shift)
        If InteractionState.HoveredComponent IsNot Nothing AndAlso shiftPressed Then
            Return New ComponentContextMenuClickHandler()
        End If

        ' Check for shift snap (inbound segment detection) mode - mutually exclusive
        Select Case DrawingStateManager.CurrentMode
            Case DrawingMode.ShiftSnap
                Return New ShiftSnapClickHandler()
            ' A no-op handler swallows the click so it does not fall through to drawing.
            Case DrawingMode.AltAdjustRadius
                ' Disabled - tangent distance adjustment is now done in inspector
                Return New NoOpClickHandler()
        End Select

        ' Check for Ctrl interaction modes (CtrlMove or CtrlSelect)
        ' CtrlSelect can also use regular draw handler when in drawing phase
        If DrawingStateManager.CurrentMode = DrawingMode.CtrlMove OrElse DrawingStateManager.CurrentMode = DrawingMode.CtrlSelect Then
            ' During an active drawing, Ctrl modes keep placing points instead of selecting.
            If InteractionState.Phase = InteractionPhase.Drawing Then
                ' If drawing is in progress, return the drawing handler
                Return New NormalDrawClickHandler()
            Else
                Return New SelectionClickHandler()
            End If
        End If

        ' Default to natural drawing (normal state with no special modes active)
        Return New NormalDrawClickHandler()
    End Function


End Module
