''' <summary>
''' Handles hovering over and dragging measurement labels.
''' </summary>
Friend Module MeasurementLabelDrag
    ''' <summary>
    ''' Mouse position when drag started (world coordinates)
    ''' </summary>
    Private _dragStartMousePosition As PointF
    ''' <summary>
    ''' Text offset from mouse when drag started (world coordinates)
    ''' This maintains the relative position between click and text center
    ''' </summary>
    Private _dragTextOffset As PointF
    ''' <summary>
    ''' The display mode being applied during drag
    ''' </summary>
    Friend Property DraggedMeasurementDisplayMode As MeasurementDisplayMode
    Private _dragPhase As LabelDragPhase = LabelDragPhase.Idle
    Private _draggedMeasurement As ClickMeasurement? = Nothing
    Private _originalMeasurement As ClickMeasurement? = Nothing
    ''' <summary>
    ''' Gets the ID of the measurement currently being dragged, or Nothing if no drag operation.
    ''' Exposes minimal drag state for editing commands (e.g., shift-key offset gizmos).
    ''' </summary>
    Public ReadOnly Property DraggedMeasurementId As Guid?
        Get
            If _dragPhase = LabelDragPhase.Dragging AndAlso _draggedMeasurement.HasValue Then
                Return _draggedMeasurement.Value.Id
            End If
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property IsDragging As Boolean
        Get
            Return _dragPhase = LabelDragPhase.Dragging
        End Get
    End Property

    ''' <summary>
    ''' Handle mouse down for measurement label dragging using existing RenderData
    ''' </summary>
    Public Function HandleMouseDown(worldPos As PointF, g As Graphics) As Boolean
        ' Reset any previous drag state
        _dragPhase = LabelDragPhase.Idle
        ' Earlier drag state is dropped before the hit test, so a press away from any label leaves
        ' the module idle.
        _draggedMeasurement = Nothing
        _originalMeasurement = Nothing

        Dim hitMeasurement = HitTestMeasurementLabel(worldPos, g)
        If hitMeasurement.HasValue Then
            StartLabelDrag(hitMeasurement.Value, worldPos, g)
            ' Returning True tells the caller a label took the press; False lets other handlers
            ' use it.
            Return True  ' Consume the event
        End If

        Return False  ' Let other handlers try
    End Function
    ''' <summary>
    ''' Handle mouse move using existing RenderData
    ''' </summary>
    Public Sub HandleMouseMove(worldPos As PointF, g As Graphics)
        If _dragPhase = LabelDragPhase.Dragging AndAlso _draggedMeasurement.HasValue Then
            UpdateLabelDrag(worldPos)
        Else
            UpdateHoverState(worldPos, g)
        End If
    End Sub

    ''' <summary>
    ''' Handle mouse up
    ''' </summary>
    Public Sub HandleMouseUp(worldPos As PointF)
        If _dragPhase = LabelDragPhase.Dragging AndAlso _draggedMeasurement.HasValue Then
            EndLabelDrag(worldPos)
        End If
    End Sub

    ''' <summary>
    ''' Begin dragging a measurement label
    ''' </summary>
    Private Sub StartLabelDrag(measurement As ClickMeasurement, worldMousePos As PointF, g As Graphics)
        ' Store the drag state
        _dragPhase = LabelDragPhase.Dragging
        _draggedMeasurement = measurement
        _dragStartMousePosition = worldMousePos

        _originalMeasurement = measurement

        ' CALCULATE AND STORE TEXT OFFSET
        ' The offset represents the distance from the mouse to the current text center
        Dim currentTextPos = MeasurementToolRenderer.GetPositionedMeasurementInfo(g, measurement).ActualTextPosition
        ' The grab offset keeps the label from jumping under the cursor. For a mouse at (105,52)
        ' and a label centre at (100,50) the offset is (5,2). A later mouse at (120,60) puts the
        ' label at (115,58).
        _dragTextOffset = New PointF(
        worldMousePos.X - currentTextPos.X,
        worldMousePos.Y - currentTextPos.Y
    )

        ' Capture initial display mode from the measurement
        DraggedMeasurementDisplayMode = measurement.DisplayMode

    End Sub
    ''' <summary>
    ''' Update label position during drag
    ''' </summary>
    Private Sub UpdateLabelDrag(value As PointF)
        If Not _draggedMeasurement.HasValue Then Return

        Dim measurement = _draggedMeasurement.Value

        ' Calculate where the text center should be (new mouse position minus stored offset)
        Dim newTextPosition = New PointF(value.X - _dragTextOffset.X, value.Y - _dragTextOffset.Y)
        ' ClickMeasurement is a structure (it is used as Nullable), so measurement is a copy. The
        ' change must be written back both to storage and to _draggedMeasurement.
        measurement.CustomLabelPosition = newTextPosition

        ' Update in global storage for visual feedback
        MeasurementTool_Core.UpdateMeasurement(measurement.Id, measurement)

        ' Update local cache for next frame
        _draggedMeasurement = measurement
    End Sub


    Private Sub EndLabelDrag(worldPos As PointF)

        ' An inconsistent state ends the drag without touching storage or registering a command.
        If Not _draggedMeasurement.HasValue OrElse Not _originalMeasurement.HasValue Then

            _dragPhase = LabelDragPhase.Idle
            _draggedMeasurement = Nothing
            _originalMeasurement = Nothing
            Return
        End If

        ' Get the final modified measurement from cache  
        Dim modifiedMeasurement = _draggedMeasurement.Value

        ' Apply display mode BEFORE creating the command
        ' This ensures the command captures the correct NewDisplayMode
        modifiedMeasurement.DisplayMode = DraggedMeasurementDisplayMode

        ' Set final position AFTER display mode is set
        modifiedMeasurement.CustomLabelPosition = GetFinalMeasurementPosition(modifiedMeasurement, worldPos,
                                                     modifiedMeasurement.DisplayMode)

        ' The text is the absolute value to one decimal place. For example, DeltaX -12.34 gives
        ' "12.3".
        Select Case modifiedMeasurement.DisplayMode
            Case MeasurementDisplayMode.HorizontalDimension
                modifiedMeasurement.DisplayText = $"{Math.Abs(modifiedMeasurement.DeltaX):F1}"
            Case MeasurementDisplayMode.VerticalDimension
                modifiedMeasurement.DisplayText = $"{Math.Abs(modifiedMeasurement.DeltaY):F1}"
            Case Else
                modifiedMeasurement.DisplayText = $"{modifiedMeasurement.Distance:F1}"
        End Select

        ' Restore the original measurement in global storage
        MeasurementTool_Core.UpdateMeasurement(_originalMeasurement.Value.Id, _originalMeasurement.Value)

        ' Create and execute a label move command for undo support
        Dim moveCommand = New UpdateMeasurementCommand(_originalMeasurement.Value, modifiedMeasurement)
        ' The drag state is cleared only after the command is registered.
        UndoManager.RegisterAndExecute(moveCommand)

        ' Clear the drag state
        _dragPhase = LabelDragPhase.Idle
        _draggedMeasurement = Nothing
        _originalMeasurement = Nothing

    End Sub
    ''' <summary>
    ''' Update hover state when not dragging
    ''' </summary>
    Private Sub UpdateHoverState(worldPos As PointF, g As Graphics)
        Dim hitMeasurement = HitTestMeasurementLabel(worldPos, g)

        ' The loop walks a copy, so UpdateMeasurement calls inside it do not act on the sequence
        ' being enumerated.
        Dim allMeasurements = MeasurementTool_Core.AllMeasurements.ToList()
        For Each m In allMeasurements
            ' Only the closest label under the cursor is Hovered; all others return to Normal.
            Dim desiredState = If(hitMeasurement.HasValue AndAlso hitMeasurement.Value.Id = m.Id, MeasurementInteractionState.Hovered, MeasurementInteractionState.Normal)

            ' Storage is written only on a state change, not on every mouse move.
            If m.Interaction <> desiredState Then
                Dim Updated = m
                Updated.Interaction = desiredState
                MeasurementTool_Core.UpdateMeasurement(m.Id, Updated)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Hit test against measurement label positions
    ''' </summary>
    Public Function HitTestMeasurementLabel(worldPos As PointF, g As Graphics) As ClickMeasurement?
        Dim hitLabels As New List(Of Tuple(Of ClickMeasurement, Single))()

        ' Convert mouse to screen coordinates for hit testing
        Dim mouseScreen = ViewManager.WorldToScreen(worldPos)
        ' The distance is measured in screen pixels, so the 15-pixel grab radius stays the same at
        ' every zoom.
        Const HitRadius As Single = 15

        ' Use existing RenderData instead of recalculating!
        For Each m In MeasurementTool_Core.VisibleMeasurements
            ' Convert text position to screen coordinates
            Dim textScreen = ViewManager.WorldToScreen(MeasurementToolRenderer.GetPositionedMeasurementInfo(g, m).ActualTextPosition)

            Dim dx = textScreen.X - mouseScreen.X
            Dim dy = textScreen.Y - mouseScreen.Y
            Dim distance = CSng(Math.Sqrt(dx * dx + dy * dy))

            If distance <= HitRadius Then
                hitLabels.Add(Tuple.Create(m, distance))
            End If
        Next

        If hitLabels.Count = 0 Then Return Nothing

        ' When labels overlap, the nearest centre wins. On equal distances, OrderBy keeps the
        ' first one in VisibleMeasurements order.
        Dim closestHit = hitLabels.OrderBy(Function(h) h.Item2).First()
        Return closestHit.Item1
    End Function


    Public Function GetMeasurementLabelPosition(measurement As ClickMeasurement) As PointF
        ' Check for custom position first
        If measurement.CustomLabelPosition.HasValue Then
            Return measurement.CustomLabelPosition.Value
        End If

        ' Default position for all measurements - perpendicular offset from midpoint
        Return CalculateDefaultLabelPosition(measurement)
    End Function

    Private Function CalculateDefaultLabelPosition(measurement As ClickMeasurement) As PointF
        Dim midpoint = New PointF(
        (measurement.StartPoint.X + measurement.EndPoint.X) / 2,
        (measurement.StartPoint.Y + measurement.EndPoint.Y) / 2
    )

        ' Get perpendicular offset for ALL orientations (including horizontal/vertical)
        Dim offset = GetPerpendicularOffset(measurement.Orientation,
                                           measurement.StartPoint,
                                           measurement.EndPoint)

        Return New PointF(midpoint.X + offset.X, midpoint.Y + offset.Y)
    End Function

    Private Function GetPerpendicularOffset(lineDirection As LineOrientation,
                                           startPt As PointF,
                                           endPt As PointF) As PointF
        ' Dynamic offset based on zoom
        Dim zoom = ViewManager.GetZoomFactor()
        ' Dividing by zoom keeps the gap at 25 screen pixels. At zoom 2 that is 12.5 world units.
        Dim baseOffset As Single = 25 / zoom  ' 25 screen pixels

        Select Case lineDirection
            Case LineOrientation.Horizontal
                ' For horizontal/vertical, still use smart offset
                Return New PointF(0, -baseOffset)

            Case LineOrientation.Vertical
                Return New PointF(baseOffset, 0)

            Case LineOrientation.Angled

                ' For angled lines, calculate perpendicular offset - baseOffset is already world coordinates
                Dim dx = endPt.X - startPt.X
                Dim dy = endPt.Y - startPt.Y
                Dim length = Math.Sqrt(dx * dx + dy * dy)
                If length > 0 Then
                    ' Perpendicular vector (rotated 90 degrees)
                    Dim perpX = -dy / length * baseOffset
                    ' The offset is the unit direction turned 90 degrees and scaled. For
                    ' (0,0)-(3,4) at zoom 1: length 5, offset (-20,15).
                    Dim perpY = dx / length * baseOffset

                    Return New PointF(CSng(perpX), CSng(perpY))
                End If

            Case Else
                Return New PointF(baseOffset, -baseOffset)
        End Select

        ' Only an angled line of zero length reaches here, and it gets no offset.
        Return New PointF(0, 0)
    End Function

    ''' <summary>
    ''' Get final measurement position at the end of a drag
    ''' </summary>
    Private Function GetFinalMeasurementPosition(measurement As ClickMeasurement,
                                                 mousePos As PointF, displayMode As MeasurementDisplayMode) As PointF
        ' Calculate position based on display mode
        Select Case displayMode
            Case MeasurementDisplayMode.HorizontalDimension
                ' Horizontal dimension: position text to the side of the line
                Dim midX = (measurement.StartPoint.X + measurement.EndPoint.X) / 2
                ' A horizontal dimension keeps the label on the segment's X midpoint, and only Y
                ' follows the mouse. For start (0,0), end (100,40), mouse Y 30 and offset Y 5 the
                ' result is (50,25).
                Return New PointF(midX, mousePos.Y - _dragTextOffset.Y)

            Case MeasurementDisplayMode.VerticalDimension
                ' Vertical dimension: position text to the side of the line
                Dim midY = (measurement.StartPoint.Y + measurement.EndPoint.Y) / 2
                ' A vertical dimension keeps the label on the Y midpoint, and only X follows the
                ' mouse.
                Return New PointF(mousePos.X - _dragTextOffset.X, midY)

            Case Else
                ' Linear/Angular: Use mouse position directly minus offset
                Return New PointF(
                mousePos.X - _dragTextOffset.X,
                mousePos.Y - _dragTextOffset.Y
            )
        End Select
    End Function

End Module
