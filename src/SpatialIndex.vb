''' <summary>
''' Broad phase for hit tests: the bounds of every shape of one model, kept in z-order. The model
''' fills it through DrawingModel.EnsureSpatialIndexCurrent and RebuildSpatialIndex.
''' </summary>
Public Module SpatialIndex
    Private _entries As New List(Of Tuple(Of PolylineShape, RectangleF))

    ''' <summary>The model the entries were built from.</summary>
    Friend Owner As DrawingModel

    ''' <summary>Replaces the entries with the bounds of the model's shapes, in their order.</summary>
    Friend Sub Rebuild(model As DrawingModel)
        Owner = model
        _entries = model.Shapes.Select(Function(s) Tuple.Create(s, GeometryUtils_Core.CalculateShapeBounds(s))).ToList()
    End Sub

    ''' <summary>The shapes whose bounds, grown by tolerance, hold p; bottom first, top-most last.</summary>
    Public Function QueryPoint(p As PointF, tolerance As Single) As List(Of PolylineShape)
        Return _entries.Where(Function(e) p.X >= e.Item2.Left - tolerance AndAlso p.X <= e.Item2.Right + tolerance AndAlso
                                          p.Y >= e.Item2.Top - tolerance AndAlso p.Y <= e.Item2.Bottom + tolerance).
                        Select(Function(e) e.Item1).ToList()
    End Function
End Module
