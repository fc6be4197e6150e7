Imports System.Drawing

''' <summary>
''' Provides pure, stateless static functions for calculating tangent-snapping geometry.
''' This module contains the core mathematical logic for finding tangent circles and line start points.
''' </summary>
Public Module TangentSnapLogic

    ''' <summary>
    ''' Holds all the calculated data for a valid tangent snap.
    ''' </summary>
    Public Structure TangentSnapResult
        Public IsValid As Boolean
        Public CorrectCircleCenter As PointF
        Public CircleRadius As Double
        Public TargetSegmentVector As PointF
        Public LineStartPoint As PointF
    End Structure

    ''' <summary>
    ''' The main public entry point. Calculates the correct snap circle and all related geometry
    ''' based on the current interaction state and the toolbar radius. This function is completely stateless.
    ''' </summary>
    ''' <remarks>
    ''' Two candidate circle centers lie on either side of the target segment at the snapped vertex;
    ''' the one nearer to the cursor is chosen.
    ''' </remarks>
    Public Function GetCorrectCircleForSnap(drawingModel As DrawingModel) As TangentSnapResult
        ' Every early return below hands back this value, so callers must check IsValid before
        ' reading any other field.
        Dim result As New TangentSnapResult With {.IsValid = False}

        ' === 1. preconditions ===
        If (Control.ModifierKeys And Keys.Shift) <> Keys.Shift OrElse
           InteractionState.Phase <> InteractionPhase.Drawing OrElse
           InteractionState.CurrentDrawingPhase = DrawingPhase.WaitingForFirstPoint OrElse
           drawingModel.ActiveVertices.Count <= 0 OrElse
           Not InteractionState.SnapPoint.HasValue OrElse
           InteractionState.ActionableVertex Is Nothing Then
            Return result
        End If

        Dim snappedVertex As Vertex = InteractionState.ActionableVertex
        ' A one-vertex path also has its only vertex first, so the count test keeps a lone start
        ' point from counting as a closing point.
        Dim isClosingPoint As Boolean = (snappedVertex Is drawingModel.ActiveVertices.FirstOrDefault()) AndAlso (drawingModel.ActiveVertices.Count > 1)

        ' === 2. target vector ===
        Dim V_out As PointF = GetTargetSegmentVector(drawingModel, snappedVertex)
        ' PointF.Empty is what GetTargetSegmentVector returns when no segment is found at the
        ' junction.
        If V_out.IsEmpty Then
            Return result
        End If
        ' === 3. distance / radius ===
        Dim radius As Double = CDbl(Math.Abs(DirectCast(Application.OpenForms(GetType(Form1).Name), Form1).ToolbarControl1.RadiusValue))
        ' Math.Abs above drops the sign of the toolbar value, so only a magnitude under 0.1 is
        ' rejected; a zero radius would put both candidate centers on the vertex.
        If radius < 0.1 Then
            Return result
        End If

        ' === 4. tangent center selection ===
        Dim V As V2 = New V2(snappedVertex.Position.X, snappedVertex.Position.Y)
        Dim V_out_v2 As New V2(V_out.X, V_out.Y)
        ' V_in and N_V are V_out turned by +90 and -90 degrees, the two opposite normals of the
        ' segment. The centers below sit exactly radius from the vertex only when V_out has unit
        ' length.
        Dim V_in As New V2(-V_out_v2.Y, V_out_v2.X)
        Dim N_V As New V2(V_out_v2.Y, -V_out_v2.X)

        ' Example: vertex (0,0), V_out (1,0) and radius 10 give A (0,10) and B (0,-10).
        Dim A As New V2(V.X + V_in.X * radius, V.Y + V_in.Y * radius)
        Dim B As New V2(V.X + N_V.X * radius, V.Y + N_V.Y * radius)
        Dim P As New V2(InteractionState.CurrentMouseWorldPosition.X, InteractionState.CurrentMouseWorldPosition.Y)


        ' When the cursor is equally far from both, as on the segment's own line, the strict
        ' comparison below picks B.
        Dim distA As Double = GetDistance(P, A)
        Dim distB As Double = GetDistance(P, B)

        ' タンジェンを選択
        Dim correctCircleCenter_v2 As V2 = If(distA < distB, A, B)
        result.CorrectCircleCenter = New PointF(CSng(correctCircleCenter_v2.X), CSng(correctCircleCenter_v2.Y))

        ' === 5. incoming-line starting point ===
        Dim lineStart As PointF
        ' A two-vertex closing takes the general helper below, not the circle-to-circle tangent.
        If isClosingPoint AndAlso drawingModel.ActiveVertices.Count >= 3 Then
            lineStart = GetLineStartPointForClosingVertex(drawingModel.ActiveVertices, correctCircleCenter_v2, radius)
        Else
            lineStart = PathBuilder_Helpers.GetVisualLineStartPoint_TangentAware(drawingModel.ActiveVertices, snappedVertex.Position)
        End If

        ' === 6. publish ===
        result.IsValid = True
        ' Always the non-negative toolbar magnitude, at least 0.1.
        result.CircleRadius = radius
        result.TargetSegmentVector = V_out
        result.LineStartPoint = lineStart
        Return result
    End Function

    ''' <summary>
    ''' Calculates the normalized direction vector of the target segment that the next line
    ''' will follow, based on the currently snapped vertex. This function strictly follows
    ''' the visual order of the path drawn on screen.
    ''' </summary>
    Public Function GetTargetSegmentVector(ByVal drawingModel As DrawingModel, ByVal snappedVertex As Vertex) As PointF
        Dim vertices = drawingModel.ActiveVertices.ToList()
        ' IndexOf gives -1 for a vertex outside the active path; that and a one-vertex path both
        ' fall to Case 2.
        Dim snappedIndex As Integer = vertices.IndexOf(snappedVertex)

        ' Case 1: The snapped vertex is part of the current ACTIVE path (a normal continuation).
        If snappedIndex <> -1 AndAlso vertices.Count > 1 Then
            ' Both branches give the path's direction of travel: from the first vertex towards the
            ' second, or from the previous vertex into the snapped one.
            If snappedIndex = 0 Then ' Snapped to the start of the current path
                Return GeometryUtils_Core.NormalizeVector(GeometryUtils_Core.SubtractPoints(vertices(1).Position, snappedVertex.Position))
            Else ' Snapped to a subsequent vertex in the current path
                Return GeometryUtils_Core.NormalizeVector(GeometryUtils_Core.SubtractPoints(snappedVertex.Position, vertices(snappedIndex - 1).Position))
            End If
        Else
            ' Case 2: The snapped vertex is either the first point of a new line, or a branching point.
            ' In both cases, we must find the closest segment at that junction.
            Dim targetSegment As Segment = HitTestManager.FindClosestSegmentAtJunction(drawingModel, snappedVertex, InteractionState.CurrentMouseWorldPosition)
            ' An empty vector tells the caller that no snap is possible.
            If targetSegment Is Nothing Then Return PointF.Empty

            ' --- Calculate the vector flowing OUT of the snapped vertex along the found segment ---
            Dim otherVertex As Vertex = If(targetSegment.StartVertex Is snappedVertex, targetSegment.EndVertex, targetSegment.StartVertex)
            ' Points away from the snapped vertex whichever end of the segment it is, so the
            ' segment's stored direction does not matter.
            Dim rawVector = GeometryUtils_Core.SubtractPoints(otherVertex.Position, snappedVertex.Position)
            Return GeometryUtils_Core.NormalizeVector(rawVector)
        End If
    End Function

    ' Helper for tangent calculation
    Private Function GetDistance(p As V2, q As V2) As Double
        Dim dx = q.X - p.X
        Dim dy = q.Y - p.Y
        Return Math.Sqrt(dx * dx + dy * dy)
    End Function

    ''' <summary>
    ''' For a closing vertex, finds where the incoming straight line leaves the bend circle of the last vertex
    ''' so that it runs tangent to the snap circle.
    ''' </summary>
    Private Function GetLineStartPointForClosingVertex(vertices As IReadOnlyList(Of Vertex), correctCircleCenter As V2, radius As Double) As PointF
        ' The line from this traced end to the last vertex gives the incoming direction at the
        ' last vertex.
        Dim pathEnd As V2 = GetTracedPathEndPoint(vertices)
        Dim lastVertex As Vertex = vertices(vertices.Count - 1)
        Dim firstVertex As Vertex = vertices(0)

        ' Without a bend at the last vertex the closing line starts at the vertex itself; the same
        ' fallback covers every degenerate case below.
        Dim lastRadius As Double = Math.Abs(CDbl(lastVertex.BendRadius))
        If lastRadius < 0.001 Then
            Return lastVertex.Position
        End If

        Dim dirX As Double = lastVertex.Position.X - pathEnd.X
        Dim dirY As Double = lastVertex.Position.Y - pathEnd.Y
        Dim dirLength As Double = Math.Sqrt(dirX * dirX + dirY * dirY)
        If dirLength < 0.0001 Then
            Return lastVertex.Position
        End If

        Dim unitX As Double = dirX / dirLength
        Dim unitY As Double = dirY / dirLength
        Dim toFirstX As Double = firstVertex.Position.X - lastVertex.Position.X
        Dim toFirstY As Double = firstVertex.Position.Y - lastVertex.Position.Y
        ' Positive when the first vertex lies on the left-normal side (-unitY, unitX) of the
        ' incoming direction; near zero means it is straight ahead or behind, with no side to bend
        ' to.
        Dim cross As Double = dirX * toFirstY - dirY * toFirstX
        If Math.Abs(cross) < 0.0001 Then
            Return lastVertex.Position
        End If

        Dim turnSign As Integer = Math.Sign(cross)
        Dim normalX As Double = -unitY
        Dim normalY As Double = unitX
        ' The bend circle touches the incoming line at the vertex. Example: vertex (10,0), unit
        ' (1,0), radius 5 and turnSign +1 give center (10,5).
        Dim lastCenterX As Double = lastVertex.Position.X + normalX * lastRadius * turnSign
        Dim lastCenterY As Double = lastVertex.Position.Y + normalY * lastRadius * turnSign

        ' Only the start of the tangent, on the last vertex's circle, is used; its end on the snap
        ' circle is dropped.
        Dim tangent As TangentLineResult = CalculateExternalTangent(lastCenterX, lastCenterY, lastRadius, correctCircleCenter.X, correctCircleCenter.Y, radius, turnSign)
        If tangent.IsValid Then
            Return New PointF(CSng(tangent.StartX), CSng(tangent.StartY))
        End If
        Return lastVertex.Position
    End Function

    ''' <summary>
    ''' Follows the path through its bends and returns the point where the path leaves the last interior bend.
    ''' </summary>
    Private Function GetTracedPathEndPoint(vertices As IReadOnlyList(Of Vertex)) As V2
        ' Callers here pass at least three vertices; an empty list would make Last() throw.
        If vertices.Count < 2 Then
            Return New V2(vertices.Last().Position.X, vertices.Last().Position.Y)
        End If

        Dim currentX As Double = vertices.First().Position.X
        Dim currentY As Double = vertices.First().Position.Y
        ' Only interior corners are traced. Each corner's incoming direction runs from the
        ' previous corner's exit, not from its vertex. Example: four vertices trace corners 1 and
        ' 2 and return the exit from corner 2 towards vertex 3.
        For i As Integer = 1 To vertices.Count - 2
            Dim corner As Vertex = vertices(i)
            Dim nextVertex As Vertex = vertices(i + 1)
            Dim exitPoint As BendTraceResult = TraceBendExit(currentX, currentY, CDbl(corner.Position.X), CDbl(corner.Position.Y), CDbl(nextVertex.Position.X), CDbl(nextVertex.Position.Y), CDbl(corner.BendRadius))
            If exitPoint.IsValid Then
                currentX = exitPoint.X
                currentY = exitPoint.Y
            Else
                ' A corner with no valid bend is passed through at its own position.
                currentX = corner.Position.X
                currentY = corner.Position.Y
            End If
        Next
        Return New V2(currentX, currentY)
    End Function

    ''' <summary>
    ''' Calculates the common tangent line of two circles on the side given by the turn sign.
    ''' </summary>
    Private Function CalculateExternalTangent(c0X As Double, c0Y As Double, r0 As Double, c1X As Double, c1Y As Double, r1 As Double, turnSign As Integer) As TangentLineResult
        Dim result As New TangentLineResult With {.IsValid = False}

        Dim distX As Double = c1X - c0X
        Dim distY As Double = c1Y - c0Y
        Dim centerDist As Double = Math.Sqrt(distX * distX + distY * distY)
        ' Coincident centers give no direction to build a tangent from.
        If centerDist < 0.0001 Then
            Return result
        End If

        ' turnSign -1 places both points on the left normal (-distY, distX), +1 on the right.
        ' Example: centers (0,0) and (10,0), radii 2, turnSign -1 give start (0,2) and end (10,2).
        If Math.Abs(r0 - r1) < 0.0001 Then
            ' Equal radii: the tangent is parallel to the line between the centers.
            Dim normalX As Double = -distY / centerDist
            Dim normalY As Double = distX / centerDist
            Dim side As Double = -turnSign
            result.StartX = c0X + normalX * r0 * side
            result.StartY = c0Y + normalY * r0 * side
            result.EndX = c1X + normalX * r1 * side
            result.EndY = c1Y + normalY * r1 * side
            result.IsValid = True
            Return result
        End If

        Dim baseAngle As Double = Math.Atan2(distY, distX)
        Dim ratio As Double = (r0 - r1) / centerDist
        ' A ratio beyond ±1 means one circle lies inside the other; Math.Acos would return NaN.
        If Math.Abs(ratio) > 1.0 Then
            Return result
        End If

        Dim offset As Double = Math.Acos(ratio)
        Dim angleLeft As Double = baseAngle + offset
        Dim angleRight As Double = baseAngle - offset
        ' A turnSign of zero selects the right-hand angle.
        Dim angle As Double = If(turnSign < 0, angleLeft, angleRight)
        result.StartX = c0X + r0 * Math.Cos(angle)
        result.StartY = c0Y + r0 * Math.Sin(angle)
        result.EndX = c1X + r1 * Math.Cos(angle)
        result.EndY = c1Y + r1 * Math.Sin(angle)
        result.IsValid = True
        Return result
    End Function

    ''' <summary>
    ''' Calculates where the path leaves the bend circle at a corner, heading towards the next vertex.
    ''' </summary>
    Private Function TraceBendExit(prevX As Double, prevY As Double, cornerX As Double, cornerY As Double, nextX As Double, nextY As Double, bendRadius As Double) As BendTraceResult
        Dim result As New BendTraceResult With {.IsValid = False}

        Dim absRadius As Double = Math.Abs(bendRadius)
        ' A corner without a bend radius, or with collinear or zero-length segments, returns
        ' invalid so the caller passes through the vertex.
        If absRadius < 0.001 Then
            Return result
        End If

        Dim inX As Double = cornerX - prevX
        Dim inY As Double = cornerY - prevY
        Dim outX As Double = nextX - cornerX
        Dim outY As Double = nextY - cornerY
        Dim cross As Double = inX * outY - inY * outX
        If Math.Abs(cross) < 0.0001 Then
            Return result
        End If

        ' The center is one radius off the corner on the turning side, perpendicular to the
        ' incoming direction, so the arc starts at the corner itself.
        Dim turnSign As Integer = Math.Sign(cross)
        Dim inLength As Double = Math.Sqrt(inX * inX + inY * inY)
        If inLength < 0.0001 Then
            Return result
        End If

        Dim unitX As Double = inX / inLength
        Dim unitY As Double = inY / inLength
        Dim normalX As Double = -unitY
        Dim normalY As Double = unitX
        Dim centerX As Double = cornerX + normalX * absRadius * turnSign
        Dim centerY As Double = cornerY + normalY * absRadius * turnSign

        ' If the next vertex lies on or inside the circle, both tangent points equal the next
        ' vertex, so the exit becomes that vertex.
        Dim tangents As CircleTangentPoints = GetTangentPointsFromExternalPoint(centerX, centerY, absRadius, nextX, nextY)
        Dim startAngle As Double = Math.Atan2(cornerY - centerY, cornerX - centerX)
        Dim angle1 As Double = Math.Atan2(tangents.Y1 - centerY, tangents.X1 - centerX)
        Dim sweep1 As Double = GetDirectedSweep(startAngle, angle1, turnSign)
        Dim angle2 As Double = Math.Atan2(tangents.Y2 - centerY, tangents.X2 - centerX)
        Dim sweep2 As Double = GetDirectedSweep(startAngle, angle2, turnSign)

        ' Both sweeps run in the turn direction; the tangent point reached first from the corner
        ' is the exit. On a tie the second point is taken.
        If Math.Abs(sweep1) < Math.Abs(sweep2) Then
            result.X = tangents.X1
            result.Y = tangents.Y1
        Else
            result.X = tangents.X2
            result.Y = tangents.Y2
        End If
        result.IsValid = True
        Return result
    End Function

    ''' <summary>
    ''' Calculates the two tangent points on a circle as seen from an external point.
    ''' If the point lies inside the circle, both results are the point itself.
    ''' </summary>
    Private Function GetTangentPointsFromExternalPoint(centerX As Double, centerY As Double, radius As Double, pointX As Double, pointY As Double) As CircleTangentPoints
        Dim result As New CircleTangentPoints()

        Dim dx As Double = pointX - centerX
        Dim dy As Double = pointY - centerY
        Dim distSquared As Double = dx * dx + dy * dy
        ' A point exactly on the circle counts as inside.
        If distSquared <= radius * radius Then
            result.X1 = pointX
            result.Y1 = pointY
            result.X2 = pointX
            result.Y2 = pointY
            Return result
        End If

        Dim dist As Double = Math.Sqrt(distSquared)
        Dim baseAngle As Double = Math.Atan2(dy, dx)
        Dim ratio As Double = radius / dist
        ' The check above keeps the ratio at or under 1; the clamp only guards rounding. Example:
        ' center (0,0), radius 5, point (10,0): ratio 0.5, offset 60 degrees, tangent points
        ' (2.5,-4.33) and (2.5,4.33).
        If ratio > 1.0 Then
            ratio = 1.0
        End If
        Dim offset As Double = Math.Acos(ratio)

        Dim angle1 As Double = baseAngle - offset
        result.X1 = centerX + radius * Math.Cos(angle1)
        result.Y1 = centerY + radius * Math.Sin(angle1)
        Dim angle2 As Double = baseAngle + offset
        result.X2 = centerX + radius * Math.Cos(angle2)
        result.Y2 = centerY + radius * Math.Sin(angle2)
        Return result
    End Function

    ''' <summary>
    ''' Returns the sweep from one angle to another, normalized and forced into the given direction.
    ''' </summary>
    Private Function GetDirectedSweep(fromAngle As Double, toAngle As Double, direction As Integer) As Double
        Dim sweep As Double = toAngle - fromAngle
        ' First wraps the difference into [-π, π], then forces the sign: direction > 0 yields [0,
        ' 2π), direction < 0 yields (-2π, 0], zero keeps the wrapped value. Example: from 170 to
        ' -170 degrees wraps to +20; with direction -1 it becomes -340.
        Do While sweep > Math.PI
            sweep -= 2.0 * Math.PI
        Loop
        Do While sweep < -Math.PI
            sweep += 2.0 * Math.PI
        Loop
        If direction > 0 AndAlso sweep < 0.0 Then
            sweep += 2.0 * Math.PI
        End If
        If direction < 0 AndAlso sweep > 0.0 Then
            sweep -= 2.0 * Math.PI
        End If
        Return sweep
    End Function

#Region "2-Vertex Special Cases Handling"
    Public Structure TwoVertexOvalResult
        Public IsValid As Boolean
        Public CircleCenter As PointF
        Public NewV1Position As PointF
        Public NewV2Position As PointF
        Public TangentPointOnIncoming As PointF
        Public TangentPointOnSegment As PointF
        Public IncomingLineStart As PointF      ' Start of the straight incoming line
        Public BendAt2TurnSign As Integer       ' +1 for Left (CCW), -1 for Right (CW)

        ' --- Vertex 0 (V0/First Vertex) Geometry ---
        Public V0_ArcCenter As PointF
        Public V0_Radius As Single
        Public V0_StartAngle As Single ' In degrees
        Public V0_SweepAngle As Single ' In degrees
        Public V0_InnerTangent As PointF
        Public V0_OuterTangent As PointF

        ' --- Vertex 1 (V1/Last Vertex) Geometry ---
        Public V1_ArcCenter As PointF
        Public V1_Radius As Single
        Public V1_StartAngle As Single ' In degrees
        Public V1_SweepAngle As Single ' In degrees
        Public V1_InnerTangent As PointF
        Public V1_OuterTangent As PointF

        ' --- Tangent Lines ---
        ' Outer line connects the outer tangent points on the arcs.
        Public TangentLine1_Start As PointF
        Public TangentLine1_End As PointF
        ' Inner line connects the two vertices.
        Public TangentLine2_Start As PointF
        Public TangentLine2_End As PointF
    End Structure


    ''' <summary>
    ''' Calculates the complete geometry for a 2-vertex shape to form a lens-shaped closing curve
    ''' with a bend circle at each of the two vertices.
    ''' </summary>
    ''' <param name="drawingModel">The current drawing model, which should contain exactly two active vertices.</param>
    ''' <param name="closingRadius">The user-specified radius for the new bend at the first vertex.</param>
    ''' <returns>A TwoVertexOvalResult structure containing all the necessary data. IsValid will be false on failure.</returns>
    Public Function Calculate2VertexOvalClosing(ByVal drawingModel As DrawingModel, ByVal closingRadius As Single) As TwoVertexOvalResult
        Dim result As New TwoVertexOvalResult With {.IsValid = False}

        ' --- 1. Get Geometric Definitions and Parameters ---
        If drawingModel.ActiveVertices.Count <> 2 Then Return result

        ' The vertex at index 0 takes the new closing radius r0; the vertex at index 1 keeps its
        ' own BendRadius as r1.
        Dim v_neg1 As Vertex = drawingModel.ActiveVertices(0)
        Dim v0 As Vertex = drawingModel.ActiveVertices(1)

        Dim r0 As Double = Math.Abs(CDbl(closingRadius))
        Dim r1 As Double = Math.Abs(CDbl(v0.BendRadius))

        If r0 < 0.1 OrElse r1 < 0.1 Then Return result

        Dim p0 As PointF = v_neg1.Position
        Dim p1 As PointF = v0.Position

        ' Define the base line from v_neg1 to v0
        Dim dx As Double = p1.X - p0.X
        Dim dy As Double = p1.Y - p0.Y
        Dim baseLineLength As Double = Math.Sqrt(dx * dx + dy * dy)
        If baseLineLength < 0.1 Then Return result

        ' Normalized vector and normal for the base line (perpendicular to the line)
        Dim unitV As Double = dx / baseLineLength
        Dim unitQ As Double = dy / baseLineLength
        Dim normalP As Double = -unitQ
        Dim normalQ As Double = unitV

        ' --- 2. Determine Bend Direction and Calculate Circle Centers ---
        ' The side of the base line the cursor is on decides the bend; near the line the existing direction is kept.
        Dim mousePosition As PointF = InteractionState.CurrentMouseWorldPosition
        Dim mouseDx As Double = mousePosition.X - p0.X
        Dim mouseDy As Double = mousePosition.Y - p0.Y
        ' Signed perpendicular distance of the cursor from the base line in world units; within
        ' 0.5 the cursor counts as on the line.
        Dim mouseCross As Double = unitV * mouseDy - unitQ * mouseDx
        Dim bendSign As Double
        If Math.Abs(mouseCross) < 0.5 Then
            ' A stored nonzero direction is used as the sign as it stands; without one the bend
            ' goes to +1.
            If v_neg1.OriginalBendDirection <> 0 Then
                bendSign = v_neg1.OriginalBendDirection
            Else
                bendSign = 1.0
            End If
        Else
            bendSign = If(mouseCross > 0.0, 1.0, -1.0)
        End If

        ' Both centers sit on the same side, each one radius off its vertex, so each circle
        ' touches the base line at its vertex; those contact points are the inner tangent points
        ' below.
        Dim c0X As Double = p0.X + normalP * r0 * bendSign
        Dim c0Y As Double = p0.Y + normalQ * r0 * bendSign
        Dim c1X As Double = p1.X + normalP * r1 * bendSign
        Dim c1Y As Double = p1.Y + normalQ * r1 * bendSign

        ' --- 3. Calculate Common External Tangent Lines ---
        Dim distX As Double = c1X - c0X
        Dim distY As Double = c1Y - c0Y
        Dim centerDist As Double = Math.Sqrt(distX * distX + distY * distY)

        ' Requiring the center distance to exceed the radius difference excludes nested circles,
        ' which have no external tangent, and keeps the Acos argument inside [-1, 1].
        If centerDist <= Math.Abs(r0 - r1) + 0.01 Then Return result

        Dim angleBetweenCenters As Double = Math.Atan2(distY, distX)
        ' Example: p0 (0,0), p1 (100,0), r0 10, r1 20, bendSign +1: centers (0,10) and (100,20),
        ' angle 5.71 degrees, offset 95.71, outer points about (-1.98,19.80) and (96.04,39.60).
        Dim alphaOffset As Double = Math.Acos((r0 - r1) / centerDist)
        Dim angleToTangentPoint As Double

        If bendSign > 0 Then ' For left-hand bend
            angleToTangentPoint = angleBetweenCenters + alphaOffset
        Else              ' For right-hand bend
            angleToTangentPoint = angleBetweenCenters - alphaOffset
        End If

        Dim t0_InnerPoint As PointF = p0
        Dim t0_OuterPoint As PointF = New PointF(CSng(c0X + r0 * Math.Cos(angleToTangentPoint)), CSng(c0Y + r0 * Math.Sin(angleToTangentPoint)))

        Dim t1_InnerPoint As PointF = p1
        Dim t1_OuterPoint As PointF = New PointF(CSng(c1X + r1 * Math.Cos(angleToTangentPoint)), CSng(c1Y + r1 * Math.Sin(angleToTangentPoint)))

        ' V0's arc starts at its outer point and V1's at its vertex, so the two arcs are stored
        ' from opposite ends; both sweeps are a fixed 180 degrees in the bend direction.
        Dim v0StartAngle As Double = Math.Atan2(t0_OuterPoint.Y - c0Y, t0_OuterPoint.X - c0X)
        Dim v1StartAngle As Double = Math.Atan2(t1_InnerPoint.Y - c1Y, t1_InnerPoint.X - c1X)

        ' --- 4. Store Results for the calling algorithm ---
        result.IsValid = True
        result.BendAt2TurnSign = CInt(bendSign)

        ' Store basic geometric info
        result.CircleCenter = New PointF(CSng(c0X), CSng(c0Y))
        result.TangentPointOnIncoming = t0_OuterPoint
        result.TangentPointOnSegment = t0_InnerPoint
        ' The straight incoming line starts at V1's outer tangent point, the far end of
        ' TangentLine1.
        result.IncomingLineStart = t1_OuterPoint

        ' Store the generic arc and tangent info
        result.V0_ArcCenter = result.CircleCenter
        result.V0_Radius = CSng(r0)
        ' Math.Atan2 gives radians in (-π, π]; the stored angles are converted to degrees.
        result.V0_StartAngle = CSng(v0StartAngle * 180 / Math.PI)
        result.V0_SweepAngle = CSng(180 * bendSign)
        result.V0_InnerTangent = t0_InnerPoint
        result.V0_OuterTangent = t0_OuterPoint

        ' Pre-calculate properties for the second arc as well
        result.V1_ArcCenter = New PointF(CSng(c1X), CSng(c1Y))
        result.V1_Radius = CSng(r1)
        result.V1_StartAngle = CSng(v1StartAngle * 180 / Math.PI)
        result.V1_SweepAngle = CSng(180 * bendSign)
        result.V1_InnerTangent = t1_InnerPoint
        result.V1_OuterTangent = t1_OuterPoint


        ' The "TangentLine1" connects the two outer tangent points.
        result.TangentLine1_Start = t0_OuterPoint
        result.TangentLine1_End = t1_OuterPoint
        ' "TangentLine2" connects the two vertices.
        result.TangentLine2_Start = t0_InnerPoint
        result.TangentLine2_End = t1_InnerPoint

        Return result
    End Function

#End Region

    ''' <summary>
    ''' Keeps intermediate geometry in Double; values are narrowed to Single only when written into
    ''' a PointF.
    ''' </summary>
    Private Structure V2
        Public X As Double
        Public Y As Double

        Public Sub New(xValue As Double, yValue As Double)
            X = xValue
            Y = yValue
        End Sub
    End Structure

    Private Structure TangentLineResult
        Public IsValid As Boolean
        Public StartX As Double
        Public StartY As Double
        Public EndX As Double
        Public EndY As Double
    End Structure

    Private Structure BendTraceResult
        Public IsValid As Boolean
        Public X As Double
        Public Y As Double
    End Structure

    Private Structure CircleTangentPoints
        Public X1 As Double
        Public Y1 As Double
        Public X2 As Double
        Public Y2 As Double
    End Structure

End Module
