''' <summary>
''' Command for moving an entire group of shapes.
''' Handles translation of all vertices in the shapes with proper measurement updates.
''' </summary>
Public Class MoveGroupCommand
    Inherits GroupTransformCommand

    Private _deltaX As Single
    Private _deltaY As Single

    Public Sub New(shapes As List(Of PolylineShape), deltaX As Single, deltaY As Single, drawingModel As DrawingModel)
        MyBase.New(shapes, drawingModel)
        _deltaX = deltaX
        _deltaY = deltaY
    End Sub

    Public Overrides Sub Execute()
        StoreOriginalPositions()
        MoveGroup(_shapes, _deltaX, _deltaY)
    End Sub

    Public Overrides Sub UnExecute()
        RestoreOriginalPositions()
        UpdateAllBendConnectionsInGroup()
    End Sub

    Private Sub MoveGroup(shapes As List(Of PolylineShape), deltaX As Single, deltaY As Single)
        Dim allMovedVertices As New HashSet(Of Vertex)

        ' Use a queue to process shapes in the group and their descendants
        Dim shapeQueue As New Queue(Of PolylineShape)(shapes)
        Dim processedShapes As New HashSet(Of PolylineShape)

        While shapeQueue.Count > 0
            Dim currentShape = shapeQueue.Dequeue()

            ' Skip if already processed (prevents infinite loops in cyclic sub-divisions)
            If processedShapes.Contains(currentShape) Then Continue While
            processedShapes.Add(currentShape)

            ' Find child sub-divisions using DrawingModel's method
            Dim childShapes = _drawingModel.FindChildrenOf(currentShape)
            For Each childShape In childShapes
                If Not processedShapes.Contains(childShape) Then
                    shapeQueue.Enqueue(childShape)
                End If
            Next
        End While

        ' Move all vertices in all processed shapes (includes shapes + all descendants)
        For Each currentShape In processedShapes
            For Each v In currentShape.Vertices
                v.Translate(deltaX, deltaY)
                allMovedVertices.Add(v)
            Next
        Next

        ' Update bend connection geometry follows 
        ' BEFORE updating bend measurements to ensure correct reference positions
        MoveGroup(allMovedVertices.ToList)

    End Sub

    Private Sub MoveGroup(allMovedVertices As List(Of Vertex))
        If _drawingModel Is Nothing Then Exit Sub

        ' Update bend connection geometry for all moved vertices
        For Each movedVertex In allMovedVertices
            _drawingModel.UpdateBendConnections(movedVertex)
        Next

        ' Reconcile all bend geometries globally to maintain G1 continuity
        TopologyManager.ReconcileAllBendVertices(_drawingModel)

        ' Update measurements after bend connections are fully updated
        MeasurementUpdateManager.UpdateFromVertexPositions(allMovedVertices.ToDictionary(Function(v) v, Function(v) v.Position), _drawingModel)
    End Sub

End Class
