    ''' <summary>
    ''' Handles mouse interaction with measurement labels: screen-space hit testing, hover
    ''' highlighting, a per-label context menu, and label dragging that ends in an undoable update.
    ''' A mouse down on a label only records it in potentialDragTarget, and a later
    ''' BeginPendingLabelDrag turns that into an active drag. While dragging, HandleLabelDrag writes
    ''' each new label position straight into MeasurementTool_Core's list so the label follows the
    ''' cursor. HandleLabelDragEnd puts the original value back and passes the old and new values to
    ''' an UpdateMeasurementCommand through UndoManager. All drag state lives in module-level
    ''' fields, so only one drag can be in progress at a time.
    ''' </summary>
    Friend Module MeasurementMouseHandler_Core

        ''' <summary>
        ''' Only StartLabelDrag sets Dragging; EndLabelDrag and HandleLabelDragStart set it back to
        ''' Idle.
        ''' </summary>
        Private currentDragPhase As LabelDragPhase = LabelDragPhase.Idle
        ''' <summary>
        ''' Working copy of the dragged measurement. ClickMeasurement is a Structure, so this is a
        ''' value copy that ContinueLabelDrag reassigns after every change.
        ''' </summary>
        Private draggedMeasurement As MeasurementTool_Core.ClickMeasurement? = Nothing
        ''' <summary>
        ''' Snapshot taken at drag start. It is never modified, so it serves as the before state for
        ''' the undo command in EndLabelDrag.
        ''' </summary>
        Private originalMeasurement As MeasurementTool_Core.ClickMeasurement? = Nothing
        ''' <summary>
        ''' Display mode captured at drag start and reapplied in EndLabelDrag.
        ''' </summary>
        Private originalDisplayMode As MeasurementDisplayMode

        ' Label hit by the last mouse down; the drag itself starts later
        Private potentialDragTarget As MeasurementTool_Core.ClickMeasurement? = Nothing
        ''' <summary>
        ''' World point of the mouse down; it becomes the grab point when the deferred drag starts.
        ''' </summary>
        Private potentialDragWorldPos As PointF

        ' Generic dragging support
        Private dragClickOffset As PointF ' Field for mouse precision
        ''' <summary>
        ''' Vector from the label's rendered text position to the grab point; subtracting it from
        ''' later mouse points keeps the grabbed spot under the cursor. For example, text at
        ''' (100,50) grabbed at (103,48) gives (3,-2), and a mouse point of (120,60) then places the
        ''' label at (117,62).
        ''' </summary>
        Private dragDistanceOffset As PointF ' Currently used only for labels

        ''' <summary>
        ''' Yields an Id only during an active drag, and Nothing while a drag is merely pending or
        ''' idle.
        ''' </summary>
        Public ReadOnly Property DraggedMeasurementId As Guid?
            Get
                If currentDragPhase = LabelDragPhase.Dragging AndAlso draggedMeasurement.HasValue Then
                    Return draggedMeasurement.Value.Id
                Else
                    Return Nothing
                End If
            End Get
        End Property

        Public ReadOnly Property IsDragging As Boolean
            Get
                Return currentDragPhase = LabelDragPhase.Dragging
            End Get
        End Property

        ''' <summary>
        ''' Clears all drag state, then only records the hit label; the phase stays Idle until
        ''' BeginPendingLabelDrag. Returns True when a visible label lies within 15 pixels of the
        ''' point.
        ''' </summary>
        Public Function HandleLabelDragStart(ByVal worldPoint As PointF, ByVal g As System.Drawing.Graphics) As Boolean
            currentDragPhase = LabelDragPhase.Idle
            draggedMeasurement = Nothing
            originalMeasurement = Nothing
            potentialDragTarget = Nothing

            Dim targetMeasurement = HitTestLabel(worldPoint, g)
            If targetMeasurement.HasValue Then
                ' Store measurement and initial position for deferred drag logic
                potentialDragTarget = targetMeasurement
                potentialDragWorldPos = worldPoint
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' One mouse-move entry point: it moves the label during a drag and otherwise refreshes
        ''' hover highlighting.
        ''' </summary>
        Public Sub HandleLabelDrag(ByVal worldPoint As PointF, ByVal g As System.Drawing.Graphics)
            If currentDragPhase = LabelDragPhase.Dragging AndAlso draggedMeasurement.HasValue Then
                ContinueLabelDrag(worldPoint)
            Else
                UpdateHoverStates(worldPoint, g)
            End If
        End Sub

        ' Finishes an active label drag
        Public Sub HandleLabelDragEnd(ByVal worldPoint As PointF)
            ' A mouse up that never started a drag (pending or idle) is ignored here.
            If currentDragPhase = LabelDragPhase.Dragging AndAlso draggedMeasurement.HasValue Then
                EndLabelDrag(worldPoint)
            End If
        End Sub

        ' Starts the deferred drag of the label hit by the last mouse down
        Public Sub BeginPendingLabelDrag(ByVal form As Form1)
            ' Needs a recorded target and no active drag. The Graphics is created only because
            ' StartLabelDrag must measure the label position, and Using disposes it right after.
            If potentialDragTarget.HasValue AndAlso currentDragPhase = LabelDragPhase.Idle Then
                Using g = form.CanvasControl1.Panel.CreateGraphics()
                    StartLabelDrag(potentialDragTarget.Value, potentialDragWorldPos, g)
                End Using
                form.CanvasControl1.Panel.Cursor = Cursors.SizeAll
            End If
        End Sub

        ' Show the label menu when the mouse goes down on a label
        Public Function HandleMouseDownOnLabel(ByVal form As Form1, ByVal worldPoint As PointF, ByVal screenPoint As Point) As Boolean
            ' Returns True so the caller knows the mouse down was consumed by the menu; the Return
            ' inside Using still disposes the Graphics.
            Using g = form.CanvasControl1.Panel.CreateGraphics()
                Dim targetMeasurement = HitTestLabel(worldPoint, g)
                If targetMeasurement.HasValue Then
                    ShowMeasurementLabelMenu(targetMeasurement.Value, screenPoint, form.CanvasControl1.Panel)
                    Return True
                End If
            End Using
            Return False
        End Function

        ' Drag start
        Private Sub StartLabelDrag(ByVal targetMeasurement As MeasurementTool_Core.ClickMeasurement, ByVal worldPoint As PointF, ByVal graphics As System.Drawing.Graphics)
            currentDragPhase = LabelDragPhase.Dragging
            draggedMeasurement = targetMeasurement
            dragClickOffset = worldPoint

            ' The same value goes into both fields; because it is a structure, later edits to
            ' draggedMeasurement leave this snapshot unchanged.
            originalMeasurement = targetMeasurement

            ' The offset is taken from the actual rendered text position, not CustomLabelPosition,
            ' so it also works for labels that still sit at their default place.
            Dim positionInfo = MeasurementToolRenderer.GetPositionedMeasurementInfo(graphics, targetMeasurement)
            dragDistanceOffset = New PointF((worldPoint.X - positionInfo.ActualTextPosition.X),
                                          (worldPoint.Y - positionInfo.ActualTextPosition.Y))

            ' Store the original display mode for this drag
            originalDisplayMode = targetMeasurement.DisplayMode
        End Sub

        ''' <summary>
        ''' Each move writes CustomLabelPosition into the stored list for live rendering; these
        ''' writes create no undo entries on their own.
        ''' </summary>
        Private Sub ContinueLabelDrag(ByVal worldPoint As PointF)
            If draggedMeasurement.HasValue Then
                Dim measurement = draggedMeasurement.Value

                Dim newCustomPosition As PointF = New PointF(
                    worldPoint.X - dragDistanceOffset.X,
                    worldPoint.Y - dragDistanceOffset.Y)

                measurement.CustomLabelPosition = newCustomPosition

                MeasurementTool_Core.UpdateMeasurement(measurement.Id, measurement)
                ' UpdateMeasurement stored a copy, so the field is refreshed to keep later moves
                ' building on the current position.
                draggedMeasurement = measurement
            End If
        End Sub

        Private Sub EndLabelDrag(ByVal worldPoint As PointF)
            If draggedMeasurement.HasValue AndAlso originalMeasurement.HasValue Then
                Dim newMeasurement = draggedMeasurement.Value

                ' The final label position is computed from the display mode captured at drag
                ' start, not from whatever the working copy holds.
                newMeasurement.DisplayMode = originalDisplayMode
                newMeasurement.CustomLabelPosition = GetLabelPositionForDisplayMode(newMeasurement, worldPoint, newMeasurement.DisplayMode)

                ' Rebuilds DisplayText for the mode with the same formats
                ' CreateMeasurementBetweenPoints uses, so the text matches the restored mode.
                Select Case newMeasurement.DisplayMode
                    Case MeasurementDisplayMode.HorizontalDimension
                        newMeasurement.DisplayText = String.Format(My.Resources.Strings.format_0_0, Math.Abs(newMeasurement.DeltaX))
                    Case MeasurementDisplayMode.VerticalDimension
                        newMeasurement.DisplayText = String.Format(My.Resources.Strings.format_0_0, Math.Abs(newMeasurement.DeltaY))
                    Case Else
                        newMeasurement.DisplayText = String.Format(My.Resources.Strings.format_0_00_unit, newMeasurement.Distance)
                End Select

                ' Restore the original state so the undoable command records the whole change
                MeasurementTool_Core.UpdateMeasurement(originalMeasurement.Value.Id, originalMeasurement.Value)

                ' The command receives the untouched snapshot as its old value and the adjusted
                ' copy as its new value.
                Dim cmd As New UpdateMeasurementCommand(originalMeasurement.Value, newMeasurement)
                UndoManager.RegisterAndExecute(cmd)
            End If

            ' These resets run even when the guard fails, so ending always returns the handler to
            ' Idle.
            currentDragPhase = LabelDragPhase.Idle
            draggedMeasurement = Nothing
            originalMeasurement = Nothing
        End Sub

        ''' <summary>
        ''' Only measurements whose state actually changes are written back. Hidden measurements can
        ''' never be hit, because HitTestLabel scans only visible ones, so they always end up
        ''' Normal.
        ''' </summary>
        Private Sub UpdateHoverStates(ByVal worldPoint As PointF, ByVal g As System.Drawing.Graphics)
            Dim hoveredMeasurement = HitTestLabel(worldPoint, g)

            ' Iterate over a copy, since updates replace entries in the list
            Dim measurements = MeasurementTool_Core.AllMeasurements.ToList()

            For Each measurement In measurements
                Dim newState As MeasurementInteractionState = If(hoveredMeasurement.HasValue AndAlso hoveredMeasurement.Value.Id = measurement.Id,
                                                                  MeasurementInteractionState.Hovered,
                                                                  MeasurementInteractionState.Normal)
                If measurement.Interaction <> newState Then
                    Dim updatedMeasurement = measurement
                    updatedMeasurement.Interaction = newState
                    MeasurementTool_Core.UpdateMeasurement(measurement.Id, updatedMeasurement)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Converts the point to screen pixels and compares it with each visible label's text
        ''' position, so the tolerance is independent of zoom. A label 10 px right and 10 px down
        ''' (≈14.14 px) is hit, while one at (12,10) (≈15.62 px) is not.
        ''' </summary>
        Public Function HitTestLabel(ByVal worldPoint As PointF, ByVal g As System.Drawing.Graphics) As MeasurementTool_Core.ClickMeasurement?
            Dim candidates As New List(Of Tuple(Of MeasurementTool_Core.ClickMeasurement, Single))()
            Dim screenPoint As Point = ViewManager.WorldToScreen(worldPoint)
            For Each measurement In MeasurementTool_Core.VisibleMeasurements
                Dim positionInfo As MeasurementTypes.MeasurementInfo = MeasurementToolRenderer.GetPositionedMeasurementInfo(g, measurement)
                Dim labelScreenPoint As Point = ViewManager.WorldToScreen(positionInfo.ActualTextPosition)
                ' Calculate screen-space distance with 15-pixel threshold
                Dim deltaX As Int32 = labelScreenPoint.X - screenPoint.X
                Dim deltaY As Int32 = labelScreenPoint.Y - screenPoint.Y
                ' Widening to Double before multiplying keeps large pixel deltas from overflowing
                ' Int32.
                Dim screenDistance As Single = CSng(Math.Sqrt(CDbl(deltaX) * deltaX + CDbl(deltaY) * deltaY))
                ' 15-pixel threshold in screen space (zoom-independent)
                If screenDistance <= 15.0F Then
                    candidates.Add(Tuple.Create(measurement, screenDistance))
                End If
            Next
            If candidates.Count = 0 Then
                Return Nothing
            End If
            ' Return the closest measurement to the pixel position
            Return (From c In candidates Order By c.Item2 Ascending).First().Item1
        End Function

        ' Client-centric label menu
        Private Sub ShowMeasurementLabelMenu(ByVal measurement As MeasurementTool_Core.ClickMeasurement, ByVal screenPoint As System.Drawing.Point, ByVal parentControl As Control)
            ' A fresh menu is built for every call and disposed after it closes.
            Dim contextMenu As New ContextMenuStrip()

            ' The header is disabled, so it only displays the distance and cannot be clicked.
            Dim headerItem As New ToolStripMenuItem(String.Format(My.Resources.Strings.measurement_length, measurement.Distance)) With {.Enabled = False}
            contextMenu.Items.Add(headerItem)
            contextMenu.Items.Add(New ToolStripSeparator())

            Dim deleteItem As New ToolStripMenuItem(My.Resources.Strings.delete_label)
            ' The lambdas capture the structure value as it was when the menu opened; only its Id
            ' is used, so later edits to the stored measurement do not matter.
            AddHandler deleteItem.Click, Sub()
                                             MeasurementTool_Core.DeleteMeasurement(measurement.Id)
                                             parentControl.Invalidate()
                                         End Sub
            contextMenu.Items.Add(deleteItem)

            ' Reset is offered only when the label has been moved away from its default position.
            If measurement.CustomLabelPosition.HasValue Then
                Dim resetItem As New ToolStripMenuItem(My.Resources.Strings.reset_label_position)
                AddHandler resetItem.Click, Sub()
                                                ResetLabelPosition(measurement.Id)
                                                parentControl.Invalidate()
                                            End Sub
                contextMenu.Items.Add(resetItem)
            End If

            AddHandler contextMenu.Closed, Sub()
                                               ' Disposal is posted to the control's message queue
                                               ' instead of running inside the Closed handler
                                               ' itself.
                                               parentControl.BeginInvoke(New Action(Sub() contextMenu.Dispose()))
                                           End Sub
            contextMenu.Show(parentControl, screenPoint)
        End Sub

        ' Reset label position
        Private Sub ResetLabelPosition(ByVal measurementId As Guid)
            ' Edits the live list directly rather than through an undo command, so this change
            ' cannot be undone; an unknown Id does nothing.
            Dim allMeasurements = MeasurementTool_Core.AllMeasurements

            For i As Integer = 0 To allMeasurements.Count - 1
                If allMeasurements(i).Id = measurementId Then
                    Dim measurement = allMeasurements(i)
                    measurement.CustomLabelPosition = Nothing
                    ' The structure copy must be written back into the list, or the change would
                    ' be lost.
                    allMeasurements(i) = measurement
                    Exit For
                End If
            Next
        End Sub

        ' Calculates label position based on display mode
        Private Function GetLabelPositionForDisplayMode(ByVal measurement As MeasurementTool_Core.ClickMeasurement, ByVal worldPoint As PointF, ByVal displayMode As MeasurementDisplayMode) As PointF
            ' Horizontal mode centres X on the line and keeps the mouse-derived Y, and vertical
            ' mode does the reverse. For a line from (0,0) to (40,10), a mouse at (30,25) and an
            ' offset of (2,-3), horizontal mode gives (20,28).
            Dim newPosition As PointF

            Select Case displayMode
                Case MeasurementDisplayMode.HorizontalDimension
                    ' For horizontal dimension, snap label X to line center, keep mouse Y
                    Dim lineCenterX As Single = (measurement.StartPoint.X + measurement.EndPoint.X) / 2
                    newPosition = New PointF(lineCenterX, worldPoint.Y - dragDistanceOffset.Y)
                Case MeasurementDisplayMode.VerticalDimension
                    ' For vertical dimension, snap label Y to line center, keep mouse X
                    Dim lineCenterY As Single = (measurement.StartPoint.Y + measurement.EndPoint.Y) / 2
                    newPosition = New PointF(worldPoint.X - dragDistanceOffset.X, lineCenterY)
                Case Else
                    ' For other modes, use straight offset approach
                    newPosition = New PointF(
                        worldPoint.X - dragDistanceOffset.X,
                        worldPoint.Y - dragDistanceOffset.Y)
            End Select

            Return newPosition
        End Function

    End Module
