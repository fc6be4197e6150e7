''' <summary>
''' Geometric rigid body move command
''' </summary>
Public Class GeometricRigidBodyMoveCommand
    Implements ICommand

    Private _selectionState As GeometricSelectionState
    Private _originalStates As Dictionary(Of Vertex, Tuple(Of PointF, Single))
    Private _finalStates As Dictionary(Of Vertex, Tuple(Of PointF, Single))
    Private _originalGeometries As New Dictionary(Of Vertex, Vertex.StoredGeometryData)
    Private _finalGeometries As New Dictionary(Of Vertex, Vertex.StoredGeometryData)
    Private _drawingModel As DrawingModel
    ' How far, in degrees, each closed shape of the move turns: the turn of its closing edge.
    Private ReadOnly _turns As New Dictionary(Of PolylineShape, Single)

    Public Sub New(selectionState As GeometricSelectionState, originalStates As Dictionary(Of Vertex, Tuple(Of PointF, Single)), finalStates As Dictionary(Of Vertex, Tuple(Of PointF, Single)), drawingModel As DrawingModel, Optional finalGeometries As Dictionary(Of Vertex, Vertex.StoredGeometryData) = Nothing)
        _selectionState = selectionState
        _originalStates = originalStates
        _finalStates = finalStates
        _drawingModel = drawingModel
        If finalGeometries IsNot Nothing Then _finalGeometries = finalGeometries

        ' Store original geometry for vertices with stored geometry
        For Each vertex In _originalStates.Keys
            Dim storedGeometry = vertex.GetStoredGeometry()
            If storedGeometry IsNot Nothing Then
                _originalGeometries(vertex) = storedGeometry
            End If
        Next
        For Each shape In drawingModel.Shapes.Where(Function(s) s.IsClosed AndAlso finalStates.ContainsKey(s.Vertices(0)) AndAlso finalStates.ContainsKey(s.Vertices.Last()))
            Dim a = originalStates(shape.Vertices.Last()).Item1, b = originalStates(shape.Vertices(0)).Item1
            Dim c = finalStates(shape.Vertices.Last()).Item1, d = finalStates(shape.Vertices(0)).Item1
            _turns(shape) = MeasurementTool_Core.CalculateAngle(c, d) - MeasurementTool_Core.CalculateAngle(a, b)
        Next
    End Sub

    Public Sub Execute() Implements ICommand.Execute
        ' Apply final states
        For Each kvp In _finalStates
            Dim vertex = kvp.Key
            Dim position = kvp.Value.Item1
            Dim bendRadius = kvp.Value.Item2

            vertex.Position = position
            vertex.BendRadius = bendRadius

            ' Transform stored geometry to match the new vertex position. Geometry the caller
            ' turned with the vertex is put back as it was; other geometry is shifted.
            If _finalGeometries.ContainsKey(vertex) Then
                vertex.RestoreStoredGeometry(_finalGeometries(vertex))
            ElseIf _originalGeometries.ContainsKey(vertex) Then
                Dim originalPosition = _originalStates(vertex).Item1
                Dim deltaX = position.X - originalPosition.X
                Dim deltaY = position.Y - originalPosition.Y

                ' Restore geometry shifted by the same delta
                vertex.RestoreStoredGeometry(_originalGeometries(vertex))
                vertex.TranslateStoredGeometry(deltaX, deltaY)
            End If
        Next

        ' A closed shape's stored closing direction turns with it, and back in UnExecute.
        For Each kvp In _turns
            ClosedShapeGeometryManager.RotateClosingDirection(kvp.Key, kvp.Value)
        Next
        Dim verticesList = _finalStates.Keys.ToList

        UpdateAllBendConnections(verticesList)

        ' CRITICAL: Update all measurements connected to moved vertices FROM VERTEX POSITIONS
        MeasurementUpdateManager.UpdateFromVertexPositions(_finalStates.ToDictionary(Function(a) a.Key, Function(a) a.Value.Item1), _drawingModel)
    End Sub

    Public Sub UnExecute() Implements ICommand.UnExecute
        ' Restore original states
        For Each kvp In _originalStates
            Dim vertex = kvp.Key
            Dim position = kvp.Value.Item1
            Dim bendRadius = kvp.Value.Item2
            vertex.Position = position
            vertex.BendRadius = bendRadius

            ' Restore original stored geometry transformed to original position
            If _originalGeometries.ContainsKey(vertex) Then
                vertex.RestoreStoredGeometry(_originalGeometries(vertex))
            Else
                vertex.ClearStoredBendGeometry()
            End If
        Next

        For Each kvp In _turns
            ClosedShapeGeometryManager.RotateClosingDirection(kvp.Key, -kvp.Value)
        Next
        Dim verticesList = _originalStates.Keys.ToList

        UpdateAllBendConnections(verticesList)

        ' CRITICAL: Update all measurements connected to restored vertices FROM VERTEX POSITIONS
        MeasurementUpdateManager.UpdateFromVertexPositions(_originalStates.ToDictionary(Function(a) a.Key, Function(a) a.Value.Item1), _drawingModel)
    End Sub

    Private Sub UpdateAllBendConnections(verticesList As List(Of Vertex))
        ' Update bend connections for moved vertices
        If _drawingModel IsNot Nothing Then
            ' First update bend connection geometry
            For Each vertex In verticesList
                _drawingModel.UpdateBendConnections(vertex)
            Next

            ' Reconcile all bend geometries globally to maintain G1 continuity
            TopologyManager.ReconcileAllBendVertices(_drawingModel)
        End If
    End Sub
End Class
