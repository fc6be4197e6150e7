Imports System.Drawing
Imports System.Drawing.Drawing2D


''' <summary>
''' Dragging either tangent handle moves both tangent distances by the same amount along axes fixed
''' from the corner at drag start.
''' </summary>
Public Class BendTangentDragHandler
    Implements IDragHandler

    Private ReadOnly _draggedHandle As Vertex
    Private ReadOnly _drawingModel As DrawingModel
    Private ReadOnly _parentShape As PolylineShape
    Private ReadOnly _draggedTangentType As BendConnectionType

    ' Stored axis data, all measured from the corner toward the respective tangent points
    Private ReadOnly _startDirection As PointF           ' Unit direction from the corner toward the previous line
    Private ReadOnly _endDirection As PointF             ' Unit direction from the corner toward the next line
    Private ReadOnly _cornerPosition As PointF           ' Position of the corner vertex where the tangents emanate from
    Private ReadOnly _tangent1Distance As Single         ' Distance to tangent 1 at drag start
    Private ReadOnly _tangent2Distance As Single         ' Distance to tangent 2 at drag start
    Private ReadOnly _maxDistance As Single              ' Maximum allowed distance for both tangents
    Private ReadOnly _handleProjection As Single         ' Offset between the selected tangent and the mouse at drag start

    ' Store original bend geometry for undo
    Private ReadOnly _originalTangentDistance As Single
    Private ReadOnly _originalTangent1Distance As Single
    Private ReadOnly _originalTangent2Distance As Single
    Private ReadOnly _originalBulgeFactor As Single
    Private ReadOnly _originalBendRadius As Single

    ' Throttling for real-time measurement updates during drag
    Private _lastMeasurementUpdateTime As DateTime = DateTime.MinValue

    ''' <summary>
    ''' Creates a new tangent drag handler.
    ''' </summary>
    ''' <param name="draggedHandle">The tangent point vertex being dragged</param>
    ''' <param name="drawingModel">The drawing model containing the vertex</param>
    Public Sub New(draggedHandle As Vertex, drawingModel As DrawingModel)
        ' The handle passed in is a tangent vertex. Work happens on its parent corner, and the
        ' handle's type picks which axis follows the mouse.
        Me._draggedHandle = draggedHandle.BendConnectionParent
        Me._drawingModel = drawingModel
        Me._parentShape = Me._drawingModel.FindShapesContaining(Me._draggedHandle).FirstOrDefault()
        Me._draggedTangentType = draggedHandle.BendConnectionType

        ' Store original bend geometry for undo
        Me._originalTangentDistance = Me._draggedHandle.TangentDistance
        ' Captured before the constructor overwrites tangent distances and bulge below.
        ' FinalizeDrag restores these values.
        Me._originalTangent1Distance = Me._draggedHandle.TangentDistance1
        Me._originalTangent2Distance = Me._draggedHandle.TangentDistance2
        Me._originalBulgeFactor = Me._draggedHandle.BulgeFactor
        Me._originalBendRadius = Me._draggedHandle.BendRadius

        ' Store corner position and default axis data
        Me._cornerPosition = Me._draggedHandle.Position
        ' These defaults apply when there is no bend or a neighbour is missing, so HandleDragMove
        ' still works on a horizontal axis with a cap of 100.
        Me._startDirection = New PointF(-1, 0)
        Me._endDirection = New PointF(1, 0)
        Me._tangent1Distance = 1.0F
        Me._tangent2Distance = 1.0F
        Me._maxDistance = 100.0F
        Me._handleProjection = 0F

        ' Get both tangent points to establish the fixed axis
        ' Tangent 1 points toward previous vertex, Tangent 2 toward next vertex
        Dim bendPoints = GeometryUtils_Connections.GetBendConnectionPoints(_drawingModel, Me._draggedHandle)

        If bendPoints.HasBend Then
            ' Get the neighboring vertices to examine their tangent directions
            Dim neighbors = TopologyManager.GetVertexNeighbors(_drawingModel, Me._draggedHandle)
            ' Only handle the case with both neighbors present
            If neighbors.Item1 IsNot Nothing AndAlso neighbors.Item2 IsNot Nothing Then
                ' Use pre-calculated geometry to find the exact intersection of the two *visual* neighbor lines.
                Dim prevVertex As Vertex = neighbors.Item1
                Dim nextVertex As Vertex = neighbors.Item2

                ' A neighbour's stored bend exit or entry is used where present, so the lines are
                ' the visible straight segments.
                Dim p1 As PointF = If(prevVertex.HasStoredBendGeometry, prevVertex.StoredBendTangent2, prevVertex.Position)
                Dim p2 As PointF = bendPoints.StartTangent
                Dim p3 As PointF = bendPoints.EndTangent
                Dim p4 As PointF = If(nextVertex.HasStoredBendGeometry, nextVertex.StoredBendTangent1, nextVertex.Position)

                Dim dragStartCornerPosition As PointF
                ' The corner is where the two incoming lines cross, which may differ from the
                ' vertex position once tangents are set.
                If Not Me.TryFindLineIntersection(p1, p2, p3, p4, dragStartCornerPosition) Then
                    dragStartCornerPosition = Me._draggedHandle.Position ' Parallel lines case, revert to fallback.
                End If

                Me._cornerPosition = dragStartCornerPosition

                ' Direction from corner toward the previous line
                Dim toPrev = GeometryUtils_Core.SubtractPoints(p1, Me._cornerPosition)
                Dim toPrevLen As Single = CSng(Math.Sqrt(toPrev.X * toPrev.X + toPrev.Y * toPrev.Y))
                ' A zero-length direction keeps the default axis.
                If toPrevLen > 0.001F Then
                    Me._startDirection = New PointF(toPrev.X / toPrevLen, toPrev.Y / toPrevLen)
                End If

                ' Direction from corner toward the next line
                Dim toNext = GeometryUtils_Core.SubtractPoints(p4, Me._cornerPosition)
                Dim toNextLen As Single = CSng(Math.Sqrt(toNext.X * toNext.X + toNext.Y * toNext.Y))
                If toNextLen > 0.001F Then
                    Me._endDirection = New PointF(toNext.X / toNextLen, toNext.Y / toNextLen)
                End If

                ' Calculate current tangent distances (both positive, always toward their respective tangent points)
                ' Note: Tangent 1 = toward previous vertex, Tangent 2 = toward next vertex
                Me._tangent1Distance = GeometryUtils_Core.Distance(Me._cornerPosition, bendPoints.StartTangent)
                Me._tangent2Distance = GeometryUtils_Core.Distance(Me._cornerPosition, bendPoints.EndTangent)

                ' Ensure minimum distances
                If Me._tangent1Distance < 0.5F Then Me._tangent1Distance = 0.5F
                If Me._tangent2Distance < 0.5F Then Me._tangent2Distance = 0.5F

                ' The maximum distance is limited by the shorter neighbor line, with a small margin
                Me._maxDistance = Math.Min(toPrevLen, toNextLen) * 0.98F

                ' If the neighbor lines are very short, allow reasonable extension
                If Me._maxDistance < 1.0F Then
                    ' The cap above is 98% of the shorter neighbour line; lines of 50 and 30 give
                    ' 29.4. A cap under 1 becomes 100 instead.
                    Me._maxDistance = 100.0F ' Reasonable fallback
                End If

                ' Set up the vertex for axis-based adjustment
                ' Store the corner position in the vertex (stays fixed during drag)
                Me._draggedHandle.SetAxisGeometry(Me._cornerPosition, Me._startDirection, Me._endDirection)
                ' Set both tangent distances from the current geometry
                Me._draggedHandle.SetAsymmetricTangentDistances(Me._tangent1Distance, Me._tangent2Distance)
                ' Set bulge to 1.0F (100%) as baseline - user modifications only
                Me._draggedHandle.BulgeFactor = 1.0F

                ' CRITICAL: Update bend connections so BendConnectionParent is populated
                ' This is needed for measurement display during backend-only updates
                _drawingModel.UpdateBendConnections(Me._draggedHandle)

                ' Projection of the selected tangent point onto its axis
                Dim selectedTangent As PointF = If(Me._draggedTangentType = BendConnectionType.TangentEnd, bendPoints.EndTangent, bendPoints.StartTangent)
                Dim selectedDir = If(Me._draggedTangentType = BendConnectionType.TangentEnd, Me._endDirection, Me._startDirection)
                Dim toSelected = GeometryUtils_Core.SubtractPoints(selectedTangent, Me._cornerPosition)
                Dim selectedProjBeforeMouse = toSelected.X * selectedDir.X + toSelected.Y * selectedDir.Y

                ' And the projection of the current mouse position
                Dim toMouse = GeometryUtils_Core.SubtractPoints(InteractionState.CurrentMouseWorldPosition, Me._cornerPosition)
                Dim selectedProjAtMouse = toMouse.X * selectedDir.X + toMouse.Y * selectedDir.Y

                ' This captures any initial offset between mouse and the selected tangent
                Me._handleProjection = selectedProjBeforeMouse - selectedProjAtMouse
            End If
        End If
    End Sub

    ''' <summary>
    ''' Calculates the intersection point of two line segments.
    ''' This is the authoritative source of truth for the corner's position.
    ''' </summary>
    ''' <returns>True if a valid intersection was found, False otherwise.</returns>
    Private Function TryFindLineIntersection(p1 As PointF, p2 As PointF, p3 As PointF, p4 As PointF, ByRef result As PointF) As Boolean
        ' Intersects the infinite lines through p1-p2 and p3-p4, not the segments.
        Dim d1x As Double = p2.X - p1.X
        Dim d1y As Double = p2.Y - p1.Y
        Dim d2x As Double = p4.X - p3.X
        Dim d2y As Double = p4.Y - p3.Y
        Dim den As Double = (d1x * d2y) - (d1y * d2x)

        ' A near-zero cross product means the lines are parallel; the result is Empty and the
        ' return is False.
        If Math.Abs(den) < 0.0001 Then
            result = PointF.Empty
            Return False
        End If

        ' r is the parameter along p1 to p2. For p1(0,0), p2(1,0), p3(5,-1), p4(5,1): den is 2, r
        ' is 5, and the point is (5,0).
        Dim r As Double = (((p3.X - p1.X) * d2y) - ((p3.Y - p1.Y) * d2x)) / den
        result = New PointF(CSng(p1.X + r * d1x), CSng(p1.Y + r * d1y))
        Return True
    End Function

    ''' <summary>
    ''' Handles drag movement for tangent adjustment.
    ''' Projects mouse position onto the axis of the selected tangent and shifts both tangent distances by the same delta.
    ''' </summary>
    Public Sub HandleDragMove(form As Form1, currentMousePos As PointF) Implements IDragHandler.HandleDragMove
        If Me._draggedHandle Is Nothing Then Return

        ' Invalidate the area around the bend connection before updating
        InvalidateBendConnectionArea()

        ' Axis direction of the selected tangent
        Dim currentDir As PointF = If(Me._draggedTangentType = BendConnectionType.TangentEnd,
                                     Me._endDirection,     ' tangent2 when selected
                                     Me._startDirection)   ' tangent1 when selected

        ' Projection of the mouse onto the selected axis, corrected by the initial offset
        Dim toMouseVector = GeometryUtils_Core.SubtractPoints(currentMousePos, Me._cornerPosition)
        ' The mouse position is projected onto the dragged handle's axis, plus the initial offset.
        Dim targetProjection As Single = toMouseVector.X * currentDir.X + toMouseVector.Y * currentDir.Y + Me._handleProjection

        ' Distance of the selected tangent at drag start
        Dim currentProjection As Single = If(Me._draggedTangentType = BendConnectionType.TangentEnd, Me._tangent2Distance, Me._tangent1Distance)

        ' This is the offset between where the selected tangent was and where the mouse would put it
        Dim actualDeltaDistance As Single = targetProjection - currentProjection

        ' Both tangent distances move by the same delta
        Dim newTangent1Distance As Single = Me._tangent1Distance + actualDeltaDistance
        ' The delta is measured against the drag-start distances, not the previous move. For
        ' starting distances 10 and 14 with delta 3, they become 13 and 17, keeping their
        ' difference.
        Dim newTangent2Distance As Single = Me._tangent2Distance + actualDeltaDistance

        ' Clamp to reasonable bounds
        newTangent1Distance = Math.Max(0.5F, Math.Min(newTangent1Distance, Me._maxDistance))
        ' Each distance is clamped separately to the range 0.5 to the cap, so near a limit the two
        ' can stop shifting together.
        newTangent2Distance = Math.Max(0.5F, Math.Min(newTangent2Distance, Me._maxDistance))

        ' Apply to both tangent distances
        Me._draggedHandle.SetAsymmetricTangentDistances(newTangent1Distance, newTangent2Distance)

        ' Update the actual corner position based on new tangent distance
        UpdateBendConnectionsForDrag()

        ' Re-invalidate after updating to ensure new bend renders on next paint
        InvalidateBendConnectionArea()

        ' Throttled real-time measurement update
        UpdateMeasurementsThrottled()

    End Sub

    ''' <summary>
    ''' Finalizes the drag operation by returning a command for the tangent adjustment.
    ''' </summary>
    Public Function FinalizeDrag(form As Form1, endMousePos As PointF) As ICommand Implements IDragHandler.FinalizeDrag
        If Me._draggedHandle Is Nothing Then Return Nothing

        ' FinalizeDrag reads the dragged values, restores everything captured at construction, and
        ' returns a command that reapplies the dragged values.
        InvalidateBendConnectionArea()

        ' Get the final dual tangent distances that were set during the drag
        Dim finalTangent1Distance As Single = Me._draggedHandle.TangentDistance1  ' tangent 1
        Dim finalTangent2Distance As Single = Me._draggedHandle.TangentDistance2  ' tangent 2

        ' Reset to original state
        Me._draggedHandle.ClearStoredAxisGeometry()
        ' Restore asymmetric tangent distances if either was originally set (>= 0)
        ' Otherwise clear them (fall back to symmetric mode using _tangentDistance)
        If Me._originalTangent1Distance >= 0F OrElse Me._originalTangent2Distance >= 0F Then
            ' A negative stored distance means unset. If both were unset, symmetric mode is
            ' restored from the single tangent distance.
            Me._draggedHandle.SetAsymmetricTangentDistances(Me._originalTangent1Distance, Me._originalTangent2Distance)
        Else
            Me._draggedHandle.ClearAsymmetricTangentDistances()
            Me._draggedHandle.TangentDistance = Me._originalTangentDistance
        End If
        Me._draggedHandle.BulgeFactor = Me._originalBulgeFactor
        Me._draggedHandle.BendRadius = Me._originalBendRadius

        ' Update bend connections to restore original geometry
        UpdateBendConnectionsForDrag()

        ' Only create a command if the values actually changed
        If Math.Abs(finalTangent1Distance - Me._tangent1Distance) > 0.01F OrElse
           Math.Abs(finalTangent2Distance - Me._tangent2Distance) > 0.01F Then

            ' Create and return AsymmetricTangentAdjustCommand with the original and final geometry
            Return New AsymmetricTangentAdjustCommand(
                Me._draggedHandle,
                Me._originalTangentDistance,
                Me._originalTangent1Distance,
                Me._originalTangent2Distance,
                Me._originalBulgeFactor,
                Me._originalBendRadius,
                finalTangent1Distance,
                finalTangent2Distance,
                Me._cornerPosition,
                Me._startDirection,
                Me._endDirection,
                Me._drawingModel)
        End If

        ' The comparison is against the drag-start geometry distances, not the stored originals. A
        ' change of 0.01 or less on both yields no command.
        Return Nothing
    End Function

    Public Sub RenderPreview(ctx As RenderContext, form As Form1) Implements IDragHandler.RenderPreview

    End Sub

    ''' <summary>
    ''' Updates bend connections using shared drag handler utility.
    ''' </summary>
    Private Sub UpdateBendConnectionsForDrag()
        DragHandlerUtils.UpdateBendConnectionsForDrag(Me._draggedHandle, Me._drawingModel)
    End Sub

    ''' <summary>
    ''' Throttled update of measurement displays during drag operations.
    ''' Updates at most about 30 times per second to avoid excessive redraws.
    ''' </summary>
    Private Sub UpdateMeasurementsThrottled()
        ' Check if enough time has passed (30ms throttle)
        If (DateTime.Now - _lastMeasurementUpdateTime).TotalMilliseconds > 30 Then
            ' Measurement refresh happens at most every 30 ms. The MinValue start lets the first
            ' move update.
            Dim positionUpdates = DragHandlerUtils.ExpandWithConnectedHandles(
                New Dictionary(Of Vertex, PointF) From {{Me._draggedHandle, Me._draggedHandle.Position}},
                Me._drawingModel)
            MeasurementUpdateManager.UpdateFromVertexPositions(positionUpdates, Me._drawingModel, True)
            _lastMeasurementUpdateTime = DateTime.Now
        End If
    End Sub

    ''' <summary>
    ''' Invalidates the area around the bend connection.
    ''' Marks all geometry affected by tangent dragging as dirty to ensure
    ''' complete erasure of old bend renderings without incremental paint drift.
    ''' </summary>
    Private Sub InvalidateBendConnectionArea()
        ' Check if measurements are visible - if so, do a simple full invalidation
        ' This ensures measurements clear in old location when vertices move
        If DragHandlerUtils.ForceFullInvalidateIfMeasurementsVisible() Then
            Return
        End If

        ' Mark the vertex's area with a margin of the maximum tangent distance plus 50
        DirtyRegionTracker.MarkPointDirty(Me._draggedHandle.Position, _maxDistance + 50.0F)
    End Sub

End Class
