''' <summary>
''' The drawing's data: the finished shapes in z-order (bottom first), the registry of every vertex
''' (shape vertices, active-line vertices and bend helpers), the line being drawn, groups, anchors
''' and detached segments. Removing a shape leaves its groups, anchors and vertices in place, so
''' undo only has to add the shape back.
''' </summary>
Public Class DrawingModel
    Private ReadOnly _shapes As New List(Of PolylineShape)
    Private ReadOnly _vertices As New List(Of Vertex)
    Private ReadOnly _activeVertices As New List(Of Vertex)
    Private ReadOnly _superGroups As New List(Of SuperGroup)
    Private ReadOnly _detachedSegments As New List(Of Segment)
    Private ReadOnly _anchors As New List(Of Tuple(Of PolylineShape, PolylineShape))
    Private ReadOnly _clickPoints As New List(Of PointF)
    Private ReadOnly _bendEndPoints As New List(Of PointF)
    Private _spatialIndexDirty As Boolean = True
    Private _spatialIndexKey As New List(Of Double)

    ''' <summary>Finished shapes in z-order, top-most last.</summary>
    Public ReadOnly Property Shapes As IReadOnlyList(Of PolylineShape)
        Get
            Return _shapes
        End Get
    End Property

    ''' <summary>Every registered vertex, bend helpers included.</summary>
    Public ReadOnly Property Vertices As IReadOnlyList(Of Vertex)
        Get
            Return _vertices
        End Get
    End Property

    ''' <summary>The line being drawn.</summary>
    Public ReadOnly Property ActiveVertices As IReadOnlyList(Of Vertex)
        Get
            Return _activeVertices
        End Get
    End Property

    ''' <summary>All groups in creation order.</summary>
    Public ReadOnly Property SuperGroups As IReadOnlyList(Of SuperGroup)
        Get
            Return _superGroups
        End Get
    End Property

    ''' <summary>Segments taken out of their shape.</summary>
    Public ReadOnly Property DetachedSegments As IReadOnlyList(Of Segment)
        Get
            Return _detachedSegments
        End Get
    End Property

    ''' <summary>Anchor pairs: Item1 is the parent, Item2 the anchored child.</summary>
    Public ReadOnly Property Anchors As IReadOnlyList(Of Tuple(Of PolylineShape, PolylineShape))
        Get
            Return _anchors
        End Get
    End Property

    ''' <summary>Debug click markers.</summary>
    Public ReadOnly Property ClickPoints As IReadOnlyList(Of PointF)
        Get
            Return _clickPoints
        End Get
    End Property

    ''' <summary>Debug bend end markers.</summary>
    Public ReadOnly Property BendEndPoints As IReadOnlyList(Of PointF)
        Get
            Return _bendEndPoints
        End Get
    End Property

    ''' <summary>Adds a click marker.</summary>
    Public Sub AddClickPoint(p As PointF)
        _clickPoints.Add(p)
    End Sub

    ''' <summary>Removes all click markers.</summary>
    Public Sub ClearClickPoints()
        _clickPoints.Clear()
    End Sub

    ''' <summary>Adds a bend end marker.</summary>
    Public Sub AddBendEndPoint(p As PointF)
        _bendEndPoints.Add(p)
    End Sub

    ''' <summary>Removes all bend end markers.</summary>
    Public Sub ClearBendEndPoints()
        _bendEndPoints.Clear()
    End Sub

    ''' <summary>Creates and registers a vertex; it is not added to the active line.</summary>
    Public Function CreateVertex(pos As PointF, radius As Single) As Vertex
        Dim v As New Vertex(pos, radius)
        _vertices.Add(v)
        Return v
    End Function

    ''' <summary>Registers an existing vertex once.</summary>
    Public Sub AddExistingVertex(v As Vertex)
        If Not _vertices.Contains(v) Then _vertices.Add(v)
    End Sub

    ''' <summary>Unregisters v and its bend helpers; shape references and the active line are left alone.</summary>
    Public Sub RemoveVertex(v As Vertex)
        _vertices.Remove(v)
        RemoveBendConnections(v)
    End Sub

    ''' <summary>Number of references to v in the shapes' vertex lists (the active line is not counted).</summary>
    Public Function GetVertexReferenceCount(v As Vertex) As Integer
        Return _shapes.Sum(Function(s) s.Vertices.Where(Function(x) x Is v).Count())
    End Function

    ''' <summary>Every shape that references v, in z-order; never Nothing.</summary>
    Public Function FindShapesContaining(v As Vertex) As List(Of PolylineShape)
        Return _shapes.Where(Function(s) s.Vertices.Contains(v)).ToList()
    End Function

    ''' <summary>Nearest registered vertex (bend helpers skipped) within tolerance, or Nothing.</summary>
    Public Function FindVertexNear(p As PointF, tolerance As Single, exclude As Vertex) As Vertex
        Return _vertices.Where(Function(v) v IsNot exclude AndAlso Not v.IsBendConnection AndAlso GeometryUtils_Core.Distance(p, v.Position) <= tolerance).
                         OrderBy(Function(v) GeometryUtils_Core.Distance(p, v.Position)).FirstOrDefault()
    End Function

    ''' <summary>Appends v to the active line and registers it.</summary>
    Public Sub AddVertexToActiveLine(v As Vertex)
        _activeVertices.Add(v)
        AddExistingVertex(v)
    End Sub

    ''' <summary>Pops the last active vertex and unregisters it when nothing else uses it.</summary>
    Public Sub RemoveLastActiveVertex()
        If _activeVertices.Count = 0 Then Return
        Dim v = _activeVertices(_activeVertices.Count - 1)
        _activeVertices.RemoveAt(_activeVertices.Count - 1)
        If Not _activeVertices.Contains(v) AndAlso GetVertexReferenceCount(v) = 0 Then RemoveVertex(v)
    End Sub

    ''' <summary>Empties the active line; its vertices stay registered.</summary>
    Public Sub ClearActiveLine()
        _activeVertices.Clear()
    End Sub

    ''' <summary>Empties a cancelled active line and unregisters its vertices that nothing else uses.</summary>
    Public Sub DiscardActiveLine()
        While _activeVertices.Count > 0
            RemoveLastActiveVertex()
        End While
    End Sub

    ''' <summary>Puts s on top (once) and registers any of its vertices the model lacks.</summary>
    Public Sub AddShape(s As PolylineShape)
        If Not _shapes.Contains(s) Then _shapes.Add(s)
        For Each v In s.Vertices
            AddExistingVertex(v)
        Next
        _spatialIndexDirty = True
    End Sub

    ''' <summary>Takes s out of Shapes only; its groups, anchors and vertices stay for undo.</summary>
    Public Sub RemoveShape(s As PolylineShape)
        _shapes.Remove(s)
        _spatialIndexDirty = True
    End Sub

    ''' <summary>Moves the bend helpers of v to the current tangent and mid points of its bend.</summary>
    Public Sub UpdateBendConnections(v As Vertex)
        For Each h In _vertices.Where(Function(x) x.BendConnectionParent Is v).ToList()
            h.Position = v.GetBendConnectionPosition(h.BendConnectionType, Me)
        Next
    End Sub

    ''' <summary>Creates and registers a bend helper of parent at the point its type names.</summary>
    Public Function CreateBendConnectedVertex(parent As Vertex, type As BendConnectionType, radius As Single) As Vertex
        Dim v As New Vertex(parent.GetBendConnectionPosition(type, Me), radius) With {
            .BendConnectionParent = parent,
            .BendConnectionType = type
        }
        _vertices.Add(v)
        Return v
    End Function

    ''' <summary>
    ''' Removes the bend helpers of v from the registry; a helper some shape still references is kept
    ''' as a plain vertex instead.
    ''' </summary>
    Public Sub RemoveBendConnections(v As Vertex)
        For Each h In _vertices.Where(Function(x) x.BendConnectionParent Is v).ToList()
            If GetVertexReferenceCount(h) > 0 Then
                h.BendConnectionParent = Nothing
                h.BendConnectionType = BendConnectionType.None
            Else
                _vertices.Remove(h)
            End If
        Next
    End Sub

    ''' <summary>Rebuilds the spatial index when shapes were added or removed, a vertex changed, or it holds another model.</summary>
    Public Sub EnsureSpatialIndexCurrent()
        If _spatialIndexDirty OrElse SpatialIndex.Owner IsNot Me OrElse Not SpatialIndexKey().SequenceEqual(_spatialIndexKey) Then RebuildSpatialIndex()
    End Sub

    ''' <summary>Rebuilds the spatial index from the current shapes.</summary>
    Public Sub RebuildSpatialIndex()
        SpatialIndex.Rebuild(Me)
        _spatialIndexKey = SpatialIndexKey()
        _spatialIndexDirty = False
    End Sub

    ''' <summary>Creates a group of a copy of the shapes, named "Group N", and adds it.</summary>
    Public Function CreateSuperGroup(shapes As List(Of PolylineShape)) As SuperGroup
        Dim g As New SuperGroup(CPS.entity_config_Group & " " & (_superGroups.Count + 1), shapes)
        _superGroups.Add(g)
        Return g
    End Function

    ''' <summary>Adds an existing group once.</summary>
    Public Sub AddSuperGroup(g As SuperGroup)
        If Not _superGroups.Contains(g) Then _superGroups.Add(g)
    End Sub

    ''' <summary>Removes a group; its shapes stay.</summary>
    Public Sub RemoveSuperGroup(g As SuperGroup)
        _superGroups.Remove(g)
    End Sub

    ''' <summary>The first group holding s, or Nothing.</summary>
    Public Function FindSuperGroupContainingShape(s As PolylineShape) As SuperGroup
        Return _superGroups.FirstOrDefault(Function(g) g.MemberShapes.Contains(s))
    End Function

    ''' <summary>Anchors child to parent, replacing any earlier parent of child.</summary>
    Public Sub CreateAnchor(parent As PolylineShape, child As PolylineShape)
        RemoveAnchor(child)
        _anchors.Add(Tuple.Create(parent, child))
    End Sub

    ''' <summary>Removes the anchor of child, if any.</summary>
    Public Sub RemoveAnchor(child As PolylineShape)
        _anchors.RemoveAll(Function(a) a.Item2 Is child)
    End Sub

    ''' <summary>The shape child is anchored to, or Nothing.</summary>
    Public Function FindParentOf(child As PolylineShape) As PolylineShape
        Return _anchors.Where(Function(a) a.Item2 Is child).Select(Function(a) a.Item1).FirstOrDefault()
    End Function

    ''' <summary>The shapes anchored directly to parent; never Nothing.</summary>
    Public Function FindChildrenOf(parent As PolylineShape) As List(Of PolylineShape)
        Return _anchors.Where(Function(a) a.Item1 Is parent).Select(Function(a) a.Item2).ToList()
    End Function

    ''' <summary>Records a segment its shape has let go of.</summary>
    Public Sub DetachSegmentFromShape(seg As Segment)
        If Not _detachedSegments.Contains(seg) Then _detachedSegments.Add(seg)
        seg.IsDetached = True
    End Sub

    ''' <summary>Takes a segment out of DetachedSegments once shape holds it again (at index).</summary>
    Public Sub ReattachSegmentToShape(seg As Segment, shape As PolylineShape, index As Integer)
        _detachedSegments.Remove(seg)
        seg.ParentShape = shape
        seg.IsDetached = False
    End Sub

    ''' <summary>Refreshes the endpoints of every shape segment and every detached segment.</summary>
    Public Sub UpdateAllSegmentEndpoints()
        For Each s In _shapes
            s.UpdateAllSegmentEndpoints()
        Next
        For Each seg In _detachedSegments
            seg.UpdateEndpoints()
        Next
    End Sub

    ''' <summary>Empties the whole drawing (not undoable).</summary>
    Public Sub ClearAll()
        _shapes.Clear()
        _vertices.Clear()
        _activeVertices.Clear()
        _superGroups.Clear()
        _detachedSegments.Clear()
        _anchors.Clear()
        _clickPoints.Clear()
        _bendEndPoints.Clear()
        _spatialIndexDirty = True
        GraphicsPathCache.Clear()
    End Sub

    ''' <summary>
    ''' What the spatial index depends on: per shape its vertex count, then each vertex's position,
    ''' bend radius and last update (timestamps alone miss changes within one clock tick).
    ''' </summary>
    Private Function SpatialIndexKey() As List(Of Double)
        Dim key As New List(Of Double)
        For Each s In _shapes
            key.Add(s.VertexCount)
            For Each v In s.Vertices
                key.AddRange(New Double() {v.Position.X, v.Position.Y, v.BendRadius, v.LastUpdatedTimestamp.Ticks})
            Next
        Next
        Return key
    End Function
End Class
