''' <summary>
''' Rotates the selection rigidly around the first boundary vertex, or translates it when there is
''' none. On release it reverts the live changes and returns a command holding before and after
''' states.
''' </summary>
Public Class GeometricRigidDragHandler
    Implements IDragHandler

    Private ReadOnly _draggedVertex As Vertex
    Private ReadOnly _dragStartWorldPos As PointF
    Private ReadOnly _drawingModel As DrawingModel
    Private ReadOnly _selectionState As GeometricSelectionState
    Private ReadOnly _originalPositions As New Dictionary(Of Vertex, PointF)
    Private ReadOnly _storedGeometries As New Dictionary(Of Vertex, Vertex.StoredGeometryData)
    ''' <summary>
    ''' MinValue makes the first move always pass the throttle.
    ''' </summary>
    Private _lastDragMoveUpdate As DateTime = DateTime.MinValue

    Public Sub New(draggedVertex As Vertex, selectionState As GeometricSelectionState, drawingModel As DrawingModel)
        _draggedVertex = draggedVertex
        _selectionState = selectionState
        _drawingModel = drawingModel
        ' Angles and deltas are measured from the dragged vertex's position, not from the
        ' mouse-down point.
        _dragStartWorldPos = draggedVertex.Position

        ' Store original positions and geometry data for all moving vertices (both selected and boundary)
        For Each v In selectionState.SelectedVertices.Union(selectionState.BoundaryVertices)
            _originalPositions(v) = v.Position
            Dim geom = v.GetStoredGeometry()
            If geom IsNot Nothing Then
                ' Vertices without stored geometry only have their position reset.
                _storedGeometries(v) = geom
            End If
        Next
    End Sub

    Public Sub HandleDragMove(form As Form1, currentMousePos As PointF) Implements IDragHandler.HandleDragMove
        ApplyGeometricChanges(currentMousePos)

        ' Also update the connected bend/tangent handles in real-time since they are not part of the geo calc
        For Each movedVertex In _originalPositions.Keys
            _drawingModel.UpdateBendConnections(movedVertex)
        Next

        ' THROTTLE the measurement updates to one every 30 milliseconds.
        If (DateTime.Now - _lastDragMoveUpdate).TotalMilliseconds > 30 Then
            ' Includes the predicted positions of connected bend handles, which are not part of
            ' the rigid calculation.
            Dim verticesToMeasure = DragHandlerUtils.ExpandWithConnectedHandles(
            _originalPositions.Keys.ToDictionary(Function(v) v, Function(v) v.Position), _drawingModel)
            MeasurementUpdateManager.UpdateFromVertexPositions(verticesToMeasure, _drawingModel, True)

            _lastDragMoveUpdate = DateTime.Now
        End If
    End Sub

    Public Function FinalizeDrag(form As Form1, endMousePos As PointF) As ICommand Implements IDragHandler.FinalizeDrag
        ' Recomputed from the release point, so the final state matches it even if the last move
        ' event was elsewhere.
        ApplyGeometricChanges(endMousePos) ' Perform the final calculation to get the final positions
        ' Checked before the revert below, while positions still hold the result.
        Dim hasPositionChanged As Boolean = _originalPositions.Keys.Any(
            Function(v) GeometryUtils_Core.Distance(v.Position, _originalPositions(v)) > 0.01F)

        ' Store original and final states for the command
        Dim finalStates As New Dictionary(Of Vertex, Tuple(Of PointF, Single))
        Dim originalStates As New Dictionary(Of Vertex, Tuple(Of PointF, Single))
        Dim finalGeometries As New Dictionary(Of Vertex, Vertex.StoredGeometryData)
        For Each v In _originalPositions.Keys
            ' Both states are read here, before the revert.
            originalStates(v) = New Tuple(Of PointF, Single)(_originalPositions(v), v.BendRadius)
            finalStates(v) = New Tuple(Of PointF, Single)(v.Position, v.BendRadius)
            ' The stored bends as the rotation turned them, which a shift alone can't give.
            Dim geom = v.GetStoredGeometry()
            If geom IsNot Nothing Then finalGeometries(v) = geom
        Next

        ' REVERT the live vertex changes back to their original state.
        For Each kvp In _originalPositions
            kvp.Key.Position = kvp.Value
        Next
        ' Geometry is restored after the positions are back.
        For Each kvp In _storedGeometries
            kvp.Key.RestoreStoredGeometry(kvp.Value)
        Next
        ' Bend connections are updated last, once positions and geometry are original again.
        For Each v In _originalPositions.Keys
            _drawingModel.UpdateBendConnections(v)
        Next

        ' Create a command only if there was a meaningful movement.
        If hasPositionChanged Then
            Return New GeometricRigidBodyMoveCommand(_selectionState, originalStates, finalStates, _drawingModel, finalGeometries)
        End If

        Return Nothing
    End Function


    Public Sub RenderPreview(ctx As RenderContext, form As Form1) Implements IDragHandler.RenderPreview
        ' No custom preview rendering needed beyond live state for this approach.
    End Sub

    ''' <summary>
    ''' Applies the rigid transform to the moving vertices, starting from their original state.
    ''' </summary>
    Private Sub ApplyGeometricChanges(mousePos As PointF)
        ' The first boundary vertex serves as the pivot of the rigid transform.
        ' The others (selected or boundary) are reset to their original state and then transformed rigidly.
        Dim primaryDraggedVertex = _selectionState.BoundaryVertices.FirstOrDefault()

        ' Without a boundary vertex as pivot, every vertex is translated from its original
        ' position by the total mouse delta.
        If primaryDraggedVertex Is Nothing OrElse Not _originalPositions.ContainsKey(primaryDraggedVertex) Then
            ' Fallback to simple translation if no clear primary drag point
            Dim translationDelta = New PointF(mousePos.X - _dragStartWorldPos.X, mousePos.Y - _dragStartWorldPos.Y)
            For Each v In _selectionState.SelectedVertices.Union(_selectionState.BoundaryVertices)
                If _originalPositions.ContainsKey(v) Then
                    v.Position = _originalPositions(v) ' Reset to original
                    If _storedGeometries.ContainsKey(v) Then v.RestoreStoredGeometry(_storedGeometries(v)) ' Reset geometry
                    v.Translate(translationDelta.X, translationDelta.Y)
                End If
            Next
        Else
            ' Perform rotation around the anchor vertex
            Dim pivotOriginalPos = _originalPositions(primaryDraggedVertex)
            ' The rotation is the mouse's angle around the pivot minus the start point's angle.
            ' Example: pivot (0,0), start (10,0), mouse (0,10) gives startAngle 0, endAngle π/2,
            ' rotation +π/2.
            Dim startVec = New PointF(_dragStartWorldPos.X - pivotOriginalPos.X, _dragStartWorldPos.Y - pivotOriginalPos.Y)
            Dim currentVec = New PointF(mousePos.X - pivotOriginalPos.X, mousePos.Y - pivotOriginalPos.Y)

            Dim startAngle = Math.Atan2(startVec.Y, startVec.X)
            Dim endAngle = Math.Atan2(currentVec.Y, currentVec.X)
            ' Not normalized, so the range is (-2π, 2π). Differences of 2π give the same rotation.
            Dim rotationAngle = endAngle - startAngle

            ' Apply transformation to all selected vertices, starting from their original positions
            For Each v In _selectionState.SelectedVertices
                If _originalPositions.ContainsKey(v) Then
                    v.Position = _originalPositions(v) ' Reset to original
                    If _storedGeometries.ContainsKey(v) Then v.RestoreStoredGeometry(_storedGeometries(v)) ' Reset geometry
                    ' Reset and then rotated from the original each time, so rotations do not
                    ' compound across moves.
                    v.Rotate(pivotOriginalPos, rotationAngle)
                End If
            Next

            ' Restore BOUNDARY vertices that are NOT being rigidly manipulated to their original position
            For Each v In _selectionState.BoundaryVertices
                ' Boundary vertices, including the pivot, stay at their original state. Every
                ' boundary vertex has a snapshot from the constructor.
                v.Position = _originalPositions(v)
                If _storedGeometries.ContainsKey(v) Then v.RestoreStoredGeometry(_storedGeometries(v)) ' Restore geometry
            Next
        End If
    End Sub


End Class
