' Runtime-only enums and one structure for drawing modes, selection, detach actions, stepper
' operations, snapping and mouse buttons. SelectionKind, SnapKind and MouseButtonState use bit
' values so their members can be combined; the rest are numbered from zero.
Imports System.Drawing.Drawing2D

Public Enum DrawingMode
    NormalDraw
    NormalRightClick
    ShiftSnap
    CtrlMove
    CtrlSelect
    ShiftCtrlMode
    MeasureMode
    MeasureSnapMode
    MeasureEditMode
    AltAdjustRadius
    LibraryDragDrop
    DrawingAndPanning
End Enum

Public Enum FlipDirection
    Horizontal
    Vertical
End Enum

''' <summary>
''' Both is 1 Or 2 = 3, so testing (kind And Shapes) &lt;&gt; 0 matches both Shapes and Both.
''' </summary>
Public Enum SelectionKind
    None = 0
    Shapes = 1
    Geometric = 2
    Both = Shapes Or Geometric
End Enum

Public Enum MeasurementKind
    Length
    Angle
    Bend
End Enum

Public Enum DetachType
    None
    SimpleDetach
    ComplexDetach
End Enum

Public Enum DetachActionKind
    None
    Detach
    Split
    [Break]
    DetachEndpoint
    ResumeDrawing
    ResetBend
    ConvertEndpointBend
End Enum

Public Enum SegmentEndpoint
    StartPoint
    EndPoint
End Enum

''' <summary>
''' Only None is given a value; the later members count on by one, so RigidDelta is 6.
''' </summary>
Public Enum StepperOperationType
    None = 0
    Standard
    Rigid
    Scaling
    Delta
    RigidScaling
    RigidDelta
End Enum

Public Enum BendConnectionType
    None
    TangentStart
    TangentEnd
    MidHandle
End Enum

Public Enum DrawingConstraintType
    None
    AngleConstrained
    RadiusAdjust
End Enum

''' <summary>
''' StartBend Or EndBend gives 3, which marks both ends; None means no bit is set.
''' </summary>
<Flags>
Public Enum SnapKind
    None = 0
    StartBend = 1
    EndBend = 2
End Enum

Public Enum SnapPhase
    Inactive
    Searching
    Locked
End Enum

''' <summary>
''' A default instance has every point at (0, 0) and IsValid set to False.
''' </summary>
Public Structure ClosingGeometryData
    Public P1_TargetVertex As PointF
    Public P2_SecondVertex As PointF
    Public P3_LastClicked As PointF
    Public P4_LineStart As PointF
    Public P5_SnapPoint As PointF

    Public TangentOnExistingSegment As PointF
    Public ArcCenter As PointF
    Public Radius As Single
    Public TurnCross As Single

    Public TargetVertex As Vertex
    Public SecondVertex As Vertex
    Public LastVertex As Vertex
    Public IsValid As Boolean
End Structure

Public Enum ShapeState
    Editable
    Completed
End Enum

Public Enum MeasurementInteractionState
    Normal
    Hovered
End Enum

Public Enum InspectorInteractionState
    Idle
    Refreshing
    StepperActive
End Enum

Public Enum InteractionContext
    Normal
    Inspector
End Enum

Public Enum TemplatePlacementState
    Inactive
    Placing
End Enum

''' <summary>
''' The values are single bits, so Left Or Right gives 3, a value with no named member.
''' </summary>
Public Enum MouseButtonState
    None = 0
    Left = 1
    Right = 2
    Middle = 4
End Enum
