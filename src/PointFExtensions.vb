''' <summary>
''' Helper functions for PointF to provide intuitive vector semantics.
'''
''' DESIGN RATIONALE:
'''
''' Problem: System.Drawing.PointF is awkward for vector math:
'''   - No length/distance helpers (must write Math.Sqrt(...))
'''   - No rotation helper (must use Math.Cos/Sin manually)
'''   - No scaling around a center (must translate, scale, translate back)
'''
''' Solution: Module functions wrap the math without allocating new types.
'''   - Add(point, delta), Subtract(point, delta) for conversions between points and deltas
'''   - DistanceTo, DeltaTo for point-to-point geometry
'''   - RotateAround for rotating around a pivot
'''   - ScaleFrom for scaling around a center
'''   - ApproximatelyEquals for floating-point comparison with tolerance
'''
''' USAGE EXAMPLES:
'''
'''   ' POINT + DELTA = POINT
'''   Dim p1 = New PointF(0, 0)
'''   Dim d = New DeltaF(100, 50)
'''   Dim p2 = Add(p1, d)                 ' (100, 50)
'''
'''   ' POINT-TO-POINT DISTANCE AND DIRECTION
'''   Dim dist = DistanceTo(p1, p2)       ' Distance formula
'''   Dim delta = DeltaTo(p1, p2)         ' d = p2 - p1
'''
'''   ' ROTATION AROUND PIVOT
'''   Dim original = New PointF(10, 0)
'''   Dim center = New PointF(0, 0)
'''   Dim rotated = RotateAround(original, center, 90)  ' -> (0, 10)
'''
'''   ' SCALING AROUND CENTER
'''   Dim pt = New PointF(5, 5)
'''   Dim center2 = New PointF(0, 0)
'''   Dim scaled = ScaleFrom(pt, center2, 2.0F)  ' -> (10, 10)
'''
'''   ' APPROXIMATE EQUALITY (for floating point compare)
'''   If ApproximatelyEquals(p1, otherPoint, 0.01F) Then
'''       Console.WriteLine("Points are close enough")
'''   End If
''' </summary>
Public Module PointFExtensions
    ''' <summary>
    ''' Adds a delta to this point, creating a new point.
    ''' Result: (point.X + delta.dX, point.Y + delta.dY)
    ''' </summary>
    Public Function Add(point As PointF, delta As DeltaF) As PointF
        Return New PointF(point.X + delta.dX, point.Y + delta.dY)
    End Function

    ''' <summary>
    ''' Subtracts a delta from this point, creating a new point.
    ''' Result: (point.X - delta.dX, point.Y - delta.dY)
    ''' </summary>
    Public Function Subtract(point As PointF, delta As DeltaF) As PointF
        Return New PointF(point.X - delta.dX, point.Y - delta.dY)
    End Function

    ''' <summary>
    ''' Creates a delta from this point to another point.
    ''' Result: DeltaF(toPoint.X - fromPoint.X, toPoint.Y - fromPoint.Y)
    ''' </summary>
    Public Function DeltaTo(fromPoint As PointF, toPoint As PointF) As DeltaF
        Return DeltaF.FromPoints(fromPoint, toPoint)
    End Function

    ''' <summary>
    ''' Euclidean distance to another point: sqrt((dx)^2 + (dy)^2)
    ''' </summary>
    Public Function DistanceTo(fromPoint As PointF, toPoint As PointF) As Single
        ' Example: from (0, 0) to (3, 4) the distance is 5 and the squared distance is 25.
        Return DeltaF.FromPoints(fromPoint, toPoint).Length
    End Function

    ''' <summary>
    ''' Squared Euclidean distance to another point (faster than DistanceTo for comparisons).
    ''' </summary>
    Public Function DistanceSquaredTo(fromPoint As PointF, toPoint As PointF) As Single
        Return DeltaF.FromPoints(fromPoint, toPoint).LengthSquared
    End Function

    ''' <summary>
    ''' True if this point is approximately equal to another point (within tolerance).
    ''' Default tolerance: 0.001 units.
    ''' Useful for comparing computed points with floating-point error.
    ''' </summary>
    Public Function ApproximatelyEquals(p1 As PointF, p2 As PointF, Optional tolerance As Single = 0.001F) As Boolean
        ' Each axis is tested separately with a strict less-than. Points can therefore differ by
        ' up to tolerance times sqrt(2) along a diagonal, and a tolerance of 0 never matches.
        Return Math.Abs(p1.X - p2.X) < tolerance AndAlso Math.Abs(p1.Y - p2.Y) < tolerance
    End Function

    ''' <summary>
    ''' Rotates a point around a pivot point by the given angle (in degrees).
    '''
    ''' Algorithm:
    '''   1. Translate point so pivot is at origin: p = point - pivot
    '''   2. Rotate: new_x = p.x * cos(angle) - p.y * sin(angle)
    '''   3. Rotate: new_y = p.x * sin(angle) + p.y * cos(angle)
    '''   4. Translate back: result = rotated + pivot
    ''' </summary>
    Public Function RotateAround(point As PointF, pivot As PointF, angleDegrees As Single) As PointF
        ' Positive angles turn from +X toward +Y. Cos and Sin of 90 degrees are not exact, so
        ' rotating (10, 0) by 90 gives a tiny nonzero X; compare results with ApproximatelyEquals.
        Dim rad = angleDegrees * Math.PI / 180.0
        Dim cos = Math.Cos(rad)
        Dim sin = Math.Sin(rad)

        Dim dx = point.X - pivot.X
        Dim dy = point.Y - pivot.Y

        Dim newX = CSng(pivot.X + dx * cos - dy * sin)
        Dim newY = CSng(pivot.Y + dx * sin + dy * cos)

        Return New PointF(newX, newY)
    End Function

    ''' <summary>
    ''' Scales a point around a center point by the given factor.
    '''
    ''' Algorithm:
    '''   1. Get offset from center to point: offset = point - center
    '''   2. Scale offset: scaled = offset * scaleFactor
    '''   3. Add back: result = center + scaled
    '''
    ''' Example:
    '''   Dim p = New PointF(10, 0)
    '''   Dim center = New PointF(0, 0)
    '''   Dim scaled = ScaleFrom(p, center, 2.0F)  ' -> (20, 0)
    ''' </summary>
    Public Function ScaleFrom(point As PointF, center As PointF, scaleFactor As Single) As PointF
        ' A factor of 0 collapses the point onto the center, and a negative factor mirrors it
        ' through the center: (5, 5) scaled from (0, 0) by -1 gives (-5, -5).
        Return New PointF(
            center.X + (point.X - center.X) * scaleFactor,
            center.Y + (point.Y - center.Y) * scaleFactor
        )
    End Function

    ''' <summary>
    ''' Linear interpolation between two points (t=0 returns fromPoint, t=1 returns toPoint).
    ''' </summary>
    Public Function Lerp(fromPoint As PointF, toPoint As PointF, t As Single) As PointF
        ' t is not clamped, so values outside 0 to 1 extrapolate along the line. Example: (0, 0)
        ' to (10, 4) with t = 0.25 gives (2.5, 1).
        Return New PointF(
            fromPoint.X + (toPoint.X - fromPoint.X) * t,
            fromPoint.Y + (toPoint.Y - fromPoint.Y) * t
        )
    End Function

    ''' <summary>
    ''' Midpoint between two points.
    ''' </summary>
    Public Function MidpointTo(p1 As PointF, p2 As PointF) As PointF
        Return New PointF((p1.X + p2.X) / 2.0F, (p1.Y + p2.Y) / 2.0F)
    End Function

End Module
