Imports System.Drawing.Drawing2D

''' <summary>
''' Provides geometric hit-testing utilities, including hit testing with
''' returning of interpolated hit-point.
''' </summary>
Public Module HitTestManager

    ''' <summary>
    ''' Represents the result of a vertex hit test.
    ''' </summary>
    Public Structure VertexHit
        Public Vertex As Vertex
        Public Shape As PolylineShape
        ''' <summary>
        ''' Index is the position in the shape's VertexReferences, or in ActiveVertices when Shape
        ''' is Nothing.
        ''' </summary>
        Public Index As Integer
        Public ReadOnly Property IsValid As Boolean
            Get
                Return Vertex IsNot Nothing
            End Get
        End Property
    End Structure

    ''' <summary>
    ''' Represents the result of a segment hit test.
    ''' </summary>
    Public Structure SegmentHit
        Public Segment As Segment
        ''' <summary>
        ''' The closest point on the hit segment; PointF.Empty when Segment is Nothing.
        ''' </summary>
        Public HitPoint As PointF
        Public ReadOnly Property IsValid As Boolean
            Get
                Return Segment IsNot Nothing
            End Get
        End Property
    End Structure

    ''' <summary>
    ''' Finds a composite component (like a T-junction) that the mouse is hovering over.
    ''' For closed two-vertex shapes, it tests their handles and straight segments individually.
    ''' </summary>
    Public Function HitTestComponent(ByVal drawingModel As DrawingModel, ByVal position As PointF, ByVal tolerance As Single) As Object ' Returns Vertex, PolylineShape or Segment
        drawingModel.EnsureSpatialIndexCurrent()
        ' The broad query uses twice the hit tolerance, a wider net than the exact tests below.
        Dim candidates = SpatialIndex.QueryPoint(position, tolerance * 2)

        ' Loop through candidates from top-most to bottom-most.
        For i As Integer = candidates.Count - 1 To 0 Step -1
            ' Candidates are walked from the end of the list, so later entries take precedence.
            Dim shape = candidates(i)

            ' A closed two-vertex shape runs only HitTestStraightSegment; a miss moves on to the
            ' next candidate without calling HitTestSingleShape.
            If shape.IsClosed AndAlso shape.VertexCount = 2 Then
                ' For closed shapes, prioritize hitting the straight segments over the whole shape.
                ' This allows activating a single line of a T-junction.
                Dim segHit = HitTestStraightSegment(shape, position, tolerance)
                If segHit IsNot Nothing Then
                    Return segHit
                End If
            Else
                ' For non-closed shapes, just hit-test the whole shape.
                Dim shapeHit = HitTestSingleShape(shape, drawingModel, position, tolerance)
                If shapeHit IsNot Nothing Then
                    Return shapeHit
                End If
            End If
        Next

        ' Unlike HitTestVertex, HitTestSegment and HitTestShape, there is no pass over shapes
        ' outside the spatial query.
        Return Nothing ' Nothing found
    End Function


    ''' <summary>
    ''' Requests a new segment to be used as the master anchor segment when clicking on a junction vertex.
    ''' The selection logic prioritizes distance, and uses the alignment with the click direction
    ''' (dot product) to break near-ties.
    ''' </summary>
    Public Function FindClosestSegmentAtJunction(ByVal drawingModel As DrawingModel, junctionVertex As Vertex, testPoint As PointF) As Segment
        If drawingModel Is Nothing OrElse junctionVertex Is Nothing Then Return Nothing

        ' --- Multi-Stage Anchor Selection ---
        ' Multi-level comparison: distance first, then directional alignment (dot product).
        Dim bestSegment As Segment = Nothing
        Dim minDistance As Single = Single.MaxValue
        ' -2 lies below every real dot product and equals what CalculateSegmentAlignment returns
        ' for a zero-length vector.
        Dim bestAlignment As Single = -2.0F ' Dot product ranges from -1 to 1

        For Each shape In drawingModel.FindShapesContaining(junctionVertex)
            ' Only consider segments connected to the junction vertex
            For Each seg In shape.Segments
                ' Only segments touching the junction by reference are compared. The first one
                ' always takes the first branch, because minDistance starts at Single.MaxValue.
                If seg.StartVertex Is junctionVertex OrElse seg.EndVertex Is junctionVertex Then
                    ' 1. Calculate Distance from the click point to the segment line.
                    Dim dist = GeometryUtils_Core.FindDistanceToSegment(testPoint, seg.StartVertex.Position, seg.EndVertex.Position).Item1

                    ' A segment more than 0.1 units closer wins outright; within 0.1 of the
                    ' current best, alignment decides. With a best of 2.0, a segment at 1.85 wins
                    ' at once, while one at 1.95 or 2.05 wins only if it is better aligned.
                    If dist < minDistance - 0.1F Then
                        ' Found a clearly closer segment by distance.
                        minDistance = dist
                        bestSegment = seg
                        ' Alignment is stored on an outright win too, so later near-ties compare
                        ' against it.
                        bestAlignment = CalculateSegmentAlignment(junctionVertex, testPoint, seg)
                    ElseIf dist < minDistance + 0.1F Then
                        ' If distances are effectively equal (the ambiguous case), calculate alignment.
                        Dim alignment = CalculateSegmentAlignment(junctionVertex, testPoint, seg)

                        If alignment > bestAlignment Then
                            ' This segment is better aligned with the click direction than the previously found best segment.
                            minDistance = dist ' Ensure minDistance is the new best distance
                            bestSegment = seg
                            bestAlignment = alignment
                        End If
                    End If
                End If
            Next
        Next

        ' Nothing when no shape contains the junction vertex or none of its segments touch it.
        Return bestSegment
    End Function

    ''' <summary>
    ''' Calculates the dot product (directional alignment) between the vector from the junction vertex
    ''' to the click point, and the vector from the junction vertex to the segment's other endpoint.
    ''' </summary>
    ''' <returns>The dot product (1 = perfectly aligned, 0 = perpendicular, -1 = opposite).</returns>
    Private Function CalculateSegmentAlignment(ByVal junctionVertex As Vertex, ByVal clickPoint As PointF, ByVal seg As Segment) As Single
        ' Vector 1: From junction vertex to click point
        Dim v1 = GeometryUtils_Core.NormalizeVector(GeometryUtils_Core.SubtractPoints(clickPoint, junctionVertex.Position))

        ' A click exactly on the junction has no direction, and -2 never beats a stored alignment.
        If v1.IsEmpty Then Return -2.0F

        ' Get the other vertex of the segment
        Dim otherVertex = If(seg.StartVertex Is junctionVertex, seg.EndVertex, seg.StartVertex)

        ' Vector 2: From junction vertex to the other segment endpoint
        Dim v2 = GeometryUtils_Core.NormalizeVector(GeometryUtils_Core.SubtractPoints(otherVertex.Position, junctionVertex.Position))

        ' The same holds when the other endpoint coincides with the junction. Example: a click
        ' direction of (1,0) and a segment direction of (0.6,0.8) give 0.6.
        If v2.IsEmpty Then Return -2.0F

        ' Dot Product: v1.X * v2.X + v1.Y * v2.Y
        Return (v1.X * v2.X) + (v1.Y * v2.Y)
    End Function
    ''' <summary>
    ''' Requests the closest Segment at a junction vertex.
    ''' Prioritizes based on both minimum distance and directional alignment to the clicked vector.
    ''' </summary>
    ''' <returns>The <c>PolylineShape</c> parent of the closest <c>Segment</c>.</returns>
    Public Function FindClosestSegmentToPointAtJunction(ByVal drawingModel As DrawingModel, junctionVertex As Vertex, testPoint As PointF) As PolylineShape
        Dim closestSegment = FindClosestSegmentAtJunction(drawingModel, junctionVertex, testPoint)
        ' Nothing passes through when no segment is found.
        Return closestSegment?.ParentShape
    End Function

    ''' <summary>
    ''' Tests a specific point against all vertices in the model using the spatial index.
    ''' </summary>
    ''' <returns>A VertexHit structure detailing what was hit, if anything.</returns>
    Public Function HitTestVertex(ByVal drawingModel As DrawingModel, ByVal position As PointF, ByVal tolerance As Single) As VertexHit
        drawingModel.EnsureSpatialIndexCurrent()

        ' 1. Get a broad list of all shapes near the mouse.
        Dim candidates = SpatialIndex.QueryPoint(position, tolerance)

        ' 2. Iterate through candidates from top-most to bottom-most.
        For i As Integer = candidates.Count - 1 To 0 Step -1
            Dim shape = candidates(i)
            ' 3. Within each shape, check its vertices for a hit.
            For j As Integer = 0 To shape.VertexReferences.Count - 1
                Dim v = shape.VertexReferences(j)
                ' The first vertex within tolerance is returned, not the nearest, so order decides
                ' among overlapping vertices.
                If GeometryUtils_Core.Distance(position, v.Position) <= tolerance Then
                    Return New VertexHit With {.Vertex = v, .Shape = shape, .Index = j}
                End If
            Next
        Next

        ' 4. If no hit was found in the spatial index candidates, check all other shapes, top-most first.
        '    This handles cases where a vertex is slightly outside its parent's
        '    broad phase bounding box or when the spatial index is not used.
        For Each shape In drawingModel.Shapes.AsEnumerable().Reverse()
            ' Shapes already tested from the spatial query are skipped.
            If Not candidates.Contains(shape) Then ' Avoid re-checking
                For j As Integer = 0 To shape.VertexReferences.Count - 1
                    Dim v = shape.VertexReferences(j)
                    If GeometryUtils_Core.Distance(position, v.Position) <= tolerance Then
                        Return New VertexHit With {.Vertex = v, .Shape = shape, .Index = j}
                    End If
                Next
            End If
        Next

        ' 5. If still no hit was found, check active (unfinished) vertices.
        '    These are not yet in the spatial index.
        If drawingModel.ActiveVertices.Count > 0 Then
            ' Active vertices come last; such a hit has no Shape, and Index counts into
            ' ActiveVertices.
            For i As Integer = 0 To drawingModel.ActiveVertices.Count - 1
                Dim v = drawingModel.ActiveVertices(i)
                If GeometryUtils_Core.Distance(position, v.Position) <= tolerance Then
                    ' Return a consistent VertexHit object.
                    Return New VertexHit With {.Vertex = v, .Shape = Nothing, .Index = i}
                End If
            Next
        End If

        Return New VertexHit With {.Vertex = Nothing}
    End Function

    ''' <summary>
    ''' Tests a specific point against all segments in the model.
    ''' </summary>
    ''' <returns>A SegmentHit structure detailing what was hit, if anything.</returns>
    Public Function HitTestSegment(ByVal drawingModel As DrawingModel, ByVal position As PointF, ByVal tolerance As Single) As SegmentHit
        drawingModel.EnsureSpatialIndexCurrent()
        Dim candidates = SpatialIndex.QueryPoint(position, tolerance)
        Dim closestDist As Single = Single.MaxValue
        Dim closestSegment As Segment = Nothing
        Dim closestPoint As PointF = PointF.Empty

        ' All candidates are scanned and the nearest segment wins regardless of list order; on
        ' equal distance the earlier one stays.
        For Each shape In candidates
            For Each s In shape.Segments
                ' Distance is measured to the straight line between vertex positions, so bend
                ' geometry is not considered.
                Dim distTuple = GeometryUtils_Core.FindDistanceToSegment(position, s.StartVertex.Position, s.EndVertex.Position)
                If distTuple.Item1 < closestDist AndAlso distTuple.Item1 <= tolerance Then
                    closestDist = distTuple.Item1
                    closestSegment = s
                    closestPoint = distTuple.Item2
                End If
            Next
        Next

        ' Fallback for shapes missed by the spatial index
        If closestSegment Is Nothing Then
            For Each shape In drawingModel.Shapes
                If Not candidates.Contains(shape) Then
                    For Each s In shape.Segments
                        Dim distTuple = GeometryUtils_Core.FindDistanceToSegment(position, s.StartVertex.Position, s.EndVertex.Position)
                        If distTuple.Item1 < closestDist AndAlso distTuple.Item1 <= tolerance Then
                            closestDist = distTuple.Item1
                            closestSegment = s
                            closestPoint = distTuple.Item2
                        End If
                    Next
                End If
            Next
        End If

        Return New SegmentHit With {.Segment = closestSegment, .HitPoint = closestPoint}
    End Function

    ''' <summary>
    ''' Tests if a point is on the visible outline of any shape.
    ''' </summary>
    ''' <returns>The hit PolylineShape, or Nothing.</returns>
    Public Function HitTestShape(ByVal drawingModel As DrawingModel, ByVal position As PointF, ByVal tolerance As Single) As PolylineShape
        drawingModel.EnsureSpatialIndexCurrent()
        ' Twice the tolerance for the broad query, matching HitTestComponent.
        Dim candidates = SpatialIndex.QueryPoint(position, tolerance * 2)

        ' Iterate from top-most (end of list) to bottom-most.
        For i As Integer = candidates.Count - 1 To 0 Step -1
            Dim shape = candidates(i)
            ' --- Use the GraphicsPathCache ---
            Dim path As GraphicsPath = GraphicsPathCache.GetPath(shape, drawingModel)

            ' A pen width of twice the tolerance reaches the tolerance on each side of the
            ' outline. Only the pen is disposed here; the path comes from GraphicsPathCache.
            Using outlinePen As New Pen(Color.Black, tolerance * 2)
                ' Test the point against the shape's outline, widened by the tolerance.
                If path.IsOutlineVisible(position, outlinePen) Then
                    Return shape
                End If
            End Using
        Next

        ' Fallback for shapes missed by the spatial index, top-most first
        For Each shape In drawingModel.Shapes.AsEnumerable().Reverse()
            If Not candidates.Contains(shape) Then
                Dim path As GraphicsPath = GraphicsPathCache.GetPath(shape, drawingModel)

                Using outlinePen As New Pen(Color.Black, tolerance * 2)
                    ' Use the same outline hit test here for the fallback.
                    If path.IsOutlineVisible(position, outlinePen) Then
                        Return shape
                    End If
                End Using
            End If
        Next

        Return Nothing
    End Function


    ''' <summary>
    ''' Private helper to find what (bend vertex or segment) was hit on a single shape.
    ''' </summary>
    ''' <param name="shape">The shape to test against.</param>
    ''' <param name="drawingModel">The DrawingModel context, required to resolve bend segment geometry.</param>
    ''' <returns>The specific Vertex or Segment that was hit, or Nothing.</returns>
    Private Function HitTestSingleShape(ByVal shape As PolylineShape, ByVal drawingModel As DrawingModel, ByVal position As PointF, ByVal tolerance As Single) As Object

        ' 1. Test against the GEOMETRIC vertices (which are now the bend control points).
        '    Only vertices with bend parameters are tested.
        For i As Integer = 0 To shape.VertexCount - 1
            Dim currentVertex As Vertex = shape.GetVertexAt(i)

            ' A vertex is tested as a bend handle when either BendRadius or TangentDistance
            ' differs from zero by at least 0.01.
            If Not (Math.Abs(currentVertex.BendRadius) < 0.01F) OrElse Not (Math.Abs(currentVertex.TangentDistance) < 0.01F) Then
                ' Get the neighbors needed for the bend calculation.
                Dim neighbors = TopologyManager.GetVertexNeighbors(drawingModel, currentVertex)

                ' Vertices with either neighbor missing are skipped.
                If neighbors IsNot Nothing AndAlso neighbors.Item1 IsNot Nothing AndAlso neighbors.Item2 IsNot Nothing Then
                    Dim prevVertex As Vertex = neighbors.Item1
                    Dim nextVertex As Vertex = neighbors.Item2

                    ' Calculate the geometric path for the bend using its specific parameters.
                    Dim bend = GeometryUtils_Bends.CalculateBend(prevVertex.Position, currentVertex.Position, nextVertex.Position, currentVertex.BendRadius, currentVertex.TangentDistance, currentVertex.BulgeFactor)

                    If bend.IsValid Then
                        ' Perform the specific, robust hit test on the resulting geometry.
                        If HitTestBend(position, bend, currentVertex, tolerance) Then
                            Return currentVertex ' SUCCESS: Return the parametric control vertex itself.
                        End If
                    End If
                End If
            End If
        Next

        '2. If no handle was hit, test for a simple straight segment using its persistent StraightLine...Point properties.
        For Each seg In shape.Segments
            ' Uses the stored straight-line end points rather than vertex positions. The first
            ' segment within tolerance is returned, not the nearest.
            If GeometryUtils_Core.FindDistanceToSegment(position, seg.StraightLineStartPoint, seg.StraightLineEndPoint).Item1 <= tolerance Then
                Return seg
            End If
        Next

        Return Nothing ' Nothing found on this shape
    End Function


    ''' <summary>
    ''' Hit-tests the direct straight-line segment of a closed, two-vertex shape.
    ''' </summary>
    Private Function HitTestStraightSegment(ByVal shape As PolylineShape, ByVal p As PointF, ByVal tolerance As Single) As Object
        ' Callers pass only closed shapes with exactly two vertices; indexes 0 and 1 of the
        ' vertices and segments are read without checks.
        Dim v1 As Vertex = shape.GetVertexAt(0)
        Dim v2 As Vertex = shape.GetVertexAt(1)
        Dim s1 As Segment = shape.Segments(0)
        Dim s2 As Segment = shape.Segments(1)

        Dim pos1 = v1.Position
        Dim pos2 = v2.Position
        Dim dx = pos2.X - pos1.X
        Dim dy = pos2.Y - pos1.Y
        Dim len = CSng(Math.Sqrt(dx * dx + dy * dy))

        ' Coincident vertices give no direction to build a perpendicular from, so nothing is hit.
        If len < 0.0001F Then Return Nothing ' Vertices are identical, no segment.

        ' Calculate a robust perpendicular vector. This is required for the bend calculation.
        Dim vx = dx / len
        Dim vy = dy / len
        Dim perpDx = -vy
        Dim perpDy = vx

        ' Create "probe" segments that are offset from the real segment path to provide
        ' a non-zero length to the bend calculation function. This allows us to precisely
        ' define the clickable area of the handles, which may overlap with the segment itself.
        Dim probeOffset As Single = Math.Max(4.0F, 0.02F * len)

        ' Construct two perpendicular "probe" lines to represent the handle areas.
        Dim startProbeP1 As New PointF(pos1.X - perpDx * probeOffset - vx * (0.1F * probeOffset), pos1.Y - perpDy * probeOffset - vy * (0.1F * probeOffset))
        Dim startProbeP2 As New PointF(pos1.X + perpDx * probeOffset + vx * (0.1F * probeOffset), pos1.Y + perpDy * probeOffset + vy * (0.1F * probeOffset))
        Dim endProbeP1 As New PointF(pos2.X + perpDx * probeOffset - vx * (0.1F * probeOffset), pos2.Y + perpDy * probeOffset - vy * (0.1F * probeOffset))
        Dim endProbeP2 As New PointF(pos2.X - perpDx * probeOffset + vx * (0.1F * probeOffset), pos2.Y - perpDy * probeOffset + vy * (0.1F * probeOffset))

        ' Calculate the bend geometry for both ends using their own bend parameters.
        Dim startBend = GeometryUtils_Bends.CalculateBend(startProbeP1, pos1, startProbeP2, v1.BendRadius, v1.TangentDistance, v1.BulgeFactor)
        Dim endBend = GeometryUtils_Bends.CalculateBend(endProbeP1, pos2, endProbeP2, v2.BendRadius, v2.TangentDistance, v2.BulgeFactor)

        ' Test handles FIRST. If the simulated bend is near-degenerate,
        ' skip to element-boundary selection instead of doing expensive probing.
        Dim isDegenerate = Not startBend.IsValid OrElse
                           startBend.TangentPoint1 = startBend.TangentPoint2 OrElse
                           Not endBend.IsValid OrElse
                           endBend.TangentPoint1 = endBend.TangentPoint2

        ' A bend counts as degenerate when either end's bend is invalid or has coincident tangent
        ' points. Hit testing then falls back to half circles and straight sides built directly
        ' from the vertices.
        If isDegenerate Then
            ' Without a positive BendRadius the fallback radius is 0.25% of the length, but at
            ' least 1: length 1000 gives 2.5, length 100 gives 1.
            Dim startRadius = If(v1.BendRadius > 0, v1.BendRadius, Math.Max(1.0F, 0.0025F * len))
            Dim endRadius = If(v2.BendRadius > 0, v2.BendRadius, Math.Max(1.0F, 0.0025F * len))
            Dim calculateAngle = Function(x As Single, y As Single) CSng(Math.Atan2(y, x) * 180.0 / Math.PI)
            ' Each half circle starts at its perpendicular direction and sweeps 180 degrees. The
            ' end vertex is tested first, so where both arcs are within tolerance v2 wins.
            If GeometryUtils_Core.FindDistanceToArc(p, pos2, endRadius, calculateAngle(perpDx, perpDy), -180.0F) <= tolerance Then Return v2
            If GeometryUtils_Core.FindDistanceToArc(p, pos1, startRadius, calculateAngle(-perpDx, -perpDy), -180.0F) <= tolerance Then Return v1
            ' These sides run parallel to the segment at the end radii; the +perpendicular side
            ' maps to s1 and the opposite side to s2.
            Dim startTurnRectP1 = New PointF(pos1.X + perpDx * startRadius, pos1.Y + perpDy * startRadius)
            Dim endTurnRectP1 = New PointF(pos2.X + perpDx * endRadius, pos2.Y + perpDy * endRadius)
            Dim startTurnRectP2 = New PointF(pos1.X - perpDx * startRadius, pos1.Y - perpDy * startRadius)
            Dim endTurnRectP2 = New PointF(pos2.X - perpDx * endRadius, pos2.Y - perpDy * endRadius)
            If GeometryUtils_Core.FindDistanceToSegment(p, startTurnRectP1, endTurnRectP1).Item1 <= tolerance Then Return s1
            If GeometryUtils_Core.FindDistanceToSegment(p, startTurnRectP2, endTurnRectP2).Item1 <= tolerance Then Return s2
            Return Nothing
        End If

        ' Valid bend — check handles first, then the straight core.
        If HitTestBend(p, endBend, v2, tolerance) Then Return v2
        If HitTestBend(p, startBend, v1, tolerance) Then Return v1

        ' Classify the tangent points by the side of the segment's midpoint they lie on.
        Dim midPoint As New PointF((pos1.X + pos2.X) * 0.5F, (pos1.Y + pos2.Y) * 0.5F)
        ' Returns 1 on the +perpendicular side of the line through the midpoint, -1 on the other
        ' side, and 0 within 1e-6 of it.
        Dim getPointSide = Function(pt As PointF) As Integer
                               Dim side As Single = (pt.X - midPoint.X) * perpDx + (pt.Y - midPoint.Y) * perpDy
                               If side > 0.000001F Then
                                   Return 1
                               ElseIf side < -0.000001F Then
                                   Return -1
                               Else
                                   Return 0
                               End If
                           End Function
        ' tp1 and tp2 are the tangent points on the +perpendicular side where one exists.
        ' Otherwise they fall back to the start bend's TangentPoint1 and the end bend's
        ' TangentPoint2. The remaining two points form the opposite core edge; s1 is matched
        ' against the first edge and s2 against the second.
        Dim tp1 = If(getPointSide(startBend.TangentPoint2) = 1, startBend.TangentPoint2, startBend.TangentPoint1)
        Dim tp2 = If(getPointSide(endBend.TangentPoint1) = 1, endBend.TangentPoint1, endBend.TangentPoint2)
        Dim otherStartPoint = If(tp1.Equals(startBend.TangentPoint1), startBend.TangentPoint2, startBend.TangentPoint1)
        Dim otherEndPoint = If(tp2.Equals(endBend.TangentPoint1), endBend.TangentPoint2, endBend.TangentPoint1)

        ' If both bends merge into the same ellipsoid, the core is ambiguous
        Dim segmentCoreWidth = Math.Abs(((tp1.X + tp2.X) * 0.5F - (otherStartPoint.X + otherEndPoint.X) * 0.5F) * perpDx +
                                        ((tp1.Y + tp2.Y) * 0.5F - (otherStartPoint.Y + otherEndPoint.Y) * 0.5F) * perpDy)

        Dim coreP1 = tp1, coreP2 = tp2, coreP3 = otherStartPoint, coreP4 = otherEndPoint
        ' The core width is the perpendicular gap between the midpoints of the two edges. Under
        ' 0.75 each edge is pushed outward by the larger of 0.75 and 0.25% of the length, for
        ' example 2.5 each for length 1000, so s1 and s2 stay apart.
        If segmentCoreWidth < 0.75F Then
            Dim coreOffset = Math.Max(0.75F, 0.0025F * len)
            coreP1 = New PointF(coreP1.X + perpDx * coreOffset, coreP1.Y + perpDy * coreOffset)
            coreP2 = New PointF(coreP2.X + perpDx * coreOffset, coreP2.Y + perpDy * coreOffset)
            coreP3 = New PointF(coreP3.X - perpDx * coreOffset, coreP3.Y - perpDy * coreOffset)
            coreP4 = New PointF(coreP4.X - perpDx * coreOffset, coreP4.Y - perpDy * coreOffset)
        End If

        ' When the point is within tolerance of both edges, s1 wins.
        If GeometryUtils_Core.FindDistanceToSegment(p, coreP1, coreP2).Item1 <= tolerance Then Return s1
        If GeometryUtils_Core.FindDistanceToSegment(p, coreP3, coreP4).Item1 <= tolerance Then Return s2

        Return Nothing
    End Function

    ''' <summary>
    ''' Hit-tests a simulated bend geometry object.
    ''' </summary>
    Private Function HitTestBend(p As PointF, bendGeo As GeometryUtils_Bends.BendGeometry, v As Vertex, tolerance As Single) As Boolean
        If Not bendGeo.IsValid Then Return False
        Dim dist As Single = Single.MaxValue
        ' For arcs the radius comes from the vertex, as an absolute value, while center and angles
        ' come from the bend geometry.
        If bendGeo.BendType = BendType.Circular Then
            ' Arc bends: measure the distance to the arc around its center, using the vertex's bend radius.
            dist = GeometryUtils_Core.FindDistanceToArc(p, bendGeo.ArcCenter, Math.Abs(v.BendRadius), bendGeo.StartAngle, bendGeo.SweepAngle)
        Else ' JointedEnd
            ' Every other bend type is treated as a cubic Bezier between the tangent points.
            Using gp As New System.Drawing.Drawing2D.GraphicsPath()
                gp.AddBezier(bendGeo.TangentPoint1, bendGeo.ControlPoint1, bendGeo.ControlPoint2, bendGeo.TangentPoint2)
                ' Flatten replaces the curve with line segments, and the distance is the minimum
                ' over them.
                gp.Flatten()
                ' With fewer than two points dist stays Single.MaxValue and the test fails.
                If gp.PointCount > 1 Then
                    For i As Integer = 0 To gp.PointCount - 2
                        Dim segDist = GeometryUtils_Core.FindDistanceToSegment(p, gp.PathPoints(i), gp.PathPoints(i + 1)).Item1
                        If segDist < dist Then dist = segDist
                    Next
                End If
            End Using
        End If
        Return dist <= tolerance
    End Function


End Module
