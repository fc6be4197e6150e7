''' <summary>
''' Type-safe angle representation with clear normalization and conversion semantics.
'''
''' ANGLE NORMALIZATION DETAILS:
'''
''' Problem: Angles accumulated over many rotations drift outside [0, 360) range.
'''   Example: Rotating 0 -> 90 -> 180 -> 270 -> 360 -> 450 -> ...
'''   Without normalization, values keep growing: 90, 180, 270, 360, 450, 540...
'''
'''   Solution: AngleInfo keeps the raw value and normalizes on access.
'''
'''   Algorithm:
'''     NormalizedDegrees = Degrees mod 360, plus 360 if the result is negative
'''
'''   The correction handles negative inputs:
'''     -45 mod 360 = -45 (still negative), -45 + 360 = 315 (correct!)
'''
'''   Why [0, 360) instead of (-180, 180]?
'''     [0, 360) is more natural for absolute angles
'''     (-180, 180] is better for relative angles (deltas like "turn right by 30 degrees")
'''     This struct provides both: NormalizedDegrees [0,360) and SignedDegrees (-180,180]
'''
''' USAGE EXAMPLES:
'''
'''   ' CONSTRUCTION
'''   Dim angle1 = New AngleInfo(90)                    ' 90 degrees
'''   Dim angle2 = AngleInfo.FromRadians(Math.PI/4)     ' 45 degrees
'''   Dim angle3 = AngleInfo.FromVector(dx, dy)         ' From direction
'''
'''   ' PROPERTIES
'''   Dim deg = angle1.Degrees                                ' 90 (raw value)
'''   Dim rad = angle1.Radians                                ' PI/2 (converted)
'''   Dim norm = New AngleInfo(360.5F).NormalizedDegrees      ' 0.5 (wraps)
'''   Dim signed = New AngleInfo(270).SignedDegrees           ' -90 (converts to -180...180)
'''
'''   ' TRIGONOMETRY
'''   Dim sinVal = angle1.Sin                         ' sin(90°) = 1.0
'''   Dim cosVal = angle1.Cos                         ' cos(90°) = 0.0
'''   Dim tanVal = angle1.Tan                         ' tan(90°) = very large
'''
'''   ' UNIT VECTOR CONVERSION
'''   Dim unitVecti = angle1.ToUnitVector()           ' DeltaF(cos, sin) = (0, 1)
'''
'''   ' OPERATIONS
'''   Dim sum = angle1 + angle2                       ' 135 degrees
'''   Dim diff = angle1 - angle2                      ' 45 degrees
'''   Dim scaled = angle2 * 3                         ' 135 degrees
'''   Dim negated = -angle1                           ' -90 degrees
''' </summary>
Public Structure AngleInfo
    ''' <summary>The raw angle value in degrees (not normalized)</summary>
    Private ReadOnly _degrees As Single

    ''' <summary>Zero degrees (no rotation)</summary>
    Public Shared ReadOnly Zero As New AngleInfo(0)

    ''' <summary>Ninety degrees (quarter turn)</summary>
    Public Shared ReadOnly Right As New AngleInfo(90)

    ''' <summary>180 degrees (half turn)</summary>
    Public Shared ReadOnly Straight As New AngleInfo(180)

    ''' <summary>360 degrees (full rotation)</summary>
    Public Shared ReadOnly Full As New AngleInfo(360)

    ''' <summary>Creates an angle from degrees (can be any value, normalization happens on access).</summary>
    Public Sub New(degrees As Single)
        ' The value is stored as given and no operation here wraps it, so repeated additions can
        ' grow without bound and lose Single precision.
        Me._degrees = degrees
    End Sub

    ''' <summary>Raw degrees value (WARNING: can be any range, not normalized).</summary>
    Public ReadOnly Property Degrees As Single
        Get
            Return _degrees
        End Get
    End Property

    ''' <summary>Angle in radians.</summary>
    Public ReadOnly Property Radians As Double
        Get
            Return _degrees * Math.PI / 180.0
        End Get
    End Property

    ''' <summary>
    ''' Normalized angle in [0, 360) range. 
    ''' Examples: 370 degrees -> 10 degrees, -45 degrees -> 315 degrees, 180 degrees -> 180 degrees.
    ''' </summary>
    Public ReadOnly Property NormalizedDegrees As Single
        Get
            ' The mod wraps into (-360, 360)
            ' Adding 360 to negative results gives [0, 360)
            Dim normalized = (_degrees Mod 360.0F)
            ' VB Mod keeps the sign of the dividend, so -45 Mod 360 is -45 and needs this
            ' correction, while 370 Mod 360 is already 10.
            If normalized < 0 Then normalized += 360.0F
            Return normalized
        End Get
    End Property

    ''' <summary>
    ''' Signed angle in (-180, 180] range. 
    ''' Useful for relative interpretation (turn left vs turn right).
    ''' Examples: 270 degrees -> -90 degrees, -45 degrees -> -45 degrees.
    ''' </summary>
    Public ReadOnly Property SignedDegrees As Single
        Get
            Dim normalized = (_degrees Mod 360.0F)
            ' Example: 270 Mod 360 is 270, which is above 180, giving -90. -270 Mod 360 is -270,
            ' at or below -180, giving 90. Both 180 and -180 come out as 180.
            If normalized > 180 Then normalized -= 360.0F
            If normalized <= -180 Then normalized += 360.0F
            Return normalized
        End Get
    End Property

    ''' <summary>Sine trigonometric function: sin(angle_in_radians).</summary>
    Public ReadOnly Property Sin As Double
        Get
            Return Math.Sin(Radians)
        End Get
    End Property

    ''' <summary>Cosine trigonometric function: cos(angle_in_radians).</summary>
    Public ReadOnly Property Cos As Double
        Get
            Return Math.Cos(Radians)
        End Get
    End Property

    ''' <summary>Tangent trigonometric function: tan(angle_in_radians).</summary>
    Public ReadOnly Property Tan As Double
        Get
            ' Radians for 90 degrees is not exactly PI / 2, so Tan returns a very large finite
            ' value instead of infinity.
            Return Math.Tan(Radians)
        End Get
    End Property

    ''' <summary>
    ''' Converts this angle to a unit vector (DeltaF(x=cos, y=sin)).
    ''' Unit vector points in the direction of this angle with length 1.0.
    ''' Useful for computing displacement: DeltaF * distance = translation.
    ''' </summary>
    Public Function ToUnitVector() As DeltaF
        ' Cos and Sin are narrowed to Single, so 90 degrees gives a tiny nonzero X rather than
        ' exactly 0.
        Return New DeltaF(CSng(Cos), CSng(Sin))
    End Function

    ''' <summary>Creates an AngleInfo from radians.</summary>
    Public Shared Function FromRadians(radians As Double) As AngleInfo
        ' Degrees are stored as Single, so the converted radians keep only about seven significant
        ' digits.
        Return New AngleInfo(CSng(radians * 180.0 / Math.PI))
    End Function

    ''' <summary>
    ''' Creates an AngleInfo from a direction vector using atan2.
    ''' Result is in [-180, 180] degrees, pointing in direction of (dx, dy).
    ''' </summary>
    Public Shared Function FromVector(dx As Single, dy As Single) As AngleInfo
        ' Atan2(0, 0) is 0, so a zero vector yields 0 degrees rather than an error.
        Return New AngleInfo(CSng(Math.Atan2(dy, dx) * 180.0 / Math.PI))
    End Function

    ''' <summary>
    ''' Creates an AngleInfo from two points (computes angle pointing from p1 to p2).
    ''' Result is in [-180, 180] degrees.
    ''' Shortcut for FromVector(p2.x - p1.x, p2.y - p1.y).
    ''' </summary>
    Public Shared Function FromPoints(p1 As PointF, p2 As PointF) As AngleInfo
        Return FromVector(p2.X - p1.X, p2.Y - p1.Y)
    End Function

    ''' <summary>
    ''' Angle addition: combines two rotations.
    ''' Example: 45 + 90 = 135 degrees (no automatic normalization).
    ''' Result can be outside [0, 360), wrapping happens only on access via NormalizedDegrees.
    ''' </summary>
    Public Shared Operator +(a As AngleInfo, b As AngleInfo) As AngleInfo
        ' Example: 350 + 20 is stored as 370, and NormalizedDegrees reads 10.
        Return New AngleInfo(a._degrees + b._degrees)
    End Operator

    ''' <summary>
    ''' Angle subtraction: finds difference between two angles.
    ''' Example: 135 - 90 = 45 degrees (no automatic normalization).
    ''' </summary>
    Public Shared Operator -(a As AngleInfo, b As AngleInfo) As AngleInfo
        ' Example: 10 - 350 is stored as -340, and SignedDegrees reads 20, the short turn.
        Return New AngleInfo(a._degrees - b._degrees)
    End Operator

    ''' <summary>Scalar multiplication: amplifies or reverses rotation.</summary>
    Public Shared Operator *(a As AngleInfo, factor As Single) As AngleInfo
        Return New AngleInfo(a._degrees * factor)
    End Operator

    ''' <summary>Negation: reverses rotation direction.</summary>
    Public Shared Operator -(a As AngleInfo) As AngleInfo
        Return New AngleInfo(-a._degrees)
    End Operator

End Structure
