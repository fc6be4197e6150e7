''' <summary>
''' Changes one vertex's radius. In an open shape it also shifts that vertex and every later vertex
''' so the entering tangent point stays where it was.
''' </summary>
Public Class ChangeBendRadiusCommand
    Implements ICommand

    Private ReadOnly _vertex As Vertex
    Private ReadOnly _drawingModel As DrawingModel
    Private ReadOnly _newBendRadius As Single
    Private ReadOnly _oldBendRadius As Single
    Private _affectedShape As PolylineShape
    Private _upstreamVertices As List(Of Vertex)
    Private _originalPositions As Dictionary(Of Vertex, PointF)

    Public Sub New(vertex As Vertex, newRadius As Single, drawingModel As DrawingModel)
        _vertex = vertex
        _newBendRadius = newRadius
        _drawingModel = drawingModel
        _oldBendRadius = vertex.BendRadius
        ' The affected vertices are fixed at construction from the shape's order at that time.
        ' Only the first shape containing the vertex is considered.
        FindUpstreamVertices()
    End Sub

    Private Sub FindUpstreamVertices()
        _upstreamVertices = New List(Of Vertex)()
        _originalPositions = New Dictionary(Of Vertex, PointF)()

        ' Determine affected shape
        _affectedShape = _drawingModel.FindShapesContaining(_vertex).FirstOrDefault()
        ' For a closed shape or a vertex in no shape, nothing is collected, so only the radius
        ' changes.
        If _affectedShape Is Nothing OrElse _affectedShape.IsClosed Then Return

        Dim numVertices = _affectedShape.VertexCount
        Dim vertexIndex = _affectedShape.GetVertexIndex(_vertex)
        If vertexIndex = -1 Then Return

        ' Collect this vertex and subsequent ones (downstream in drawing flow)
        For i = vertexIndex To numVertices - 1
            ' Despite the name, this holds the vertex itself through the last vertex of the shape.
            _upstreamVertices.Add(_affectedShape.GetVertexAt(i))
        Next
    End Sub

    Public Sub Execute() Implements ICommand.Execute
        ' Store original positions on first execution
        If _originalPositions.Count = 0 Then
            For Each vertex In _upstreamVertices
                _originalPositions(vertex) = vertex.Position
            Next
        End If

        ' 1. Find the pivot for compensation
        Dim pivotPosition = GetCompensationPivot()

        ' Apply new radius
        _vertex.BendRadius = _newBendRadius

        ' Compensate past vertices to maintain local geometric stability
        For Each Vertex In _upstreamVertices
            ' All collected vertices shift by the same offset, so the tail keeps its shape.
            ' Example: a tangent point that moves by (3, -4) shifts each vertex by (-3, 4).
            Dim originalPos = _originalPositions(Vertex)
            ' Shift by the inverse of the pivot's displacement
            Vertex.Position = New PointF(originalPos.X - pivotPosition.X, originalPos.Y - pivotPosition.Y)
        Next

        TopologyManager.ReconcileAllBendVertices(_drawingModel)
    End Sub

    Public Sub UnExecute() Implements ICommand.UnExecute
        ' Restore original radius
        _vertex.BendRadius = _oldBendRadius

        ' Restore original positions
        For Each kvp In _originalPositions
            kvp.Key.Position = kvp.Value
        Next

        TopologyManager.ReconcileAllBendVertices(_drawingModel)
    End Sub

    ''' <summary>
    ''' Calculates how much the pivot vertex moves relative to its neighbor
    ''' when the bend radius changes. This movement must be compensated to keep
    ''' all upstream vertices fixed, ensuring local geometric stability.
    ''' </summary>
    Private Function GetCompensationPivot() As PointF
        If _affectedShape Is Nothing OrElse Not _upstreamVertices.Any() Then
            Return PointF.Empty
        End If

        Dim numVertices = _affectedShape.VertexCount
        Dim vertexIndex = _affectedShape.GetVertexIndex(_vertex)
        If numVertices < 2 OrElse vertexIndex = -1 Then
            Return PointF.Empty
        End If

        Dim pivotVertex As Vertex
        If _affectedShape.IsClosed Then
            pivotVertex = _affectedShape.GetVertexAt((vertexIndex - 1 + numVertices) Mod numVertices)
        Else
            ' For open shapes, the first vertex cannot be moved by compensation
            If vertexIndex = 0 Then Return PointF.Empty
            pivotVertex = _affectedShape.GetVertexAt(vertexIndex - 1)
        End If

        Dim nextVertexPosition As PointF
        If _affectedShape.IsClosed AndAlso vertexIndex = numVertices - 1 Then
            ' The vertex is the last one; the next vertex wraps around to the first
            nextVertexPosition = _originalPositions(_affectedShape.GetVertexAt(0))
        ElseIf vertexIndex < numVertices - 1 Then
            ' The next vertex comes after vertexIndex, so it is always in _originalPositions.
            nextVertexPosition = _originalPositions(_affectedShape.GetVertexAt(vertexIndex + 1))
        Else
            ' The vertex is the last of an open shape; there is no next vertex
            Return PointF.Empty
        End If

        Dim vertexPosition = _originalPositions(_vertex)
        ' The previous vertex is outside the moved set, so its live position equals its original
        ' one.
        Dim oldGeometry = GeometryUtils_Bends.CalculateBend(pivotVertex.Position, vertexPosition, nextVertexPosition, _oldBendRadius, 0.0F, 1.0F)
        Dim newGeometry = GeometryUtils_Bends.CalculateBend(pivotVertex.Position, vertexPosition, nextVertexPosition, _newBendRadius, 0.0F, 1.0F)

        ' If either radius yields no valid bend, the vertices go back to their stored positions
        ' unshifted.
        If Not oldGeometry.IsValid OrElse Not newGeometry.IsValid Then
            Return PointF.Empty
        End If

        ' Calculate the displacement of the entering tangent point. Its negative is the required compensation.
        Dim dx = newGeometry.TangentPoint1.X - oldGeometry.TangentPoint1.X
        Dim dy = newGeometry.TangentPoint1.Y - oldGeometry.TangentPoint1.Y
        ' This returns the displacement itself; Execute subtracts it.
        Return New PointF(dx, dy)
    End Function
End Class
