''' <summary>
''' Intersection and containment tests
''' </summary>
Public Module GeometryIntersection

    ''' <summary>
    ''' Returns True when the segment touches the rectangle, testing cheapest first: bounding-box
    ''' overlap, then an endpoint inside, then crossings with the four edges.
    ''' </summary>
    Public Function LineIntersectsRectangle(start As PointF, endPt As PointF, rect As RectangleF) As Boolean
        ' Quick rejection using the segment's bounding box
        Dim x1 = Math.Min(start.X, endPt.X)
        Dim x2 = Math.Max(start.X, endPt.X)
        Dim y1 = Math.Min(start.Y, endPt.Y)
        Dim y2 = Math.Max(start.Y, endPt.Y)

        ' Comparisons are strict, so a segment whose box only touches the rectangle's border still
        ' goes on to the later tests.
        If x2 < rect.Left OrElse x1 > rect.Right OrElse
           y2 < rect.Top OrElse y1 > rect.Bottom Then
            Return False
        End If

        ' A segment with an endpoint inside the rectangle intersects it
        If ContainsInclusive(rect, start) OrElse ContainsInclusive(rect, endPt) Then
            Return True
        End If

        ' Check line segments against each edge of the rectangle
        Dim edges() As PointF = {
        New PointF(rect.Left, rect.Top),
        New PointF(rect.Right, rect.Top),
        New PointF(rect.Right, rect.Bottom),
        New PointF(rect.Left, rect.Bottom)
    }

        For i = 0 To 3
            Dim edgeStart = edges(i)
            ' Index 3 wraps to 0, closing the bottom-left to top-left edge.
            Dim edgeEnd = edges(If(i = 3, 0, i + 1))

            If SegmentsIntersect(start, endPt, edgeStart, edgeEnd) Then
                Return True
            End If
        Next

        Return False
    End Function

    Private Function SegmentsIntersect(a1 As PointF, a2 As PointF, b1 As PointF, b2 As PointF) As Boolean
        Dim denom = (a1.X - a2.X) * (b1.Y - b2.Y) - (a1.Y - a2.Y) * (b1.X - b2.X)

        ' Near-zero cross product means the two directions are parallel or collinear, and no
        ' single crossing point exists.
        If Math.Abs(denom) < 0.0001F Then
            Return False ' Parallel
        End If

        Dim t = ((a1.X - b1.X) * (b1.Y - b2.Y) - (a1.Y - b1.Y) * (b1.X - b2.X)) / denom
        Dim u = -((a1.X - a2.X) * (a1.Y - b1.Y) - (a1.Y - a2.Y) * (a1.X - b1.X)) / denom

        ' t runs along a1→a2 and u along b1→b2; both within 0..1 means the crossing lies on both
        ' segments, endpoints included.
        Return t >= 0 AndAlso t <= 1 AndAlso u >= 0 AndAlso u <= 1
    End Function

    ''' <summary>
    ''' Unlike RectangleF.Contains, the right and bottom borders count as inside.
    ''' </summary>
    Private Function ContainsInclusive(rect As RectangleF, p As PointF) As Boolean
        Return p.X >= rect.Left AndAlso p.X <= rect.Right AndAlso
               p.Y >= rect.Top AndAlso p.Y <= rect.Bottom
    End Function

End Module
