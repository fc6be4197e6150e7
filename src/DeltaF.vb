''' <summary>
''' Represents a direction and magnitude as (dX, dY).
'''
''' DESIGN RATIONALE:
'''
''' Problem: In geometric code, we work with:
'''   - DIFFERENCES between points (dX = x2 - x1, dY = y2 - y1)
'''   - DIRECTION vectors (slope, normal, tangent)
'''   - MAGNITUDES (lengths, distances)
'''
''' Using raw PointF or floats obscures intent. Is "dx" a position or a delta?
'''
''' Solution: DeltaF explicitly represents "a change in position" as (dX, dY).
'''   - Arithmetic makes sense: DeltaF + DeltaF, DeltaF * scalar, -DeltaF
'''   - Special helpers: Normalize (unit vector), Perpendicular, Dot, Cross, etc.
'''
''' USAGE EXAMPLES:
'''
'''   ' CONSTRUCTION
'''   Dim d1 = New DeltaF(dx:=10, dy:=5)          ' Explicit named params
'''   Dim d2 = DeltaF.FromPoints(p1, p2)          ' From two points
'''   Dim d3 = DeltaF.FromAngleAndLength(45, 100) ' From polar
'''
'''   ' PROPERTIES
'''   Dim length = d1.Length                   ' Magnitude: sqrt(dX^2 + dY^2)
'''   Dim angle = d1.AngleDegrees              ' Direction: atan2(dY, dX) in degrees [0, 360)
'''   Dim isZero = d1.IsZero                   ' True if both components ~= 0
'''
'''   ' ARITHMETIC
'''   Dim sum = d1 + d2                        ' Vector addition
'''   Dim diff = d1 - d2                       ' Vector subtraction
'''   Dim scaled = d1 * 2.0F                   ' Scaling
'''   Dim negated = -d1                        ' Reverse direction
'''
'''   ' TRANSFORMS
'''   Dim unitVecti = d1.Normalize()           ' Length becomes 1.0
'''   Dim rotated = d1.Perpendicular()         ' Rotate 90 CCW
'''   Dim projection = d1.Dot(d2)              ' Dot product
'''   Dim crossProduct = d1.Cross(d2)          ' Z-component of cross product
'''
'''   ' CONVERSION TO POINTS (use PointFExtensions)
'''   Dim p2 = Add(p1, delta)                  ' point from delta offset
'''   Dim d = DeltaTo(p1, p2)                  ' delta from one point to another
''' </summary>
Public Structure DeltaF
    ''' <summary>The X component (horizontal delta)</summary>
    Public ReadOnly dX As Single

    ''' <summary>The Y component (vertical delta)</summary>
    Public ReadOnly dY As Single

    ''' <summary>Zero delta: DeltaF(0, 0)</summary>
    Public Shared ReadOnly Zero As New DeltaF(0, 0)

    ''' <summary>Unit X: DeltaF(1, 0) - pointing east/right</summary>
    Public Shared ReadOnly UnitX As New DeltaF(1, 0)

    ''' <summary>Unit Y: DeltaF(0, 1) - pointing up/down depending on coordinate system</summary>
    Public Shared ReadOnly UnitY As New DeltaF(0, 1)

    ''' <summary>Creates a delta with explicit X and Y components.</summary>
    Public Sub New(dx As Single, dy As Single)
        Me.dX = dx
        Me.dY = dy
    End Sub

    ''' <summary>Length (magnitude) via Pythagorean theorem: sqrt(dX^2 + dY^2)</summary>
    Public ReadOnly Property Length As Single
        Get
            ' Example: (3, 4) has length 5 and LengthSquared 25.
            Return CSng(Math.Sqrt(dX * dX + dY * dY))
        End Get
    End Property

    ''' <summary>Length squared: dX^2 + dY^2 (faster than Length if you're comparing)</summary>
    Public ReadOnly Property LengthSquared As Single
        Get
            Return dX * dX + dY * dY
        End Get
    End Property

    ''' <summary>
    ''' Direction in degrees from positive X axis, measured counter-clockwise,
    ''' normalized to [0, 360) range.
    ''' </summary>
    Public ReadOnly Property AngleDegrees As Single
        Get
            ' Atan2 returns a value in (-PI, PI], and negative results are moved up by 360. So (0,
            ' -1) gives 270 and the zero delta gives 0.
            Dim angle = CSng(Math.Atan2(dY, dX) * 180.0 / Math.PI)
            If angle < 0 Then angle += 360
            Return angle
        End Get
    End Property

    ''' <summary>Direction in radians from positive X axis [-PI, PI]</summary>
    Public ReadOnly Property AngleRadians As Double
        Get
            Return Math.Atan2(dY, dX)
        End Get
    End Property

    ''' <summary>True if both components are close to zero (tolerance: 0.01).</summary>
    Public ReadOnly Property IsZero As Boolean
        Get
            ' This tolerance is much looser than the one in Normalize: (0.005, 0) is IsZero, yet
            ' it normalizes to (1, 0).
            Return Math.Abs(dX) < 0.01F AndAlso Math.Abs(dY) < 0.01F
        End Get
    End Property

    ''' <summary>
    ''' Returns a unit vector (length = 1.0) pointing in the same direction.
    ''' If this delta has zero length, returns Zero (not normalized).
    ''' </summary>
    Public Function Normalize() As DeltaF
        Dim len = Length
        ' Below a length of 0.0001 the zero delta is returned instead of a unit vector, so callers
        ' must not assume the result has length 1.
        If len < 0.0001F Then Return New DeltaF(0, 0)
        Return New DeltaF(dX / len, dY / len)
    End Function

    ''' <summary>
    ''' Returns this delta multiplied by a scalar factor.
    ''' Scale factor can be 0 (to get Zero), 1 (unchanged), negative (reverse), etc.
    ''' </summary>
    Public Function Scale(factor As Single) As DeltaF
        Return New DeltaF(dX * factor, dY * factor)
    End Function

    ''' <summary>
    ''' Returns perpendicular delta: rotated 90 CCW.
    ''' (dX, dY) -> (-dY, dX)
    ''' Useful for computing normals and side offsets.
    ''' </summary>
    Public Function Perpendicular() As DeltaF
        ' Example: (1, 0) becomes (0, 1). This is counter-clockwise when Y grows upward; when Y
        ' grows downward the same result appears clockwise.
        Return New DeltaF(-dY, dX)
    End Function

    ''' <summary>Returns reversed delta: (-dX, -dY)</summary>
    Public Function Negate() As DeltaF
        Return New DeltaF(-dX, -dY)
    End Function

    ''' <summary>
    ''' Dot product: this · other = (dX * other.dX) + (dY * other.dY)
    ''' Useful for projection, angle computation (dot = cos(angle) for unit vectors).
    ''' </summary>
    Public Function Dot(other As DeltaF) As Single
        Return dX * other.dX + dY * other.dY
    End Function

    ''' <summary>
    ''' Cross product Z-component (for 2D): this × other = (dX * other.dY) - (dY * other.dX)
    ''' Positive: other is counter-clockwise from this
    ''' Negative: other is clockwise from this
    ''' Useful for determining left/right, computing signed area.
    ''' </summary>
    Public Function Cross(other As DeltaF) As Single
        ' Example: (1, 0).Cross((0, 1)) is 1 and the reverse order gives -1; parallel deltas give
        ' 0.
        Return dX * other.dY - dY * other.dX
    End Function

    ''' <summary>
    ''' Creates a delta from one point to another.
    ''' Result: DeltaF(endPoint.X - startPoint.X, endPoint.Y - startPoint.Y)
    ''' </summary>
    Public Shared Function FromPoints(startPoint As PointF, endPoint As PointF) As DeltaF
        Return New DeltaF(endPoint.X - startPoint.X, endPoint.Y - startPoint.Y)
    End Function

    ''' <summary>
    ''' Creates a delta from an angle (in degrees) and length.
    ''' Polar-to-Cartesian conversion.
    ''' </summary>
    Public Shared Function FromAngleAndLength(angleDegrees As Single, length As Single) As DeltaF
        ' Example: 45 degrees with length 100 gives about (70.71, 70.71). Because PI is inexact,
        ' 90 degrees gives a tiny nonzero dX rather than exactly 0.
        Dim rad = angleDegrees * Math.PI / 180.0
        Return New DeltaF(CSng(length * Math.Cos(rad)), CSng(length * Math.Sin(rad)))
    End Function

    ' ==================== OPERATORS ====================

    ''' <summary>Addition: DeltaF + DeltaF</summary>
    Public Shared Operator +(a As DeltaF, b As DeltaF) As DeltaF
        Return New DeltaF(a.dX + b.dX, a.dY + b.dY)
    End Operator

    ''' <summary>Subtraction: DeltaF - DeltaF</summary>
    Public Shared Operator -(a As DeltaF, b As DeltaF) As DeltaF
        Return New DeltaF(a.dX - b.dX, a.dY - b.dY)
    End Operator

    ''' <summary>Scalar multiplication: DeltaF * Single</summary>
    Public Shared Operator *(d As DeltaF, factor As Single) As DeltaF
        Return New DeltaF(d.dX * factor, d.dY * factor)
    End Operator

    ''' <summary>Scalar multiplication: Single * DeltaF (commutative)</summary>
    Public Shared Operator *(factor As Single, d As DeltaF) As DeltaF
        ' This gives the same result as the other operand order, so scalar placement does not
        ' matter.
        Return New DeltaF(d.dX * factor, d.dY * factor)
    End Operator

    ''' <summary>Negation: -DeltaF</summary>
    Public Shared Operator -(d As DeltaF) As DeltaF
        Return New DeltaF(-d.dX, -d.dY)
    End Operator

End Structure
