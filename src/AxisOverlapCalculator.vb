Imports System.Drawing

    Friend Module AxisOverlapCalculator
        ' Minimum distance used to avoid division by zero and degenerate geometry.
        Private Const MinAxisOverlap As Single = 0.0001F

        ''' <summary>
        ''' Calculates the maximum axis overlap between two anchors.
        ''' Each anchor's maximum tangent distance is measured from the anchor toward the other one;
        ''' the result is the distance between the two resulting leg boundary points,
        ''' or 0 when the two tangent distances together do not fit between the anchors.
        ''' </summary>
        ''' <param name="anchors">List of path anchors.</param>
        ''' <param name="isClosed">True if path is closed.</param>
        ''' <param name="anchorIndex1">First anchor index.</param>
        ''' <param name="anchorIndex2">Second anchor index.</param>
        ''' <returns>Maximum allowed axis overlap (distance between the two leg boundary points).</returns>
        Public Function GetMaxAxisOverlapForAnchorRange(
            anchors As IList(Of Vertex),
            isClosed As Boolean,
            anchorIndex1 As Integer,
            anchorIndex2 As Integer) As Single

            ' Validate inputs
            If anchors Is Nothing OrElse anchors.Count < 2 Then Return 0.0F
            ' An out-of-range index returns 0 rather than throwing.
            If anchorIndex1 < 0 OrElse anchorIndex1 >= anchors.Count Then Return 0.0F
            If anchorIndex2 < 0 OrElse anchorIndex2 >= anchors.Count Then Return 0.0F

            ' Get the two anchor points
            Dim anchor1Position = anchors(anchorIndex1).Position
            Dim anchor2Position = anchors(anchorIndex2).Position

            ' Calculate direction and distance between anchors
            Dim dx = anchor2Position.X - anchor1Position.X
            Dim dy = anchor2Position.Y - anchor1Position.Y
            ' The indices need not be adjacent; this is the straight-line distance between the two
            ' anchors.
            Dim anchorDistance = CSng(Math.Sqrt(dx * dx + dy * dy))

            ' Avoid division by zero
            If anchorDistance < MinAxisOverlap Then Return 0.0F

            ' Calculate unit vector from anchor1 to anchor2
            Dim unitX = dx / anchorDistance
            Dim unitY = dy / anchorDistance

            ' Calculate maximum tangent distance for anchor1
            Dim maxTangentDist1 = GetMaxTangentDistance(anchors, isClosed, anchorIndex1)

            ' Calculate maximum tangent distance for anchor2
            Dim maxTangentDist2 = GetMaxTangentDistance(anchors, isClosed, anchorIndex2)

            ' No overlap left when both tangent distances together fill the distance between anchors
            If maxTangentDist1 + maxTangentDist2 > anchorDistance - MinAxisOverlap Then Return 0.0F

            ' Calculate leg boundary points for anchor1 and anchor2
            Dim legBoundaryAnchor1 As New PointF(anchor1Position.X + unitX * maxTangentDist1, anchor1Position.Y + unitY * maxTangentDist1)
            ' Example: anchors 10 apart with maximum tangent distances 3 and 2 give boundaries at
            ' 3 and 8 along the axis, and the result is 5, equal to 10 - 3 - 2.
            Dim legBoundaryAnchor2 As New PointF(anchor2Position.X - unitX * maxTangentDist2, anchor2Position.Y - unitY * maxTangentDist2)

            ' Return the distance between leg boundary points
            Return DistanceBetweenPoints(legBoundaryAnchor1, legBoundaryAnchor2)
        End Function

        ''' <summary>
        ''' Calculates the maximum axis overlap for a segment of a shape.
        ''' </summary>
        ''' <param name="shape">The shape containing the segment.</param>
        ''' <param name="lineSegment">The segment whose start and end vertices are used.</param>
        ''' <returns>Maximum allowed axis overlap, or 0 if the segment's vertices are not found.</returns>
        Public Function GetMaxAxisOverlapForSegment(shape As PolylineShape, lineSegment As Segment) As Single
            If shape Is Nothing OrElse lineSegment Is Nothing Then Return 0.0F

            Dim vertices As List(Of Vertex) = shape.Vertices
            If vertices Is Nothing OrElse vertices.Count < 2 Then Return 0.0F

            ' Find the indices of the segment's vertices
            Dim startIndex As Integer = -1
            Dim endIndex As Integer = -1
            For i As Integer = 0 To vertices.Count - 1
                ' If a vertex appears more than once, its last index wins. Start and end on the
                ' same vertex give one index, a zero anchor distance and a result of 0.
                If vertices(i) Is lineSegment.StartVertex Then startIndex = i
                If vertices(i) Is lineSegment.EndVertex Then endIndex = i
            Next

            If startIndex = -1 OrElse endIndex = -1 Then Return 0.0F

            Return GetMaxAxisOverlapForAnchorRange(vertices, shape.IsClosed, startIndex, endIndex)
        End Function

        ''' <summary>
        ''' Calculates the maximum allowed tangent distance for the bend at an anchor
        ''' from its bend radius and the angle between its two legs.
        ''' </summary>
        Private Function GetMaxTangentDistance(
            anchors As IList(Of Vertex),
            isClosed As Boolean,
            anchorIndex As Integer) As Single

            Dim n = anchors.Count

            ' Get the vertex
            Dim currentVertex = anchors(anchorIndex)
            ' Only the magnitude of the radius counts; the sign is removed by Abs below.
            Dim bendRadius = currentVertex.BendRadius

            ' No bend = no tangent distance allowed
            If Math.Abs(bendRadius) < 0.0001F Then Return 0.0F

            ' Get neighbor indices
            Dim prevIndex = anchorIndex - 1
            Dim nextIndex = anchorIndex + 1

            ' Handle wraparound for closed paths
            If isClosed Then
                ' On a closed path vertex 0 takes n - 1 as its predecessor, and vertex n - 1 takes
                ' 0 as its successor.
                If prevIndex < 0 Then prevIndex = n - 1
                If nextIndex >= n Then nextIndex = 0
            End If

            ' Check if neighbors exist
            If Not isClosed Then
                ' Open path: first/last vertices have no bend
                If prevIndex < 0 OrElse nextIndex >= n Then Return 0.0F
            End If

            ' Get neighbor positions
            If prevIndex < 0 OrElse prevIndex >= n Then Return 0.0F
            If nextIndex < 0 OrElse nextIndex >= n Then Return 0.0F

            Dim prevPos = anchors(prevIndex).Position
            Dim currentPos = currentVertex.Position
            ' On a closed path of two vertices the predecessor and successor are the same vertex,
            ' so both legs point the same way and the angle check below returns 0.
            Dim nextPos = anchors(nextIndex).Position

            ' Calculate direction vectors to neighbors
            Dim toPrevX = prevPos.X - currentPos.X
            Dim toPrevY = prevPos.Y - currentPos.Y
            Dim toNextX = nextPos.X - currentPos.X
            Dim toNextY = nextPos.Y - currentPos.Y

            ' Calculate lengths
            Dim toPrevLen = CSng(Math.Sqrt(toPrevX * toPrevX + toPrevY * toPrevY))
            Dim toNextLen = CSng(Math.Sqrt(toNextX * toNextX + toNextY * toNextY))

            ' Avoid division by zero
            If toPrevLen < MinAxisOverlap OrElse toNextLen < MinAxisOverlap Then
                ' A neighbour on top of the anchor gives no direction for that leg.
                Return 0.0F
            End If

            ' Normalize direction vectors
            toPrevX /= toPrevLen
            toPrevY /= toPrevLen
            toNextX /= toNextLen
            toNextY /= toNextLen

            ' Calculate the angle between the legs using the dot product of the unit vectors
            Dim dotProduct = toPrevX * toNextX + toPrevY * toNextY

            ' Handle numerical edge cases
            dotProduct = Math.Max(-1.0F, Math.Min(1.0F, dotProduct))

            ' The clamp above keeps rounding from pushing the dot product just past ±1, where Acos
            ' returns NaN.
            Dim bendAngle = CSng(Math.Acos(dotProduct))

            ' If the legs coincide or are nearly opposite, there is no valid bend
            If bendAngle < 0.0001F OrElse Math.Abs(bendAngle - CSng(Math.PI)) < 0.001F Then
                ' An angle of π between the legs means the path runs straight through the anchor.
                Return 0.0F
            End If

            ' Maximum tangent distance: |R / tan(angle / 2)|
            Dim halfAngleTan = CSng(Math.Tan(bendAngle / 2.0F))
            ' Example: R = 10 with legs at 90° gives 10 / tan 45° = 10.
            Dim maxTangentDist = Math.Abs(bendRadius / halfAngleTan)

            Return maxTangentDist
        End Function

        ' Simple distance between two points
        Private Function DistanceBetweenPoints(a As PointF, b As PointF) As Single
            Dim dx = b.X - a.X
            Dim dy = b.Y - a.Y
            Return CSng(Math.Sqrt(dx * dx + dy * dy))
        End Function

    End Module
