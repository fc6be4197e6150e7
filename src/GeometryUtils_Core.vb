Imports System.Drawing
Imports System.Collections.Generic
Imports System.Linq

Public Module GeometryUtils_Core

#Region "Basic Geometry Calculations"
    ''' <summary>
    ''' Calculates the distance between two points.
    ''' </summary>
    ''' <param name="p1">The first point.</param>
    ''' <param name="p2">The second point.</param>
    ''' <returns>The distance between p1 and p2</returns>
    Public Function Distance(p1 As PointF, p2 As PointF) As Single
        ' The differences are taken in Double before the result is cast back to Single, which
        ' keeps precision when both points have large, nearly equal coordinates.
        Dim dx As Double = CDbl(p2.X) - CDbl(p1.X)
        Dim dy As Double = CDbl(p2.Y) - CDbl(p1.Y)
        Return CSng(Math.Sqrt(dx * dx + dy * dy))
    End Function

    ''' <summary>
    ''' Normalize a vector to have a magnitude of 1.
    ''' </summary>
    ''' <param name="vector">Vector to normalize</param>
    ''' <returns>Normalized vector with magnitude of 1</returns>
    Public Function NormalizeVector(vector As PointF) As PointF
        Dim length As Double = Math.Sqrt(CDbl(vector.X) * CDbl(vector.X) + CDbl(vector.Y) * CDbl(vector.Y))
        ' Vectors shorter than 0.001 return (0, 0) instead of a unit vector, so callers must
        ' allow for a zero direction; for example (0.0005, 0) gives (0, 0).
        If length < 0.001 Then Return New PointF(0, 0)

        Dim normX As Double = vector.X / length
        Dim normY As Double = vector.Y / length
        Return New PointF(CSng(normX), CSng(normY))
    End Function

    ''' <summary>
    ''' Return the difference between two points(vector subtraction).
    ''' </summary>
    ''' <param name="p1">Point 1</param>
    ''' <param name="p2">Point 2</param>
    ''' <returns>Point difference</returns>
    Public Function SubtractPoints(p1 As PointF, p2 As PointF) As PointF
        Return New PointF(p1.X - p2.X, p1.Y - p2.Y)
    End Function

#End Region

#Region "Transform Geometry Utilities"
    ''' <summary>
    ''' Rotates a point around a center point by a given angle.
    ''' </summary>
    ''' <param name="pointToRotate">Point to rotate</param>
    ''' <param name="centerPoint">Rotation centerpoint</param>
    ''' <param name="angleRadians">Angle to rotate in Radians</param>
    ''' <returns>The rotated point</returns>
    Public Function RotatePoint(pointToRotate As PointF, centerPoint As PointF, angleRadians As Single) As PointF
        ' Skip rotation if angle is zero
        If angleRadians = 0 Then Return pointToRotate

        ' Calculate sin and cos once for efficiency
        Dim cosAngle As Double = Math.Cos(angleRadians)
        Dim sinAngle As Double = Math.Sin(angleRadians)

        ' Translate point to center (subtract center)
        Dim translatedX As Double = CDbl(pointToRotate.X) - CDbl(centerPoint.X)
        Dim translatedY As Double = CDbl(pointToRotate.Y) - CDbl(centerPoint.Y)

        ' Apply rotation matrix
        Dim rotatedX As Double = translatedX * cosAngle - translatedY * sinAngle
        ' Standard rotation matrix. Example: (1, 0) rotated about (0, 0) by π/2 gives (0, 1).
        Dim rotatedY As Double = translatedX * sinAngle + translatedY * cosAngle

        ' Translate back (add center)
        Dim resultX As Double = rotatedX + centerPoint.X
        Dim resultY As Double = rotatedY + centerPoint.Y

        Return New PointF(CSng(resultX), CSng(resultY))
    End Function

    ''' <summary>
    ''' Rotates a point around a center point by a given angle specified in degrees.
    ''' This is a convenience wrapper around RotatePoint that accepts degrees instead of radians.
    ''' </summary>
    ''' <param name="pointToRotate">Point to rotate</param>
    ''' <param name="centerPoint">Rotation center point</param>
    ''' <param name="angleDegrees">Angle to rotate in degrees (counter-clockwise positive)</param>
    ''' <returns>The rotated point</returns>
    Public Function RotatePointDegrees(pointToRotate As PointF, centerPoint As PointF, angleDegrees As Single) As PointF
        ' Convert degrees to radians and delegate to existing radians-based function
        Dim angleRadians As Single = CSng(angleDegrees * Math.PI / 180.0)
        ' Example: 90 degrees becomes about 1.5708 radians. An input of exactly 0 returns the
        ' point unchanged without evaluating any trig.
        Return RotatePoint(pointToRotate, centerPoint, angleRadians)
    End Function

    ''' <summary>
    ''' Scales a point relative to a center point.
    ''' </summary>
    ''' <param name="pointToScale">Point to scale</param>
    ''' <param name="centerPoint">Scaling center point</param>
    ''' <param name="scaleFactor">Scale factor (1.0 = no change)</param>
    ''' <returns>The scaled point</returns>
    Public Function ScalePoint(pointToScale As PointF, centerPoint As PointF, scaleFactor As Single) As PointF
        ' Calculate offset from center
        Dim dx As Single = pointToScale.X - centerPoint.X
        Dim dy As Single = pointToScale.Y - centerPoint.Y

        ' Apply scaling and translate back
        Dim scaledX As Single = centerPoint.X + (dx * scaleFactor)
        ' A factor of 0 collapses the point onto the center, and a negative factor mirrors it
        ' through the center. Example: (10, 0) scaled about (0, 0) by 0.5 gives (5, 0).
        Dim scaledY As Single = centerPoint.Y + (dy * scaleFactor)

        Return New PointF(scaledX, scaledY)
    End Function

    ''' <summary>
    ''' Projects a point onto a line and returns the signed distance of the projection
    ''' from the line start, measured along the line.
    ''' </summary>
    ''' <param name="p">Point to project</param>
    ''' <param name="lineStart">Line start point</param>
    ''' <param name="lineEnd">Line end point</param>
    ''' <returns>Distance along the line from lineStart, or 0 if the line is degenerate</returns>
    Public Function ProjectPointOntoLineDistance(p As PointF, lineStart As PointF, lineEnd As PointF) As Single
        Dim dx As Single = lineEnd.X - lineStart.X
        Dim dy As Single = lineEnd.Y - lineStart.Y
        Dim lengthSquared As Single = dx * dx + dy * dy
        ' Lines whose squared length is below 0.001 (length under about 0.0316) give 0.
        If lengthSquared < 0.001F Then Return 0.0F

        Dim px As Single = p.X - lineStart.X
        Dim py As Single = p.Y - lineStart.Y
        ' Dot product over squared length gives t as a fraction of the line; multiplying by
        ' the length turns it into a distance. The result is not clamped: negative before
        ' lineStart, beyond the length past lineEnd. Example: p (3, 4) on (0, 0)-(10, 0) gives
        ' 30 / 100 * 10 = 3.
        Return (px * dx + py * dy) / lengthSquared * CSng(Math.Sqrt(lengthSquared))
    End Function

#End Region

#Region "Vertex Bounds Calculation"
    ''' <summary>
    ''' Calculates the bounding rectangle for a collection of vertices.
    ''' This does not include line widths.
    ''' </summary>
    ''' <param name="vertices">Collection of vertices to calculate bounds for</param>
    ''' <returns>The bounding rectangle containing all vertices, or Empty if vertices is Nothing</returns>
    Public Function CalculateVertexBounds(vertices As IEnumerable(Of Vertex)) As RectangleF
        If vertices Is Nothing Then
            ' Only Nothing is handled here; an empty collection goes to the builder as is.
            Return RectangleF.Empty
        End If

        Dim builder As BoundsBuilder = BoundsBuilder.Create()

        For Each vertexItem In vertices
            ' Uses the live Position, not VertexPositionCache.
            builder.Include(vertexItem.Position)
        Next

        Return builder.ToRectangleF()
    End Function
#End Region

#Region "General Purpose Bounds Calculation"
    ''' <summary>
    ''' Calculates the bounding rectangle for a collection of points.
    ''' </summary>
    ''' <param name="points">Collection of points to calculate bounds for</param>
    ''' <returns>The bounding rectangle containing all points, or Empty if points is Nothing</returns>
    Public Function CalculatePointBounds(points As IEnumerable(Of PointF)) As RectangleF
        If points Is Nothing Then
            Return RectangleF.Empty
        End If

        Dim builder As BoundsBuilder = BoundsBuilder.Create()
        builder.IncludeAll(points)

        Return builder.ToRectangleF()
    End Function

    ''' <summary>
    ''' Calculates the bounding rectangle for a collection of shapes.
    ''' This does not include line widths.
    ''' </summary>
    ''' <param name="shapes">Collection of shapes to calculate bounds for</param>
    ''' <returns>The bounding rectangle containing all shapes, or Empty if shapes is Nothing</returns>
    Public Function CalculateShapeListBounds(shapes As IEnumerable(Of PolylineShape)) As RectangleF
        If shapes Is Nothing Then
            Return RectangleF.Empty
        End If

        Dim builder As BoundsBuilder = BoundsBuilder.Create()

        For Each shape In shapes
            Dim shapeBounds As RectangleF = CalculateShapeBounds(shape)
            ' Shapes that are Nothing or have no vertices come back Empty and are skipped.
            ' A straight horizontal or vertical line has zero height or width and still counts.
            If shapeBounds <> RectangleF.Empty Then
                builder.Include(shapeBounds.Location)
                builder.Include(New PointF(shapeBounds.Right, shapeBounds.Bottom))
            End If
        Next

        Return builder.ToRectangleF()
    End Function

    ''' <summary>
    ''' Merges two rectangles to create a bounding box containing both.
    ''' </summary>
    ''' <param name="rect1">First rectangle</param>
    ''' <param name="rect2">Second rectangle</param>
    ''' <returns>The bounding rectangle containing both input rectangles</returns>
    Public Function MergeBounds(rect1 As RectangleF, rect2 As RectangleF) As RectangleF
        ' If either rectangle is empty, return the other
        If rect1.IsEmpty Then Return rect2
        ' RectangleF.IsEmpty is also true for zero width or zero height, so the bounds of a
        ' single point or of one horizontal or vertical line are passed over here as well.
        If rect2.IsEmpty Then Return rect1

        ' Find extremes of both rectangles
        Dim minLeft As Single = Math.Min(rect1.Left, rect2.Left)
        Dim minTop As Single = Math.Min(rect1.Top, rect2.Top)
        Dim maxRight As Single = Math.Max(rect1.Right, rect2.Right)
        Dim maxBottom As Single = Math.Max(rect1.Bottom, rect2.Bottom)

        ' Create a rectangle that encompasses both
        Return New RectangleF(minLeft, minTop, maxRight - minLeft, maxBottom - minTop)
    End Function

    ''' <summary>
    ''' Expands a rectangle by a margin in all directions.
    ''' </summary>
    ''' <param name="bounds">The rectangle to expand</param>
    ''' <param name="margin">The margin to add on all sides</param>
    ''' <returns>A new rectangle expanded by the specified margin</returns>
    Public Function ExpandBounds(bounds As RectangleF, margin As Single) As RectangleF
        ' A negative margin shrinks the rectangle. Example: (0, 0, 10, 10) with margin 2
        ' becomes (-2, -2, 14, 14).
        If bounds = RectangleF.Empty Then Return bounds

        Return New RectangleF(
            bounds.X - margin,
            bounds.Y - margin,
            bounds.Width + margin * 2,
            bounds.Height + margin * 2
        )
    End Function

    ''' <summary>
    ''' Calculates the bounding rectangle for a PolylineShape, including line segments 
    ''' and bend arcs/beziers.
    ''' This calculates the raw geometric bounds without stroke width.
    ''' </summary>
    ''' <param name="shape">The PolylineShape to calculate bounds for</param>
    ''' <returns>The bounding rectangle containing all geometry, or Empty if shape is null or empty</returns>
    Public Function CalculateShapeBounds(shape As PolylineShape) As RectangleF
        If shape Is Nothing OrElse shape.Vertices.Count = 0 Then
            Return RectangleF.Empty
        End If

        Dim builder As BoundsBuilder = BoundsBuilder.Create()

        ' Include all vertex positions
        For Each shapeVertex In shape.Vertices
            ' Vertex positions go in first, so corners whose bend is invalid are still
            ' covered.
            builder.Include(shapeVertex.Position)
        Next

        ' Include bend geometry for vertices that have bends
        Dim vertexCount As Integer = shape.VertexCount
        ' A single vertex has no bend, and its bounds are just that point.
        If vertexCount >= 2 Then
            ' Handle closed path wraparound bend
            Dim lastTangentPoint2 As PointF
            ' When the path is closed, the bend at vertex 0 uses the last vertex as its
            ' predecessor. Its TangentPoint2 seeds lastTangentPoint2, so the bend at vertex 1
            ' starts where this one ends.
            If shape.IsClosed Then
                Dim lastVertex As Vertex = shape.Vertices(vertexCount - 1)
                Dim firstVertex As Vertex = shape.Vertices(0)
                Dim secondVertex As Vertex = shape.Vertices(1)

                ' Use stored bend geometry if vertex has stored geometry
                ' This ensures bounds match the rendered path (which uses StoredBend* properties)
                Dim firstBend As GeometryUtils_Bends.BendGeometry
                ' Stored geometry is used only when the tangent distance is 0.01 or less;
                ' otherwise the bend is recomputed from positions.
                If firstVertex.HasStoredBendGeometry AndAlso firstVertex.TangentDistance <= 0.01F Then
                    ' Use stored bend geometry when the tangent distance is effectively zero
                    Dim maxRadius As Single = Math.Abs(firstVertex.BendRadius)
                    ' A square of side 2·|BendRadius| around the stored center; Abs lets a
                    ' negative radius work. Example: radius -5 at (10, 10) gives (5, 5, 10,
                    ' 10).
                    Dim storedRect As New RectangleF(
                        firstVertex.StoredBendCenter.X - maxRadius,
                        firstVertex.StoredBendCenter.Y - maxRadius,
                        maxRadius * 2,
                        maxRadius * 2)
                    ' Stored geometry is always treated as circular. Here only the fields read
                    ' below and TangentPoint2 are filled.
                    firstBend = New GeometryUtils_Bends.BendGeometry() With {
                        .IsValid = True,
                        .BendType = BendType.Circular,
                        .ArcCenter = firstVertex.StoredBendCenter,
                        .ArcRectangle = storedRect,
                        .StartAngle = firstVertex.StoredBendStartAngle,
                        .SweepAngle = firstVertex.StoredBendSweepAngle,
                        .TangentPoint2 = firstVertex.StoredBendTangent2
                    }
                Else
                    ' Calculate bend dynamically
                    ' Use cached positions for transform operations
                    Dim lastCached As Vertex = VertexPositionCache.CreateCachedVertex(lastVertex)
                    ' Only this wraparound bend uses cached positions; the loop below uses
                    ' live positions. The copies carry position, radius, tangent distance and
                    ' bulge only.
                    Dim firstCached As Vertex = VertexPositionCache.CreateCachedVertex(firstVertex)
                    Dim secondCached As Vertex = VertexPositionCache.CreateCachedVertex(secondVertex)
                    firstBend = GeometryUtils_Bends.CalculateBend(lastCached, firstCached, secondCached)
                End If

                ' The arc radius is taken as |BendRadius| from the vertex, not from the bend
                ' geometry.
                If firstBend.IsValid Then
                    lastTangentPoint2 = firstBend.TangentPoint2

                    ' Include first bend geometry
                    If firstBend.BendType = BendType.Circular Then
                        ' Bounds of the arc from its center, radius and angles
                        Dim arcBounds As RectangleF = GetArcBoundsFromCenterAndAngles(
                            firstBend.ArcCenter,
                            Math.Abs(firstVertex.BendRadius),
                            firstBend.StartAngle,
                            firstBend.SweepAngle)
                        builder.Include(arcBounds)
                    ElseIf firstBend.BendType = BendType.Bezier Then
                        ' Include bezier tangent point and control points
                        builder.Include(firstBend.TangentPoint1)
                        ' A cubic Bezier lies inside the convex hull of its four points, so
                        ' including all four contains the curve, possibly with some slack.
                        builder.Include(firstBend.ControlPoint1)
                        builder.Include(firstBend.ControlPoint2)
                        builder.Include(firstBend.TangentPoint2)
                    End If
                Else
                    ' With no valid bend, the path continues from the corner itself.
                    lastTangentPoint2 = firstVertex.Position
                End If
            Else
                ' Open path: no wraparound bend, start from first vertex
                lastTangentPoint2 = shape.Vertices(0).Position
            End If

            ' Process intermediate bends (for closed paths, this includes the last vertex)
            Dim intermediateEnd As Integer = If(shape.IsClosed, vertexCount - 1, vertexCount - 2)
            ' Closed paths run to n - 1, so the last vertex bends toward vertex 0 through Mod;
            ' open paths stop at n - 2 because their endpoints have no bend. Example: closed
            ' with n = 4 gives i = 1..3, and for i = 3 the next vertex is vertex 0.
            For i As Integer = 1 To intermediateEnd
                Dim v1 As Vertex = shape.Vertices(i - 1)
                Dim v2 As Vertex = shape.Vertices(i)
                Dim v3 As Vertex = shape.Vertices((i + 1) Mod vertexCount)

                ' Use stored bend geometry if vertex has stored geometry
                Dim bendGeom As GeometryUtils_Bends.BendGeometry
                ' Same 0.01 threshold as the wraparound bend.
                If v2.HasStoredBendGeometry AndAlso v2.TangentDistance <= 0.01F Then
                    ' Use stored bend geometry when the tangent distance is effectively zero
                    Dim maxRadius As Single = Math.Abs(v2.BendRadius)
                    Dim storedRect As New RectangleF(
                        v2.StoredBendCenter.X - maxRadius,
                        v2.StoredBendCenter.Y - maxRadius,
                        maxRadius * 2,
                        maxRadius * 2)
                    bendGeom = New GeometryUtils_Bends.BendGeometry() With {
                        .IsValid = True,
                        .BendType = BendType.Circular,
                        .ArcCenter = v2.StoredBendCenter,
                        .ArcRectangle = storedRect,
                        .StartAngle = v2.StoredBendStartAngle,
                        .SweepAngle = v2.StoredBendSweepAngle,
                        .TangentPoint2 = v2.StoredBendTangent2,
                        .TangentPoint1 = v2.StoredBendTangent1,
                        .ControlPoint1 = v2.StoredBendTangent1,
                        .ControlPoint2 = v2.StoredBendTangent2
                    }
                    ' Update lastTangentPoint2 for subsequent bends
                    lastTangentPoint2 = v2.StoredBendTangent2
                Else
                    ' Calculate bend dynamically
                    Dim adjustedV1 As Vertex = New Vertex(lastTangentPoint2, v1.BendRadius) With {
                        .TangentDistance = v1.TangentDistance,
                        .BulgeFactor = v1.BulgeFactor
                    }
                    ' The previous vertex is replaced by a copy placed at the previous bend's
                    ' end, so the incoming leg starts where the previous curve ended rather
                    ' than at the previous corner.
                    bendGeom = GeometryUtils_Bends.CalculateBend(adjustedV1, v2, v3)
                    ' When the bend is invalid, lastTangentPoint2 is left unchanged, so the
                    ' next bend starts from the earlier end point.
                    If bendGeom.IsValid Then
                        lastTangentPoint2 = bendGeom.TangentPoint2
                    End If
                End If

                If bendGeom.IsValid Then
                    If bendGeom.BendType = BendType.Circular Then
                        ' Bounds of the arc from its center, radius and angles
                        Dim arcBounds As RectangleF = GetArcBoundsFromCenterAndAngles(
                            bendGeom.ArcCenter,
                            Math.Abs(v2.BendRadius),
                            bendGeom.StartAngle,
                            bendGeom.SweepAngle)
                        builder.Include(arcBounds)
                    ElseIf bendGeom.BendType = BendType.Bezier Then
                        ' Include bezier tangent point and control points
                        builder.Include(bendGeom.TangentPoint1)
                        builder.Include(bendGeom.ControlPoint1)
                        builder.Include(bendGeom.ControlPoint2)
                        builder.Include(bendGeom.TangentPoint2)
                    End If
                End If
            Next
        End If

        Return builder.ToRectangleF()
    End Function

    ''' <summary>
    ''' Angles are in degrees. A circle reaches its extreme x and y only at 0°, 90°, 180° and
    ''' 270°, so the two endpoints plus any of those inside the sweep are enough.
    ''' </summary>
    Private Function GetArcBoundsFromCenterAndAngles(arcCenter As PointF, radius As Single, startAngle As Single, sweepAngle As Single) As RectangleF
        Dim builder As BoundsBuilder = BoundsBuilder.Create()

        ' Include start and end points
        Dim angleList As New List(Of Single)
        angleList.Add(startAngle)
        angleList.Add(startAngle + sweepAngle)

        ' Add cardinal angles (0°, 90°, 180°, 270°) if swept
        Dim normalizedStart As Single = (startAngle + 360) Mod 360
        Dim absSweep As Single = Math.Abs(sweepAngle)
        ' A positive sweep walks up from the start angle and a negative one walks down.
        Dim clockwise As Boolean = (sweepAngle > 0)

        For Each cardinalAngle In {0.0F, 90.0F, 180.0F, 270.0F}
            Dim normalizedCardinal As Single = (cardinalAngle - normalizedStart + 360) Mod 360
            If clockwise Then
                ' The cardinal angle's offset from the start is measured upward. Example:
                ' start 80, sweep 30 gives (90 - 80 + 360) Mod 360 = 10 ≤ 30, so 90° is
                ' included.
                If normalizedCardinal <= absSweep Then angleList.Add(cardinalAngle)
            ElseIf (normalizedStart - cardinalAngle + 360) Mod 360 <= absSweep Then
                ' For a negative sweep the offset is measured downward from the start.
                angleList.Add(cardinalAngle)
            End If
        Next

        ' Add point for each angle
        For Each angle In angleList
            Dim radians As Double = angle * Math.PI / 180.0
            Dim x As Single = arcCenter.X + radius * CSng(Math.Cos(radians))
            Dim y As Single = arcCenter.Y + radius * CSng(Math.Sin(radians))
            builder.Include(New PointF(x, y))
        Next

        Return builder.ToRectangleF()
    End Function

#End Region

#Region "Distance To Geometry"
    ''' <summary>
    ''' Calculates the minimum distance from a point to a line segment.
    ''' Also returns the closest point on the segment.
    ''' </summary>
    ''' <param name="p">The point to measure from</param>
    ''' <param name="segStart">Line segment start point</param>
    ''' <param name="segEnd">Line segment end point</param>
    ''' <returns>Tuple containing (distance, closest point on segment)</returns>
    Public Function FindDistanceToSegment(p As PointF, segStart As PointF, segEnd As PointF) As Tuple(Of Single, PointF)
        Dim x As Double = p.X
        Dim y As Double = p.Y
        Dim x1 As Double = segStart.X
        Dim y1 As Double = segStart.Y
        Dim x2 As Double = segEnd.X
        Dim y2 As Double = segEnd.Y

        Dim dx As Double = x2 - x1
        Dim dy As Double = y2 - y1
        Dim len2 As Double = dx * dx + dy * dy

        ' If the segment is actually a point (start and end are the same)
        If len2 = 0 Then
            ' Return the distance to the start point
            Dim pointDistance As Double = Math.Sqrt((x - x1) * (x - x1) + (y - y1) * (y - y1))
            ' A zero-length segment returns its start as the closest point.
            Return Tuple.Create(CSng(pointDistance), segStart)
        End If

        ' Parameter t represents where the projection falls on the segment
        ' t = 0 means at start point, t = 1 means at end point
        Dim t As Double = ((x - x1) * dx + (y - y1) * dy) / len2

        ' Constrain t to [0,1] range for "segment" rather than "line"
        t = Math.Max(0, Math.Min(1, t))

        ' Calculate the closest point on the segment
        Dim closestX As Double = x1 + t * dx
        ' Example: p (5, 5) on (0, 0)-(10, 0) gives t = 0.5, closest point (5, 0) and distance
        ' 5.
        Dim closestY As Double = y1 + t * dy

        ' Calculate distance
        Dim dX2 As Double = x - closestX
        Dim dY2 As Double = y - closestY
        Dim distance2 As Double = Math.Sqrt(dX2 * dX2 + dY2 * dY2)

        Dim closestPoint As New PointF(CSng(closestX), CSng(closestY))
        Return Tuple.Create(CSng(distance2), closestPoint)
    End Function

    ''' <summary>
    ''' Calculates the minimum distance from a point to an arc defined by center, radius, and angles.
    ''' The arc is defined by starting at startAngleDegrees and sweeping by sweepAngleDegrees.
    ''' If the swept angle is greater than 0, then it is a counter-clockwise arc
    ''' If it is less than 0, it is a clockwise arc.
    ''' </summary>
    ''' <param name="p">The point to measure from</param>
    ''' <param name="arcCenter">Center point of the arc's circle</param>
    ''' <param name="radius">Radius of the arc</param>
    ''' <param name="startAngleDegrees">Starting angle in degrees</param>
    ''' <param name="sweepAngleDegrees">Arc sweep in degrees (positive for counter-clockwise)</param>
    ''' <returns>The distance from the point to the arc</returns>
    Public Function FindDistanceToArc(p As PointF, arcCenter As PointF, radius As Single, startAngleDegrees As Single, sweepAngleDegrees As Single) As Single
        Dim px As Double = p.X
        Dim py As Double = p.Y
        Dim cx As Double = arcCenter.X
        Dim cy As Double = arcCenter.Y
        Dim r As Double = radius
        Dim startAngle As Double = startAngleDegrees
        Dim sweepAngle As Double = sweepAngleDegrees

        ' Vector from center to point
        Dim dx As Double = px - cx
        Dim dy As Double = py - cy

        ' Distance from point to center
        Dim distToCenter As Double = Math.Sqrt(dx * dx + dy * dy)

        ' Calculate angle of the point relative to center (in degrees, -180 to 180)
        Dim pointAngle As Double = Math.Atan2(dy, dx) * 180 / Math.PI

        ' Normalize angles to 0-360 range for easier comparison
        Dim normalizedStartAngle As Double = (startAngle + 360) Mod 360
        ' Example: start 350, sweep 20 gives end 10, so start > end and the OrElse branch
        ' covers the wrap through 0°.
        Dim normalizedEndAngle As Double = (normalizedStartAngle + sweepAngle + 360) Mod 360
        ' Atan2 returns -180..180, and this maps it to 0..360.
        Dim normalizedPointAngle As Double = (pointAngle + 360) Mod 360

        ' Check if the point's angle falls within the arc's sweep
        Dim pointIsInArcAngularRange As Boolean = False

        ' A sweep of 0 falls into the Else branch with end equal to start, where the OrElse
        ' test holds for every angle, so the result is the distance to the full circle.
        If sweepAngle > 0 Then
            ' Counter-clockwise arc
            If normalizedStartAngle < normalizedEndAngle Then
                pointIsInArcAngularRange = (normalizedPointAngle >= normalizedStartAngle AndAlso
                                          normalizedPointAngle <= normalizedEndAngle)
            Else
                pointIsInArcAngularRange = (normalizedPointAngle >= normalizedStartAngle OrElse
                                          normalizedPointAngle <= normalizedEndAngle)
            End If
        Else
            ' Clockwise arc
            If normalizedEndAngle < normalizedStartAngle Then
                pointIsInArcAngularRange = (normalizedPointAngle >= normalizedEndAngle AndAlso
                                          normalizedPointAngle <= normalizedStartAngle)
            Else
                pointIsInArcAngularRange = (normalizedPointAngle >= normalizedEndAngle OrElse
                                          normalizedPointAngle <= normalizedStartAngle)
            End If
        End If

        ' If the angle falls within the arc's range, the distance is the distance to the circle
        If pointIsInArcAngularRange Then
            ' Example: center (0, 0), r = 10, point (0, 15) gives 5. A point exactly at the
            ' center gets Atan2(0, 0) = 0 as its angle.
            Return CSng(Math.Abs(distToCenter - r))
        End If

        ' Otherwise, we need to check the distance to the arc endpoints
        ' Calculate both endpoints of the arc
        Dim startRad As Double = startAngle * Math.PI / 180.0
        Dim endRad As Double = (startAngle + sweepAngle) * Math.PI / 180.0

        Dim arcStartX As Double = cx + r * Math.Cos(startRad)
        Dim arcStartY As Double = cy + r * Math.Sin(startRad)
        Dim arcEndX As Double = cx + r * Math.Cos(endRad)
        Dim arcEndY As Double = cy + r * Math.Sin(endRad)

        ' Calculate distances to both endpoints
        Dim distToStart As Double = Math.Sqrt((px - arcStartX) * (px - arcStartX) + (py - arcStartY) * (py - arcStartY))
        ' Outside the angular range, the nearer arc endpoint is the closest point of the arc.
        Dim distToEnd As Double = Math.Sqrt((px - arcEndX) * (px - arcEndX) + (py - arcEndY) * (py - arcEndY))

        ' Return the minimum distance to the endpoints
        Return CSng(Math.Min(distToStart, distToEnd))
    End Function

#End Region

End Module
