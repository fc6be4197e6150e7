''' <summary>
''' Collects the world regions that changed since the last repaint, so the canvas can invalidate
''' only their union on screen instead of the whole panel.
''' </summary>
Public Module DirtyRegionTracker

    Private _dirtyWorld As RectangleF = RectangleF.Empty
    Private _hasDirtyRegion As Boolean
    Private _needsFullInvalidate As Boolean
    Private _partialInvalidateCount As Integer
    Private _fullInvalidateCount As Integer

    ''' <summary>
    ''' When False the canvas always repaints the whole panel.
    ''' </summary>
    Public Property Enabled As Boolean = True

    Public ReadOnly Property HasDirtyRegion As Boolean
        Get
            Return _hasDirtyRegion
        End Get
    End Property

    ''' <summary>
    ''' Set by ForceFullInvalidate; the next redraw request repaints the whole panel.
    ''' </summary>
    Public ReadOnly Property NeedsFullInvalidate As Boolean
        Get
            Return _needsFullInvalidate
        End Get
    End Property

    ''' <summary>
    ''' Adds a world rectangle to the dirty union.
    ''' </summary>
    Public Sub MarkDirty(worldBounds As RectangleF)
        _dirtyWorld = If(_hasDirtyRegion, RectangleF.Union(_dirtyWorld, worldBounds), worldBounds)
        _hasDirtyRegion = True
    End Sub

    ''' <summary>
    ''' Marks the square of half-size radius (world units) around a point.
    ''' </summary>
    Public Sub MarkPointDirty(point As PointF, radius As Single)
        MarkDirty(New RectangleF(point.X - radius, point.Y - radius, radius * 2, radius * 2))
    End Sub

    Public Sub MarkVerticesDirty(vertices As IEnumerable(Of Vertex), radius As Single)
        For Each v In vertices
            MarkPointDirty(v.Position, radius)
        Next
    End Sub

    ''' <summary>
    ''' Marks the vertex and, when it holds bend geometry, its arc: the arc lies between the two
    ''' tangent points and the vertex, so marking those three covers it.
    ''' </summary>
    Public Sub MarkVertexWithBendGeometryDirty(vertex As Vertex, radius As Single)
        MarkPointDirty(vertex.Position, radius)
        If vertex.HasStoredBendGeometry Then
            MarkPointDirty(vertex.StoredBendTangent1, radius * GeometryConstants.DIRTY_RADIUS_SECONDARY_FACTOR)
            MarkPointDirty(vertex.StoredBendTangent2, radius * GeometryConstants.DIRTY_RADIUS_SECONDARY_FACTOR)
        End If
    End Sub

    ''' <summary>
    ''' Marks the shape's bounds (bends included) grown by DIRTY_RADIUS_SMALL; Inflate also grows
    ''' the flat bounds of a straight horizontal or vertical shape.
    ''' </summary>
    Public Sub MarkShapeDirty(shape As PolylineShape)
        Dim bounds = GeometryUtils_Core.CalculateShapeBounds(shape)
        bounds.Inflate(GeometryConstants.DIRTY_RADIUS_SMALL, GeometryConstants.DIRTY_RADIUS_SMALL)
        MarkDirty(bounds)
    End Sub

    Public Sub ForceFullInvalidate()
        _needsFullInvalidate = True
    End Sub

    ''' <summary>
    ''' The dirty union converted to panel pixels and grown by DIRTY_REGION_MARGIN; empty when
    ''' nothing is marked.
    ''' </summary>
    Public Function GetDirtyRegionScreen() As Rectangle
        If Not _hasDirtyRegion Then Return Rectangle.Empty
        Dim topLeft = ViewManager.WorldToScreen(_dirtyWorld.Location)
        Dim bottomRight = ViewManager.WorldToScreen(New PointF(_dirtyWorld.Right, _dirtyWorld.Bottom))
        Dim screenRect = Rectangle.FromLTRB(topLeft.X, topLeft.Y, bottomRight.X, bottomRight.Y)
        screenRect.Inflate(GeometryConstants.DIRTY_REGION_MARGIN, GeometryConstants.DIRTY_REGION_MARGIN)
        Return screenRect
    End Function

    ''' <summary>Statistics only.</summary>
    Public Sub RecordPartialInvalidate()
        _partialInvalidateCount += 1
    End Sub

    ''' <summary>Statistics only.</summary>
    Public Sub RecordFullInvalidate()
        _fullInvalidateCount += 1
    End Sub

    Public Sub Clear()
        _dirtyWorld = RectangleF.Empty
        _hasDirtyRegion = False
        _needsFullInvalidate = False
    End Sub

End Module
