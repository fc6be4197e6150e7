''' <summary>
''' Centralized geometry constants and tolerance values
''' Eliminates magic numbers and standardizes comparisons across the codebase
''' </summary>
Public Module GeometryConstants

    ' ========== EPSILON VALUES ==========

    ''' <summary>High-precision comparisons for geometric calculations</summary>
    Public Const EPSILON_HIGH As Single = 0.0001F

    ''' <summary>Standard epsilon for typical geometric comparisons</summary>
    Public Const EPSILON_STANDARD As Single = 0.001F

    ''' <summary>Low-precision comparisons for UI or rough checks</summary>
    Public Const EPSILON_LOW As Single = 0.01F

    ' ========== SPECIFIC TOLERANCES ==========

    ''' <summary>Tolerance for vertex position comparisons</summary>
    Public Const ENDPOINT_TOLERANCE As Single = 0.001F

    ''' <summary>Tolerance for geometry cache validity checks</summary>
    Public Const GEOMETRY_TOLERANCE As Single = 0.01F

    ''' <summary>Tolerance for determining if lines are parallel</summary>
    Public Const PARALLEL_TOLERANCE As Single = 0.0001F

    ' ========== BEND THRESHOLDS ==========

    ''' <summary>Minimum radius to consider a bend as "significant"</summary>
    Public Const BEND_RADIUS_THRESHOLD As Single = 0.01F

    ''' <summary>Minimum tangent distance to consider a bend as "significant"</summary>
    Public Const TANGENT_DISTANCE_THRESHOLD As Single = 0.01F

    ''' <summary>Minimum tangent distance for seed vertices</summary>
    Public Const MIN_SEED_TANGENT_DISTANCE As Single = 0.01F

    ''' <summary>Minimum length for a segment to be considered valid</summary>
    Public Const MIN_SEGMENT_LENGTH As Single = 0.01F

    ' ========== VECTOR OPERATIONS ==========

    ''' <summary>Minimum vector length for normalized calculations</summary>
    Public Const MIN_VECTOR_LENGTH As Single = 0.01F

    ' ========== ANGLE CONSTANTS ==========

    ''' <summary>Full circle in degrees</summary>
    Public Const FULL_CIRCLE_DEGREES As Single = 360.0F

    ''' <summary>Half circle in degrees</summary>
    Public Const HALF_CIRCLE_DEGREES As Single = 180.0F

    ''' <summary>Quarter circle in degrees</summary>
    Public Const QUARTER_CIRCLE_DEGREES As Single = 90.0F

    ''' <summary>Degrees to radians conversion factor</summary>
    Public Const DEG_TO_RAD As Double = Math.PI / 180.0

    ''' <summary>Radians to degrees conversion factor</summary>
    Public Const RAD_TO_DEG As Double = 180.0 / Math.PI

    ''' <summary>Full circle in radians</summary>
    Public Const TWO_PI As Double = Math.PI * 2.0

    ''' <summary>Quarter circle in radians</summary>
    Public Const HALF_PI As Double = Math.PI / 2.0

    ' ========== TIMING CONSTANTS ==========

    ''' <summary>Minimum interval for measurement updates (milliseconds)</summary>
    Public Const MEASUREMENT_UPDATE_INTERVAL_MS As Integer = 30

    ''' <summary>Threshold for double-click detection (milliseconds)</summary>
    Public Const DOUBLE_CLICK_THRESHOLD_MS As Integer = 500

    ''' <summary>Debounce interval for UI updates (milliseconds)</summary>
    Public Const DEBOUNCE_INTERVAL_MS As Integer = 50

    ' ========== RENDERING THRESHOLDS ==========

    ''' <summary>Radius around a vertex to mark as dirty for repaint</summary>
    Public Const DIRTY_RADIUS_STANDARD As Single = 80.0F

    ''' <summary>Radius around a vertex to mark as dirty for endpoints/small bends</summary>
    Public Const DIRTY_RADIUS_SMALL As Single = 50.0F

    ''' <summary>Radius around a bend's secondary tangent for dirty marking</summary>
    Public Const DIRTY_RADIUS_SECONDARY_FACTOR As Single = 0.5F

    ''' <summary>Margin added to dirty regions to ensure complete repaint</summary>
    Public Const DIRTY_REGION_MARGIN As Integer = 4

    ' ========== QUADTREE PARAMETERS ==========

    ''' <summary>Maximum items per quadtree node before subdivision</summary>
    Public Const QUADTREE_MAX_ITEMS As Integer = 8

    ''' <summary>Maximum depth of quadtree subdivision</summary>
    Public Const QUADTREE_MAX_DEPTH As Integer = 10

    ''' <summary>Minimum node size to prevent infinite subdivision</summary>
    Public Const QUADTREE_MIN_NODE_SIZE As Single = 10.0F

    ' ========== INTERACTION THRESHOLDS ==========

    ''' <summary>Threshold to start a true drag operation (pixels)</summary>
    Public Const DRAG_THRESHOLD_PIXELS As Integer = 5

    ''' <summary>Distance in pixels for snapping to shapes</summary>
    Public Const SNAP_DISTANCE As Single = 10.0F

    ' ========== HELPER FUNCTIONS ==========

    ''' <summary>
    ''' Test if a float value is effectively zero within high precision tolerance
    ''' </summary>
    Public Function IsZero(value As Single) As Boolean
        ' The test is strict: exactly 0.0001 is not zero. NaN is never zero.
        Return Math.Abs(value) < EPSILON_HIGH
    End Function

    ''' <summary>
    ''' Test if a float value is effectively zero within standard tolerance
    ''' </summary>
    Public Function IsNearZero(value As Single) As Boolean
        Return Math.Abs(value) < EPSILON_STANDARD
    End Function

    ''' <summary>
    ''' Test if two float values are effectively equal within standard tolerance
    ''' </summary>
    Public Function AreEqual(a As Single, b As Single) As Boolean
        Return Math.Abs(a - b) < EPSILON_STANDARD
    End Function

    ''' <summary>
    ''' Test if two float values are effectively equal within specified tolerance
    ''' </summary>
    Public Function AreEqual(a As Single, b As Single, tolerance As Single) As Boolean
        ' A tolerance of 0 or less always gives False.
        Return Math.Abs(a - b) < tolerance
    End Function

    ''' <summary>
    ''' Test if two points are effectively equal within standard tolerance
    ''' </summary>
    Public Function PointsEqual(p1 As PointF, p2 As PointF) As Boolean
        ' Each axis is checked separately (a square, not a circle). Offsets of 0.0009 on both axes
        ' count as equal, although the distance is about 0.00127.
        Return Math.Abs(p1.X - p2.X) < ENDPOINT_TOLERANCE AndAlso
               Math.Abs(p1.Y - p2.Y) < ENDPOINT_TOLERANCE
    End Function

    ''' <summary>
    ''' Test if two points are effectively equal within specified tolerance
    ''' </summary>
    Public Function PointsEqual(p1 As PointF, p2 As PointF, tolerance As Single) As Boolean
        Return Math.Abs(p1.X - p2.X) < tolerance AndAlso
               Math.Abs(p1.Y - p2.Y) < tolerance
    End Function

    ''' <summary>
    ''' Test if a bend radius is significant (not effectively zero)
    ''' </summary>
    Public Function HasSignificantBend(bendRadius As Single) As Boolean
        ' The test uses the magnitude, so negative radii can be significant. Exactly 0.01 is not
        ' significant.
        Return Math.Abs(bendRadius) > BEND_RADIUS_THRESHOLD
    End Function

    ''' <summary>
    ''' Test if a tangent distance is significant (not effectively zero)
    ''' </summary>
    Public Function HasSignificantTangent(tangentDistance As Single) As Boolean
        ' There is no Abs here, so a negative tangent distance is never significant.
        Return tangentDistance > TANGENT_DISTANCE_THRESHOLD
    End Function

    ''' <summary>
    ''' Test if a length is significant for geometry operations
    ''' </summary>
    Public Function HasSignificantLength(length As Single) As Boolean
        ' Strictly greater than 0.01, so a length of exactly 0.01 is not significant.
        Return length > MIN_VECTOR_LENGTH
    End Function

    ''' <summary>
    ''' Convert degrees to radians using constant
    ''' </summary>
    Public Function ToRadians(degrees As Double) As Double
        Return degrees * DEG_TO_RAD
    End Function

    ''' <summary>
    ''' Convert radians to degrees using constant
    ''' </summary>
    Public Function ToDegrees(radians As Double) As Double
        Return radians * RAD_TO_DEG
    End Function

    ''' <summary>
    ''' Normalize an angle to 0-360 degree range
    ''' </summary>
    Public Function NormalizeAngle(angleDegrees As Single) As Single
        ' VB Mod on Single keeps the sign of the dividend: -30 Mod 360 = -30, which then becomes
        ' 330. The result lies in [0, 360).
        Dim normalized = angleDegrees Mod FULL_CIRCLE_DEGREES
        If normalized < 0 Then
            normalized += FULL_CIRCLE_DEGREES
        End If
        Return normalized
    End Function

    ''' <summary>
    ''' Normalize an angle to -180 to +180 degree range
    ''' </summary>
    Public Function NormalizeAngleSigned(angleDegrees As Single) As Single
        ' The result lies in (-180, 180]. 540 gives 180, and -190 gives 170.
        Dim normalized = angleDegrees Mod FULL_CIRCLE_DEGREES
        If normalized > HALF_CIRCLE_DEGREES Then
            normalized -= FULL_CIRCLE_DEGREES
        End If
        ' Exactly -180 becomes +180, so the two ends of the range never both appear.
        If normalized <= -HALF_CIRCLE_DEGREES Then
            normalized += FULL_CIRCLE_DEGREES
        End If
        Return normalized
    End Function

End Module
