''' <summary>
''' Places a copy of a stored shape template in the drawing so that its lowest X and Y land on a
''' target point, then selects the result. The first Execute builds new vertices from the template
''' data, then builds shapes that reference those vertices by index. Later Executes re-add the same
''' objects instead of building new ones. UnExecute removes the shapes and every created vertex that
''' no shape still uses. Both directions finish by reconciling all bend vertices.
''' </summary>
Public Class PlaceTemplateCommand
    Implements ICommand

    Private ReadOnly _drawingModel As DrawingModel
    Private ReadOnly _template As ShapeTemplate
    Private ReadOnly _targetPosition As PointF

    ' State for Undo/Redo
    Private _placedShapes As List(Of PolylineShape)
    Private _createdVertices As List(Of Vertex)

    Public Sub New(drawingModel As DrawingModel, template As ShapeTemplate, targetPosition As PointF)
        _drawingModel = drawingModel
        _template = template
        _targetPosition = targetPosition
    End Sub

    Public Sub Execute() Implements ICommand.Execute
        ' Once the first run has set _placedShapes, this is a redo: the same vertex and shape
        ' objects go back into the model, vertices before the shapes that reference them.
        If _placedShapes IsNot Nothing Then
            ' Re-execute (Redo): Restore the previously created objects
            For Each vertex In _createdVertices
                _drawingModel.AddExistingVertex(vertex)
            Next
            For Each shape In _placedShapes
                _drawingModel.AddShape(shape)
            Next
        Else
            ' Initial execution: Create new objects from template data
            _placedShapes = New List(Of PolylineShape)
            _createdVertices = New List(Of Vertex)
            Dim placedVerticesInThisInstance As New List(Of Vertex)
            Dim clipboardData = _template.GeometricData

            ' 1. Calculate translation offset
            Dim minX = clipboardData.UniqueVertexData.Min(Function(a) a.Position.X)
            Dim minY = clipboardData.UniqueVertexData.Min(Function(a) a.Position.Y)
            ' Example: a template whose lowest corner is (10, 20), placed at (100, 100), shifts
            ' every vertex by (90, 80). An empty vertex list makes Min throw.
            Dim translation = New PointF(_targetPosition.X - minX, _targetPosition.Y - minY)

            ' 2. Create new Vertex objects
            For Each vertexData In clipboardData.UniqueVertexData
                Dim newVertex = _drawingModel.CreateVertex(vertexData.Position, vertexData.BendRadius)
                newVertex.TangentDistance = vertexData.TangentDistance
                newVertex.BulgeFactor = vertexData.BulgeFactor
                If vertexData.StoredGeometry IsNot Nothing Then
                    newVertex.RestoreStoredGeometry(vertexData.StoredGeometry)
                End If
                newVertex.Translate(translation.X, translation.Y)
                placedVerticesInThisInstance.Add(newVertex)
                _createdVertices.Add(newVertex)
            Next

            ' 3. Create new Shape objects
            For i = 0 To clipboardData.ShapeVertexIndices.Count - 1
                Dim newShape As New PolylineShape()
                newShape.IsClosed = clipboardData.ShapeProperties(i).Item1
                newShape.Thickness = clipboardData.ShapeProperties(i).Item2
                For Each vertexIndex In clipboardData.ShapeVertexIndices(i)
                    ' Indices point into this run's vertex list in template order, so shapes
                    ' naming the same index share one Vertex object.
                    newShape.AddVertexReference(placedVerticesInThisInstance(vertexIndex))
                Next
                _drawingModel.AddShape(newShape)
                _placedShapes.Add(newShape)
            Next
        End If

        ' --- COMMON LOGIC FOR EXECUTE & REDO ---
        ' Apply intelligent bending to the newly placed shapes.
        TopologyManager.ReconcileAllBendVertices(_drawingModel)

        ' Select the newly created objects.
        SelectionManager.ClearSelection(Nothing)
        For Each shape In _placedShapes
            SelectionManager.ToggleIndividualShape(shape)
        Next
    End Sub

    Public Sub UnExecute() Implements ICommand.UnExecute
        ' Clear the selection if all the shapes about to be removed are selected.
        If _placedShapes.All(Function(s) SelectionManager.IsShapeSelected(s)) Then
            SelectionManager.ClearSelection(Nothing)
        End If
        For Each shape In _placedShapes
            _drawingModel.RemoveShape(shape)
        Next

        For Each vertex In _createdVertices
            ' A created vertex that some shape still references stays in the model.
            If _drawingModel.GetVertexReferenceCount(vertex) = 0 Then
                _drawingModel.RemoveVertex(vertex)
            End If
        Next

        TopologyManager.ReconcileAllBendVertices(_drawingModel)
    End Sub
End Class
