Option Strict On
Option Explicit On
Option Infer Off

''' <summary>
''' Consolidated Measurement Type System
''' </summary>
Public Module MeasurementTypes

#Region "Tolerance Constants"

    ''' <summary>
    ''' Orientation detection tolerance in degrees
    ''' Lines within this range of horizontal (0°/180°) are considered horizontal
    ''' Lines within this range of vertical (90°/-90°) are considered vertical
    ''' </summary>
    Public Const HORIZONTAL_TOLERANCE_DEGREES As Single = 15.0F
    ''' <summary>
    ''' Both bands are 15°, so together they cover 30° of the 90° quadrant and never overlap. A line
    ''' between 15° and 75° from horizontal is classified as Angled.
    ''' </summary>
    Public Const VERTICAL_TOLERANCE_DEGREES As Single = 15.0F

    ''' <summary>
    ''' Default geometry constants for dimension rendering
    ''' </summary>
    Public Const DEFAULT_EXTENSION_LINE_LENGTH As Single = 20.0F
    Public Const DEFAULT_DIMENSION_OFFSET As Single = 25.0F
    Public Const DIMENSION_TEXT_HEIGHT As Single = 12.0F
    Public Const EXTENSION_LINE_OVERHANG As Single = 3.0F
    Public Const ANGULAR_ARC_RADIUS As Single = 25.0F
    Public Const ANGULAR_TICK_LENGTH As Single = 4.0F

    ''' <summary>
    ''' Drag interaction tolerance constants
    ''' </summary>
    Public Const DRAG_HIT_TOLERANCE As Single = 15.0F          ' Pixels in world coordinates for hit testing
    Public Const MIN_DRAG_DISTANCE As Single = 3.0F            ' Minimum movement to initiate drag (prevents accidental drags)

#End Region

#Region "Core Measurement Information Structure"

    ''' <summary>
    ''' Consolidated measurement information structure
    ''' </summary>
    Public Structure MeasurementInfo
        ' Basic measurement properties
        Public SegmentStart As PointF
        Public SegmentEnd As PointF
        Public Text As String
        Public Color As Color
        Public Priority As Integer  ' Lower number = higher priority

        ' Measurement type
        Public MeasurementType As MeasurementKind

        ' Angular measurement specific data
        Public AngleVertex As PointF        ' The vertex point of the angle
        Public IncomingDirection As PointF  ' Direction of incoming line
        Public OutgoingDirection As PointF  ' Direction of outgoing line
        Public AngleValue As Single         ' The actual angle in degrees

        ' Position properties with CAD-style control
        Public TextPosition As PointF       ' Position for text label

        ' Backing fields for CAD-style properties
        Private myLeader As LeaderMode
        Private myExtensionLines As ExtensionLinesMode

        ' Orientation and dimension geometry
        Public Orientation As LineOrientation
        Public OrientationAngle As Single       ' Angle for text alignment
        Public DisplayMode As MeasurementDisplayMode

        ' Extension line configuration
        Public ExtensionLineLength As Single
        Public DimensionLineOffset As Single

        ' Actual geometry that will be used for rendering
        Public ActualTextPosition As PointF
        Public ExtensionLine1Start As PointF
        Public ExtensionLine1End As PointF
        Public ExtensionLine2Start As PointF
        Public ExtensionLine2End As PointF
        Public DimensionLineStart As PointF
        Public DimensionLineEnd As PointF

        ' Custom label position (for dragging) - null if not customized
        Public CustomPosition As PointF?

        ' Drag state tracking
        Public IsDraggable As Boolean
        ''' <summary>
        ''' MeasurementInfo and MeasurementDragState are both structures, so a copied
        ''' MeasurementInfo carries its own drag state. Changing the copy leaves the stored original
        ''' unchanged.
        ''' </summary>
        Public DragState As MeasurementDragState

        ''' <summary>
        ''' Returns True if a leader line should be drawn to this measurement's text.
        ''' Backward compatible with code using Boolean NeedsLeader property.
        ''' </summary>
        Public Property NeedsLeader As Boolean
            Get
                ' Auto falls into Case Else and reads as False. A measurement created with Leader
                ' = Auto therefore reports NeedsLeader = False.
                Select Case myLeader
                    Case LeaderMode.Always : Return True
                    Case LeaderMode.Never : Return False
                    Case Else : Return False
                End Select
            End Get
            Set(value As Boolean)
                ' Writing the Boolean collapses the mode to Always or Never, and Auto cannot be
                ' restored through this setter. Assigning back a value read from NeedsLeader turns
                ' Auto into Never.
                myLeader = If(value, LeaderMode.Always, LeaderMode.Never)
            End Set
        End Property

        ''' <summary>
        ''' Returns True if extension lines should be drawn (CAD-style dimension lines).
        ''' Backward compatible with code using Boolean ShowExtensionLines property.
        ''' </summary>
        Public Property ShowExtensionLines As Boolean
            Get
                ' Auto reads as False here too, the same as Hide.
                Select Case myExtensionLines
                    Case ExtensionLinesMode.Show : Return True
                    Case ExtensionLinesMode.Hide : Return False
                    Case Else : Return False
                End Select
            End Get
            Set(value As Boolean)
                ' Any write through this setter replaces Auto with Show or Hide.
                myExtensionLines = If(value, ExtensionLinesMode.Show, ExtensionLinesMode.Hide)
            End Set
        End Property

        ''' <summary>
        ''' CAD-style leader line control. Auto determines naturally based on context.
        ''' </summary>
        Public Property Leader As LeaderMode
            Get
                Return myLeader
            End Get
            Set(value As LeaderMode)
                myLeader = value
            End Set
        End Property

        ''' <summary>
        ''' CAD-style extension lines control. Auto determines naturally based on context.
        ''' </summary>
        Public Property ExtensionLines As ExtensionLinesMode
            Get
                Return myExtensionLines
            End Get
            Set(value As ExtensionLinesMode)
                myExtensionLines = value
            End Set
        End Property
    End Structure

    ''' <summary>
    ''' State tracking for measurement dragging operations
    ''' </summary>
    Public Structure MeasurementDragState
        Public IsDragging As Boolean
        Public DragStartPosition As PointF
        Public DragOffset As PointF
        Public IsHovered As Boolean
        Public HitTestBounds As RectangleF
    End Structure

#End Region

#Region "Orientation Detection"

    ''' <summary>
    ''' Detects line orientation with tolerance threshold
    ''' </summary>
    ''' <param name="startPoint">Start point of the line segment</param>
    ''' <param name="endPoint">End point of the line segment</param>
    ''' <returns>LineOrientation classification</returns>
    Public Function DetectLineOrientation(startPoint As PointF, endPoint As PointF) As LineOrientation
        Dim deltaX As Single = endPoint.X - startPoint.X
        Dim deltaY As Single = endPoint.Y - startPoint.Y

        ' Handle degenerate case (zero-length line)
        If Math.Abs(deltaX) < 0.1F AndAlso Math.Abs(deltaY) < 0.1F Then
            Return LineOrientation.Point
        End If

        ' Calculate angle in degrees
        Dim angleRadians As Double = Math.Atan2(deltaY, deltaX)
        ' Abs of Atan2 gives 0° to 180°, and the fold below maps that range onto 0° to 90°, so the
        ' direction along the line does not matter. Example: delta (-10, 2) gives 168.7°, which
        ' folds to 11.3° and classifies as Horizontal.
        Dim angleDegrees As Double = Math.Abs(angleRadians * 180.0 / Math.PI)

        ' Normalize to 0-90° range for classification
        If angleDegrees > 90.0 Then
            angleDegrees = 180.0 - angleDegrees
        End If

        ' Classify with tolerance
        ' Horizontal: close to 0° (0°/180° before normalization)
        ' Vertical: close to 90°
        If angleDegrees <= HORIZONTAL_TOLERANCE_DEGREES Then
            Return LineOrientation.Horizontal
        ElseIf angleDegrees >= (90.0 - VERTICAL_TOLERANCE_DEGREES) Then
            Return LineOrientation.Vertical
        Else
            Return LineOrientation.Angled
        End If
    End Function

    ''' <summary>
    ''' Calculates text alignment angle based on line orientation
    ''' </summary>
    ''' <param name="startPoint">Start point of the line segment</param>
    ''' <param name="endPoint">End point of the line segment</param>
    ''' <param name="orientation">Line orientation</param>
    ''' <returns>Text alignment angle in degrees</returns>
    Public Function GetTextAlignmentAngle(startPoint As PointF, endPoint As PointF, orientation As LineOrientation) As Single
        Select Case orientation
            Case LineOrientation.Horizontal
                Return 0.0F ' Horizontal text

            ' Vertical lines get the same 0° as horizontal ones, so OrientationAngle alone cannot
            ' tell the two apart; Orientation can.
            Case LineOrientation.Vertical
                Return 0.0F ' Vertical dimension line (rendered vertically)

            Case LineOrientation.Angled
                ' Align text parallel to the line
                Dim deltaX As Single = endPoint.X - startPoint.X
                Dim deltaY As Single = endPoint.Y - startPoint.Y
                Dim angleRadians As Double = Math.Atan2(deltaY, deltaX)
                Dim angleDegrees As Single = CSng(angleRadians * 180.0 / Math.PI)

                ' Keep text readable (avoid upside-down text)
                If angleDegrees > 90.0F Then
                    angleDegrees -= 180.0F
                ElseIf angleDegrees < -90.0F Then
                    angleDegrees += 180.0F
                End If

                Return angleDegrees

            ' Point and any other orientation get 0°, so a zero-length line never reaches Atan2 in
            ' this function.
            Case Else
                Return 0.0F
        End Select
    End Function

    ''' <summary>
    ''' Selects appropriate display mode based on measurement kind and orientation
    ''' </summary>
    ''' <param name="measurementKind">Type of measurement (Length, Angle, Bend)</param>
    ''' <param name="orientation">Detected line orientation</param>
    ''' <returns>Display mode for rendering</returns>
    Public Function SelectDisplayMode(
        measurementKind As MeasurementKind,
        orientation As LineOrientation
    ) As MeasurementDisplayMode

        Select Case measurementKind
            Case MeasurementKind.Length
                Select Case orientation
                    Case LineOrientation.Horizontal
                        Return MeasurementDisplayMode.HorizontalDimension
                    Case LineOrientation.Vertical
                        Return MeasurementDisplayMode.VerticalDimension
                    Case LineOrientation.Angled
                        Return MeasurementDisplayMode.AlignedDimension
                    ' A Point-orientation length has no direction to dimension along, so it falls
                    ' back to a floating label.
                    Case Else
                        Return MeasurementDisplayMode.FloatingLabel
                End Select

            ' Angle and Bend measurements ignore orientation; only Length measurements depend on
            ' it.
            Case MeasurementKind.Angle
                Return MeasurementDisplayMode.AngularDimension

            Case MeasurementKind.Bend
                Return MeasurementDisplayMode.RadialDimension

            Case Else
                Return MeasurementDisplayMode.FloatingLabel
        End Select
    End Function

#End Region

#Region "Color System"

    ''' <summary>
    ''' Enhanced color selection with state handling (dragging, hover)
    ''' </summary>
    ''' <param name="measurementKind">Type of measurement</param>
    ''' <param name="shapeIndex">Shape index for color assignment</param>
    ''' <param name="isDragging">Whether currently being dragged</param>
    ''' <param name="isHovered">Whether mouse is hovering over measurement</param>
    ''' <returns>Color for the measurement</returns>
    Public Function GetMeasurementColor(
        measurementKind As MeasurementKind,
        shapeIndex As Integer,
        isDragging As Boolean,
        isHovered As Boolean
    ) As Color

        ' Base color by measurement type
        Dim baseColor As Color
        ' Below, dragging takes precedence over hover. Both states lift red and green, leave blue
        ' unchanged and force alpha to 255. Example: base (200, 100, 50) becomes (250, 150, 50)
        ' while dragging and (230, 130, 50) on hover. Math.Min keeps each channel within the 0–255
        ' range, outside of which Color.FromArgb throws.
        Select Case measurementKind
            Case MeasurementKind.Length
                baseColor = GetShapeColor(shapeIndex)

            Case MeasurementKind.Angle
                baseColor = GetDarkerShadeForAngles(GetShapeColor(shapeIndex))

            Case MeasurementKind.Bend
                baseColor = GetBendRadiusColor(GetShapeColor(shapeIndex))

            ' Any other kind gets a fixed dark blue, regardless of shapeIndex.
            Case Else
                baseColor = Color.DarkBlue
        End Select

        ' Enhance visibility during interactions
        If isDragging Then
            ' Brighten color significantly for dragging feedback
            Return Color.FromArgb(255,
                Math.Min(255, baseColor.R + 50),
                Math.Min(255, baseColor.G + 50),
                baseColor.B)
        ElseIf isHovered Then
            ' Brighten color slightly for hover feedback
            Return Color.FromArgb(255,
                Math.Min(255, baseColor.R + 30),
                Math.Min(255, baseColor.G + 30),
                baseColor.B)
        Else
            ' Normal state - use base color
            Return baseColor
        End If
    End Function

    ''' <summary>
    ''' Core shape color assignment via RenderingConstants.GetMeasurementColor
    ''' </summary>
    ''' <param name="shapeIndex">0-based shape index</param>
    ''' <returns>Color for the shape</returns>
    Public Function GetShapeColor(shapeIndex As Integer) As Color
        Return RenderingConstants.GetMeasurementColor(shapeIndex)
    End Function

    ''' <summary>
    ''' Darker shade for angle vertex (40 units darker)
    ''' </summary>
    ''' <param name="baseColor">Base shape color</param>
    ''' <returns>Darker color for angle vertex</returns>
    Public Function GetDarkerShadeForAngles(baseColor As Color) As Color
        ' The three-argument FromArgb makes the result fully opaque, whatever the base alpha.
        ' Clamping at 0 keeps FromArgb from throwing on negative channels. Example: (30, 100, 200)
        ' becomes (0, 60, 160).
        Return Color.FromArgb(
            Math.Max(0, baseColor.R - 40),
            Math.Max(0, baseColor.G - 40),
            Math.Max(0, baseColor.B - 40)
        )
    End Function

    ''' <summary>
    ''' Bend radius color - uses shape color as base but with adjustments for visibility
    ''' Makes arc measurement visually distinct while maintaining color coordination
    ''' </summary>
    ''' <param name="baseColor">Base shape color</param>
    ''' <returns>Adjusted color for bend radius measurement</returns>
    Public Function GetBendRadiusColor(baseColor As Color) As Color
        ' Adjust base color for better visibility on curved geometry
        Return Color.FromArgb(
            Math.Max(0, baseColor.R - 30),    ' Slightly darker
            Math.Min(255, baseColor.G + 20),   ' Add more green for distinctiveness
            Math.Max(0, baseColor.B - 30)     ' Slightly darker blue
        )
    End Function

#End Region

#Region "Measurement Creation"

    ''' <summary>
    ''' Creates a complete measurement info structure with all properties set
    ''' </summary>
    ''' <param name="startPoint">Start point of the measurement</param>
    ''' <param name="endPoint">End point of the measurement</param>
    ''' <param name="measurementKind">Type of measurement</param>
    ''' <param name="text">Measurement text</param>
    ''' <param name="shapeIndex">Shape index for color</param>
    ''' <returns>Fully configured measurement info</returns>
    Public Function CreateMeasurementInfo(
        startPoint As PointF,
        endPoint As PointF,
        measurementKind As MeasurementKind,
        text As String,
        shapeIndex As Integer
    ) As MeasurementInfo

        ' Detect orientation
        Dim orientation As LineOrientation = DetectLineOrientation(startPoint, endPoint)

        ' Select display mode
        Dim displayMode As MeasurementDisplayMode = SelectDisplayMode(measurementKind, orientation)

        ' Calculate text angle
        Dim orientationAngle As Single = GetTextAlignmentAngle(startPoint, endPoint, orientation)

        ' Build complete info structure
        Dim info As New MeasurementInfo With {
            .SegmentStart = startPoint,
            .SegmentEnd = endPoint,
            .Text = text,
            .MeasurementType = measurementKind,
            .Color = GetMeasurementColor(measurementKind, shapeIndex, False, False),
            .Priority = 1, ' Default priority
            .DisplayMode = displayMode, ' Orientation and display
            .Orientation = orientation,
            .OrientationAngle = orientationAngle,
            .ExtensionLineLength = DEFAULT_EXTENSION_LINE_LENGTH, ' Dimension geometry defaults
            .DimensionLineOffset = DEFAULT_DIMENSION_OFFSET,
            .Leader = LeaderMode.Auto, ' Leader control - set to Auto
            .ExtensionLines = If(
                displayMode = MeasurementDisplayMode.HorizontalDimension OrElse
                displayMode = MeasurementDisplayMode.VerticalDimension OrElse
                displayMode = MeasurementDisplayMode.AlignedDimension,
                ExtensionLinesMode.Show,
                ExtensionLinesMode.Hide
            ),
            .IsDraggable = True, ' Drag state defaults
            .DragState = New MeasurementDragState()
        }

        ' Orientation is detected first because both the display mode and the text angle are
        ' derived from it. Extension lines start shown only for the three linear dimension modes;
        ' angular, radial and floating labels start hidden. Leader starts as Auto, which
        ' NeedsLeader reports as False. HitTestBounds starts empty and CustomPosition unset, so
        ' IsPointInMeasurement returns False until bounds are assigned.
        Return info
    End Function

    ''' <summary>
    ''' Hit testing for mouse interaction with dimension lines
    ''' </summary>
    ''' <param name="measurement">Measurement to test</param>
    ''' <param name="testPoint">Point to test in world coordinates</param>
    ''' <returns>True if point is within dimension line bounds</returns>
    Public Function IsPointInMeasurement(measurement As MeasurementInfo, testPoint As PointF) As Boolean
        ' Use pre-computed hit test bounds
        If measurement.DragState.HitTestBounds.IsEmpty Then
            ' An empty box means the bounds were never assigned. A box with zero width or zero
            ' height is rejected the same way.
            Return False
        End If

        ' Contains treats the right and bottom edges as outside, so a point lying exactly on them
        ' misses.
        Return measurement.DragState.HitTestBounds.Contains(testPoint)
    End Function

#End Region

End Module
