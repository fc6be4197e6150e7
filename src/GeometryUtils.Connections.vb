Imports System.Drawing
Imports System.Runtime.CompilerServices

Public Module GeometryUtils_Connections

    ''' <summary>
    ''' Returns True if the vertex has any bend (radius or tangent distances).
    ''' </summary>
    Private Function HasBend(vertex As Vertex) As Boolean
        ' The radius counts whatever its sign. Tangent distances count only when positive. Values
        ' at or below 0.01 count as no bend.
        If Math.Abs(vertex.BendRadius) > 0.01F Then
            Return True
        ElseIf vertex.TangentDistance > 0.01F Then
            Return True
        ElseIf vertex.TangentDistance1 > 0.01F Then
            Return True
        ElseIf vertex.TangentDistance2 > 0.01F Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Helper method to calculate a point on a cubic Bezier curve at parameter t
    ''' </summary>
    Private Function CalculateBezierPoint(p0 As PointF, p1 As PointF, p2 As PointF, p3 As PointF, t As Single) As PointF
        ' Standard cubic Bernstein form. t = 0 returns p0 and t = 1 returns p3.
        Dim u = 1.0F - t
        Dim u2 = u * u
        Dim u3 = u2 * u
        Dim t2 = t * t
        Dim t3 = t2 * t
        Dim x = u3 * p0.X + 3.0F * u2 * t * p1.X + 3.0F * u * t2 * p2.X + t3 * p3.X
        Dim y = u3 * p0.Y + 3.0F * u2 * t * p1.Y + 3.0F * u * t2 * p2.Y + t3 * p3.Y
        Return New PointF(x, y)
    End Function

    ''' <summary>
    ''' Helper method to calculate the midpoint (t = 0.5) of a cubic Bezier curve
    ''' </summary>
    Private Function CalculateBezierPoint(p0 As PointF, p1 As PointF, p2 As PointF, p3 As PointF) As PointF
        ' At t = 0.5 the Bernstein weights are (1-t)^3 = 0.125 and 3(1-t)^2 t = 0.375, mirrored.
        ' This is the parameter midpoint, not the arc-length middle.
        Return New PointF(0.125F * p0.X + 0.375F * p1.X + 0.375F * p2.X + 0.125F * p3.X,
                          0.125F * p0.Y + 0.375F * p1.Y + 0.375F * p2.Y + 0.125F * p3.Y)
    End Function

    ''' <summary>
    ''' Gets the actual visual connection points for bends on a vertex.
    ''' This represents where the bend line actually starts and ends (tangent positions).
    ''' These are the correct connection points for adjustment lines, not the arc midpoint.
    ''' 
    ''' PERFORMANCE OPTIMIZED: Cached geometry usage and early exit optimization.
    ''' </summary>
    ''' <param name="drawingModel">The drawing model</param>
    ''' <param name="vertex">The vertex to analyze</param>
    ''' <returns>Bend connection information including tangent points</returns>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function GetBendConnectionPoints(drawingModel As DrawingModel, vertex As Vertex) As BendConnectionPoints
        ' Nothing for the map selects the static path, which prefers stored geometry.
        Return GetBendConnectionPoints_Preview(drawingModel, vertex, Nothing)
    End Function

    ''' <summary>
    ''' Gets bend connection points with preview position override for continuous preview rendering.
    ''' When previewPositionMap is provided, uses preview positions for vertices in the map,
    ''' showing real-time bend deformation as vertices are being moved.
    ''' PERFORMANCE CRITICAL: For asymmetric vertices, uses fast path WITHOUT calling geometry calculation!
    ''' </summary>
    ''' <param name="drawingModel">The drawing model</param>
    ''' <param name="vertex">The vertex to analyze</param>
    ''' <param name="previewPositionMap">Optional map of preview positions (Nothing for normal rendering)</param>
    ''' <returns>Bend connection information including tangent points</returns>
    Public Function GetBendConnectionPoints_Preview(drawingModel As DrawingModel, vertex As Vertex, previewPositionMap As IReadOnlyDictionary(Of Vertex, PointF)) As BendConnectionPoints
        ' Every early exit returns this default, with HasBend False and all points zero.
        Dim connections As New BendConnectionPoints With {.HasBend = False}

        ' PERFORMANCE OPCIÓ 1: Early exit ràpid abans de qualsevol processament
        If vertex Is Nothing OrElse drawingModel Is Nothing Then Return connections
        If Not HasBend(vertex) Then Return connections

        ' PERFORMANCE OPCIÓ 2: Fast path per asymmetric bend - SUPER RÀPID
        ' CRITICAL: NO cridem a CalculateBendGeometry per asymmetric vertices durant drag!
        If vertex.HasStoredAxisGeometry AndAlso vertex.HasAsymmetricTangents Then
            ' Asymmetric vertices with stored axis data return here, before the parent shape is
            ' looked up. The preview map is never read on this path, so these points follow the
            ' stored axis data, not the dragged positions.
            Return GetBendConnectionPointsFromAsymmetric(vertex)
        End If

        ' PERFORMANCE: Optimized parent lookup using existing method
        Dim shape = vertex.FindParentShape()
        If shape Is Nothing Then Return connections

        ' PERFORMANCE: Optimized vertex index lookup
        Dim vertexIndex = shape.GetVertexIndex(vertex)
        If vertexIndex = -1 Then Return connections

        ' PERFORMANCE: Closed shapes can have endpoint vertices with bends
        ' Open shapes cannot have bends on their endpoints (first/last vertex)
        If Not shape.IsClosed Then
            ' Endpoints of an open shape have one neighbour and never report a bend. This also
            ' keeps prevIndex and nextIndex below within 0..VertexCount-1.
            If vertexIndex = 0 OrElse vertexIndex = shape.VertexCount - 1 Then
                Return connections
            End If
        End If

        ' PERFORMANCE: Calculate geometry using same logic as path rendering
        Dim vertexCount = shape.VertexCount

        ' SPECIAL CASE: Rectangle with 2 vertices - use stored geometry
        If vertexCount = 2 AndAlso shape.IsClosed Then
            ' Two-vertex closed shape (rectangle) - this is irreversible, use stored geometry
            If vertex.HasStoredBendGeometry Then
                ' In a two-vertex closed shape, prev and next are the same vertex, so no bend can
                ' be calculated. Only stored geometry can supply points, otherwise the result is
                ' empty.
                Return GetBendConnectionPointsFromStored(vertex)
            Else
                ' No stored geometry: return empty connections
                Return connections
            End If
        End If

        ' SMART FIX: For static renders (no preview), use stored geometry to maintain exact consistency with paths
        If previewPositionMap Is Nothing AndAlso vertex.HasStoredBendGeometry Then
            ' Static renders return stored geometry before any recalculation so handles match the
            ' drawn path exactly. Only previews reach the calculation below.
            Return GetBendConnectionPointsFromStored(vertex)
        End If

        ' For preview renders during drag, recalculate bends for all vertices (simple and reliable)
        ' PERFORMANCE: Direct index calculation without object creation
        Dim prevIndex As Integer
        Dim nextIndex As Integer

        If shape.IsClosed Then
            ' VB Mod keeps the sign of the dividend, so adding vertexCount first keeps the index
            ' non-negative. With vertexIndex 0 and vertexCount 5, prev is 4 and next is 1.
            prevIndex = (vertexIndex - 1 + vertexCount) Mod vertexCount
            nextIndex = (vertexIndex + 1) Mod vertexCount
        Else
            ' Safe without wrapping: endpoints of open shapes returned earlier.
            prevIndex = vertexIndex - 1
            nextIndex = vertexIndex + 1
        End If

        Dim prevVertex = shape.GetVertexAt(prevIndex)
        Dim vertexObj = vertex
        Dim nextVertex = shape.GetVertexAt(nextIndex)

        ' SAFETY CHECK: Ensure prev and next vertices are different to avoid division by zero
        If prevVertex Is nextVertex Then
            ' For 2-vertex shapes stored geometry was already handled above
            ' If we reach here, treat as single-vertex curve using stored geometry if available
            If vertex.HasStoredBendGeometry Then
                Return GetBendConnectionPointsFromStored(vertex)
            Else
                Return connections
            End If
        End If

        ' Use same position priority as rendering: preview positions when available, otherwise original
        Dim vertorigenPosition As PointF = If(previewPositionMap IsNot Nothing AndAlso previewPositionMap.ContainsKey(vertexObj), previewPositionMap(vertexObj), vertexObj.Position)

        ' Calculate first bend at the vertex using same priority logic as rendering
        ' When endpoint vertex moves as part of a symmetric bend, Tangent1 and Tangent2 move too
        Dim prevTangent1 As PointF
        ' The bend here starts where the previous vertex's bend ends (its Tangent2), not at the
        ' previous corner. Otherwise adjacent bends would overlap or leave a gap.
        If previewPositionMap Is Nothing AndAlso prevVertex.HasStoredBendGeometry Then
            ' NORMAL RENDER: Use stored geometry
            prevTangent1 = prevVertex.StoredBendTangent2
        ElseIf Not shape.IsClosed AndAlso prevIndex <= 0 Then
            ' OPEN SHAPES: Prev vertex is endpoint without neighbors → use current position
            prevTangent1 = If(previewPositionMap IsNot Nothing AndAlso previewPositionMap.ContainsKey(prevVertex), previewPositionMap(prevVertex), prevVertex.Position)
        Else
            ' Calculate the prev vertex bend using the prevPrev vertex
            ' CLOSED SHAPES: Even endpoints have neighbors, so we can calculate normally
            Dim prevPrevIndex As Integer
            If shape.IsClosed Then
                prevPrevIndex = (prevIndex - 1 + vertexCount) Mod vertexCount
            Else
                prevPrevIndex = prevIndex - 1
            End If

            If prevPrevIndex >= 0 Then
                Dim prevPrevVertex = shape.GetVertexAt(prevPrevIndex)
                Dim prevPrevPosition As PointF = If(previewPositionMap IsNot Nothing AndAlso previewPositionMap.ContainsKey(prevPrevVertex), previewPositionMap(prevPrevVertex), prevPrevVertex.Position)
                ' Despite the name, this holds the previous vertex's own position (preview when
                ' mapped), which is the corner of the previous bend.
                Dim prevPrevPosition_current As PointF = If(previewPositionMap IsNot Nothing AndAlso previewPositionMap.ContainsKey(prevVertex), previewPositionMap(prevVertex), prevVertex.Position)

                ' For closed shapes, the first vertex uses its stored Tangent1 as the next position when available
                Dim prevNextPosition As PointF
                ' In a closed shape, vertex 0 with stored geometry supplies its stored Tangent1 as
                ' the far point of the previous bend instead of its corner position.
                If shape.IsClosed AndAlso vertexIndex = 0 AndAlso vertexObj.HasStoredBendGeometry Then
                    prevNextPosition = vertexObj.StoredBendTangent1
                Else
                    prevNextPosition = vertorigenPosition
                End If

                Dim prevBend = CalculateBend(prevPrevPosition,
                                             prevPrevPosition_current,
                                             prevNextPosition,
                                             prevVertex.BendRadius,
                                             prevVertex.EffectiveTangentDistance1,
                                             prevVertex.EffectiveTangentDistance2,
                                             prevVertex.BulgeFactor)

                ' If the previous bend cannot be built, this bend starts at the previous corner.
                prevTangent1 = If(prevBend.IsValid, prevBend.TangentPoint2, prevPrevPosition_current)
            Else
                prevTangent1 = If(previewPositionMap IsNot Nothing AndAlso previewPositionMap.ContainsKey(prevVertex), previewPositionMap(prevVertex), prevVertex.Position)
            End If
        End If

        ' SMART FIX: Use stored geometry for Tangent2 when available to match rendering exactly
        ' Handle endpoint vertices that don't have neighbors
        Dim nextTangent1 As PointF
        ' During preview the next neighbour contributes only its position, preview or actual, and
        ' never its own tangent. The far end of this bend therefore aims at the next corner.
        If previewPositionMap IsNot Nothing Then
            nextTangent1 = If(previewPositionMap.ContainsKey(nextVertex), previewPositionMap(nextVertex), nextVertex.Position)
        ElseIf shape.IsClosed AndAlso vertexIndex = vertexCount - 1 AndAlso nextVertex.HasStoredBendGeometry Then
            nextTangent1 = nextVertex.StoredBendTangent1
        ElseIf nextVertex.HasStoredBendGeometry Then
            nextTangent1 = nextVertex.StoredBendTangent1
        Else
            nextTangent1 = VertexPositionCache.GetPosition(nextVertex)
        End If


        ' Arguments are the incoming point, the corner and the outgoing point, in path order.
        ' Swapping them would swap TangentPoint1 and TangentPoint2.
        Dim bendGeometry = CalculateBend(prevTangent1,
                                         vertorigenPosition,
                                         nextTangent1,
                                         vertexObj.BendRadius,
                                         vertexObj.EffectiveTangentDistance1,
                                         vertexObj.EffectiveTangentDistance2,
                                         vertexObj.BulgeFactor)

        ' An invalid bend returns HasBend = False, so callers treat the vertex as a plain corner.
        If Not bendGeometry.IsValid Then
            Return connections
        End If

        ' SMART FIX: Always use the exact tangent points to ensure connections match path rendering
        connections.HasBend = True
        connections.StartTangent = bendGeometry.TangentPoint1
        connections.EndTangent = bendGeometry.TangentPoint2

        ' Calculate mid handle position based on bend type
        If bendGeometry.BendType = BendType.Circular Then
            ' For arcs, midpoint is the middle of the arc
            connections.ArcCenter = bendGeometry.ArcCenter
            connections.StartAngle = bendGeometry.StartAngle
            connections.SweepAngle = bendGeometry.SweepAngle
            ' The radius sign is dropped so the midpoint is placed at a positive distance from the
            ' centre.
            connections.Radius = Math.Abs(vertexObj.BendRadius)
            connections.MidPoint = CalculateArcPoint(bendGeometry.ArcCenter,
                                                     connections.Radius,
                                                     bendGeometry.StartAngle,
                                                     bendGeometry.SweepAngle)
        Else
            ' For Bezier, use exact control points and calculate midpoint
            connections.ControlPoint1 = bendGeometry.ControlPoint1
            connections.ControlPoint2 = bendGeometry.ControlPoint2
            ' For Bezier bends the mid handle is the t = 0.5 point, which may not be the point of
            ' greatest bulge on asymmetric curves.
            connections.MidPoint = CalculateBezierPoint(bendGeometry.TangentPoint1,
                                                       bendGeometry.ControlPoint1,
                                                       bendGeometry.ControlPoint2,
                                                       bendGeometry.TangentPoint2)
        End If

        Return connections
    End Function

    ''' <summary>
    ''' FAST PATH: Gets bend connection points from asymmetric vertex.
    ''' CRITICAL: NO cridem a CalculateBendGeometry!
    ''' Accedeix directament a les coordinades relatives guardades.
    ''' </summary>
    Private Function GetBendConnectionPointsFromAsymmetric(vertex As Vertex) As BendConnectionPoints
        Dim connections As New BendConnectionPoints With {.HasBend = True}

        ' Get local coordinate data directament del vertex
        Dim relativeAxisPoint = vertex.StoredAxisPoint
        Dim line1Dir = vertex.StoredLine1Direction
        Dim line2Dir = vertex.StoredLine2Direction
        Dim tangent1 = vertex.EffectiveTangentDistance1
        Dim tangent2 = vertex.EffectiveTangentDistance2

        ' Calculate tangent points from local coordinates (MOLT RÀPID)
        connections.StartTangent = New PointF(relativeAxisPoint.X + tangent1 * line1Dir.X,
                                             relativeAxisPoint.Y + tangent1 * line1Dir.Y)
        connections.EndTangent = New PointF(relativeAxisPoint.X + tangent2 * line2Dir.X,
                                           relativeAxisPoint.Y + tangent2 * line2Dir.Y)

        ' Calculate control points for smooth connections (MOLT RÀPID)
        Dim bulgeFactor = If(vertex.BulgeFactor <= 0, 1.0F, vertex.BulgeFactor)
        ' With bulge 1, each control point sits two thirds of the way from its tangent point
        ' toward the axis point. This is the cubic form of a quadratic curve through that corner.
        ' Tangent (0,0) and axis (30,0) give control (20,0); bulge 1.5 gives (30,0).
        Dim controlOffset = 0.6666667F * bulgeFactor
        connections.ControlPoint1 = New PointF(
            connections.StartTangent.X + controlOffset * (relativeAxisPoint.X - connections.StartTangent.X),
            connections.StartTangent.Y + controlOffset * (relativeAxisPoint.Y - connections.StartTangent.Y))
        connections.ControlPoint2 = New PointF(
            connections.EndTangent.X + controlOffset * (relativeAxisPoint.X - connections.EndTangent.X),
            connections.EndTangent.Y + controlOffset * (relativeAxisPoint.Y - connections.EndTangent.Y))

        ' Calculate midpoint
        connections.MidPoint = CalculateBezierPoint(
            connections.StartTangent,
            connections.ControlPoint1,
            connections.ControlPoint2,
            connections.EndTangent)

        Return connections
    End Function

    ''' <summary>
    ''' Gets bend connection points from stored geometry to avoid recalculation
    ''' </summary>
    Private Function GetBendConnectionPointsFromStored(vertex As Vertex) As BendConnectionPoints
        ' Stored results always fill the arc fields and compute the midpoint as an arc point. The
        ' control points stay at their zero defaults.
        Dim connections As New BendConnectionPoints With {.HasBend = True}

        ' Use stored tangent points directly
        connections.StartTangent = vertex.StoredBendTangent1
        connections.EndTangent = vertex.StoredBendTangent2

        ' Use stored arc parameters for consistency with path rendering
        connections.ArcCenter = vertex.StoredBendCenter
        connections.StartAngle = vertex.StoredBendStartAngle
        connections.SweepAngle = vertex.StoredBendSweepAngle
        connections.Radius = Math.Abs(vertex.BendRadius)

        ' Calculate midpoint using stored arc parameters - this matches exactly how paths calculate their geometry
        connections.MidPoint = CalculateArcPoint(vertex.StoredBendCenter,
                                                connections.Radius,
                                                vertex.StoredBendStartAngle,
                                                vertex.StoredBendSweepAngle)

        Return connections
    End Function

    ''' <summary>
    ''' Helper method to calculate a point on an arc
    ''' </summary>
    Private Function CalculateArcPoint(center As PointF, radius As Single, startAngle As Single, sweepAngle As Single) As PointF
        ' Calculate point at the middle of the arc
        Dim midAngle = (startAngle + sweepAngle / 2) * Math.PI / 180
        ' Angles are in degrees, like GDI+ arcs. Start 0 and sweep 90 give a midpoint at 45
        ' degrees.
        Return New PointF(center.X + radius * CSng(Math.Cos(midAngle)),
                           center.Y + radius * CSng(Math.Sin(midAngle)))
    End Function

    ''' <summary>
    ''' Calculates the optimal position for the parent/original vertex handle.
    ''' If vertex has a bend, calculates bend apex position.
    ''' If vertex has no bend, places handle slightly opposite to curve direction.
    ''' This ensures the parent handle doesn't overlap with point-to-point handles.
    ''' </summary>
    ''' <param name="drawingModel">The drawing model</param>
    ''' <param name="vertex">The vertex to analyze</param>
    ''' <returns>Optimal handle position that avoids overlap</returns>
    Public Function GetParentHandleOffsetPosition(drawingModel As DrawingModel, vertex As Vertex) As PointF
        ' Use bend connection points - same logic as adjustment lines
        Dim bendConnections = GetBendConnectionPoints(drawingModel, vertex)

        If bendConnections.HasBend Then
            ' This branch is chosen by tangent distances only. Radius-only bends use the arc
            ' branch, which reads the arc fields.
            If vertex.TangentDistance > 0.01F OrElse vertex.TangentDistance1 > 0.01F OrElse vertex.TangentDistance2 > 0.01F Then
                ' Symmetric bend: Use bend apex (same logic as adjustment lines)
                Dim baseline = New PointF(
                    (bendConnections.StartTangent.X + bendConnections.EndTangent.X) / 2,
                    (bendConnections.StartTangent.Y + bendConnections.EndTangent.Y) / 2
                )

                ' Vector from baseline toward bend apex
                Dim deltaX = bendConnections.MidPoint.X - baseline.X
                Dim deltaY = bendConnections.MidPoint.Y - baseline.Y
                ' Zero when the midpoint lies on the chord, that is, the bend is flat.
                Dim magnitude = CSng(Math.Sqrt(deltaX * deltaX + deltaY * deltaY))

                ' Normalize direction
                If magnitude > 0.001F Then
                    deltaX /= magnitude
                    deltaY /= magnitude

                    ' 30 screen pixels divided by zoom keeps the handle distance constant on
                    ' screen. At zoom 2 this is 15 model units.
                    Dim apexOffset = 30.0F / ViewManager.GetZoomFactor()
                    Return New PointF(bendConnections.MidPoint.X + apexOffset * deltaX,
                                      bendConnections.MidPoint.Y + apexOffset * deltaY)
                Else
                    ' Same as adjustment line: If no bend (magnitude ≈ 0), use perpendicular to baseline
                    Dim baseDeltaX = bendConnections.EndTangent.X - bendConnections.StartTangent.X
                    Dim baseDeltaY = bendConnections.EndTangent.Y - bendConnections.StartTangent.Y
                    Dim baseMagnitude = CSng(Math.Sqrt(baseDeltaX * baseDeltaX + baseDeltaY * baseDeltaY))

                    If baseMagnitude > 0.001F Then
                        ' Perpendicular to baseline (rotate 90 degrees) - same as adjustment line
                        Dim perpX = -baseDeltaY / baseMagnitude
                        Dim perpY = baseDeltaX / baseMagnitude

                        ' Test which side of the baseline the vertex lies on
                        Dim deltaToVertexX = vertex.Position.X - baseline.X
                        Dim deltaToVertexY = vertex.Position.Y - baseline.Y
                        ' The dot product with the perpendicular gives the vertex's signed side of
                        ' the chord. Flipping puts the handle on the opposite side.
                        Dim testDistance = perpX * deltaToVertexX + perpY * deltaToVertexY

                        ' If distance is positive, flip the direction so the handle points away from the vertex
                        If testDistance > 0 Then
                            perpX = -perpX
                            perpY = -perpY
                        End If

                        Dim perpOffset = 30.0F / ViewManager.GetZoomFactor()
                        Return New PointF(baseline.X + perpOffset * perpX,
                                          baseline.Y + perpOffset * perpY)
                    Else
                        ' Zero baseline - fallback to reference vertex position
                        Return vertex.Position
                    End If
                End If
            Else
                ' Arc bend: Calculate arc midpoint
                Dim midAngleRad = (bendConnections.StartAngle + bendConnections.SweepAngle / 2) * (Math.PI / 180)
                ' Despite the names, this is the arc midpoint, the same point as MidPoint. The
                ' handle is pushed further out along the same radius.
                Dim arcCenterX = bendConnections.ArcCenter.X + bendConnections.Radius * Math.Cos(midAngleRad)
                Dim arcCenterY = bendConnections.ArcCenter.Y + bendConnections.Radius * Math.Sin(midAngleRad)

                ' Place handle slightly outside the arc midpoint (in same direction as adjustment line)
                Dim offset = 30.0F / ViewManager.GetZoomFactor()  ' Small constant offset
                Return New PointF(
                    arcCenterX + offset * Math.Cos(midAngleRad),
                    arcCenterY + offset * Math.Sin(midAngleRad)
                )
            End If
        End If

        ' Non-bend vertex: use same logic as polyline tool
        ' This fixes pixel jumps when liberating from bend
        ' SMART FIX: Use stored geometry position if available for better cache behavior
        Dim referencePosition As PointF = If(vertex.HasStoredBendGeometry, vertex.StoredBendTangent1, vertex.Position)

        ' Use same neighbor detection as polyline tool for consistency
        Dim vertexNeighbors = TopologyManager.GetVertexNeighbors(drawingModel, vertex)
        ' A vertex with a missing neighbour, such as an open-shape endpoint, gets no offset.
        If vertexNeighbors.Item1 Is Nothing OrElse vertexNeighbors.Item2 Is Nothing Then
            Return referencePosition
        End If

        ' Check if prev and next are the same (shape with 2 vertices)
        If vertexNeighbors.Item1 Is vertexNeighbors.Item2 Then
            ' With two vertices, both directions would point at the same neighbour, so no bisector
            ' is meaningful.
            Return referencePosition
        End If

        ' Calculate direction considering existing bends on adjacent vertices
        ' The previous neighbor uses its stored Tangent2 when available; the next neighbor uses its position
        Dim prevPosition As PointF = If(vertexNeighbors.Item1.HasStoredBendGeometry, vertexNeighbors.Item1.StoredBendTangent2, vertexNeighbors.Item1.Position)
        Dim nextPosition As PointF = vertexNeighbors.Item2.Position

        ' Direction vectors (same logic as polyline rendering)
        Dim dirToPrev = NormalizeVector(SubtractPoints(prevPosition, referencePosition))
        ' The outgoing direction starts from this vertex's stored Tangent2 when present, matching
        ' where the path leaves the corner.
        Dim dirToNext = NormalizeVector(SubtractPoints(nextPosition, If(vertex.HasStoredBendGeometry, vertex.StoredBendTangent2, referencePosition)))

        ' Bisector of the two directions
        Dim bisector = NormalizeVector(New PointF(dirToPrev.X + dirToNext.X, dirToPrev.Y + dirToNext.Y))

        ' If bisector is zero (antiparallel), use perpendicular instead
        If Math.Abs(bisector.X) < 0.01F AndAlso Math.Abs(bisector.Y) < 0.01F Then
            ' Straight-through vertices give opposite directions and a zero sum, so the
            ' perpendicular of the incoming direction is used.
            bisector = NormalizeVector(New PointF(-dirToPrev.Y, dirToPrev.X))
        End If

        ' Position handle 15 pixels away from the curve
        ' Use negative bisector to point AWAY from the curve center
        Dim handleOffset = 15.0F / ViewManager.GetZoomFactor()
        ' Subtracting the bisector moves the handle out of the corner's interior angle, 15 screen
        ' pixels at any zoom.
        Return New PointF(referencePosition.X - bisector.X * handleOffset,
                           referencePosition.Y - bisector.Y * handleOffset)
    End Function

    ''' <summary>
    ''' Finds the closest connection point for a bend relative to the target position.
    ''' Used for establishing fixed connection points when a new bend is formed.
    ''' </summary>
    ''' <param name="bendConnections">The bend connection points</param>
    ''' <param name="targetPosition">Target position to connect to</param>
    ''' <param name="tolerance">Maximum distance for connection</param>
    ''' <returns>Tuple with connection type and position</returns>
    Public Function FindClosestBendConnection(bendConnections As BendConnectionPoints,
                                             targetPosition As PointF,
                                             tolerance As Single) As Tuple(Of BendConnectionType, PointF)
        If Not bendConnections.HasBend Then
            Return New Tuple(Of BendConnectionType, PointF)(BendConnectionType.None, PointF.Empty)
        End If

        ' Calculate distances to all three bend connection points
        Dim distToStart = Distance(targetPosition, bendConnections.StartTangent)
        Dim distToMid = Distance(targetPosition, bendConnections.MidPoint)
        Dim distToEnd = Distance(targetPosition, bendConnections.EndTangent)

        ' Find the closest connection point within tolerance
        Dim minDistance = Math.Min(distToStart, Math.Min(distToMid, distToEnd))

        ' Tolerance is inclusive. A negative tolerance never matches.
        If minDistance <= tolerance Then
            ' On equal distances, start wins over mid, and mid wins over end.
            If minDistance = distToStart Then
                Return New Tuple(Of BendConnectionType, PointF)(BendConnectionType.TangentStart, bendConnections.StartTangent)
            ElseIf minDistance = distToMid Then
                Return New Tuple(Of BendConnectionType, PointF)(BendConnectionType.MidHandle, bendConnections.MidPoint)
            Else
                Return New Tuple(Of BendConnectionType, PointF)(BendConnectionType.TangentEnd, bendConnections.EndTangent)
            End If
        End If

        Return New Tuple(Of BendConnectionType, PointF)(BendConnectionType.None, PointF.Empty)
    End Function

    ''' <summary>
    ''' Finds if there's a vertex or bend connection point near a target position.
    ''' Used to detect when a potential node should connect to existing vertices or bend connections.
    ''' Bend connections have priority over vertices.
    ''' </summary>
    ''' <param name="drawingModel">The drawing model containing all shapes</param>
    ''' <param name="position">Position to check for vertex or bend connection</param>
    ''' <param name="tolerance">Maximum distance to consider a connection</param>
    ''' <returns>Tuple with (Vertex, BendConnectionType, Position) if found, (Nothing, None, Empty) otherwise</returns>
    Public Function FindVertexOrBendConnection(drawingModel As DrawingModel, position As PointF, tolerance As Single) As Tuple(Of Vertex, BendConnectionType, PointF)
        ' First priority: bend connection points (tangent points and mid-handles)
        For Each vertex In drawingModel.Vertices
            ' The cheap check skips the full geometry calculation for vertices without bends.
            If Not HasBend(vertex) Then Continue For

            Dim bendConnections = GetBendConnectionPoints(drawingModel, vertex)
            If bendConnections.HasBend Then
                ' Check all three bend connection points
                Dim distToStart = Distance(position, bendConnections.StartTangent)
                Dim distToMid = Distance(position, bendConnections.MidPoint)
                Dim distToEnd = Distance(position, bendConnections.EndTangent)

                Dim minDistance = Math.Min(distToStart, Math.Min(distToMid, distToEnd))

                ' Returns the first vertex in model order within tolerance, not the closest across
                ' all vertices.
                If minDistance <= tolerance Then
                    If minDistance = distToStart Then
                        Return New Tuple(Of Vertex, BendConnectionType, PointF)(vertex, BendConnectionType.TangentStart, bendConnections.StartTangent)
                    ElseIf minDistance = distToMid Then
                        Return New Tuple(Of Vertex, BendConnectionType, PointF)(vertex, BendConnectionType.MidHandle, bendConnections.MidPoint)
                    Else
                        Return New Tuple(Of Vertex, BendConnectionType, PointF)(vertex, BendConnectionType.TangentEnd, bendConnections.EndTangent)
                    End If
                End If
            End If
        Next

        ' Second priority: regular vertices
        For Each vertex In drawingModel.Vertices
            ' Plain vertices get 1.5 times the tolerance, so tolerance 8 gives 12. They are
            ' searched only after all bend points, so a farther bend point beats a nearer vertex.
            If Distance(position, vertex.Position) <= tolerance * 1.5F Then  ' Allow larger tolerance for vertices
                Return New Tuple(Of Vertex, BendConnectionType, PointF)(vertex, BendConnectionType.None, vertex.Position)
            End If
        Next

        ' A Nothing vertex marks no match. The empty point must not be used as a position.
        Return New Tuple(Of Vertex, BendConnectionType, PointF)(Nothing, BendConnectionType.None, PointF.Empty)
    End Function

#Region "Bend Connection Support"

    ''' <summary>
    ''' Bend connection point information
    ''' </summary>
    Public Structure BendConnectionPoints
        ''' <summary>True if bend exists and provides exact connection points</summary>
        Public HasBend As Boolean

        ''' <summary>Start tangent point (BezierP1 = Tangent1)</summary>
        Public StartTangent As PointF

        ''' <summary>Mid handle point (bend apex)</summary>
        Public MidPoint As PointF

        ''' <summary>End tangent point (BezierP2 = Tangent2)</summary>
        Public EndTangent As PointF

        ''' <summary>Arc center point (for arc bends)</summary>
        Public ArcCenter As PointF

        ''' <summary>Arc radius (for arc bends)</summary>
        Public Radius As Single

        ''' <summary>Arc start angle (for arc bends)</summary>
        Public StartAngle As Single

        ''' <summary>Arc sweep angle (for arc bends)</summary>
        Public SweepAngle As Single

        ''' <summary>Bezier control point 1 (for bezier bends)</summary>
        Public ControlPoint1 As PointF

        ''' <summary>Bezier control point 2 (for bezier bends)</summary>
        Public ControlPoint2 As PointF
    End Structure

#End Region

End Module
