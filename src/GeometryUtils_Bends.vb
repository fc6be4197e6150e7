Public Module GeometryUtils_Bends
#Region "Bend Geometry Calculations"

    ''' <summary>
    ''' Complete bend geometry information
    ''' </summary>
    Public Structure BendGeometry
        ''' <summary>
        ''' Arc results fill the tangent, center, rectangle and angle fields. Bezier results fill
        ''' the tangent and control points and leave the arc fields at their defaults.
        ''' </summary>
        Public IsValid As Boolean
        Public BendType As BendType

        ' Circle-based properties
        Public TangentPoint1 As PointF
        Public TangentPoint2 As PointF
        Public ArcCenter As PointF
        Public ArcRectangle As RectangleF
        Public StartAngle As Single
        Public SweepAngle As Single

        ' Bezier-based properties
        Public ControlPoint1 As PointF
        Public ControlPoint2 As PointF

        ' Common properties
        Public ConnectionPoints As List(Of PointF) ' Points where bend connects to lines
    End Structure

    ''' <summary>
    ''' Calculate complete bend geometry for a vertex
    ''' </summary>
    Public Function CalculateBend(prevVertex As Vertex, currentVertex As Vertex, nextVertex As Vertex) As BendGeometry
        ' This invalid result leaves ConnectionPoints as Nothing, unlike the other paths, which
        ' always return a list.
        If prevVertex Is Nothing OrElse currentVertex Is Nothing OrElse nextVertex Is Nothing Then
            Return New BendGeometry() With {.IsValid = False}
        End If

        ' Priority 1: If vertex has stored axis geometry with asymmetric tangents, use the simplified calculation
        ' This is the corrected geometry that matches what ApplyRadiusAtVertex and drag operations create
        If currentVertex.HasStoredAxisGeometry AndAlso currentVertex.HasAsymmetricTangents Then
            Return CalculateBendWithAxisGeometry(currentVertex)
        End If

        ' Priority 2: Fall back to computed mathematical geometry
        ' This happens when vertex doesn't have stored geometry (symmetric tangents or initial creation)
        Dim tanDist1 = currentVertex.EffectiveTangentDistance1
        Dim tanDist2 = currentVertex.EffectiveTangentDistance2
        Return CalculateBend(prevVertex.Position, currentVertex.Position, nextVertex.Position,
                            currentVertex.BendRadius, tanDist1, tanDist2, currentVertex.BulgeFactor)
    End Function

    ''' <summary>
    ''' Calculate bend geometry using stored axis geometry (stable calculation for asymmetric tangents)
    ''' Uses the axis point and directions directly, avoiding recalculation that can introduce errors
    ''' </summary>
    Public Function CalculateBendWithAxisGeometry(vertex As Vertex) As BendGeometry
        Dim result As New BendGeometry() With {
            .IsValid = False,
            .BendType = BendType.Bezier,
            .ConnectionPoints = New List(Of PointF)()
        }

        If Not vertex.HasStoredAxisGeometry Then Return result

        Dim axisPoint = vertex.StoredAxisPoint
        Dim line1Dir = vertex.StoredLine1Direction
        Dim line2Dir = vertex.StoredLine2Direction

        ' Calculate tangent points using stored directions and tangent distances
        Dim tangentDist1 = vertex.EffectiveTangentDistance1
        Dim tangentDist2 = vertex.EffectiveTangentDistance2

        ' Tangent points are measured from the stored axis point, not the current vertex position,
        ' and are not clamped to segment length. They lie tangentDist from the axis only when the
        ' stored direction has unit length.
        result.TangentPoint1 = New PointF(axisPoint.X + tangentDist1 * line1Dir.X,
                                          axisPoint.Y + tangentDist1 * line1Dir.Y)
        result.TangentPoint2 = New PointF(axisPoint.X + tangentDist2 * line2Dir.X,
                                          axisPoint.Y + tangentDist2 * line2Dir.Y)

        ' Calculate bezier control points with asymmetric tangent handling
        ' Each control point influences its corresponding tangent point
        Dim bulge = If(vertex.BulgeFactor <= 0, 1.0F, vertex.BulgeFactor)
        Dim controlDist = 2.0F / 3.0F * bulge

        result.ControlPoint1 = New PointF(
            result.TangentPoint1.X + controlDist * (axisPoint.X - result.TangentPoint1.X),
            result.TangentPoint1.Y + controlDist * (axisPoint.Y - result.TangentPoint1.Y))
        result.ControlPoint2 = New PointF(
            result.TangentPoint2.X + controlDist * (axisPoint.X - result.TangentPoint2.X),
            result.TangentPoint2.Y + controlDist * (axisPoint.Y - result.TangentPoint2.Y))

        result.IsValid = True
        Return result
    End Function

    ''' <summary>
    ''' Calculate complete bend geometry for a corner. Returns the geometry for drawing
    ''' either a circular arc or a Bezier curve based on input parameters.
    ''' </summary>
    Public Function CalculateBend(p0 As PointF, p1 As PointF, p2 As PointF,
                                  radius As Single, tangentDist As Single, bulge As Single) As BendGeometry
        Return CalculateBend(p0, p1, p2, radius, tangentDist, tangentDist, bulge)
    End Function

    ''' <summary>
    ''' Calculate complete bend geometry for a corner with asymmetric tangent distances.
    ''' Each tangent point can be at a different distance from the axis.
    ''' </summary>
    Public Function CalculateBend(p0 As PointF, p1 As PointF, p2 As PointF,
                                  radius As Single, tangentDist1 As Single, tangentDist2 As Single, bulge As Single) As BendGeometry
        ' Use Bezier curves when either tangent distance is significant
        ' Otherwise use a circular arc with the given radius
        If GeometryConstants.HasSignificantTangent(tangentDist1) OrElse GeometryConstants.HasSignificantTangent(tangentDist2) Then
            Return CalculateAsymmetricBezierBend(p0, p1, p2, tangentDist1, tangentDist2, bulge)
        Else
            Return CalculateCircleBasedBend(p0, p1, p2, radius)
        End If
    End Function

    ''' <summary>
    ''' Calculate circle-based bend geometry for Fillet mode
    ''' </summary>
    Public Function CalculateCircleBasedBend(p0 As PointF, p1 As PointF, p2 As PointF, radius As Single) As BendGeometry
        Dim result As New BendGeometry() With {
            .BendType = BendType.Circular,
            .IsValid = False,
            .ConnectionPoints = New List(Of PointF) From {p0, p2}
        }

        If Not GeometryConstants.HasSignificantBend(radius) Then Return result

        ' Use the exact radius - never use setback
        Dim actualRadius = Math.Abs(radius)

        ' Calculate incoming direction vector (from prevVertex to currentVertex)
        Dim incomingDx = p1.X - p0.X
        Dim incomingDy = p1.Y - p0.Y

        ' Calculate outgoing direction vector (from currentVertex to nextVertex)
        Dim outgoingDx = p2.X - p1.X
        Dim outgoingDy = p2.Y - p1.Y

        ' Calculate cross product to determine turning direction
        ' positive = turning left, negative = turning right
        Dim cross = incomingDx * outgoingDy - incomingDy * outgoingDx

        ' Near-collinear corners return invalid. The cross product is not normalized, so this
        ' threshold scales with the product of the segment lengths.
        If Math.Abs(cross) < 0.01F Then Return result

        Dim turnSign = Math.Sign(cross)

        ' Get normalized incoming direction
        Dim incomingLength = Math.Sqrt(incomingDx * incomingDx + incomingDy * incomingDy)
        If incomingLength < 0.01F Then Return result

        Dim unitX = CSng(incomingDx / incomingLength)
        Dim unitY = CSng(incomingDy / incomingLength)

        ' Calculate perpendicular direction using turning
        Dim perpX = -unitY
        Dim perpY = unitX

        ' Calculate arc center using turning direction
        Dim arcCenter = New PointF(p1.X + perpX * actualRadius * turnSign,
                                   p1.Y + perpY * actualRadius * turnSign)

        ' Calculate tangent points
        Dim tangents = FindTangentsOnCircle(arcCenter, actualRadius, p2)

        ' The arc starts at the vertex itself, not at a setback point: the center sits one radius
        ' from p1 along the normal of the incoming line, so the incoming line meets the circle
        ' tangentially at p1.
        Dim tangentPoint1 = p1 ' The original line endpoint
        Dim startAngle = Math.Atan2(tangentPoint1.Y - arcCenter.Y, tangentPoint1.X - arcCenter.X)

        ' Sweep to each tangent candidate in the turning direction
        Dim tangentAngle1 = Math.Atan2(tangents.Item1.Y - arcCenter.Y, tangents.Item1.X - arcCenter.X)
        Dim sweep1 = NormalizeSweepAngle(startAngle, tangentAngle1, turnSign)
        Dim tangentAngle2 = Math.Atan2(tangents.Item2.Y - arcCenter.Y, tangents.Item2.X - arcCenter.X)
        Dim sweep2 = NormalizeSweepAngle(startAngle, tangentAngle2, turnSign)

        ' Choose the tangent point with the shorter sweep
        Dim tangentPoint2 As PointF
        Dim sweepAngle As Double
        ' When p2 lies inside or on the circle, both candidates equal p2 and the sweeps are equal,
        ' so the Else branch picks Item2.
        If Math.Abs(sweep1) < Math.Abs(sweep2) Then
            tangentPoint2 = tangents.Item1
            sweepAngle = sweep1
        Else
            tangentPoint2 = tangents.Item2
            sweepAngle = sweep2
        End If

        result.IsValid = True
        result.TangentPoint1 = tangentPoint1
        result.TangentPoint2 = tangentPoint2
        result.ArcCenter = arcCenter
        result.ArcRectangle = New RectangleF(arcCenter.X - actualRadius, arcCenter.Y - actualRadius,
                                            2 * actualRadius, 2 * actualRadius)
        ' Angles are converted to degrees. ArcRectangle is the circle's bounding square: center
        ' (10,10) with radius 5 gives (5,5,10,10).
        result.StartAngle = CSng(startAngle * (180 / Math.PI))
        result.SweepAngle = CSng(sweepAngle * (180 / Math.PI))

        Return result
    End Function

    ''' <summary>
    ''' Angle difference from startAngle to endAngle, taken in the turning direction
    ''' </summary>
    Private Function NormalizeSweepAngle(startAngle As Double, endAngle As Double, turnSign As Integer) As Double
        ' First wraps diff into (-π, π], then forces its sign to match the turn. Positive turns
        ' give [0, 2π); other values give (-2π, 0]. Example: start 170°, end -170° wraps to +20°;
        ' with turnSign -1 it becomes -340°.
        Dim diff = endAngle - startAngle
        Do While diff <= -Math.PI
            diff += 2 * Math.PI
        Loop
        Do While diff > Math.PI
            diff -= 2 * Math.PI
        Loop

        If turnSign > 0 Then
            If diff < 0 Then
                diff += 2 * Math.PI
            End If
        ElseIf diff > 0 Then
            diff -= 2 * Math.PI
        End If

        Return diff
    End Function

    ''' <summary>
    ''' Calculate maximum allowed bend radius based on adjacent line lengths
    ''' </summary>
    Public Function CalculateMaxBendRadius(p0 As PointF, p1 As PointF, p2 As PointF) As Single
        ' Calculate direction vectors
        Dim v1 As New PointF(p0.X - p1.X, p0.Y - p1.Y)
        Dim v2 As New PointF(p2.X - p1.X, p2.Y - p1.Y)

        ' Calculate lengths
        Dim len1 = CSng(Math.Sqrt(CDbl(v1.X) * CDbl(v1.X) + CDbl(v1.Y) * CDbl(v1.Y)))
        Dim len2 = CSng(Math.Sqrt(CDbl(v2.X) * CDbl(v2.X) + CDbl(v2.Y) * CDbl(v2.Y)))

        If len1 < 0.01F OrElse len2 < 0.01F Then Return 0

        ' Normalize direction vectors
        v1.X /= len1 : v1.Y /= len1
        v2.X /= len2 : v2.Y /= len2

        ' Calculate angle between lines
        Dim dot = v1.X * v2.X + v1.Y * v2.Y
        ' v1 and v2 both point away from p1. A dot near 1 means both segments leave p1 the same
        ' way and returns 0. A dot near -1 means p1 lies on a straight run and
        ' returns 0.
        If dot > 0.9999F Then Return 0 ' Lines are parallel (same direction)
        If dot < -0.9999F Then Return 0 ' Lines are anti-parallel (opposite directions)

        Dim angle = Math.Acos(dot)
        Dim minLen = Math.Min(len1, len2)

        ' Calculate max radius using tangent relationship for circular arcs
        ' This applies whether using formula or manual distances since both create arc-based geometry
        Dim tanHalfAngle = Math.Tan(angle / 2)

        If tanHalfAngle < 0.0001F Then Return 0

        ' Inverse of the setback formula: the radius whose setback r/tan(θ/2) equals the shorter
        ' segment. Example: 90° with minLen 10 gives 10; 60° gives 5.77.
        Dim maxRadius = minLen * tanHalfAngle

        Return Math.Max(0, CSng(maxRadius))
    End Function

    ''' <summary>
    ''' Calculate quadratic Bezier bend between three points
    ''' </summary>
    Public Function CalculateQuadraticBezierBend(p0 As PointF, p1 As PointF, p2 As PointF,
                                                 tangentDistance As Single, bulgeFactor As Single) As BendGeometry
        ' For symmetric case, use tangentDistance for both points
        Return CalculateAsymmetricBezierBend(p0, p1, p2, tangentDistance, tangentDistance, bulgeFactor)
    End Function

    ''' <summary>
    ''' Calculate quadratic Bezier bend between three points with asymmetric tangent distances.
    ''' Each tangent point can be at a different distance from the axis.
    ''' </summary>
    Public Function CalculateAsymmetricBezierBend(p0 As PointF, p1 As PointF, p2 As PointF,
                                                  tangentDist1 As Single, tangentDist2 As Single, bulgeFactor As Single) As BendGeometry
        Dim result As New BendGeometry() With {
            .IsValid = False,
            .BendType = BendType.Bezier,
            .ConnectionPoints = New List(Of PointF) From {p0, p2}
        }

        ' Calculate direction vectors from center
        Dim v1 = SubtractPoints(p0, p1)
        Dim v2 = SubtractPoints(p2, p1)

        ' Get lengths
        Dim len1 = Distance(p1, p0)
        Dim len2 = Distance(p1, p2)

        If len1 < 0.01F OrElse len2 < 0.01F Then Return result

        ' Normalize vectors
        Dim unit1 = New PointF(v1.X / len1, v1.Y / len1)
        Dim unit2 = New PointF(v2.X / len2, v2.Y / len2)

        ' Set tangent points based on distance, but limit it to prevent creating too much bend
        ' Maintain minimum spacing from vertex to prevent excessive bending
        Dim maxTangentDist1 = len1 * 0.99F ' Keep at least 1% of line length
        Dim maxTangentDist2 = len2 * 0.99F ' Keep at least 1% of line length
        ' Math.Max is applied last, so the 0.1 floor wins even when 0.99 × length is smaller.
        ' Example: length 50 with a distance of 80 gives 49.5, and a distance of 0 gives 0.1.
        Dim clampedTangentDist1 = Math.Max(0.1F, Math.Min(tangentDist1, maxTangentDist1))
        Dim clampedTangentDist2 = Math.Max(0.1F, Math.Min(tangentDist2, maxTangentDist2))

        result.TangentPoint1 = New PointF(p1.X + clampedTangentDist1 * unit1.X, p1.Y + clampedTangentDist1 * unit1.Y)
        result.TangentPoint2 = New PointF(p1.X + clampedTangentDist2 * unit2.X, p1.Y + clampedTangentDist2 * unit2.Y)

        ' Bezier control points with pseudo-circularity formula
        Dim bulge = If(bulgeFactor <= 0, 1.0F, bulgeFactor)
        ' Each control point sits controlDist of the way from its tangent point toward the vertex.
        ' Bulge 1 gives 2/3, the cubic form of a quadratic curve with the vertex as its control
        ' point. Bulge 1.5 puts both control points on the vertex. Non-positive bulge falls back
        ' to 1.
        Dim controlDist = 2.0F / 3.0F * bulge
        result.ControlPoint1 = New PointF(result.TangentPoint1.X + controlDist * (p1.X - result.TangentPoint1.X),
                                          result.TangentPoint1.Y + controlDist * (p1.Y - result.TangentPoint1.Y))
        result.ControlPoint2 = New PointF(result.TangentPoint2.X + controlDist * (p1.X - result.TangentPoint2.X),
                                          result.TangentPoint2.Y + controlDist * (p1.Y - result.TangentPoint2.Y))

        result.IsValid = True
        Return result
    End Function

#Region "Circle Tangent Calculations"

    Public Function FindTangentsOnCircle(circleCenter As PointF, radius As Single, externalPoint As PointF) As Tuple(Of PointF, PointF)
        Dim dx = externalPoint.X - circleCenter.X
        Dim dy = externalPoint.Y - circleCenter.Y
        Dim distSq = dx * dx + dy * dy
        ' A point on or inside the circle has no real tangent, so the point itself is returned as
        ' both candidates.
        If distSq <= radius * radius Then Return New Tuple(Of PointF, PointF)(externalPoint, externalPoint)

        Dim dist = CSng(Math.Sqrt(distSq))
        Dim baseAngle = Math.Atan2(dy, dx)

        ' Guard against a cosine outside the valid range
        Dim cosValue = radius / dist
        If cosValue > 1.0F Then
            ' If point is too close to circle, return the original point
            Return New Tuple(Of PointF, PointF)(externalPoint, externalPoint)
        End If

        ' The tangent from an external point meets the radius at a right angle, so each tangent
        ' point lies acos(r/d) either side of the center-to-point direction. Example: r 3, d 5
        ' gives ±53.13°, and each tangent segment is 4 long.
        Dim angleOffset = Math.Acos(cosValue)
        Dim clockwiseAngle = baseAngle - angleOffset
        Dim counterClockwiseAngle = baseAngle + angleOffset

        Dim tangent1 = New PointF(CSng(circleCenter.X + radius * Math.Cos(clockwiseAngle)),
                                  CSng(circleCenter.Y + radius * Math.Sin(clockwiseAngle)))
        Dim tangent2 = New PointF(CSng(circleCenter.X + radius * Math.Cos(counterClockwiseAngle)),
                                  CSng(circleCenter.Y + radius * Math.Sin(counterClockwiseAngle)))

        Return New Tuple(Of PointF, PointF)(tangent1, tangent2)
    End Function

    Public Function ChooseStableTangent(circleCenter As PointF, externalPoint As PointF, tangents As Tuple(Of PointF, PointF), turnSign As Integer) As PointF
        ' With no turn direction, Item1 is returned without testing.
        If turnSign = 0 Then Return tangents.Item1

        ' Cross product of (Center - P2) and (Tangent - P2)
        ' This checks if the Center is "left" or "right" of the line from P2 to Tangent.
        Dim v1x = circleCenter.X - externalPoint.X
        Dim v1y = circleCenter.Y - externalPoint.Y
        Dim v2x = tangents.Item1.X - externalPoint.X
        Dim v2y = tangents.Item1.Y - externalPoint.Y
        Dim cross = v1x * v2y - v1y * v2x

        ' If the cross product signature matches the turn direction, Tangent 1 is the one.
        ' Otherwise, Tangent 1 is "beyond" the arc portion, so we take Tangent 2.
        If Math.Sign(cross) = turnSign Then
            Return tangents.Item1
        Else
            Return tangents.Item2
        End If
    End Function


#End Region

#Region "Setback Calculations"

    ''' <summary>
    ''' Calculate symmetrical setback for 3+ point bends.
    ''' Returns the distance from each line endpoint to the tangent point.
    ''' </summary>
    Public Function CalculateSymmetricalSetback(p0 As PointF, p1 As PointF, p2 As PointF, radius As Single) As Single
        ' Calculate vectors from center to outer points
        Dim vec1 = New PointF(p0.X - p1.X, p0.Y - p1.Y)
        Dim vec2 = New PointF(p2.X - p1.X, p2.Y - p1.Y)

        Dim len1 = Math.Sqrt(vec1.X * vec1.X + vec1.Y * vec1.Y)
        Dim len2 = Math.Sqrt(vec2.X * vec2.X + vec2.Y * vec2.Y)

        If len1 < 0.01 OrElse len2 < 0.01 Then Return 0

        ' Calculate angle between vectors using dot product
        Dim dot = (vec1.X * vec2.X + vec1.Y * vec2.Y) / (len1 * len2)
        ' Rounding can push the ratio slightly past ±1, where Math.Acos returns NaN.
        dot = Math.Max(-1, Math.Min(1, dot)) ' Clamp to valid acos range

        Dim angle = Math.Acos(dot)

        ' Avoid division by very small numbers
        If angle < 0.001 OrElse angle > 3.14 Then Return 0

        ' Setback = radius / tan(angle/2)
        ' This ensures tangent points are equidistant from center P1
        Return CSng(Math.Abs(radius) / Math.Tan(angle / 2))
    End Function

#End Region

#End Region

End Module
