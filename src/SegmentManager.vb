Public Module SegmentManager
    ''' <summary>
    ''' Migrates a shape from VirtualSegmentView to StoredSegments mode.
    ''' This should be called when a shape is selected for detailed editing or drag operations.
    ''' </summary>
    ''' <param name="shape">The shape to migrate.</param>
    Public Sub MigrateShapeToStoredSegments(shape As PolylineShape)
        ' Only shapes not yet stored are rebuilt, so calling this again on an already stored shape
        ' changes nothing.
        If shape IsNot Nothing AndAlso Not shape.IsUsingStoredSegments Then
            shape.RebuildSegmentsFromVertices()
        End If
    End Sub

    ''' <summary>
    ''' Migrates all shapes in the model to use StoredSegments.
    ''' </summary>
    ''' <param name="model">The drawing model.</param>
    Public Sub MigrateAllShapesToStoredSegments(model As DrawingModel)
        If model Is Nothing Then Return
        
        Dim migratedCount As Integer = 0
        For Each shape In model.Shapes
            ' Same check as the single-shape migration; already stored shapes are left untouched.
            If Not shape.IsUsingStoredSegments Then
                shape.RebuildSegmentsFromVertices()
                migratedCount += 1
            End If
        Next
    End Sub

    ''' <summary>
    ''' Checks if a drawing model has been fully migrated to the new segment system.
    ''' </summary>
    ''' <param name="model">The drawing model.</param>
    ''' <returns>True if all shapes are using StoredSegments.</returns>
    Public Function IsModelFullyMigrated(model As DrawingModel) As Boolean
        ' A missing model is reported as fully migrated, and so is a model with no shapes.
        If model Is Nothing Then Return True
        
        For Each shape In model.Shapes
            ' Stops at the first shape that is not stored; the rest are not examined.
            If Not shape.IsUsingStoredSegments Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Gets a report on the migration status of the drawing model.
    ''' </summary>
    ''' <param name="model">The drawing model.</param>
    ''' <returns>A formatted string reporting migration status.</returns>
    Public Function GetMigrationReport(model As DrawingModel) As String
        ' A missing model yields a fixed text instead of throwing.
        If model Is Nothing Then Return CStr(ChrW(30007) & ChrW(36890) & ChrW(12381) & ChrW(12428))

        Dim totalShapes As Integer = model.Shapes.Count
        Dim migrated As Integer = 0
        Dim totalSegments As Integer = 0
        
        For Each shape In model.Shapes
            If shape.IsUsingStoredSegments Then
                migrated += 1
            End If
            totalSegments += shape.Segments.Count
        Next
        
        Return String.Format(CStr(ChrW(12521) & ChrW(12452) & ChrW(12454) & ChrW(12461) & ChrW(12509) & ChrW(12540) & ChrW(12496) & ChrW(12540) & ChrW(12513) & ChrW(12540) & ChrW(12472) & ChrW(25865) & ChrW(24773) & ChrW(21709) & ChrW(26524) & ChrW(22577) & ChrW(12391) & ChrW(12532) & ChrW(12427) & ChrW(12463) & ChrW(12503)) & "{0}", ChrW(13)) & _
            String.Format(CStr(ChrW(12452) & ChrW(12488) & ChrW(23616) & ChrW(12362) & ChrW(12389) & ChrW(12395) & ChrW(65306)) & "{0}{1}", totalShapes, ChrW(13)) & _
            String.Format(CStr(ChrW(32207) & ChrW(24618) & ChrW(39158) & ChrW(19968) & ChrW(21332) & ChrW(65306)) & "{0} {1}{2}", migrated, If(totalShapes > 0, (migrated * 100) / totalShapes, 0.0), ChrW(13)) & _
            String.Format(CStr(ChrW(28871) & ChrW(22688) & ChrW(24069) & ChrW(32117) & ChrW(29366) & ChrW(21332) & ChrW(65306)) & "{0}{1}", totalSegments, ChrW(13)) & _
            String.Format(CStr(ChrW(12304)) & "{0}" & CStr(ChrW(12305)), If(migrated = totalShapes, CStr(ChrW(23433) & ChrW(20102)), CStr(ChrW(26988) & ChrW(24773) & ChrW(23433) & ChrW(20102))))
    End Function

    ''' <summary>
    ''' Finds the parent shape that contains a given segment.
    ''' Useful when detaching/reattaching segments.
    ''' </summary>
    ''' <param name="model">The drawing model.</param>
    ''' <param name="segment">The segment to find.</param>
    ''' <returns>The parent shape, or Nothing if not found.</returns>
    Public Function FindShapeContainingSegment(model As DrawingModel, segment As Segment) As PolylineShape
        If model Is Nothing OrElse segment Is Nothing Then Return Nothing
        
        ' First check if segment has parent reference
        If segment.ParentShape IsNot Nothing AndAlso Not segment.IsDetached Then
            Return segment.ParentShape
        End If
        
        ' Search through all shapes
        For Each shape In model.Shapes
            ' Only segments inside shapes are searched, so a segment held only in DetachedSegments
            ' returns Nothing. Matching is by Id, not by reference.
            For Each seg In shape.Segments
                If seg.Id = segment.Id Then
                    Return shape
                End If
            Next
        Next
        
        Return Nothing
    End Function

    ''' <summary>
    ''' Finds a segment at a given point within tolerance.
    ''' </summary>
    ''' <param name="model">The drawing model.</param>
    ''' <param name="point">The point to search near.</param>
    ''' <param name="tolerance">The search tolerance.</param>
    ''' <returns>The closest segment, or Nothing if none found.</returns>
    Public Function FindSegmentNearPoint(model As DrawingModel, point As PointF, tolerance As Single) As Segment
        If model Is Nothing Then Return Nothing
        
        Dim result As Segment = Nothing
        ' Starting at Single.MaxValue lets the first segment within tolerance become the best.
        Dim bestDist As Single = Single.MaxValue
        
        For Each shape In model.Shapes
            For Each seg In shape.Segments
                Dim dist = PointToSegmentDistance(point, seg.StartPoint, seg.EndPoint)
                ' A segment must be within tolerance and strictly closer than the best so far. On
                ' a tie the first one found, in shape and segment order, is kept. A negative
                ' tolerance matches nothing.
                If dist <= tolerance AndAlso dist < bestDist Then
                    bestDist = dist
                    result = seg
                End If
            Next
        Next
        
        Return result
    End Function

    ''' <summary>
    ''' Gets all segments connected to a specific vertex position.
    ''' </summary>
    ''' <param name="model">The drawing model.</param>
    ''' <param name="vertex">The vertex to check connections for.</param>
    ''' <returns>A list of connected segments.</returns>
    Public Function GetSegmentsConnectedToVertex(model As DrawingModel, vertex As Vertex) As List(Of Segment)
        Dim result As New List(Of Segment)
        If model Is Nothing OrElse vertex Is Nothing Then Return result
        
        ' Check all shapes
        For Each shape In model.Shapes
            For Each seg In shape.Segments
                ' Vertices are compared by reference. A different vertex at the same position does
                ' not count as connected.
                If seg.StartVertex Is vertex OrElse seg.EndVertex Is vertex Then
                    result.Add(seg)
                End If
            Next
        Next
        
        ' Check detached segments
        For Each seg In model.DetachedSegments
            If seg.StartVertex Is vertex OrElse seg.EndVertex Is vertex Then
                result.Add(seg)
            End If
        Next
        
        Return result
    End Function

    ''' <summary>
    ''' Gets the Point for a specific segment endpoint.
    ''' </summary>
    ''' <param name="segment">The segment.</param>
    ''' <param name="isStart">True for start point, False for end point.</param>
    ''' <returns>The endpoint position.</returns>
    Public Function GetSegmentEndpoint(segment As Segment, isStart As Boolean) As PointF
        If segment Is Nothing Then Return PointF.Empty
        ' A missing segment gives PointF.Empty, which cannot be told apart from a real endpoint at
        ' the origin.
        Return If(isStart, segment.StartPoint, segment.EndPoint)
    End Function

    ''' <summary>
    ''' Determines which end of a segment connects to a vertex.
    ''' </summary>
    ''' <param name="segment">The segment.</param>
    ''' <param name="vertex">The vertex to check.</param>
    ''' <returns>A label for the start end, the end end, or neither.</returns>
    Public Function GetSegmentEndForVertex(segment As Segment, vertex As Vertex) As String
        ' Missing input returns the same label as a vertex at neither end, so the caller cannot
        ' tell the two apart.
        If segment Is Nothing OrElse vertex Is Nothing Then Return CStr(ChrW(12394) & ChrW(12375))
        
        If segment.StartVertex Is vertex Then Return CStr(ChrW(12473) & ChrW(12490) & ChrW(12540) & ChrW(12488))
        If segment.EndVertex Is vertex Then Return CStr(ChrW(12492) & ChrW(12531) & ChrW(12489))
        Return CStr(ChrW(12394) & ChrW(12375))
    End Function

    ''' <summary>
    ''' Finds segments that can connect to a specific vertex.
    ''' </summary>
    ''' <param name="segments">List of candidate segments.</param>
    ''' <param name="vertex">The vertex to connect to.</param>
    ''' <returns>Segments that share the specified vertex.</returns>
    Public Function FindSegmentsSharingVertex(segments As List(Of Segment), vertex As Vertex) As List(Of Segment)
        Dim result As New List(Of Segment)
        If segments Is Nothing OrElse vertex Is Nothing Then Return result
        
        For Each seg In segments
            ' Vertices are compared by reference, as in the model-wide search, but only within the
            ' given list.
            If seg.StartVertex Is vertex OrElse seg.EndVertex Is vertex Then
                result.Add(seg)
            End If
        Next
        
        Return result
    End Function

    ''' <summary>
    ''' Gets the segments within a specific shape that connect to a given vertex.
    ''' </summary>
    ''' <param name="shape">The shape to search.</param>
    ''' <param name="vertex">The vertex to check.</param>
    ''' <returns>Segments in the shape that connect to the vertex.</returns>
    Public Function GetSegmentsInShapeForVertex(shape As PolylineShape, vertex As Vertex) As List(Of Segment)
        Dim result As New List(Of Segment)
        ' Only this shape's segments are searched. Detached segments are never returned here.
        If shape Is Nothing OrElse vertex Is Nothing Then Return result
        
        For Each seg In shape.Segments
            If seg.StartVertex Is vertex OrElse seg.EndVertex Is vertex Then
                result.Add(seg)
            End If
        Next
        
        Return result
    End Function

    ''' <summary>
    ''' Validates that a segment has proper endpoint references.
    ''' </summary>
    ''' <param name="segment">The segment to validate.</param>
    ''' <param name="tolerance">The geometric tolerance for endpoint matching.</param>
    ''' <returns>True if the segment endpoints match its vertex references within tolerance.</returns>
    Public Function ValidateSegmentEndpoints(segment As Segment, Optional tolerance As Single = 0.01F) As Boolean
        ' A missing segment counts as valid, so ValidateShapeSegments does not count it as a
        ' failure.
        If segment Is Nothing Then Return True
        
        Dim startDist = GeometryUtils_Core.Distance(segment.StartPoint, segment.StartVertex.Position)
        Dim endDist = GeometryUtils_Core.Distance(segment.EndPoint, segment.EndVertex.Position)
        
        ' Both ends must match. With the default 0.01, an end that is 0.02 away from its vertex
        ' fails the whole segment.
        Return startDist <= tolerance AndAlso endDist <= tolerance
    End Function

    ''' <summary>
    ''' Validates all segments in a shape.
    ''' </summary>
    ''' <param name="shape">The shape to validate.</param>
    ''' <param name="tolerance">The geometric tolerance.</param>
    ''' <returns>The number of segments that failed validation.</returns>
    Public Function ValidateShapeSegments(shape As PolylineShape, Optional tolerance As Single = 0.01F) As Integer
        If shape Is Nothing Then Return 0
        
        Dim invalidCount = 0
        For Each seg In shape.Segments
            ' The caller's tolerance is passed to every segment, so one shape is judged against a
            ' single threshold.
            If Not ValidateSegmentEndpoints(seg, tolerance) Then
                invalidCount += 1
            End If
        Next
        
        Return invalidCount
    End Function

    ''' <summary>
    ''' Gets a detailed report of segment identity and connectivity.
    ''' Useful for debugging and testing.
    ''' </summary>
    ''' <param name="model">The drawing model.</param>
    ''' <returns>A formatted report string.</returns>
    Public Function GetDetailedSegmentReport(model As DrawingModel) As String
        ' A missing model yields the same fixed text as the migration report.
        If model Is Nothing Then Return CStr(ChrW(30007) & ChrW(36890) & ChrW(12381) & ChrW(12428))
        
        Dim report As New Text.StringBuilder()
        report.AppendLine(CStr(ChrW(12475) & ChrW(12464) & ChrW(12513) & ChrW(12531) & ChrW(12488) & ChrW(35614) & ChrW(24304) & ChrW(35486) & ChrW(26029) & ChrW(12524) & ChrW(12509) & ChrW(12540) & ChrW(12488)))
        report.AppendLine()
        
        Dim totalShapes = model.Shapes.Count
        Dim storedCount As Integer = 0
        Dim totalSegments As Integer = 0
        Dim detachedCount As Integer = model.DetachedSegments.Count
        
        For Each shape In model.Shapes
            If shape.IsUsingStoredSegments Then
                storedCount += 1
            End If
            totalSegments += shape.Segments.Count
        Next
        
        report.AppendLine(String.Format(CStr(ChrW(42994) & ChrW(12375) & ChrW(12304) & ChrW(24418) & ChrW(12280)) & "{0} / {1}", totalShapes, storedCount))
        report.AppendLine(String.Format(CStr(ChrW(23784) & ChrW(25805) & ChrW(12395) & ChrW(24180) & ChrW(21516)) & "{0} " & CStr(ChrW(65288) & ChrW(12450) & ChrW(12479) & ChrW(12481) & ChrW(12513) & ChrW(12531) & ChrW(65289) & ChrW(65306)) & "{1}", totalSegments, detachedCount))
        report.AppendLine()
        
        If totalShapes > 0 Then
            report.AppendLine(CStr(ChrW(12304) & ChrW(24418) & ChrW(12514) & ChrW(33)))
            ' At most the first five shapes are listed (indices 0 to 4). With 3 shapes the loop
            ' runs 0 to 2. With 8 it runs 0 to 4, and the count of the other 3 is appended below.
            For i As Integer = 0 To Math.Min(model.Shapes.Count - 1, 4)
                Dim shape = model.Shapes(i)
                report.AppendLine(String.Format("{0}" & CStr(ChrW(124)) & "{1}", i, shape.Segments.Count) & _
                                String.Format(CStr(ChrW(12288) & ChrW(10502) & ChrW(12288)) & "{0}", If(shape.IsUsingStoredSegments, CStr(ChrW(12473) & ChrW(12488) & ChrW(12450) & ChrW(12480) & ChrW(12486) & ChrW(12540) & ChrW(12466) & ChrW(12540) & ChrW(23433) & ChrW(20102)), CStr(ChrW(12288) & ChrW(19978) & ChrW(12459) & ChrW(12472) & ChrW(12518)) & CStr(ChrW(26988) & ChrW(24773) & ChrW(23433) & ChrW(20102)))) & _
                                String.Format(CStr(ChrW(12288) & ChrW(12288) & ChrW(10502) & ChrW(12306) & ChrW(26178) & ChrW(34442)) & "{0}", shape.IsClosed))
            Next
            If totalShapes > 5 Then
                ' The number of shapes left out of the listing above.
                report.AppendLine(String.Format(CStr(ChrW(12384) & ChrW(20004)) & " {0} " & CStr(ChrW(12367) & ChrW(24418) & ChrW(12514)), totalShapes - 5))
            End If
            report.AppendLine()
        End If
        
        If detachedCount > 0 Then
            report.AppendLine(CStr(ChrW(12304) & ChrW(35499) & ChrW(20999) & ChrW(12426) & ChrW(42994) & ChrW(12375) & ChrW(12304)))
            ' Same five-item cap as the shape listing, applied to detached segments.
            For i As Integer = 0 To Math.Min(detachedCount - 1, 4)
                Dim seg = model.DetachedSegments(i)
                report.AppendLine(String.Format("{0}" & CStr(ChrW(124) & ChrW(27963)) & "{1}", i, seg.Id.ToString().Substring(0, 8)) & _
                                String.Format(CStr(ChrW(12288) & ChrW(65372) & ChrW(34255) & ChrW(28145) & ChrW(20489)) & "{0}" & CStr(ChrW(12288) & ChrW(37109) & ChrW(22613) & ChrW(38897)) & "{1}", seg.ActualLength, seg.Angle))
            Next
            If detachedCount > 5 Then
                ' The number of detached segments left out of the listing above.
                report.AppendLine(String.Format(CStr(ChrW(12304) & ChrW(12384) & ChrW(20004)) & " {0}", detachedCount - 5))
            End If
        End If
        
        Return report.ToString()
    End Function

    ''' <summary>
    ''' Point to segment distance calculation for FindSegmentNearPoint.
    ''' </summary>
    Private Function PointToSegmentDistance(p As PointF, a As PointF, b As PointF) As Single
        Dim dx = b.X - a.X
        Dim dy = b.Y - a.Y
        
        ' A zero-length segment would make the denominator below zero and t NaN, so the distance
        ' to its single point is used instead.
        If dx = 0 AndAlso dy = 0 Then
            Return GeometryUtils_Core.Distance(p, a)
        End If

        ' Projects p onto the line through a and b; t is the fraction of the way from a to b. For
        ' a=(0,0), b=(10,0), p=(5,3), t = 50/100 = 0.5, the projection is (5,0) and the distance
        ' is 3.
        Dim t As Single = ((p.X - a.X) * dx + (p.Y - a.Y) * dy) / (dx * dx + dy * dy)
        ' Clamping to 0..1 measures to the nearest point on the segment, not on the endless line.
        ' For p=(15,4) on the same segment, t=1.5 clamps to 1, so the distance is to (10,0):
        ' sqrt(25+16) ≈ 6.40.
        t = Math.Max(0, Math.Min(1, t))

        Dim projX As Single = a.X + t * dx
        Dim projY As Single = a.Y + t * dy
        Dim proj As New PointF(projX, projY)

        Return GeometryUtils_Core.Distance(p, proj)
    End Function

    ' ===== Segment Detachment and Reattachment =====

    ''' <summary>
    ''' Detaches a segment from its parent shape.
    ''' The segment is physically removed from the parent shape's segment list
    ''' and added to the model's DetachedSegments for independent manipulation.
    ''' </summary>
    ''' <param name="model">The drawing model.</param>
    ''' <param name="segment">The segment to detach.</param>
    ''' <returns>True if detachment was successful.</returns>
    Public Function DetachSegment(model As DrawingModel, segment As Segment) As Boolean
        If model Is Nothing OrElse segment Is Nothing Then Return False
        
        Dim parentShape = segment.ParentShape
        ' A segment without a parent shape cannot be detached and is left where it is.
        If parentShape Is Nothing Then Return False
        
        ' Only works if using StoredSegments
        If Not parentShape.IsUsingStoredSegments Then Return False
        
        ' Remove from shape
        parentShape.RemoveSegment(segment)
        
        ' Add to detached list
        model.DetachSegmentFromShape(segment)
        
        Return True
    End Function

    ''' <summary>
    ''' Reattaches a detached segment to the end of a shape.
    ''' The segment is removed from DetachedSegments and added to the target shape's
    ''' end segment list.
    ''' </summary>
    ''' <param name="model">The drawing model.</param>
    ''' <param name="segment">The segment to reattach.</param>
    ''' <param name="targetShape">The shape to reattach the segment to.</param>
    ''' <returns>True if reattachment was successful.</returns>
    Public Function ReattachSegmentToEnd(model As DrawingModel, segment As Segment, targetShape As PolylineShape) As Boolean
        If model Is Nothing OrElse segment Is Nothing OrElse targetShape Is Nothing Then Return False
        
        ' Ensure target uses StoredSegments
        If Not targetShape.IsUsingStoredSegments Then
            ' The rebuild comes before the segment is added, so the new segment's position is
            ' counted in the rebuilt list.
            targetShape.RebuildSegmentsFromVertices()
        End If
        
        ' Add segment to the end of target shape
        targetShape.AddSegment(segment)
        
        ' Update model tracking
        model.ReattachSegmentToShape(segment, targetShape, targetShape.Segments.Count - 1)
        
        Return True
    End Function

    ''' <summary>
    ''' Reattaches a detached segment at a specific index in a shape.
    ''' Allows insertion at any position within the shape's segment list.
    ''' </summary>
    ''' <param name="model">The drawing model.</param>
    ''' <param name="segment">The segment to reattach.</param>
    ''' <param name="targetShape">The shape to reattach to.</param>
    ''' <param name="index">The insertion point index.</param>
    ''' <returns>True if reattachment was successful.</returns>
    Public Function ReattachSegmentAtIndex(model As DrawingModel, segment As Segment, targetShape As PolylineShape, index As Integer) As Boolean
        If model Is Nothing OrElse segment Is Nothing OrElse targetShape Is Nothing Then Return False
        
        ' Ensure target uses StoredSegments
        If Not targetShape.IsUsingStoredSegments Then
            ' The rebuild comes first, so index refers to positions in the rebuilt list.
            targetShape.RebuildSegmentsFromVertices()
        End If
        
        ' Insert segment at specified index
        targetShape.InsertSegment(index, segment)
        
        ' Update model tracking
        model.ReattachSegmentToShape(segment, targetShape, index)
        
        Return True
    End Function

    ''' <summary>
    ''' Updates segment endpoint references after vertex position changes.
    ''' Call this after moving a vertex to keep segments in sync.
    ''' </summary>
    ''' <param name="segment">The segment to sync.</param>
    Public Sub SyncSegmentEndpoints(segment As Segment)
        ' A missing segment is ignored rather than raising an error.
        If segment Is Nothing Then Return
        segment.UpdateEndpoints()
    End Sub

    ''' <summary>
    ''' Updates endpoints for all segments connected to a specific vertex.
    ''' Should be called after vertex position changes in the model.
    ''' </summary>
    ''' <param name="model">The drawing model.</param>
    ''' <param name="vertex">The vertex that was moved.</param>
    Public Sub SyncSegmentsConnectedToVertex(model As DrawingModel, vertex As Vertex)
        If model Is Nothing OrElse vertex Is Nothing Then Return
        
        ' Reuses the model-wide search, so detached segments touching the vertex are updated too.
        Dim connectedSegments = GetSegmentsConnectedToVertex(model, vertex)
        For Each seg In connectedSegments
            seg.UpdateEndpoints()
        Next
    End Sub

    ''' <summary>
    ''' Updates all segment endpoints in a shape.
    ''' Useful after batch vertex modifications.
    ''' </summary>
    ''' <param name="shape">The shape to sync.</param>
    Public Sub SyncAllSegmentsInShape(shape As PolylineShape)
        If shape Is Nothing Then Return
        shape.UpdateAllSegmentEndpoints()
    End Sub

    ''' <summary>
    ''' Updates all segment endpoints in the entire model.
    ''' Should be called after major structural changes (e.g., file load).
    ''' </summary>
    ''' <param name="model">The drawing model.</param>
    Public Sub SyncAllSegmentsInModel(model As DrawingModel)
        If model Is Nothing Then Return
        model.UpdateAllSegmentEndpoints()
    End Sub

End Module
