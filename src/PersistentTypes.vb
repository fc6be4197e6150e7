''' <summary>
''' The values are single bits, so any subset can be shown at once. All is the union of the four
''' bits, with value 15.
''' </summary>
<Flags>
Public Enum MeasurementVisibility
    None = 0
    Lengths = 1
    Angles = 2
    BendRadius = 4
    LineAngles = 8
    ''' <summary>
    ''' Add any new bit here too, or All will leave it out.
    ''' </summary>
    All = Lengths Or Angles Or BendRadius Or LineAngles
End Enum

Public Enum BendType
    Circular
    Bezier
End Enum

Public Enum LineOrientation
    Horizontal
    Vertical
    Angled
    Point ' For single-point drawings
End Enum

Public Enum LeaderMode
    Auto    ' Leader appears when distance exceeds a threshold
    Always  ' Leader always visible
    Never   ' Never show leader lines
End Enum

Public Enum GridMode
    Fixed
    DynamicRadius
End Enum

Public Enum MeasurementDisplayMode
    AutoDetect            ' Geometry-based detection
    HorizontalDimension   ' Force horizontal dimension
    VerticalDimension     ' Force vertical dimension
    AlignedDimension      ' Force aligned dimension
    RadialDimension       ' Force radial dimension
    AngularDimension      ' Force angular dimension (for bend angles)
    FloatingLabel         ' Allow independent placement with leader
End Enum

Public Enum ConstraintMode
    Flexible  ' Original geometry with angle snapping
    Rigid     ' Maintains constraints
End Enum

Public Enum TargetAngleMode
    NearestLogical
    Exact
End Enum

''' <summary>
''' Values come back as ready-made display strings, so the inspector needs no knowledge of the
''' underlying type.
''' </summary>
Public Interface IInspectable
    ReadOnly Property DisplayName As String
    ReadOnly Property TypeName As String
    ReadOnly Property UnderlyingObject As Object

    Function GetLength() As String
    Function GetAngle() As String
    Function GetRadius() As String
    ''' <summary>
    ''' The two endpoints' coordinates, each returned as an already formatted string.
    ''' </summary>
    Function GetCoordinates() As (P1X As String, P1Y As String, P2X As String, P2Y As String)
    Function GetCreationTime() As String
    Function GetUpdateTime() As String

End Interface
