''' <summary>
''' Shape modification command - used for bend creation/removal
''' </summary>
Public Class ModifyShapeCommand
    Implements ICommand

    Private _targetShape As PolylineShape
    ''' <summary>
    ''' Position and BendRadius are copied into tuples at construction, so later edits to the same
    ''' Vertex objects cannot change what gets restored; the _oldVertices and _newVertices lists
    ''' keep the object references themselves.
    ''' </summary>
    Private _oldVertexStates As List(Of Tuple(Of PointF, Single))
    Private _newVertexStates As List(Of Tuple(Of PointF, Single))
    Private _oldVertices As List(Of Vertex)
    Private _newVertices As List(Of Vertex)

    ''' <summary>
    ''' The caller must have already modified targetShape and must pass verticesBefore as it was
    ''' before the edit, because the "new" state is read from targetShape at this moment.
    ''' </summary>
    Public Sub New(targetShape As PolylineShape, verticesBefore As List(Of Vertex))
        _targetShape = targetShape
        _oldVertexStates = verticesBefore.Select(Function(v) New Tuple(Of PointF, Single)(v.Position, v.BendRadius)).ToList()
        _newVertexStates = targetShape.Vertices.Select(Function(v) New Tuple(Of PointF, Single)(v.Position, v.BendRadius)).ToList()
        _oldVertices = verticesBefore.ToList()
        _newVertices = targetShape.Vertices.ToList()
    End Sub

    Public Sub Execute() Implements ICommand.Execute
        ' Apply new positions
        _targetShape.SetVertexReferences(_newVertices, False)
        ' Math.Min limits the loop to indices present in both lists; for example, 5 vertices and 4
        ' stored states update indices 0 to 3 only.
        For i = 0 To Math.Min(_targetShape.Vertices.Count - 1, _newVertexStates.Count - 1)
            _targetShape.Vertices(i).Position = _newVertexStates(i).Item1
            _targetShape.Vertices(i).BendRadius = _newVertexStates(i).Item2
        Next
    End Sub

    Public Sub UnExecute() Implements ICommand.UnExecute
        ' Restore old positions
        _targetShape.SetVertexReferences(_oldVertices, False)
        For i = 0 To Math.Min(_targetShape.Vertices.Count - 1, _oldVertexStates.Count - 1)
            _targetShape.Vertices(i).Position = _oldVertexStates(i).Item1
            _targetShape.Vertices(i).BendRadius = _oldVertexStates(i).Item2
        Next
    End Sub
End Class
