' Routes the main form's key presses to drawing, selection, measurement, undo and clipboard
' actions. Handle_Form_KeyDown tests in priority order: Tab over a measurement label, then arrow
' keys with a selection, then Delete, then a key switch. Each branch that acts marks the event
' handled, and most return at once. Arrow keys drive two live previews that move vertices on every
' KeyDown, keeping their starting state in the module fields. Handle_Form_KeyUp restores that
' starting state and registers one undoable command for the whole run of key repeats.
Imports System.Drawing

Module KeyboardManager

    ''' <summary>
    ''' Holds each nudged vertex's position from before the first arrow press. It is Nothing when no
    ''' nudge is in progress, so it also tells KeyUp which move to finalize.
    ''' </summary>
    Private nudStartPositions As Dictionary(Of Vertex, PointF) = Nothing
    ''' <summary>
    ''' Holds each vertex's position from before a Control+arrow move. It is Nothing outside such a
    ''' move, and KeyUp checks it before the nudge field.
    ''' </summary>
    Private rigidMoveStartPositions As Dictionary(Of Vertex, PointF) = Nothing
    ''' <summary>
    ''' Holds the closing directions as they were when the rigid move began, so
    ''' FinalizeRigidBodyMove can put them back along with the positions.
    ''' </summary>
    Private rigidMoveStartDirections As Dictionary(Of PolylineShape, PointF) = Nothing

    Public Sub Handle_Form_KeyDown(form As Form1, e As KeyEventArgs)
        ' The drawing mode is refreshed on every key except Menu (Alt), so modifier keys can
        ' change the mode before the key is dispatched.
        If e.KeyCode <> Keys.Menu Then
            DrawingStateManager.UpdateDrawingMode()
        End If
        ' --- NEW: High-priority check for Tab key to cycle measurement units ---
        If e.KeyCode = Keys.Tab Then
            If DrawingStateManager.CurrentMode = DrawingMode.MeasureEditMode Then
                ' The label hit test takes a Graphics from the canvas panel. The Using block
                ' disposes it whether or not a label is hit.
                Using g = form.CanvasControl1.Panel.CreateGraphics()
                    Dim hitResult = MeasurementMouseHandler_Core.HitTestLabel(InteractionState.CurrentMouseWorldPosition, g)
                    ' If the mouse is not over a label, Tab falls through to the later checks, and
                    ' none of them handles it.
                    If hitResult.HasValue Then
                        MeasurementTool_Core.CycleMeasurementDisplayMode(hitResult.Value.Id)
                        form.CanvasControl1.Panel.Update()
                        e.Handled = True
                        Return ' Exit the sub, ignoring all other logic
                    End If
                End Using
            End If
        End If

        ' --- NEW: High-priority check for Nudging/Rigid Move Mode ---
        ' This must come BEFORE the general ESC handler so that in-progress moves can be cancelled.
        If SelectionManager.HasSelection AndAlso IsArrowKey(e.KeyCode) Then

            ' Control+arrow needs a geometric selection. Control+arrow with only an ordinary
            ' selection does nothing, yet the key is still marked handled.
            If e.Control AndAlso SelectionManager.HasGeometricSelection Then
                HandleRigidBodyMove(form, e)
            ElseIf Not e.Control
                HandleNudgeMove(form, e)
            End If
            e.Handled = True
            Return
        End If
        ' --- END NEW ---

        ' --- NEW: Individual shape deletion ---
        If e.KeyCode = Keys.Delete AndAlso SelectionManager.HasSelection Then
            ' All selected shapes are removed through one command, so a single undo brings them
            ' all back.
            Dim shapesToDelete As List(Of PolylineShape) = SelectionManager.AllSelectedShapes
            UndoManager.RegisterAndExecute(New DeleteSelectionCommand(form.DrawingModel, shapesToDelete, form))
            InspectorManager.RefreshInspector(form.InspectorControl)
            form.CanvasControl1.Panel.Update()
            e.Handled = True
            Return
        End If
        Select Case e.KeyCode
            Case Keys.Back
                ' Backspace steps back through the line being drawn, not through document history
                ' in general.
                HandleUndoStepBack(form)
                e.Handled = True
                Return

            Case Keys.Escape
                HandleEscape(form)
                e.Handled = True
                Return

            Case Keys.A
                If e.Control Then
                    HandleSelectAll(form)
                    e.Handled = True
                End If
                Return
            Case Keys.S
                ' S saves with or without a modifier key.
                form.HandleSave()
                e.Handled = True
                Return

            Case Keys.C
                If e.Control Then
                    HandleCopyToClipboard(form)
                    e.Handled = True
                End If
            Case Keys.V
                If e.Control Then
                    HandleUniversalPaste(form)
                    e.Handled = True
                End If

                'Undo/Redo
            Case Keys.Z
                If e.Control Then
                    UndoManager.Undo()
                    e.Handled = True
                End If
            Case Keys.Y
                If e.Control Then
                    UndoManager.Redo()
                    e.Handled = True
                End If

            ' Both backslash key codes are mapped, so the shortcut works on keyboards that report
            ' either one.
            Case Keys.OemPipe, Keys.OemBackslash
                HandleRedrawLastSegment(form)
                e.Handled = True
                Return

                ' --- NEW: Shape Closing Simulator ---
            Case Keys.F11
                ClosingSequenceSimulator.SimulateClosingSequence(form)
                e.Handled = True
                Return
        End Select
    End Sub

    Public Sub Handle_Form_KeyUp(form As Form1, e As KeyEventArgs)
        DrawingStateManager.UpdateDrawingMode()
        ' --- CORRECTED: Finalize both nudging and rigid body moves on key release ---
        If IsArrowKey(e.KeyCode) Then
            If rigidMoveStartPositions IsNot Nothing Then
                FinalizeRigidBodyMove(form)
            ElseIf nudStartPositions IsNot Nothing Then
                FinalizeNudgeMove(form)
            End If
            e.Handled = True
        End If
        ' --- END CORRECTION ---
    End Sub

    ' --- NEW: Helper function to identify arrow keys ---
    Private Function IsArrowKey(keyCode As Keys) As Boolean
        Return keyCode = Keys.Up OrElse keyCode = Keys.Down OrElse keyCode = Keys.Left OrElse keyCode = Keys.Right
    End Function

    ''' <summary>
    ''' Escape takes one action per press, in this order: leave measurement, else cancel the active
    ''' line, else clear the selection.
    ''' </summary>
    Private Sub HandleEscape(form As Form1)
        ' This relies on every measurement mode being ordered at or after MeasureMode in the
        ' enum. In those modes Escape only leaves measurement, and drawing and selection stay as
        ' they are.
        If DrawingStateManager.CurrentMode >= DrawingMode.MeasureMode Then
            DrawingStateManager.ExitMeasurementMode()
            Exit Sub
        End If

        If InteractionState.Phase = InteractionPhase.Drawing Then
            ' The active line is discarded in both the model and the undo manager, so undo cannot
            ' later bring back a half-drawn line.
            form.DrawingModel.DiscardActiveLine()
            UndoManager.DiscardActiveLine()
            InteractionState.Phase = InteractionPhase.Idle
            StatusManager.ShowMessage(form, Strings.Status_DrawingCancelled, NotificationType.Info)
            form.CanvasControl1.RequestFullRedraw()
        ElseIf SelectionManager.HasSelection Then
            SelectionManager.ClearSelection(form)
            InspectorManager.RefreshInspector(form.InspectorControl)
            StatusManager.ShowMessage(form, Strings.Status_SelectionCleared, NotificationType.Info)
            form.CanvasControl1.Panel.Update()
        End If
    End Sub

    Private Sub HandleUndoStepBack(form As Form1)
        ' Undo is reached only while a line is being drawn and it still has vertices. When the
        ' last vertex is undone, the phase drops to Idle so the next click starts a new line.
        If DrawingStateManager.CanDraw() AndAlso InteractionState.Phase = InteractionPhase.Drawing Then
            If form.DrawingModel.ActiveVertices.Count > 0 Then
                UndoManager.Undo()
                If form.DrawingModel.ActiveVertices.Count = 0 Then
                    InteractionState.Phase = InteractionPhase.Idle
                End If
                form.CanvasControl1.Panel.Update()
            End If
        End If
    End Sub

    Private Sub HandleRedrawLastSegment(form As Form1)
        ' Ends the active line with a bend at its last vertex, using the mouse as the guide, and
        ' commits the line as a shape. At least two active vertices are needed to form a segment
        ' into that vertex.
        If InteractionState.Phase = InteractionPhase.Drawing AndAlso form.DrawingModel.ActiveVertices.Count >= 2 Then
            Dim lastVertexForBend = form.DrawingModel.ActiveVertices.Last()
            Dim cornerPoint = InteractionState.CurrentMouseWorldPosition

            Dim lineEndPoint As PointF
            ' The end of the outgoing line is chosen in this order: tangent snap end point, then
            ' plain snap point, then the raw mouse position.
            If InteractionState.TangentSnapData.HasValue Then
                lineEndPoint = InteractionState.TangentSnapData.Value.EndPoint
            ElseIf InteractionState.SnapPoint.HasValue Then
                lineEndPoint = InteractionState.SnapPoint.Value
            Else
                lineEndPoint = cornerPoint
            End If

            Dim vertices = form.DrawingModel.ActiveVertices
            Dim visualLineStart As PointF
            ' With exactly two vertices there is no earlier bend, so the segment starts at the
            ' first vertex. With more, the helper looks at all vertices but the last to find where
            ' the previous bend's arc ends.
            If vertices.Count = 2 Then
                visualLineStart = vertices(0).Position
            Else
                visualLineStart = PathBuilder_Helpers.GetVisualLineStartPoint_TangentAware(
                    vertices.Take(vertices.Count - 1).ToArray(),
                    lastVertexForBend.Position
                )
            End If

            Dim bendGeo As GeometryUtils_Bends.BendGeometry = GeometryUtils_Bends.CalculateBend(
                 visualLineStart,
                 lastVertexForBend.Position, lineEndPoint,
                 lastVertexForBend.BendRadius, lastVertexForBend.TangentDistance, lastVertexForBend.BulgeFactor
             )

            ' Arc data is stored only for a valid circular bend, and the second tangent point is
            ' added as the line's new end. Any other bend result commits the line unchanged.
            If bendGeo.IsValid AndAlso bendGeo.BendType = BendType.Circular Then
                ' Arc was applied directly to lastVertexForBend (now vertex[N-1]).
                lastVertexForBend.StoreBendGeometry(
                    bendGeo.ArcCenter,
                    bendGeo.TangentPoint1,
                    bendGeo.TangentPoint2,
                    bendGeo.StartAngle,
                    bendGeo.SweepAngle,
                     True ' Vertex now has arc attached; set it as the preferred anchor
                )
                form.DrawingModel.AddBendEndPoint(bendGeo.TangentPoint2)
            End If

            ' The count is read again after AddBendEndPoint. If two or more vertices remain, the
            ' line becomes a shape through an undoable command; otherwise the line is dropped and
            ' drawing returns to waiting for a first point.
            If form.DrawingModel.ActiveVertices.Count >= 2 Then
                UndoManager.RegisterAndExecute(New CreateShapeFromActiveLineCommand(form.DrawingModel, Nothing, False))
            Else
                form.DrawingModel.ClearActiveLine()
                InteractionState.Phase = InteractionPhase.Idle
                InteractionState.CurrentDrawingPhase = DrawingPhase.WaitingForFirstPoint
            End If

            InspectorManager.RefreshInspector(form.InspectorControl)
            form.CanvasControl1.Panel.Update()
            StatusManager.ShowMessage(form, Strings.Status_Redrawing_Last_Segment, NotificationType.Info)
        End If
    End Sub

    Private Sub HandleSelectAll(form As Form1)
        ' Select all is ignored during drawing, so it cannot replace the selection while a line is
        ' in progress.
        If InteractionState.Phase <> InteractionPhase.Drawing Then
            SelectionManager.SelectAllShapes(form.DrawingModel, form)
            InspectorManager.RefreshInspector(form.InspectorControl)
            form.CanvasControl1.Panel.Update()
        End If
    End Sub

    ' --- CORRECTED: Handle nudging of the selected shapes ---
    Private Sub HandleNudgeMove(form As Form1, e As KeyEventArgs)
        Dim shapesToMove = SelectionManager.AllSelectedShapes
        If shapesToMove.Count = 0 Then Return

        ' Only the first KeyDown of a run takes the snapshot. Auto-repeat KeyDowns keep the
        ' original starting positions. Distinct stops a vertex shared by two selected shapes from
        ' being counted twice.
        If nudStartPositions Is Nothing Then
            nudStartPositions = New Dictionary(Of Vertex, PointF)()
            Dim affectedVertices = shapesToMove.SelectMany(Function(s) s.Vertices).Distinct()
            For Each v In affectedVertices
                nudStartPositions(v) = v.Position
            Next
        End If

        ' Each press moves 1 unit, or 10 with Shift. For example, three Shift+Right repeats move
        ' every vertex +30 in X before the key is released.
        Dim nudgeAmount As Single = If(e.Shift, 10.0F, 1.0F)
        Dim dx As Single = 0, dy As Single = 0
        Select Case e.KeyCode
            Case Keys.Up : dy = -nudgeAmount
            Case Keys.Down : dy = nudgeAmount
            Case Keys.Left : dx = -nudgeAmount
            Case Keys.Right : dx = nudgeAmount
        End Select

        For Each v In nudStartPositions.Keys
            v.Position = New PointF(v.Position.X + dx, v.Position.Y + dy)
        Next

        For Each v In nudStartPositions.Keys
            ' Bend connections are updated only after every vertex has moved, so each update sees
            ' the final positions of its neighbours.
            form.DrawingModel.UpdateBendConnections(v)
        Next

        form.CanvasControl1.Panel.Refresh()
    End Sub

    ' --- NEW: Finalizes a nudging operation ---
    Private Sub FinalizeNudgeMove(form As Form1)
        If nudStartPositions Is Nothing Then Return

        Dim shapesToMove = SelectionManager.AllSelectedShapes
        ' Get one vertex to calculate the overall delta for the command
        Dim firstVertex = nudStartPositions.Keys.FirstOrDefault()
        If firstVertex Is Nothing Then
            nudStartPositions = Nothing ' Clean up if no vertices
            Return
        End If

        Dim finalDeltaX As Single = firstVertex.Position.X - nudStartPositions(firstVertex).X
        Dim finalDeltaY As Single = firstVertex.Position.Y - nudStartPositions(firstVertex).Y

        ' Positions go back to where they started before the command runs, because the command
        ' applies the delta itself; skipping this would apply the move twice. If the total is
        ' within 0.01 in both axes, positions are restored and no command is registered.
        For Each kvp In nudStartPositions
            kvp.Key.Position = kvp.Value
        Next

        If Math.Abs(finalDeltaX) > 0.01F OrElse Math.Abs(finalDeltaY) > 0.01F Then
            UndoManager.RegisterAndExecute(New MoveGroupCommand(shapesToMove, finalDeltaX, finalDeltaY, form.DrawingModel))
        End If

        nudStartPositions = Nothing
        form.CanvasControl1.Panel.Refresh()
    End Sub
    ' --- END: Finalize nudging operation ---

    Private Sub HandleRigidBodyMove(form As Form1, e As KeyEventArgs)
        Dim geoSelection = SelectionManager.CurrentGeometricSelection
        ' At least two vertices in selection order are needed: the last one is the pivot, and the
        ' one before it sets the line of travel.
        If geoSelection Is Nothing OrElse geoSelection.SelectionOrder.Count < 2 Then Return

        If rigidMoveStartPositions Is Nothing Then
            rigidMoveStartPositions = New Dictionary(Of Vertex, PointF)()
            For Each vertex In geoSelection.SelectedVertices
                rigidMoveStartPositions.Add(vertex, vertex.Position)
            Next
            ' Each step's reconcile updates the closing directions, so they are saved with the positions.
            rigidMoveStartDirections = ClosedShapeGeometryManager.SaveClosingDirections()
        End If

        ' An empty selection leaves an empty dictionary in place, so later presses in the same run
        ' also return here.
        If rigidMoveStartPositions.Count = 0 Then Return

        Dim referenceVertex = geoSelection.SelectionOrder.Last()
        Dim moveAmount As Single = If(e.Shift, 5.0F, 1.0F)

        If e.KeyCode = Keys.Left OrElse e.KeyCode = Keys.Right Then
            'LINEAR MOVE CODE -----------------------------------------------------------------------------
            Dim referenceDirection = GeometryUtils_Core.NormalizeVector(GeometryUtils_Core.SubtractPoints(geoSelection.SelectionOrder(geoSelection.SelectionOrder.Count - 2).Position, referenceVertex.Position))
            If referenceDirection.IsEmpty Then referenceDirection = New PointF(1, 0)

            Dim keyDirection = If(e.KeyCode = Keys.Right, New PointF(1, 0), New PointF(-1, 0))
            Dim dotProduct = (keyDirection.X * referenceDirection.X) + (keyDirection.Y * referenceDirection.Y)
            ' The sign makes Right move toward screen +X whichever way the reference line points.
            ' For example, a direction of (-0.6, 0.8) gives a dot product of -0.6, a multiplier of
            ' -1 and a delta of (0.6, -0.8) for each unit.
            Dim moveMultiplier As Integer = Math.Sign(dotProduct)
            ' A vertical reference line gives a dot product of 0. Right then moves along
            ' +referenceDirection and Left along -referenceDirection.
            If moveMultiplier = 0 Then moveMultiplier = If(e.KeyCode = Keys.Right, 1, -1)

            Dim delta As New PointF(referenceDirection.X * moveAmount * moveMultiplier, referenceDirection.Y * moveAmount * moveMultiplier)

            For Each vertex In rigidMoveStartPositions.Keys
                vertex.Position = New PointF(vertex.Position.X + delta.X, vertex.Position.Y + delta.Y)
            Next

        ElseIf e.KeyCode = Keys.Up OrElse e.KeyCode = Keys.Down Then
            'ROTATION CODE -----------------------------------------------------------------------------
            Dim angleInDegrees = If(e.KeyCode = Keys.Up, -moveAmount, moveAmount)
            Dim angleInRadians = angleInDegrees * Math.PI / 180.0
            Dim cosA = Math.Cos(angleInRadians)
            Dim sinA = Math.Sin(angleInRadians)
            Dim rotationCenter = referenceVertex.Position
            Dim hx As Double = rotationCenter.X, hy As Double = rotationCenter.Y

            For Each vertex In rigidMoveStartPositions.Keys
                Dim p = vertex.Position
                Dim dx = p.X - hx, dy = p.Y - hy
                ' This is the standard 2D rotation about (hx, hy). It is done in Double, and the
                ' result is converted back to Single only when stored.
                Dim newX = hx + (dx * cosA - dy * sinA)
                Dim newY = hy + (dx * sinA + dy * cosA)
                vertex.Position = New PointF(CSng(newX), CSng(newY))
            Next
        End If

        ' Every bend vertex is reconciled after each step, so arcs in the preview follow the moved
        ' corners.
        TopologyManager.ReconcileAllBendVertices(form.DrawingModel)
        form.CanvasControl1.Panel.Refresh()
    End Sub

    Private Sub FinalizeRigidBodyMove(form As Form1)
        ' Current positions are copied first, because the next loop overwrites them with the
        ' starting values.
        If rigidMoveStartPositions Is Nothing OrElse rigidMoveStartPositions.Count = 0 Then Return
        Dim endPos As New Dictionary(Of Vertex, PointF)()
        For Each vertex In rigidMoveStartPositions.Keys
            endPos.Add(vertex, vertex.Position)
        Next
        ' The move counts only if some vertex ended more than 0.01 from where it started. A
        ' rotation that returned to its start registers nothing.
        Dim hasMoved As Boolean = rigidMoveStartPositions.Keys.Any(Function(v) GeometryUtils_Core.Distance(endPos(v), rigidMoveStartPositions(v)) > 0.01F)
        For Each kvp In rigidMoveStartPositions
            kvp.Key.Position = kvp.Value
        Next
        ' The closing directions go back with the positions, as the command turns them itself.
        ClosedShapeGeometryManager.RestoreClosingDirections(rigidMoveStartDirections)
        If hasMoved Then
            Dim startStates As New Dictionary(Of Vertex, Tuple(Of PointF, Single))()
            Dim endStates As New Dictionary(Of Vertex, Tuple(Of PointF, Single))()
            ' Start and end states both use the vertex's current bend radius, so the command
            ' changes positions and not radii.
            For Each vertex In rigidMoveStartPositions.Keys
                startStates(vertex) = New Tuple(Of PointF, Single)(rigidMoveStartPositions(vertex), vertex.BendRadius)
                endStates(vertex) = New Tuple(Of PointF, Single)(endPos(vertex), vertex.BendRadius)
            Next
            UndoManager.RegisterAndExecute(New GeometricRigidBodyMoveCommand(Nothing, startStates, endStates, form.DrawingModel))
        End If
        rigidMoveStartPositions = Nothing
        form.CanvasControl1.Panel.Update()
    End Sub


    Private Sub HandleCopyToClipboard(form As Form1)
        If SelectionManager.HasSelection Then
            SelectionManager.CopySelectionToAllClipboards(form.DrawingModel)
        End If
    End Sub

    Private Sub HandleUniversalPaste(form As Form1)
        ' Priority 1: Paste native, copied elements if they exist.
        If SelectionManager.HasClipboardData Then
            ' Native clipboard content is always pasted at the fixed point (50, 50), not at the
            ' mouse position.
            Dim pasteLocation = New PointF(50, 50)
            Dim pasteCommand = SelectionManager.CreatePasteCommand(form.DrawingModel, pasteLocation)
            ' If no paste command could be built from the native clipboard, the text paste below
            ' is tried instead.
            If pasteCommand IsNot Nothing Then
                UndoManager.RegisterAndExecute(pasteCommand)
                InspectorManager.RefreshInspector(form.InspectorControl)
                form.CanvasControl1.Panel.Update()
                Return
            End If
        End If

        ' Priority 2: If no native elements, try to paste from text.
        If ExternalImportManager.TryPasteFromExternalClipboard(form) Then
            InspectorManager.RefreshInspector(form.InspectorControl)
            form.CanvasControl1.Panel.Update()
        End If
    End Sub

End Module
