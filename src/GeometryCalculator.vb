''' <summary>
''' Geometry calculations for shapes
''' Handles both default and asymmetric tangents
''' </summary>
Public Module GeometryCalculator

    ''' <summary>
    ''' Being a Structure, copies share the same two dictionary references, so the Calculate subs
    ''' below fill the caller's dictionaries even though the cache is passed ByVal.
    ''' </summary>
    Public Structure ShapeGeometryCache
        Public SegmentPoints As Dictionary(Of Segment, Tuple(Of PointF, PointF))
        Public BendGeometries As Dictionary(Of Vertex, BendGeometry)
    End Structure

    ''' <summary>
    ''' Always returns two non-null dictionaries, so callers can look up entries without null
    ''' checks.
    ''' </summary>
    Public Function CalculateShapeGeometry(shape As PolylineShape) As ShapeGeometryCache
        Dim cache As ShapeGeometryCache
        cache.SegmentPoints = New Dictionary(Of Segment, Tuple(Of PointF, PointF))
        cache.BendGeometries = New Dictionary(Of Vertex, BendGeometry)

        Dim vertices = shape.Vertices
        ' With fewer than two vertices there is no segment, and the cache comes back empty.
        If vertices.Count < 2 Then Return cache

        If shape.IsClosed Then
            CalculateClosedShapeGeometry(shape, vertices, cache)
        Else
            CalculateOpenShapeGeometry(shape, vertices, cache)
        End If

        Return cache
    End Function

    ''' <summary>
    ''' Walks the vertices in order, carrying lastActualPoint, where the previous segment left off.
    ''' That is the previous bend's TangentPoint2, or the vertex position when there was no bend.
    ''' Vertex 0 never gets a bend here because the loop starts at 1.
    ''' </summary>
    Private Sub CalculateOpenShapeGeometry(shape As PolylineShape, vertices As IList(Of Vertex), cache As ShapeGeometryCache)
        Dim count = vertices.Count
        Dim lastActualPoint = VertexPositionCache.GetPosition(vertices(0))

        For i = 1 To count - 1
            Dim startVertex = vertices(i - 1)
            Dim endVertex = vertices(i)

            ' Look for bend geometry at vertex i, using the last actual point as the incoming point
            Dim bend = CalculateBendWithAxisGeometry(endVertex, lastActualPoint, vertices, i, count)

            ' The bend must be computed before the segment is stored, because the segment ends at
            ' this bend's TangentPoint1.
            If bend.IsValid Then
                cache.BendGeometries(endVertex) = bend

                ' Store segment from last actual point to bend start
                Dim seg = shape.Segments.FirstOrDefault(Function(s) _
                            (s.StartVertex Is startVertex AndAlso s.EndVertex Is endVertex) OrElse
                            (s.StartVertex Is endVertex AndAlso s.EndVertex Is startVertex))
                ' Segments are matched in either direction. If no segment joins the pair, nothing
                ' is stored, but the point chain still advances.
                If seg IsNot Nothing Then
                    cache.SegmentPoints(seg) = Tuple.Create(lastActualPoint, bend.TangentPoint1)
                End If

                ' Update for next segment
                lastActualPoint = bend.TangentPoint2
            ElseIf i = count - 1 AndAlso endVertex.HasStoredBendGeometry AndAlso endVertex.IsGeometryTrusted Then
                ' Fallback for the last segment when bend calculation is not valid
                Dim bendTangent1 = endVertex.StoredBendTangent1
                ' Only the last vertex reaches this branch. Stage 3 always returns invalid for it,
                ' so trusted stored geometry is the only way it gets an arc. lastActualPoint is
                ' not advanced here because no segment follows.
                Dim seg = shape.Segments.FirstOrDefault(Function(s) _
                            (s.StartVertex Is startVertex AndAlso s.EndVertex Is endVertex) OrElse
                            (s.StartVertex Is endVertex AndAlso s.EndVertex Is startVertex))
                If seg IsNot Nothing Then
                    cache.SegmentPoints(seg) = Tuple.Create(lastActualPoint, bendTangent1)
                End If

                ' Build BendGeometry for the last segment from its stored geometry
                ' This circle is outside the polyline (in the open portion), so it's always safe to draw
                Dim radius = Math.Abs(endVertex.BendRadius)
                ' The arc box is a square of side 2 * |BendRadius| around the stored center. For
                ' example, center (10, 20) with radius 5 gives the rectangle (5, 15, 10, 10).
                Dim arcRect = New RectangleF(
                    endVertex.StoredBendCenter.X - radius,
                    endVertex.StoredBendCenter.Y - radius,
                    radius * 2,
                    radius * 2
                )
                ' This path needs only HasStoredBendGeometry and IsGeometryTrusted. The
                ' zero-tangent and minimum-radius checks of GetStoredSimpleBend are not applied.
                cache.BendGeometries(endVertex) = New BendGeometry With {
                    .IsValid = True,
                    .BendType = BendType.Circular,
                    .ArcCenter = endVertex.StoredBendCenter,
                    .ArcRectangle = arcRect,
                    .TangentPoint1 = endVertex.StoredBendTangent1,
                    .TangentPoint2 = endVertex.StoredBendTangent2,
                    .StartAngle = endVertex.StoredBendStartAngle,
                    .SweepAngle = endVertex.StoredBendSweepAngle
                }
            Else
                ' No bend - direct connection
                Dim currentPoint = VertexPositionCache.GetPosition(endVertex)
                ' With no bend, the segment runs to the vertex position, and that position becomes
                ' the start of the next segment.
                Dim seg = shape.Segments.FirstOrDefault(Function(s) _
                            (s.StartVertex Is startVertex AndAlso s.EndVertex Is endVertex) OrElse
                            (s.StartVertex Is endVertex AndAlso s.EndVertex Is startVertex))
                If seg IsNot Nothing Then
                    cache.SegmentPoints(seg) = Tuple.Create(lastActualPoint, currentPoint)
                End If
                lastActualPoint = currentPoint
            End If
        Next
    End Sub

    ''' <summary>
    ''' Uses two-pass calculation for shapes with stored bends, axis bends or asymmetric tangents.
    ''' Regular symmetric bends use iterative refinement (up to 10 iterations).
    ''' </summary>
    Private Sub CalculateClosedShapeGeometry(shape As PolylineShape, vertices As IList(Of Vertex), cache As ShapeGeometryCache)
        ' A closed shape needs three vertices. A closed two-vertex shape returns here and leaves
        ' the cache empty.
        If vertices.Count < 3 Then Return

        ' Only use two-pass for shapes with stored or axis bends
        ' Regular symmetric bends use iterative refinement which works well
        Dim hasAxisBends = vertices.Any(Function(v) GetStoredSimpleBend(v).HasValue OrElse v.HasStoredAxisGeometry OrElse v.HasAsymmetricTangents)

        ' A single vertex with a stored simple bend, stored axis geometry or asymmetric tangents
        ' sends the whole shape down the two-pass path.
        If hasAxisBends Then
            CalculateClosedShapeGeometryTwoPass(shape, vertices, cache)
        Else
            ' Regular symmetric bends - use iterative refinement approach
            CalculateClosedShapeGeometry_IterativeRefinement(shape, vertices, cache)
        End If
    End Sub

    ''' <summary>
    ''' Two-pass calculation for closed shapes with axis bends
    ''' </summary>
    Private Sub CalculateClosedShapeGeometryTwoPass(shape As PolylineShape, vertices As IList(Of Vertex), cache As ShapeGeometryCache)
        Dim count = vertices.Count
        ' Vertex 0 has no incoming point yet, so lastActualPoint is omitted. Its previous point
        ' then comes from the last vertex's cached position.
        Dim startBend = CalculateBendWithAxisGeometry(vertices(0), vertices, 0, count)
        Dim lastActualPoint As PointF

        If startBend.IsValid Then
            cache.BendGeometries(vertices(0)) = startBend
            lastActualPoint = startBend.TangentPoint2
        Else
            lastActualPoint = VertexPositionCache.GetPosition(vertices(0))
        End If

        For i As Integer = 1 To count - 1
            Dim startVertex = vertices(i - 1)
            Dim endVertex = vertices(i)

            ' Use bend's tangent points interleaved with actual vertex positions
            Dim bend = CalculateBendWithAxisGeometry(endVertex, vertices, i, count, lastActualPoint)

            If bend.IsValid Then
                cache.BendGeometries(endVertex) = bend

                Dim seg = GetSegmentBetween(shape, startVertex, endVertex)
                If seg IsNot Nothing Then
                    cache.SegmentPoints(seg) = Tuple.Create(lastActualPoint, bend.TangentPoint1)
                End If

                lastActualPoint = bend.TangentPoint2
            Else
                ' No valid bend - use actual position
                Dim currentPoint = VertexPositionCache.GetPosition(endVertex)
                Dim seg = GetSegmentBetween(shape, startVertex, endVertex)
                If seg IsNot Nothing Then
                    cache.SegmentPoints(seg) = Tuple.Create(lastActualPoint, currentPoint)
                End If
                lastActualPoint = currentPoint
            End If
        Next

        ' Handle last-to-first connection
        Dim lastToFirstSeg = GetSegmentBetween(shape, vertices(count - 1), vertices(0))
        ' The closing segment runs from the last outgoing point back to vertex 0's TangentPoint1.
        ' That entry exists only if startBend was valid; otherwise the segment ends at vertex 0's
        ' position.
        If lastToFirstSeg IsNot Nothing Then
            Dim firstPoint As PointF
            If cache.BendGeometries.ContainsKey(vertices(0)) Then
                firstPoint = cache.BendGeometries(vertices(0)).TangentPoint1
            Else
                firstPoint = VertexPositionCache.GetPosition(vertices(0))
            End If
            cache.SegmentPoints(lastToFirstSeg) = Tuple.Create(lastActualPoint, firstPoint)
        End If
    End Sub

    ''' <summary>
    ''' Iterative refinement for regular (non-axis) closed shape bends
    ''' </summary>
    Private Sub CalculateClosedShapeGeometry_IterativeRefinement(shape As PolylineShape, vertices As IList(Of Vertex), cache As ShapeGeometryCache)
        ' Each bend's incoming point is the previous vertex's outgoing tangent point, which
        ' depends on that vertex's bend. Positions are therefore relaxed for up to 10 passes,
        ' until no point moves 0.001 or more.
        Dim count = vertices.Count

        ' currentPoints(i) is where the path leaves vertex i: the TangentPoint2 of its bend, or
        ' its position when the bend is invalid.
        Dim currentPoints(count - 1) As PointF
        Dim bends(count - 1) As BendGeometry

        ' Initialize with default positions
        For i As Integer = 0 To count - 1
            ' Use cache to get visual position
            currentPoints(i) = VertexPositionCache.GetPosition(vertices(i))
        Next

        ' --- CONSTANT RELAXATION (Converge to Stable State) ---

        For iteration As Integer = 1 To 10

            Dim maxDelta As Single = 0

            ' New points go into a separate array, so every bend in a pass sees the previous
            ' pass's points. currentPoints changes only in Step B.
            Dim newPoints(count - 1) As PointF

            ' Step A: Calculate Bend Geometry based on current points
            For i As Integer = 0 To count - 1
                ' Indices wrap around the ring. With count = 5, i = 0 gives iPrev = 4 and iNext =
                ' 1.
                Dim iPrev = (i - 1 + count) Mod count
                Dim iNext = (i + 1) Mod count

                Dim vertex = vertices(i)
                Dim nextVertex = vertices(iNext)

                ' Only the incoming point is refined; this vertex and the next one always use
                ' their cached positions.
                Dim bend = GeometryUtils_Bends.CalculateBend(
                currentPoints(iPrev), VertexPositionCache.GetPosition(vertex), VertexPositionCache.GetPosition(nextVertex),
                vertex.BendRadius,
                vertex.EffectiveTangentDistance1,
                vertex.EffectiveTangentDistance2,
                vertex.BulgeFactor
            )

                bends(i) = bend

                If bend.IsValid Then
                    newPoints(i) = bend.TangentPoint2
                Else
                    newPoints(i) = VertexPositionCache.GetPosition(vertex)
                End If
            Next

            ' Step B: Check for convergence
            For i As Integer = 0 To count - 1
                Dim delta = GeometryUtils_Core.Distance(currentPoints(i), newPoints(i))
                If delta > maxDelta Then maxDelta = delta
                currentPoints(i) = newPoints(i)
            Next

            ' If 10 passes finish without converging, the bends from the last pass are used as
            ' they are.
            If maxDelta < 0.001F Then Exit For
        Next

        ' --- Step C: Store final geometry and segment points ---
        For i As Integer = 0 To count - 1
            ' Vertices with invalid bends get no cache entry and are drawn as sharp corners.
            If bends(i).IsValid Then
                cache.BendGeometries(vertices(i)) = bends(i)
            End If
        Next

        ' Segment i joins vertex iPrev to vertex i, so i = 0 stores the closing segment from the
        ' last vertex to the first.
        For i As Integer = 0 To count - 1
            Dim iPrev = (i - 1 + count) Mod count

            Dim startVertex = vertices(iPrev)
            Dim endVertex = vertices(i)

            Dim startPoint As PointF
            Dim endPoint As PointF

            If bends(iPrev).IsValid Then
                startPoint = bends(iPrev).TangentPoint2
            Else
                startPoint = VertexPositionCache.GetPosition(startVertex)
            End If

            If bends(i).IsValid Then
                endPoint = bends(i).TangentPoint1
            Else
                endPoint = VertexPositionCache.GetPosition(endVertex)
            End If

            Dim seg = GetSegmentBetween(shape, startVertex, endVertex)
            If seg IsNot Nothing Then
                cache.SegmentPoints(seg) = Tuple.Create(startPoint, endPoint)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Calculate bend geometry for a vertex of an open shape.
    ''' Stage 1: Axis geometry with asymmetric tangents
    ''' Stage 2: Simple stored bend (includes cusp check)
    ''' Stage 3: Standard recalculation (not possible for the last vertex)
    ''' </summary>
    Private Function CalculateBendWithAxisGeometry(vertex As Vertex, previousPoint As PointF, vertices As IList(Of Vertex), index As Integer, count As Integer) As BendGeometry
        ' Stage 1: Check for Axis Geometry with Asymmetric Tangents
        ' This has higher priority than a simple stored bend.
        If vertex.HasStoredAxisGeometry AndAlso vertex.HasAsymmetricTangents Then
            ' Axis geometry with asymmetric tangents wins over a stored simple bend and ignores
            ' the neighbouring points entirely.
            Return GeometryUtils_Bends.CalculateBendWithAxisGeometry(vertex)
        End If

        ' Stage 2: Check for SIMPLE stored bend with Cusp Check
        Dim storedBend = GetStoredSimpleBend(vertex)
        If storedBend.HasValue Then
            Return storedBend.Value
        End If

        ' Stage 3: Recalculate
        Dim nextPoint As PointF

        ' If index + 1 is out of bounds, this is the last vertex.
        ' It has no next point to calculate a bend from.
        If index >= count - 1 Then
            ' The last vertex of an open shape has no outgoing direction. The invalid result sends
            ' the caller to the stored fallback or a straight ending.
            Return New BendGeometry With {.IsValid = False}
        End If

        ' Stage 3 reads Position directly for this vertex and the next one, not
        ' VertexPositionCache.
        nextPoint = vertices(index + 1).Position

        Return GeometryUtils_Bends.CalculateBend(
            previousPoint, vertex.Position, nextPoint,
            vertex.BendRadius, vertex.EffectiveTangentDistance1,
            vertex.EffectiveTangentDistance2, vertex.BulgeFactor
        )
    End Function

    ''' <summary>
    ''' Calculate bend geometry for a vertex of a closed shape.
    ''' Stage 1: Axis geometry with asymmetric tangents
    ''' Stage 2: Simple stored bend (includes cusp check)
    ''' Stage 3: Standard recalculation
    ''' </summary>
    Private Function CalculateBendWithAxisGeometry(vertex As Vertex, vertices As IList(Of Vertex), index As Integer, count As Integer, Optional lastActualPoint As PointF? = Nothing) As BendGeometry
        ' Stage 1: Check for Axis Geometry with Asymmetric Tangents
        ' This has higher priority than a simple stored bend.
        If vertex.HasStoredAxisGeometry AndAlso vertex.HasAsymmetricTangents Then
            Return GeometryUtils_Bends.CalculateBendWithAxisGeometry(vertex)
        End If

        ' Stage 2: Check for SIMPLE stored bend with Cusp Check
        Dim storedBend = GetStoredSimpleBend(vertex)
        If storedBend.HasValue Then
            Return storedBend.Value
        End If

        ' Stage 3: Recalculate
        Dim prevIndex As Integer = (index - 1 + count) Mod count
        ' nextIndex wraps, so the last vertex bends toward vertex 0. With count = 4, index 3 gives
        ' nextIndex 0.
        Dim nextIndex As Integer = (index + 1) Mod count

        ' If lastActualPoint is provided (e.g. from loop iteration), use it.
        ' Otherwise, fetch the previous vertex position.
        Dim prevPoint As PointF = If(lastActualPoint.HasValue, lastActualPoint.Value, VertexPositionCache.GetPosition(vertices(prevIndex)))
        Dim nextPoint As PointF = VertexPositionCache.GetPosition(vertices(nextIndex))

        ' The vertex itself uses Position, while prevPoint and nextPoint may come from
        ' VertexPositionCache.
        Return GeometryUtils_Bends.CalculateBend(
            prevPoint, vertex.Position, nextPoint,
            vertex.BendRadius, vertex.EffectiveTangentDistance1,
            vertex.EffectiveTangentDistance2, vertex.BulgeFactor
        )
    End Function

    ''' <summary>
    ''' Get segment between two vertices. 
    ''' Uses strict matching to prevent drawing duplicate phantom lines.
    ''' </summary>
    Private Function GetSegmentBetween(shape As PolylineShape, v1 As Vertex, v2 As Vertex) As Segment
        ' Strict check: Only return the segment if it directly connects the two specified vertices.
        ' This ensures that segments belonging to stacked backup vertices are ignored.
        Return shape.Segments.FirstOrDefault(Function(s) _
            (s.StartVertex Is v1 AndAlso s.EndVertex Is v2) OrElse
            (s.StartVertex Is v2 AndAlso s.EndVertex Is v1))
    End Function

    ''' <summary>
    ''' Get stored bend geometry using SIMPLE bend criteria (Zero tangents + HasStoredBendGeometry).
    ''' Performs cusp check to nullify invalid stored bends
    ''' </summary>
    Private Function GetStoredSimpleBend(ByVal vertex As Vertex) As BendGeometry?
        ' A Nothing vertex yields Nothing, which callers treat as "no stored bend".
        If vertex Is Nothing OrElse Not vertex.HasStoredBendGeometry Then Return Nothing
        ' Any tangent distance above 0.01 disqualifies the stored bend, so it is used only for
        ' plain zero-tangent corners.
        If vertex.TangentDistance > 0.01F Then Return Nothing
        If vertex.TangentDistance1 > 0.01F OrElse vertex.TangentDistance2 > 0.01F Then Return Nothing

        Dim radius = Math.Abs(vertex.BendRadius)
        ' A negative radius counts by its magnitude; below 0.01 the stored bend is ignored.
        If radius < 0.01F Then Return Nothing

        Dim arcRect = New RectangleF(
        vertex.StoredBendCenter.X - radius,
        vertex.StoredBendCenter.Y - radius,
        radius * 2,
        radius * 2
    )

        Return New BendGeometry With {
        .IsValid = True,
        .BendType = BendType.Circular,
        .ArcCenter = vertex.StoredBendCenter,
        .ArcRectangle = arcRect,
        .TangentPoint1 = vertex.StoredBendTangent1,
        .TangentPoint2 = vertex.StoredBendTangent2,
        .StartAngle = vertex.StoredBendStartAngle,
        .SweepAngle = vertex.StoredBendSweepAngle
    }
    End Function

End Module
