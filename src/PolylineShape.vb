''' <summary>
''' A finished polyline: an ordered list of vertex references (shared with other shapes by
''' reference), the closed flag, and the segments between consecutive vertices.
''' </summary>
Public Class PolylineShape
    Private ReadOnly _vertices As New List(Of Vertex)
    Private _isClosed As Boolean
    Private _segments As New List(Of Segment)
    Private _syncedVertices As Vertex()
    Private _syncedClosed As Boolean

    ''' <summary>The ordered vertex references; the same list as VertexReferences.</summary>
    Public ReadOnly Property Vertices As List(Of Vertex)
        Get
            Return _vertices
        End Get
    End Property

    ''' <summary>The ordered vertex references; the same list as Vertices.</summary>
    Public ReadOnly Property VertexReferences As List(Of Vertex)
        Get
            Return _vertices
        End Get
    End Property

    ''' <summary>True for a closed ring, which has a segment from the last vertex back to the first.</summary>
    Public Property IsClosed As Boolean
        Get
            Return _isClosed
        End Get
        Set(value As Boolean)
            _isClosed = value
            GraphicsPathCache.Invalidate(Me)
        End Set
    End Property

    ''' <summary>Stroke thickness, carried through the clipboard and the library.</summary>
    Public Property Thickness As Single = 1.0F

    ''' <summary>Editable or Completed.</summary>
    Public Property State As ShapeState = ShapeState.Editable

    ''' <summary>Number of vertex references.</summary>
    Public ReadOnly Property VertexCount As Integer
        Get
            Return _vertices.Count
        End Get
    End Property

    ''' <summary>The vertex at index, or Nothing when out of range.</summary>
    Public Function GetVertexAt(index As Integer) As Vertex
        If index < 0 OrElse index >= _vertices.Count Then Return Nothing
        Return _vertices(index)
    End Function

    ''' <summary>Index of v, or -1.</summary>
    Public Function GetVertexIndex(v As Vertex) As Integer
        Return _vertices.IndexOf(v)
    End Function

    ''' <summary>True when the shape references v.</summary>
    Public Function ContainsVertex(v As Vertex) As Boolean
        Return _vertices.Contains(v)
    End Function

    ''' <summary>True when v is the first or the last vertex, whether or not the shape is closed.</summary>
    Public Function IsEndpoint(v As Vertex) As Boolean
        Return _vertices.Count > 0 AndAlso (_vertices(0) Is v OrElse _vertices(_vertices.Count - 1) Is v)
    End Function

    ''' <summary>
    ''' Replaces the vertex references with a copy of vertices; IsClosed is left as it is. With
    ''' rebuildSegments the stored segments are rebuilt at once.
    ''' </summary>
    Public Sub SetVertexReferences(vertices As IEnumerable(Of Vertex), rebuildSegments As Boolean)
        Dim copy = vertices.ToList()
        _vertices.Clear()
        _vertices.AddRange(copy)
        GraphicsPathCache.Invalidate(Me)
        If rebuildSegments Then RebuildSegmentsFromVertices()
    End Sub

    ''' <summary>Appends a vertex reference.</summary>
    Public Sub AddVertexReference(v As Vertex)
        _vertices.Add(v)
        GraphicsPathCache.Invalidate(Me)
    End Sub

    ''' <summary>Inserts a vertex reference at index.</summary>
    Public Sub InsertVertexReference(index As Integer, v As Vertex)
        _vertices.Insert(index, v)
        GraphicsPathCache.Invalidate(Me)
    End Sub

    ''' <summary>Removes the first reference to v.</summary>
    Public Sub RemoveVertexReference(v As Vertex)
        _vertices.Remove(v)
        GraphicsPathCache.Invalidate(Me)
    End Sub

    ''' <summary>Removes the vertex reference at index.</summary>
    Public Sub RemoveVertexReferenceAt(index As Integer)
        _vertices.RemoveAt(index)
        GraphicsPathCache.Invalidate(Me)
    End Sub

    ''' <summary>
    ''' Segment i joins Vertices(i) to Vertices(i+1); a closed shape adds last to first. The same
    ''' objects come back until the vertex list or IsClosed changes, also after direct list writes.
    ''' </summary>
    Public ReadOnly Property Segments As List(Of Segment)
        Get
            If Not SegmentsInSync() Then SyncSegments()
            Return _segments
        End Get
    End Property

    ''' <summary>True once RebuildSegmentsFromVertices has made the segments persistent.</summary>
    Public ReadOnly Property IsUsingStoredSegments As Boolean

    ''' <summary>Rebuilds the segments from the vertices, keeping those whose endpoints survive, and switches to stored segments.</summary>
    Public Sub RebuildSegmentsFromVertices()
        SyncSegments()
        _IsUsingStoredSegments = True
    End Sub

    ''' <summary>Appends a segment (stored mode, reattach).</summary>
    Public Sub AddSegment(seg As Segment)
        Segments.Add(seg)
        seg.ParentShape = Me
    End Sub

    ''' <summary>Inserts a segment at index (stored mode, reattach).</summary>
    Public Sub InsertSegment(index As Integer, seg As Segment)
        Segments.Insert(index, seg)
        seg.ParentShape = Me
    End Sub

    ''' <summary>Takes a segment out of the list (stored mode, detach); the vertices stay.</summary>
    Public Sub RemoveSegment(seg As Segment)
        Segments.Remove(seg)
    End Sub

    ''' <summary>Refreshes the endpoints of every segment.</summary>
    Public Sub UpdateAllSegmentEndpoints()
        For Each seg In Segments
            seg.UpdateEndpoints()
        Next
    End Sub

    ''' <summary>Visible path length: the straight parts plus the bends.</summary>
    Public ReadOnly Property ActualDrawnLength As Single
        Get
            Dim cache = GeometryCalculator.CalculateShapeGeometry(Me)
            If cache.SegmentPoints.Count = 0 Then Return Segments.Sum(Function(s) s.Length)
            Return cache.SegmentPoints.Values.Sum(Function(t) GeometryUtils_Core.Distance(t.Item1, t.Item2)) + BendLengthSum(cache)
        End Get
    End Property

    ''' <summary>Sum of the bend lengths.</summary>
    Public ReadOnly Property TotalBendLength As Single
        Get
            Return BendLengthSum(GeometryCalculator.CalculateShapeGeometry(Me))
        End Get
    End Property

    ''' <summary>ActualDrawnLength without the bends.</summary>
    Public ReadOnly Property StraightLineLength As Single
        Get
            Return ActualDrawnLength - TotalBendLength
        End Get
    End Property

    ''' <summary>The children in path order for the Inspector: segment, inner vertex, segment, ...</summary>
    Public ReadOnly Property CreationHistory As IEnumerable(Of Object)
        Get
            Dim items As New List(Of Object)
            Dim segs = Segments
            For i As Integer = 0 To segs.Count - 1
                items.Add(segs(i))
                If IsClosed OrElse i < segs.Count - 1 Then items.Add(segs(i).EndVertex)
            Next
            Return items
        End Get
    End Property

    ''' <summary>Display name used in menus.</summary>
    Public Overrides Function ToString() As String
        Return String.Format(CPS.entity_config_ShapeID, GetHashCode() Mod 1000)
    End Function

    ''' <summary>Arc length (radius times sweep) or cubic length of each valid bend.</summary>
    Private Shared Function BendLengthSum(cache As GeometryCalculator.ShapeGeometryCache) As Single
        Return cache.BendGeometries.Values.Where(Function(b) b.IsValid).Sum(Function(b) If(b.BendType = BendType.Circular,
            CSng(GeometryUtils_Core.Distance(b.ArcCenter, b.TangentPoint1) * Math.Abs(b.SweepAngle) * Math.PI / 180.0),
            BendMeasurementUtilities.CalculateBezierArcLength(b.TangentPoint1, b.ControlPoint1, b.ControlPoint2, b.TangentPoint2)))
    End Function

    ''' <summary>True while the segments were built from the current vertex references and IsClosed.</summary>
    Private Function SegmentsInSync() As Boolean
        If _syncedVertices Is Nothing OrElse _syncedClosed <> _isClosed OrElse _syncedVertices.Length <> _vertices.Count Then Return False
        For i As Integer = 0 To _vertices.Count - 1
            If _syncedVertices(i) IsNot _vertices(i) Then Return False
        Next
        Return True
    End Function

    ''' <summary>Builds a new segment list from the vertices, reusing segments whose (start, end) pair is unchanged.</summary>
    Private Sub SyncSegments()
        Dim reusable As New Dictionary(Of Tuple(Of Vertex, Vertex), Segment)
        For Each seg In _segments
            Dim key = Tuple.Create(seg.StartVertex, seg.EndVertex)
            If Not reusable.ContainsKey(key) Then reusable(key) = seg
        Next
        Dim n As Integer = _vertices.Count
        Dim count As Integer = If(n < 2, 0, If(_isClosed, n, n - 1))
        Dim fresh As New List(Of Segment)(count)
        For i As Integer = 0 To count - 1
            Dim key = Tuple.Create(_vertices(i), _vertices((i + 1) Mod n))
            Dim seg As Segment = Nothing
            If reusable.TryGetValue(key, seg) Then
                reusable.Remove(key)
                seg.ParentShape = Me
            Else
                seg = New Segment(key.Item1, key.Item2, Me)
            End If
            fresh.Add(seg)
        Next
        _segments = fresh
        _syncedVertices = _vertices.ToArray()
        _syncedClosed = _isClosed
    End Sub
End Class
