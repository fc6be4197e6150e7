''' <summary>
''' Handles dragging of shape vertices (standard corners, bend corners, tangent points).
''' Properly handles axis-based geometry and provides clean preview rendering.
''' </summary>
Public Class StandardVertexDragHandler
    Implements IDragHandler

    ''' <summary>
    ''' Lifecycle: the constructor snapshots the vertex, HandleDragMove edits the model live, and
    ''' FinalizeDrag restores the snapshot and returns a command that reapplies the end state. Undo
    ''' therefore starts from the pre-drag geometry.
    ''' </summary>
    Private ReadOnly _draggedVertex As Vertex
    Private ReadOnly _originalVertexPos As PointF
    Private ReadOnly _dragStartOffset As PointF
    Private ReadOnly _drawingModel As DrawingModel
    ''' <summary>
    ''' MinValue makes the first HandleDragMove update measurements at once instead of waiting 30
    ''' ms.
    ''' </summary>
    Private _lastMeasurementUpdate As DateTime = DateTime.MinValue

    Private _currentPreviewPosition As PointF

    ' Store original axis geometry for undo
    Private ReadOnly _originalHasAxisGeometry As Boolean
    Private ReadOnly _originalAxisPoint As PointF
    Private ReadOnly _originalLine1Direction As PointF
    Private ReadOnly _originalLine2Direction As PointF
    Private ReadOnly _originalTangentDistance1 As Single
    Private ReadOnly _originalTangentDistance2 As Single

    ''' <summary>
    ''' Side effect: this publishes the vertex as InteractionState.DraggedVertex.
    ''' </summary>
    Public Sub New(vertexToDrag As Vertex, dragStartWorldPos As PointF, drawingModel As DrawingModel)
        _draggedVertex = vertexToDrag
        _originalVertexPos = vertexToDrag.Position
        _currentPreviewPosition = vertexToDrag.Position
        _drawingModel = drawingModel

        ' Calculate offset from vertex to drag start point (fixes jumping on drag start)
        _dragStartOffset = New PointF(dragStartWorldPos.X - _originalVertexPos.X, dragStartWorldPos.Y - _originalVertexPos.Y)

        ' Set semantic state
        InteractionState.DraggedVertex = _draggedVertex

        ' Store original axis geometry
        _originalHasAxisGeometry = _draggedVertex.HasStoredAxisGeometry
        ' Without stored axis geometry these fields keep their defaults, so readers must check
        ' _originalHasAxisGeometry first.
        If _originalHasAxisGeometry Then
            _originalAxisPoint = _draggedVertex.StoredAxisPoint
            _originalLine1Direction = _draggedVertex.StoredLine1Direction
            _originalLine2Direction = _draggedVertex.StoredLine2Direction
            _originalTangentDistance1 = _draggedVertex.TangentDistance1
            _originalTangentDistance2 = _draggedVertex.TangentDistance2
        End If
    End Sub

    ''' <summary>
    ''' Order matters. The area is marked dirty before the move so the old drawing is erased, and
    ''' again after so the new one is painted.
    ''' </summary>
    Public Sub HandleDragMove(form As Form1, currentMousePos As PointF) Implements IDragHandler.HandleDragMove

        ' STEP 1: Dirty current vertex position BEFORE making changes
        MarkVertexAreaDirty(_draggedVertex.Position)

        ' STEP 2: Update vertex position
        UpdateVertexPosition(form, currentMousePos)

        ' STEP 3: Dirty new vertex position after changes
        MarkVertexAreaDirty(_draggedVertex.Position)
        _currentPreviewPosition = _draggedVertex.Position

        ' STEP 4: Throttled measurement updates
        UpdateMeasurementsLimited(form)
    End Sub

    ''' <summary>
    ''' Returns Nothing when the end position is within 0.01 of the start and no snap is active.
    ''' Otherwise it returns a merge or move command that the caller executes.
    ''' </summary>
    Public Function FinalizeDrag(form As Form1, endMousePos As PointF) As ICommand Implements IDragHandler.FinalizeDrag
        ' Dirty current position BEFORE reverting
        MarkVertexAreaDirty(_draggedVertex.Position)

        ' Store current geometry for the command
        Dim newPos As PointF = _draggedVertex.Position
        Dim newHasAxisGeometry As Boolean = _draggedVertex.HasStoredAxisGeometry
        Dim newAxisPoint As PointF = _draggedVertex.StoredAxisPoint
        Dim newLine1Dir As PointF = _draggedVertex.StoredLine1Direction
        Dim newLine2Dir As PointF = _draggedVertex.StoredLine2Direction

        ' Revert to original state so Move Command can cleanly apply the change
        _draggedVertex.Position = _originalVertexPos
        ' Tangent distances are restored only when the vertex started with axis geometry.
        ' Otherwise any axis geometry set during the drag is cleared.
        If _originalHasAxisGeometry Then
            _draggedVertex.SetAxisGeometry(_originalAxisPoint, _originalLine1Direction, _originalLine2Direction)
            _draggedVertex.SetAsymmetricTangentDistances(_originalTangentDistance1, _originalTangentDistance2)
        Else
            _draggedVertex.ClearStoredAxisGeometry()
        End If

        ' Update connections back to original state
        UpdateVertexConnections()

        ' Dirty original position before command execution
        MarkVertexAreaDirty(_originalVertexPos)

        ' Return appropriate command
        Return CreateMoveCommand(form, endMousePos, newPos, newHasAxisGeometry, newAxisPoint, newLine1Dir, newLine2Dir)
    End Function

    ''' <summary>
    ''' Empty on purpose: the model is edited live, so normal rendering already shows the dragged
    ''' state.
    ''' </summary>
    Public Sub RenderPreview(ctx As RenderContext, form As Form1) Implements IDragHandler.RenderPreview
        ' No additional preview needed - vertex is already rendered at current position
        ' The model is being updated live so normal rendering shows the preview
    End Sub

    ''' <summary>
    ''' Updates the vertex position during drag, with special handling for snapping and axis geometry.
    ''' </summary>
    Private Sub UpdateVertexPosition(form As Form1, currentMousePos As PointF)
        ' The phase is set on every move, not once at drag start.
        InteractionState.Phase = InteractionPhase.DraggingVertex
        Dim targetPos As PointF

        ' A snap onto the dragged vertex itself is ignored so the vertex keeps following the
        ' mouse. A snap target is used exactly, without the grab offset.
        If InteractionState.SnapPoint.HasValue AndAlso InteractionState.ActionableVertex IsNot _draggedVertex Then
            ' Dragging over a valid snap target -> snap directly
            targetPos = InteractionState.SnapPoint.Value
        Else
            ' No snap -> Use offset to prevent jumping on drag start
            targetPos = New PointF(currentMousePos.X - _dragStartOffset.X, currentMousePos.Y - _dragStartOffset.Y)
        End If

        _draggedVertex.Position = targetPos

        ' Update axis geometry if this vertex has asymmetric tangents
        If _draggedVertex.HasAsymmetricTangents Then
            UpdateAxisGeometryFromNeighbors()
        End If

        ' Update connections so the bend preview is drawn correctly
        UpdateVertexConnections()
    End Sub

    ''' <summary>
    ''' Rebuilds the axis point and both line directions from the neighbours' tangent points. It
    ''' leaves the geometry unchanged when the vertex is in no shape, lacks a previous or next
    ''' neighbour, or lies within 0.001 of either tangent point.
    ''' </summary>
    Private Sub UpdateAxisGeometryFromNeighbors()
        Dim allShapes = _drawingModel.FindShapesContaining(_draggedVertex)
        Dim shape = allShapes.FirstOrDefault()

        ' Only update geometry for actual bend vertices (not shape endpoints)
        If shape Is Nothing Then Return

        Dim neighbors = TopologyManager.GetVertexNeighbors(_drawingModel, _draggedVertex)
        Dim prevVertex = neighbors.Item1
        Dim nextVertex = neighbors.Item2

        If prevVertex Is Nothing OrElse nextVertex Is Nothing Then Return

        ' === STABILIZED APPROACH: Calculate new axis geometry directly ===

        ' Get the tangent points from neighbors
        Dim prevTangentPoint As PointF
        ' Tangent point priority: stored bend tangent, then axis point plus distance times
        ' direction, then plain position. Example: axis (10,0), direction (0,1), distance 5 gives
        ' (10,5).
        If prevVertex.HasStoredBendGeometry Then
            prevTangentPoint = prevVertex.StoredBendTangent2
        ElseIf prevVertex.HasStoredAxisGeometry Then
            Dim dist As Single = prevVertex.EffectiveTangentDistance2
            prevTangentPoint = New PointF(prevVertex.StoredAxisPoint.X + dist * prevVertex.StoredLine2Direction.X,
                                      prevVertex.StoredAxisPoint.Y + dist * prevVertex.StoredLine2Direction.Y)
        Else
            prevTangentPoint = prevVertex.Position
        End If

        Dim currentPos = _draggedVertex.Position
        Dim vertexPos = _draggedVertex.Position

        Dim nextTangentPoint As PointF
        If nextVertex.HasStoredBendGeometry Then
            nextTangentPoint = nextVertex.StoredBendTangent1
        ElseIf nextVertex.HasStoredAxisGeometry Then
            Dim dist As Single = nextVertex.EffectiveTangentDistance1
            nextTangentPoint = New PointF(nextVertex.StoredAxisPoint.X + dist * nextVertex.StoredLine1Direction.X,
                                          nextVertex.StoredAxisPoint.Y + dist * nextVertex.StoredLine1Direction.Y)
        Else
            nextTangentPoint = nextVertex.Position
        End If

        ' Calculate new directions and geometry
        Dim dir1Raw = GeometryUtils_Core.SubtractPoints(currentPos, prevTangentPoint)
        Dim len1 = CSng(Math.Sqrt(dir1Raw.X * dir1Raw.X + dir1Raw.Y * dir1Raw.Y))
        ' Guards the divisions below against a zero-length vector.
        If len1 < 0.001F Then Return

        Dim dir2Raw = GeometryUtils_Core.SubtractPoints(nextTangentPoint, vertexPos)
        Dim len2 = CSng(Math.Sqrt(dir2Raw.X * dir2Raw.X + dir2Raw.Y * dir2Raw.Y))
        If len2 < 0.001F Then Return

        Dim line1Direction = New PointF(dir1Raw.X / len1, dir1Raw.Y / len1)
        Dim line2Direction = New PointF(dir2Raw.X / len2, dir2Raw.Y / len2)

        ' Calculate the axis point by extending the tangent lines to find intersection
        Dim newAxisPoint As PointF
        ' Parallel or degenerate lines report no intersection, so the vertex position is used as
        ' the axis point.
        If Not LineLineIntersection(prevTangentPoint, currentPos, vertexPos, nextTangentPoint, newAxisPoint) Then
            ' Lines are parallel, use vertex position as fallback
            newAxisPoint = _draggedVertex.Position
        End If

        ' STEP 2: Calculate the new line directions from the new axis point
        ' The directions should be the direction from the new axis point to the original tangent points.

        ' Calculate raw directions from the new axis point to the original tangent points
        Dim dir1ToPrevTangentRaw As PointF = GeometryUtils_Core.SubtractPoints(prevTangentPoint, newAxisPoint)
        Dim dir2ToNextTangentRaw As PointF = GeometryUtils_Core.SubtractPoints(nextTangentPoint, newAxisPoint)

        ' Normalize and store these as the new line directions
        Dim lenDir1 = CSng(Math.Sqrt(dir1ToPrevTangentRaw.X * dir1ToPrevTangentRaw.X + dir1ToPrevTangentRaw.Y * dir1ToPrevTangentRaw.Y))
        ' Line1 points from the axis back toward the previous tangent point. Its fallback
        ' therefore negates dir1Raw, which points forward from that tangent point.
        If lenDir1 > 0.001F Then
            line1Direction = New PointF(dir1ToPrevTangentRaw.X / lenDir1, dir1ToPrevTangentRaw.Y / lenDir1)
        Else
            line1Direction = New PointF(-dir1Raw.X / len1, -dir1Raw.Y / len1)
        End If

        Dim lenDir2 = CSng(Math.Sqrt(dir2ToNextTangentRaw.X * dir2ToNextTangentRaw.X + dir2ToNextTangentRaw.Y * dir2ToNextTangentRaw.Y))
        If lenDir2 > 0.001F Then
            line2Direction = New PointF(dir2ToNextTangentRaw.X / lenDir2, dir2ToNextTangentRaw.Y / lenDir2)
        Else
            ' Line2 points toward the next tangent point, so dir2Raw is used unchanged.
            line2Direction = New PointF(dir2Raw.X / len2, dir2Raw.Y / len2)
        End If

        ' Finally, apply the geometry to the draggedVertex
        _draggedVertex.SetAxisGeometry(newAxisPoint, line1Direction, line2Direction)
    End Sub

    ''' <summary>
    ''' Intersects the infinite lines p1-p2 and p3-p4, with t measured along the first. Example: p1
    ''' (0,0), p2 (1,0), p3 (2,-1), p4 (2,1) gives denom 2, t 2 and the point (2,0). Denom is not
    ''' normalised, so the 0.0001 parallel threshold scales with segment lengths.
    ''' </summary>
    Private Function LineLineIntersection(p1 As PointF, p2 As PointF, p3 As PointF, p4 As PointF, ByRef intersection As PointF) As Boolean
        Dim d1x As Double = p2.X - p1.X
        Dim d1y As Double = p2.Y - p1.Y
        Dim d2x As Double = p4.X - p3.X
        Dim d2y As Double = p4.Y - p3.Y

        Dim denom As Double = d1x * d2y - d1y * d2x
        If Math.Abs(denom) < 0.0001 Then
            intersection = PointF.Empty
            Return False
        End If

        Dim dx As Double = p3.X - p1.X
        Dim dy As Double = p3.Y - p1.Y
        Dim t As Double = (dx * d2y - dy * d2x) / denom

        intersection = New PointF(CSng(p1.X + t * d1x), CSng(p1.Y + t * d1y))
        Return True
    End Function

    Private Function CreateMoveCommand(form As Form1, endMousePos As PointF, preRevertPos As PointF, preRevertHasAxis As Boolean,
                                     preRevertAxisPoint As PointF, preRevertLine1Dir As PointF, preRevertLine2Dir As PointF) As ICommand
        ' A snap onto a different vertex merges the two. A snap with no other target vertex moves
        ' to the exact snap point, with no minimum distance.
        If InteractionState.SnapPoint.HasValue Then
            Dim targetVertex = InteractionState.ActionableVertex
            If targetVertex IsNot Nothing AndAlso targetVertex IsNot _draggedVertex Then
                Return New MergeVerticesCommand(_drawingModel, _draggedVertex, targetVertex)
            Else
                Return CreateIntelligentMoveCommand(_originalVertexPos, InteractionState.SnapPoint.Value, preRevertHasAxis,
                                                      preRevertAxisPoint, preRevertLine1Dir, preRevertLine2Dir)
            End If
        Else
            ' The end position is recomputed from endMousePos and the grab offset, not taken from
            ' the live preview.
            Dim finalPos = New PointF(endMousePos.X - _dragStartOffset.X, endMousePos.Y - _dragStartOffset.Y)
            If GeometryUtils_Core.Distance(finalPos, _originalVertexPos) > 0.01F Then
                Return CreateIntelligentMoveCommand(_originalVertexPos, finalPos, preRevertHasAxis,
                                                      preRevertAxisPoint, preRevertLine1Dir, preRevertLine2Dir)
            Else
                Return Nothing ' No change
            End If
        End If
    End Function


    Private Function CreateIntelligentMoveCommand(oldPos As PointF, newPos As PointF, preRevertHasAxis As Boolean,
                                                preRevertAxisPoint As PointF, preRevertLine1Dir As PointF, preRevertLine2Dir As PointF) As ICommand

        ' The axis-aware command is needed when the dragged vertex had or gained axis geometry. It
        ' is also needed when any other vertex in its shapes has asymmetric axis geometry, because
        ' UpdateVertexConnections rewrites those vertices during the drag.
        If _originalHasAxisGeometry OrElse preRevertHasAxis OrElse HasAnyAsymmetricVertices() Then
            Return New MoveVertexWithAxisGeometryCommand(_draggedVertex, oldPos, newPos, _originalHasAxisGeometry,
                                                       _originalAxisPoint, _originalLine1Direction, _originalLine2Direction,
                                                       preRevertHasAxis, preRevertAxisPoint, preRevertLine1Dir, preRevertLine2Dir, _drawingModel)
        Else
            Return MoveVertexCommand.CreateForStandardMove(_draggedVertex, oldPos, newPos, _drawingModel)
        End If
    End Function

    Private Function HasAnyAsymmetricVertices() As Boolean
        Dim currentShapes = _drawingModel.FindShapesContaining(_draggedVertex)
        For Each currentShape In currentShapes
            For Each vertex In currentShape.Vertices
                ' The dragged vertex is excluded because its own state is covered by the two flags
                ' above.
                If vertex IsNot _draggedVertex AndAlso vertex.HasStoredAxisGeometry AndAlso vertex.HasAsymmetricTangents Then
                    Return True
                End If
            Next
        Next
        Return False
    End Function

    Private Sub MarkVertexAreaDirty(position As PointF)
        ' While measurements are visible the whole panel is invalidated, so marking local regions
        ' would be wasted work.
        If DragHandlerUtils.ForceFullInvalidateIfMeasurementsVisible() Then Return ' skip local dirty region

        ' Mark vertex position
        DirtyRegionTracker.MarkPointDirty(position, 50.0F)

        ' Mark neighbor vertices (which will show tangent lines)
        Dim currentShapes = _drawingModel.FindShapesContaining(_draggedVertex)
        For Each currentShape In currentShapes
            ' This covers every other vertex of every containing shape, not only adjacent ones, so
            ' the cost grows with shape size.
            For Each vertex In currentShape.Vertices
                If vertex IsNot _draggedVertex Then
                    DirtyRegionTracker.MarkPointDirty(vertex.Position, 25.0F)
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' Order: the dragged vertex's connections first, then each other vertex's axis geometry before
    ''' its connections, and a model-wide bend reconcile last.
    ''' </summary>
    Private Sub UpdateVertexConnections()
        _drawingModel.UpdateBendConnections(_draggedVertex)

        Dim currentShapes = _drawingModel.FindShapesContaining(_draggedVertex)
        For Each currentShape In currentShapes
            For Each vertex In currentShape.Vertices
                If vertex IsNot _draggedVertex Then
                    ' Update axis geometry if this is a bend vertex with stored geometry
                    If vertex.HasStoredAxisGeometry AndAlso vertex.HasAsymmetricTangents Then
                        UpdateNeighborAxisGeometry(vertex)
                    End If

                    _drawingModel.UpdateBendConnections(vertex)
                End If
            Next
        Next

        TopologyManager.ReconcileAllBendVertices(_drawingModel)
    End Sub

    ''' <summary>
    ''' Same calculation as UpdateAxisGeometryFromNeighbors, applied to another vertex. Keep the two
    ''' in step when changing either.
    ''' </summary>
    Private Sub UpdateNeighborAxisGeometry(vertex As Vertex)
        Dim neighbors = TopologyManager.GetVertexNeighbors(_drawingModel, vertex)
        Dim prevVertex = neighbors.Item1
        Dim nextVertex = neighbors.Item2

        If prevVertex Is Nothing OrElse nextVertex Is Nothing Then Return

        ' Get tangent points (same approach as UpdateAxisGeometryFromNeighbors)
        Dim prevTangentPoint As PointF
        If prevVertex.HasStoredBendGeometry Then
            prevTangentPoint = prevVertex.StoredBendTangent2
        ElseIf prevVertex.HasStoredAxisGeometry Then
            Dim dist As Single = prevVertex.EffectiveTangentDistance2
            prevTangentPoint = New PointF(prevVertex.StoredAxisPoint.X + dist * prevVertex.StoredLine2Direction.X,
                                      prevVertex.StoredAxisPoint.Y + dist * prevVertex.StoredLine2Direction.Y)
        Else
            prevTangentPoint = prevVertex.Position
        End If

        Dim vertexPos = vertex.Position
        Dim currentPos = vertex.Position

        Dim nextTangentPoint As PointF
        If nextVertex.HasStoredBendGeometry Then
            nextTangentPoint = nextVertex.StoredBendTangent1
        ElseIf nextVertex.HasStoredAxisGeometry Then
            Dim dist As Single = nextVertex.EffectiveTangentDistance1
            nextTangentPoint = New PointF(nextVertex.StoredAxisPoint.X + dist * nextVertex.StoredLine1Direction.X,
                                          nextVertex.StoredAxisPoint.Y + dist * nextVertex.StoredLine1Direction.Y)
        Else
            nextTangentPoint = nextVertex.Position
        End If

        ' Calculate new directions and geometry (same logic as UpdateAxisGeometryFromNeighbors)
        Dim dir1Raw = GeometryUtils_Core.SubtractPoints(vertexPos, prevTangentPoint)
        Dim len1 = CSng(Math.Sqrt(dir1Raw.X * dir1Raw.X + dir1Raw.Y * dir1Raw.Y))
        If len1 < 0.001F Then Return

        Dim dir2Raw = GeometryUtils_Core.SubtractPoints(nextTangentPoint, currentPos)
        Dim len2 = CSng(Math.Sqrt(dir2Raw.X * dir2Raw.X + dir2Raw.Y * dir2Raw.Y))
        If len2 < 0.001F Then Return

        ' Calculate new axis point by extending the tangent lines to find intersection
        Dim newAxisPoint As PointF
        If Not LineLineIntersection(prevTangentPoint, vertexPos, currentPos, nextTangentPoint, newAxisPoint) Then
            ' Lines are parallel, use vertex position as fallback
            newAxisPoint = vertex.Position
        End If

        ' Calculate the new line directions from the new axis point
        ' The directions should be the direction from the new axis point to the original tangent points.

        ' Calculate raw directions from the new axis point to the original tangent points
        Dim dir1ToPrevTangentRaw As PointF = GeometryUtils_Core.SubtractPoints(prevTangentPoint, newAxisPoint)
        Dim dir2ToNextTangentRaw As PointF = GeometryUtils_Core.SubtractPoints(nextTangentPoint, newAxisPoint)

        ' Normalize and store these as the new line directions
        Dim lenDir1 = CSng(Math.Sqrt(dir1ToPrevTangentRaw.X * dir1ToPrevTangentRaw.X + dir1ToPrevTangentRaw.Y * dir1ToPrevTangentRaw.Y))
        Dim newLine1Direction As PointF
        If lenDir1 > 0.001F Then
            newLine1Direction = New PointF(dir1ToPrevTangentRaw.X / lenDir1, dir1ToPrevTangentRaw.Y / lenDir1)
        Else
            newLine1Direction = New PointF(-dir1Raw.X / len1, -dir1Raw.Y / len1)
        End If

        Dim lenDir2 = CSng(Math.Sqrt(dir2ToNextTangentRaw.X * dir2ToNextTangentRaw.X + dir2ToNextTangentRaw.Y * dir2ToNextTangentRaw.Y))
        Dim newLine2Direction As PointF
        If lenDir2 > 0.001F Then
            newLine2Direction = New PointF(dir2ToNextTangentRaw.X / lenDir2, dir2ToNextTangentRaw.Y / lenDir2)
        Else
            newLine2Direction = New PointF(dir2Raw.X / len2, dir2Raw.Y / len2)
        End If

        ' Apply the geometry to the neighbor vertex
        vertex.SetAxisGeometry(newAxisPoint, newLine1Direction, newLine2Direction)
    End Sub


    Private Sub UpdateMeasurementsLimited(form As Form1)
        ' Wall-clock throttle. With mouse moves every 10 ms, measurements refresh about every
        ' fourth move.
        If (DateTime.Now - _lastMeasurementUpdate).TotalMilliseconds > 30 Then
            Dim currentVertexPositions = New Dictionary(Of Vertex, PointF)
            currentVertexPositions(_draggedVertex) = _draggedVertex.Position
            ' The helper's returned dictionary replaces the local one, so its result must be
            ' reassigned.
            currentVertexPositions = DragHandlerUtils.ExpandWithConnectedHandles(currentVertexPositions, _drawingModel)
            MeasurementUpdateManager.UpdateFromVertexPositions(currentVertexPositions, _drawingModel, True)
            _lastMeasurementUpdate = DateTime.Now
        End If
    End Sub

End Class
