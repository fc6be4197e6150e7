''' <summary>
''' Command for deleting a specific vertex from a shape.
''' </summary>
Public Class DeleteVertexCommand
    Implements ICommand

    ''' <summary>
    ''' All undo state is captured in the constructor, before Execute changes the shape.
    ''' </summary>
    Private ReadOnly _drawingModel As DrawingModel
    Private ReadOnly _shape As PolylineShape
    Private ReadOnly _vertex As Vertex
    Private ReadOnly _vertexIndex As Integer
    Private ReadOnly _originalVertexCount As Integer ' Store original count for undo
    Private ReadOnly _wasClosed As Boolean ' Store if shape was closed
    Private _vertexWasDeleted As Boolean = False ' Track if the vertex needs to be added back on undo
    Private _shapeWasDeleted As Boolean = False ' Track if the shape needs to be added back on undo
    Private _shapeBecameOpen As Boolean = False ' Tracks if shape property was changed
    Private _vertexPosition As PointF
    Private _vertexBendRadius As Single
    Private _vertexTangentDistance As Single
    Private _vertexOriginalBendDirection As Integer
    Private _prevNeighborRadius As Single?
    Private _nextNeighborRadius As Single?
    Private _vertexReferenceRemoved As Boolean = False ' Tracks if Execute removed the vertex reference
    Private ReadOnly _forcedBendVertices As New List(Of Vertex) ' Vertices whose bend direction Execute set to 1

    ''' <summary>
    ''' Initializes a new instance of the DeleteVertexCommand class.
    ''' </summary>
    ''' <param name="drawingModel">The data model containing the shapes.</param>
    ''' <param name="shape">The shape containing the vertex.</param>
    ''' <param name="vertexToDelete">The vertex object to delete.</param>
    Public Sub New(drawingModel As DrawingModel, shape As PolylineShape, vertexToDelete As Vertex)
        _drawingModel = drawingModel
        _shape = shape
        _vertex = vertexToDelete ' Store the object
        ' Execute does nothing if the vertex is not found in the shape (negative index). Undo
        ' reinserts the vertex at this index.
        _vertexIndex = shape.GetVertexIndex(vertexToDelete) ' Permanent index for undo
        _originalVertexCount = shape.VertexCount ' Store original count for undo
        _wasClosed = shape.IsClosed ' Store closed state for undo
        ' --- Capture original state of the vertex object for Undo ---
        If vertexToDelete IsNot Nothing Then
            _vertexPosition = vertexToDelete.Position
            _vertexBendRadius = vertexToDelete.BendRadius
            _vertexTangentDistance = vertexToDelete.TangentDistance
            _vertexOriginalBendDirection = vertexToDelete.OriginalBendDirection
        End If
        CaptureOriginalNeighborBendRadii()
    End Sub
    ''' <summary>
    ''' Records the neighbours' bend radii before the delete. In a closed shape the neighbours
    ''' wrap: deleting index 0 of 5 takes the previous neighbour from index 4.
    ''' </summary>
    Private Sub CaptureOriginalNeighborBendRadii()
        ' Capture neighbor radii *before* execute changes anything
        ' Note: Index here is the *model* index (_vertexIndex)
        If _vertexIndex >= 0 AndAlso _shape IsNot Nothing Then
            Dim currentVertexCount = _shape.VertexCount ' Count *before* deletion
            ' A shape with fewer than two vertices has no neighbours, so both radii stay
            ' Nothing.
            If currentVertexCount < 2 Then Return

            ' Previous Neighbor (Index: _vertexIndex - 1)
            If _vertexIndex > 0 Then
                Dim v = _shape.GetVertexAt(_vertexIndex - 1)
                _prevNeighborRadius = v?.BendRadius
            ElseIf _wasClosed AndAlso currentVertexCount > 1 Then
                Dim v = _shape.GetVertexAt(currentVertexCount - 1) ' Last vertex
                _prevNeighborRadius = v?.BendRadius
            End If

            ' Next Neighbor (Index: _vertexIndex + 1)
            If _vertexIndex < currentVertexCount - 1 Then
                Dim v = _shape.GetVertexAt(_vertexIndex + 1)
                _nextNeighborRadius = v?.BendRadius
            ElseIf _wasClosed AndAlso currentVertexCount > 1 Then
                Dim v = _shape.GetVertexAt(0) ' First vertex
                _nextNeighborRadius = v?.BendRadius
            End If
        End If
    End Sub

    ''' <summary>
    ''' Before the delete, a closed shape needs at least 3 vertices and an open shape at least
    ''' 2.
    ''' </summary>
    Private Function CanExecuteDelete() As Boolean
        If Me._vertex Is Nothing OrElse Me._shape Is Nothing Then
            Debug.WriteLine("Delete skipped: Vertex or Shape is null.")
            Return False
        ElseIf Me._vertexIndex < 0 Then
            Debug.WriteLine("Delete skipped: Invalid vertex index found.")
            Return False
        ElseIf Me._wasClosed AndAlso Me._originalVertexCount < 3 Then
            Debug.WriteLine("Delete skipped: Cannot delete vertex from triangle/closed shape (min 2 vertices required).")
            Return False
        ElseIf Not Me._wasClosed AndAlso Me._originalVertexCount < 2 Then
            Debug.WriteLine("Delete skipped: Cannot delete vertex, open shape has fewer than 2 vertices.")
            Return False
        Else
            Return True
        End If
    End Function
    Public Sub Execute() Implements ICommand.Execute


        If Not CanExecuteDelete() Then
            Return ' Exit if null or no longer valid
        End If

        Dim originalCount As Integer = Me._originalVertexCount
        ' A shape left with fewer than two vertices is removed. An open shape of 2 drops to 1
        ' and is removed; a closed shape of 3 drops to 2 and stays.
        Dim shapeShouldBeDeleted As Boolean = (originalCount - 1) < 2

        ' Proceed with deletion
        Me._shape.RemoveVertexReference(Me._vertex)
        Me._vertexReferenceRemoved = True

        ' Dissolve logic performed during execute
        If shapeShouldBeDeleted Then
            Me._drawingModel.RemoveShape(Me._shape)
            Me._shapeWasDeleted = True
        End If
        ' check if vertex is orphaned (not referenced by any shape)
        If Me._drawingModel.GetVertexReferenceCount(Me._vertex) = 0 Then
            Me._drawingModel.RemoveVertex(Me._vertex)
            Me._vertexWasDeleted = True ' Mark vertex for re-adding on Undo
        End If

        ' Rebuild segments for the modified (potentially dissolved) shape ONLY if it still exists
        If Not Me._shapeWasDeleted Then
            Me._shape.RebuildSegmentsFromVertices()
            ' Update timestamps for remaining vertices
            UpdateVertexTimestamps()
            ' Only vertices with direction 0 are changed; a vertex that already has a
            ' direction keeps it.
            If Me._wasClosed AndAlso Me._shape.VertexCount = 2 Then
                ' ALWAYS force a standard convex bend (+1) for all vertices in this simple shape.
                ' Adjacent convex bends naturally form a simple lens shape when closed.
                For Each v In Me._shape.Vertices
                    If v.OriginalBendDirection = 0 Then
                        v.OriginalBendDirection = 1
                        Me._forcedBendVertices.Add(v)
                    End If
                Next v
            End If

            ' Call the unified topology manager, which will handle any conversion
            TopologyManager.ReconcileAllBendVertices(Me._drawingModel)
        End If

        ' --- Invalidate Path Cache --- 
        InvalidateRelatedCaches()
        ' --- End Invalidate Path Cache --- 
    End Sub
    Private Sub UpdateVertexTimestamps()
        If _shape IsNot Nothing Then
            For Each v In Me._shape.Vertices
                v.LastUpdatedTimestamp = DateTime.Now
            Next

        End If
    End Sub
    Private Sub RestoreNeighborBendRadii()
        Dim count = Me._shape.VertexCount
        If _prevNeighborRadius.HasValue Then
            Dim v = Me._shape.GetVertexAt(If(Me._vertexIndex > 0, Me._vertexIndex - 1, count - 1))
            If v IsNot Nothing Then v.BendRadius = _prevNeighborRadius.Value
        End If
        If _nextNeighborRadius.HasValue Then
            Dim v = Me._shape.GetVertexAt(If(Me._vertexIndex < count - 1, Me._vertexIndex + 1, 0))
            If v IsNot Nothing Then v.BendRadius = _nextNeighborRadius.Value
        End If
    End Sub
    Public Sub UnExecute() Implements ICommand.UnExecute
        If Not Me._vertexReferenceRemoved Then Return
        ' The shape and vertex go back into the model before the reference is reinserted and
        ' the segments are rebuilt.
        If Me._shapeWasDeleted Then
            ' Re-add the shape itself if it was marked for deletion during execute
            Me._drawingModel.AddShape(Me._shape)
        End If
        If Me._vertexWasDeleted Then
            Me._drawingModel.AddExistingVertex(Me._vertex) ' Add the vertex back to the model
        End If
        If Me._shapeBecameOpen Then
            Me._shape.IsClosed = True
        End If
        If Me._vertex IsNot Nothing AndAlso Me._vertexIndex >= 0 Then
            ' Reinserts at the index captured before the delete, so the vertex returns to its
            ' old place in the path.
            Me._shape.InsertVertexReference(Me._vertexIndex, Me._vertex) ' Re-insert reference directly
            Me._vertexReferenceRemoved = False
            RestoreNeighborBendRadii()
        End If
        If Me._vertex IsNot Nothing Then
            Me._vertex.BendRadius = _vertexBendRadius
            Me._vertex.TangentDistance = _vertexTangentDistance
            Me._vertex.OriginalBendDirection = _vertexOriginalBendDirection
            ' The saved properties are restored before the rebuild, so the rebuilt segments
            ' use the old position and bend.
            Me._vertex.Position = _vertexPosition
        End If
        For Each v In Me._forcedBendVertices
            v.OriginalBendDirection = 0
        Next v
        Me._forcedBendVertices.Clear()
        Me._shape.RebuildSegmentsFromVertices()
        ' Update timestamps for restored vertices
        UpdateVertexTimestamps()
        If Me._vertex IsNot Nothing Then Me._vertex.LastUpdatedTimestamp = DateTime.Now
        TopologyManager.ReconcileAllBendVertices(Me._drawingModel)

        ' Use helper for undo cache invalidation
        InvalidateRelatedCaches()

    End Sub
    ''' <summary>
    ''' Shared by Execute and undo. The spatial index is rebuilt last, after the selection has
    ''' been checked against the model.
    ''' </summary>
    Private Sub InvalidateRelatedCaches()
        If Me._shape IsNot Nothing Then GraphicsPathCache.Invalidate(Me._shape)
        InteractionState.ClearHoverState()
        SelectionManager.ValidateSelection(Me._drawingModel)

        ' A geometric selection that still holds this vertex is dropped entirely.
        If SelectionManager.HasGeometricSelection AndAlso SelectionManager.IsVertexInGeometricSelection(Me._vertex) Then
            SelectionManager.ClearGeometricSelection()
        End If
        ' Rebuild the spatial index to reflect the changes (like deleted shape/vertex)
        Me._drawingModel.RebuildSpatialIndex()
    End Sub
End Class
