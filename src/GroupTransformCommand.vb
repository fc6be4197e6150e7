''' <summary>
''' Base class for commands that transform groups of shapes moving as a unit.
''' Provides common functionality for position/geometry storage and restoration.
''' </summary>
Public MustInherit Class GroupTransformCommand
    Implements ICommand

    Protected _shapes As List(Of PolylineShape)
    Protected _originalPositions As New Dictionary(Of Vertex, PointF)
    Protected _originalGeometries As New Dictionary(Of Vertex, Vertex.StoredGeometryData)
    Protected _drawingModel As DrawingModel

    Public Sub New(shapes As List(Of PolylineShape), drawingModel As DrawingModel)
        _shapes = shapes
        _drawingModel = drawingModel
    End Sub

    Public MustOverride Sub Execute() Implements ICommand.Execute
    Public MustOverride Sub UnExecute() Implements ICommand.UnExecute

    ''' <summary>
    ''' Gets all unique vertices from the shape group.
    ''' </summary>
    Protected Function GetAllUniqueVertices() As List(Of Vertex)
        Return _shapes.SelectMany(Function(s) s.Vertices).Distinct().ToList()
    End Function

    ''' <summary>
    ''' Calculates the center position of the group as the average of all vertex positions.
    ''' </summary>
    Protected Function CalculateGroupCenter() As PointF
        Dim allVertices = GetAllUniqueVertices()
        If allVertices.Count = 0 Then Return PointF.Empty

        Dim centerX = allVertices.Average(Function(v) v.Position.X)
        Dim centerY = allVertices.Average(Function(v) v.Position.Y)

        Return New PointF(centerX, centerY)
    End Function

    ''' <summary>
    ''' Stores the original positions and geometries of all vertices in the group.
    ''' </summary>
    Protected Sub StoreOriginalPositions()
        _originalPositions.Clear()
        _originalGeometries.Clear()
        For Each vertex In GetAllUniqueVertices()
            _originalPositions(vertex) = vertex.Position

            ' Store original geometry if it exists
            Dim storedGeometry = vertex.GetStoredGeometry()
            If storedGeometry IsNot Nothing Then
                _originalGeometries(vertex) = storedGeometry
            End If
        Next
    End Sub

    ''' <summary>
    ''' Restores the original positions and geometries of all vertices.
    ''' </summary>
    Protected Sub RestoreOriginalPositions()
        For Each pair In _originalPositions
            Dim vertex = pair.Key
            vertex.Position = pair.Value
            If _originalGeometries.ContainsKey(vertex) Then
                ' Restore original stored geometry transformed to original position
                vertex.RestoreStoredGeometry(_originalGeometries(vertex))
            Else
                ' Clear stored geometry
                vertex.ClearStoredBendGeometry()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Updates bend connections for all vertices in the group using TopologyManager.
    ''' </summary>
    Protected Sub UpdateAllBendConnectionsInGroup()
        If _drawingModel IsNot Nothing Then
            ' First update bend connection geometry for all vertices in the group
            Dim allVertices = GetAllUniqueVertices()
            For Each vertex In allVertices
                _drawingModel.UpdateBendConnections(vertex)
            Next

            ' Reconcile all bend geometries globally to maintain G1 continuity
            TopologyManager.ReconcileAllBendVertices(_drawingModel)
        End If
    End Sub
End Class
