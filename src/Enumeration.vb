''' <summary>
''' Named states for the editor's interaction, drawing, vertex-drag, snap, extension-line and
''' label-drag modes; each is an ordinary enum, so its first member is the default value zero.
''' </summary>
Public Enum InteractionPhase
    Idle
    Drawing
    DraggingVertex
    SelectingMarquee
    DraggingGroup
    PlacingIndependentBend
End Enum

Public Enum DrawingPhase
    WaitingForFirstPoint
    PlacingLineEnd
    PlacingBendEnd
End Enum

Public Enum VertexDragPhase
    StandardMove
    ConnectionAttempt
End Enum

Public Enum DragModeType
    None
    Vertex_Standard
    Vertex_GeometricRigid
    Group
End Enum

Public Enum SnapCandidateType
    None
    EndpointToEndpoint
End Enum

Public Enum ExtensionLinesMode
    Auto
    Show
    Hide
End Enum

Public Enum LabelDragPhase
    Idle
    Dragging
End Enum
