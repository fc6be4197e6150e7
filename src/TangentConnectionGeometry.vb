Public Module TangentConnectionGeometry

    ''' <summary>
    ''' Represents the calculated endpoints for a tangent bridge.
    ''' </summary>
    Public Structure TangentBridgeGeometry
        ''' <summary>
        ''' Gets or sets whether this geometry is valid.
        ''' </summary>
        Public IsValid As Boolean

        ''' <summary>
        ''' Gets or sets the point where the bridge touches the existing segment.
        ''' </summary>
        Public ExistingSegmentContactPoint As PointF

        ''' <summary>
        ''' Gets or sets the point where the bridge touches the incoming line.
        ''' This is where the bend will be formed.
        ''' </summary>
        Public IncomingLineContactPoint As PointF
    End Structure

    ' Double-precision 2D point used for the tangent calculations
    Private Structure Vector2D
        ''' <summary>
        ''' Double fields keep Single rounding from eating into the 0.1 and 0.001 tolerances
        ''' used below.
        ''' </summary>
        Public X As Double
        Public Y As Double

        Public Sub New(xValue As Double, yValue As Double)
            X = xValue
            Y = yValue
        End Sub
    End Structure

    ''' <summary>
    ''' Calculates the endpoints for a tangent bridge between a snapped vertex and a circle.
    ''' </summary>
    ''' <param name="snappedVertexPos">Position of the snapped vertex.</param>
    ''' <param name="existingSegmentDirection">Direction vector of the existing segment (outward from vertex).</param>
    ''' <param name="incomingLineStart">Starting point of the incoming line.</param>
    ''' <param name="circleCenter">Center of the circle.</param>
    ''' <param name="radius">Radius of the circle.</param>
    ''' <returns>A structure containing the bridge geometry.</returns>
    Public Function CalculateTangentBridge(
        snappedVertexPos As PointF,
        existingSegmentDirection As PointF,
        incomingLineStart As PointF,
        circleCenter As PointF,
        radius As Double) As TangentBridgeGeometry

        ' Starts invalid with zero points, and every early return hands it back in that state.
        Dim result As New TangentBridgeGeometry() With {.IsValid = False}

        ' Convert to double-precision points for calculations
        Dim vertexPt As New Vector2D(snappedVertexPos.X, snappedVertexPos.Y)
        Dim segDir As New Vector2D(existingSegmentDirection.X, existingSegmentDirection.Y)
        Dim incomingStart As New Vector2D(incomingLineStart.X, incomingLineStart.Y)
        Dim center As New Vector2D(circleCenter.X, circleCenter.Y)
        Dim r As Double = radius

        ' Find both tangent endpoints
        ' Tangent 1: foot of the perpendicular from the center onto the existing segment's line
        ' Tangent 2: foot of the perpendicular from the center onto the incoming line

        Dim onSegment = ClosestPointOnLine(center, vertexPt, New Vector2D(vertexPt.X + segDir.X, vertexPt.Y + segDir.Y))
        ' Here t = 0 is incomingStart and t = 1 is the vertex.
        Dim onIncoming = ClosestPointOnLine(center, incomingStart, vertexPt)

        ' Verify both are on tangent (distance = radius)
        Dim dist1 = DistanceBetween(center, onSegment.ClosestPoint)
        Dim dist2 = DistanceBetween(center, onIncoming.ClosestPoint)

        ' The circle is never moved here; it must already touch both lines within 0.1.
        ' Example: with r = 5, a foot 5.05 from the center is accepted and one at 5.2 is
        ' rejected.
        If Math.Abs(dist1 - r) > 0.1 OrElse Math.Abs(dist2 - r) > 0.1 Then
            Return result
        End If

        ' t < 0 for segment means opposite direction
        If onSegment.Parameter < -0.001 Then
            ' The -0.001 slack lets a contact exactly at the vertex pass despite rounding.
            Return result
        End If

        ' t outside [0,1] for incoming means off segment
        If onIncoming.Parameter < -0.001 OrElse onIncoming.Parameter > 1.001 Then
            ' The slack of 0.001 at each end lets contacts at either endpoint of the incoming
            ' line pass despite rounding.
            Return result
        End If

        ' Store the two tangent points
        result.ExistingSegmentContactPoint = New PointF(CSng(onSegment.ClosestPoint.X), CSng(onSegment.ClosestPoint.Y))
        result.IncomingLineContactPoint = New PointF(CSng(onIncoming.ClosestPoint.X), CSng(onIncoming.ClosestPoint.Y))

        result.IsValid = True
        Return result
    End Function

    ' Finds the closest point on a line to a given point, with its parameter t along the line
    Private Function ClosestPointOnLine(p As Vector2D, lineStart As Vector2D, lineEnd As Vector2D) As (ClosestPoint As Vector2D, Parameter As Double)
        Dim d As New Vector2D(lineEnd.X - lineStart.X, lineEnd.Y - lineStart.Y)
        Dim toPoint As New Vector2D(p.X - lineStart.X, p.Y - lineStart.Y)
        ' Lines with squared length below 1e-10 count as a point and return lineStart with t =
        ' 0.
        Dim lenSq = d.X * d.X + d.Y * d.Y

        ' Degenerate case - line is a point
        If lenSq < 0.0000000001 Then Return (lineStart, 0.0)

        ' Unclamped projection parameter. Example: p (5, 5) on (0, 0)-(10, 0) gives t = 0.5
        ' and the point (5, 0).
        Dim t = (toPoint.X * d.X + toPoint.Y * d.Y) / lenSq

        ' Return point on the line (not segment)
        Return (New Vector2D(lineStart.X + t * d.X, lineStart.Y + t * d.Y), t)
    End Function

    ' Simple distance between two points
    Private Function DistanceBetween(a As Vector2D, b As Vector2D) As Double
        Dim dx = b.X - a.X
        Dim dy = b.Y - a.Y
        Return Math.Sqrt(dx * dx + dy * dy)
    End Function

End Module
