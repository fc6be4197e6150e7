''' <summary>
''' Holds the unified interaction state for mouse and keyboard actions.
''' This is the central state machine for the editor.
''' </summary>
Public Module InteractionState

    ' === Raw Input Capture (Private) ===
    ' These fields are the single source of truth for the physical state of mouse buttons.
    ' Public handlers should use the MouseButtonsDown property for read and write access.
    Private _mouseButtonsDown As MouseButtonState = MouseButtonState.None

    ' === Button Press Tracking ===

    ''' <summary>
    ''' Gets or sets which mouse buttons are currently pressed. This is the primary property to use for mouse button state.
    ''' </summary>
    Public Property MouseButtonsDown As MouseButtonState
        Get
            ' The property reads and writes the private field directly. ClearMouseDownState writes
            ' the field too, with the same effect.
            Return _mouseButtonsDown
        End Get
        Set(value As MouseButtonState)
            _mouseButtonsDown = value
        End Set
    End Property

    ''' <summary>
    ''' Whether any mouse button is currently down. This derives its value from the central MouseButtonsDown flags.
    ''' </summary>
    Public ReadOnly Property IsMouseDown As Boolean
        Get
            ' True while any button flag is set, so releasing one of two held buttons keeps it
            ' True.
            Return _mouseButtonsDown <> MouseButtonState.None
        End Get
    End Property

    ' === Potential Drag Target Detection ===

    ''' <summary>
    ''' The component that is a potential drag target based on what was under the mouse on mouse-down.
    ''' Type can be: PointF (for independent bend points), Vertex (for vertex dragging), or other component types.
    ''' Used to determine drag state after mouse-move.
    ''' </summary>
    Public PotentialDragTarget As Object = Nothing

    ' === Active Drag State ===

    ''' <summary>
    ''' The type of drag currently in progress (None, Shape, Vertex, or Marquee).
    ''' </summary>
    Public DragMode As DragModeType = DragModeType.None

    ''' <summary>
    ''' The vertex currently being dragged (if DragMode = Vertex).
    ''' </summary>
    Public DraggedVertex As Vertex = Nothing

    ' === Phase State ===
    Public Phase As InteractionPhase = InteractionPhase.Idle
    ''' <summary>
    ''' These sub-phases are reset by ClearAllState, the drawing phase only when Phase was Drawing
    ''' or PlacingIndependentBend.
    ''' </summary>
    Public CurrentDrawingPhase As DrawingPhase = DrawingPhase.WaitingForFirstPoint
    Public CurrentSnapPhase As SnapPhase = SnapPhase.Inactive

    ''' <summary>
    ''' A dictionary storing the original positions of all vertices involved in a marquee drag at the moment the drag started.
    ''' The key is the vertex itself, and the value is its starting World Position (PointF).
    ''' This preserves the snapshot even after the main selection changes during the drag.
    ''' </summary>
    Public MarqueeVertexStartPositions As New Dictionary(Of Vertex, PointF)

    ' === Drag Start State (For Delta Calculations) ===

    ''' <summary>
    ''' The screen point where the mouse was pressed down (used for delta calculations).
    ''' </summary>
    Public MouseDownScreenPoint As Point
    ''' <summary>
    ''' Not reset by the Clear methods below; these keep the last values until set again.
    ''' </summary>
    Public DraggedVertexStartPos As PointF
    Public PanStartPoint As Point

    ' === Selection Rectangle State ===
    Public SelectionRectangleStartPoint As PointF
    ''' <summary>
    ''' Nothing means no marquee is shown.
    ''' </summary>
    Public SelectionRectangle As RectangleF?

    ' === Rendering State ===

    ''' <summary>
    ''' Whether rendering is temporarily suspended (e.g., during transform updates to prevent flickering).
    ''' </summary>
    Public IsRenderingSuspended As Boolean = False

    ''' <summary>
    ''' The current mouse position in world coordinates (updated on every mouse move for tooltips/hover).
    ''' </summary>
    Public CurrentMouseWorldPosition As PointF

    ''' <summary>
    ''' Stores the absolute world position of the last mouse-down event.
    ''' Used for precise drag detection threshold.
    ''' </summary>
    Public AccurateClickWorldPosition As PointF? = Nothing

    ''' <summary>
    ''' Stores the position where an object would be placed if clicked now.
    ''' Accounts for snap and constraint.
    ''' </summary>
    Public ConstrainedPreviewPosition As PointF? = Nothing

    ' === Hover State ===

    ''' <summary>
    ''' The shape currently being hovered over.
    ''' </summary>
    Public HoveredShape As PolylineShape = Nothing

    ''' <summary>
    ''' The index of the vertex/point currently being hovered over.
    ''' </summary>
    Public HoveredPointIndex As Integer = -1

    ''' <summary>
    ''' The segment currently being hovered over.
    ''' </summary>
    Public HoveredSegment As Segment = Nothing

    ''' <summary>
    ''' The vertex currently being hovered over for drag operations.
    ''' </summary>
    Public HoveredVertex As Vertex = Nothing

    ''' <summary>
    ''' The current snap point if snapping is active (null otherwise).
    ''' </summary>
    Public SnapPoint As PointF? = Nothing

    ''' <summary>
    ''' The component currently being hovered over (can be Vertex, Segment, BendPoint, IndependentBendPoint, etc.).
    ''' Used for hover highlighting and component-level interactions.
    ''' </summary>
    Public HoveredComponent As Object = Nothing  ' Component

    ''' <summary>
    ''' The segment that was being hovered when the context menu was opened (stored to avoid changes during menu interaction).
    ''' </summary>
    Public ContextMenuReferenceSegment As Segment = Nothing

    ''' <summary>
    ''' The component that was being hovered when the context menu was opened (stored to avoid changes during menu interaction).
    ''' </summary>
    Public ContextMenuReferenceComponent As Object = Nothing  ' Component

    ''' <summary>
    ''' The component currently selected in the inspector (independent of hover state).
    ''' </summary>
    Public InspectorSelectedComponent As Object = Nothing  ' Component


    ''' <summary>
    ''' The vertex that will be acted upon by a drag (or hover) right now.
    ''' Determined by HitDetection unless a tangent snap overrides it.
    ''' </summary>
    Public ActionableVertex As Vertex = Nothing

    ''' <summary>
    ''' The original position of the snapped item (vertex or segment) before snap.
    ''' Stored when index >= 0 is set for vertices or segments.
    ''' </summary>
    Public SnapTargetOriginalPosition As PointF? = Nothing


    ''' <summary>
    ''' Information about the tangent segment for snapping (when hovering shows tangent segment as snap point).
    ''' Stores start and end points of the snap segment for highlighted drawing.
    ''' </summary>
    Public Structure TangentSnapInfo
        ''' <summary>
        ''' All three points are world coordinates.
        ''' </summary>
        Public StartPoint As PointF       ' Snap segment start
        Public EndPoint As PointF         ' Snap segment end
        Public BendSnapEndPoint As PointF ' Bend that should be highlighted
    End Structure

    ''' <summary>
    ''' When this has a value, ClickManager routes left and right clicks to TangentSnapClickHandler.
    ''' </summary>
    Public TangentSnapData As TangentSnapInfo? = Nothing

    ' === Drawing Mode State - Independent Bend Placement ===

    ''' <summary>
    ''' The start point of the current independent bend line segment (when in independent bend mode).
    ''' </summary>
    Public IndependentBendStartPoint As PointF? = Nothing

    ''' <summary>
    ''' The target vertex for the current independent bend operation.
    ''' </summary>
    Public IndependentBendTargetVertex As Vertex = Nothing

    ''' <summary>
    ''' The direction of the segment when the independent bend target was selected.
    ''' </summary>
    Public IndependentBendTargetSegmentDirection As PointF = PointF.Empty


    ''' <summary>
    ''' Clear all active drag-related state. Called when mouse up or escape is pressed.
    ''' </summary>
    Public Sub ClearDragState()
        ' Phase goes back to Idle only from the drag phases, so a drawing in progress survives a
        ' cancelled drag.
        DragMode = DragModeType.None
        DraggedVertex = Nothing
        MarqueeVertexStartPositions.Clear()
        If Phase = InteractionPhase.DraggingVertex OrElse Phase = InteractionPhase.DraggingGroup Then
            Phase = InteractionPhase.Idle
        End If
    End Sub

    ''' <summary>
    ''' Clear all temporary pan state. Called when mouse up finishes the pan.
    ''' </summary>
    Public Sub ClearPanState()
    End Sub

    ''' <summary>
    ''' Clear ALL mouse-down state. Called when mouse up or escape is pressed.
    ''' </summary>
    Public Sub ClearMouseDownState()
        ' This resets every button flag at once, even if only one button was released.
        _mouseButtonsDown = MouseButtonState.None ' Resets the central flags
        PotentialDragTarget = Nothing
        AccurateClickWorldPosition = Nothing
        ConstrainedPreviewPosition = Nothing
    End Sub

    ''' <summary>
    ''' Only ClearAllState calls this, and it leaves every phase except SelectingMarquee alone.
    ''' </summary>
    Private Sub ClearSelectionRectangle()
        If Phase = InteractionPhase.SelectingMarquee Then
            Phase = InteractionPhase.Idle
        End If
        SelectionRectangle = Nothing
    End Sub

    ''' <summary>
    ''' Clear all temporary hover detected state, flags, and snap info.
    ''' This preserves persistent selection state (drawing state, marquee selection).
    ''' </summary>
    Public Sub ClearHoverState()
        ' InspectorSelectedComponent is not touched, so the inspector selection survives hover
        ' changes.
        HoveredShape = Nothing
        HoveredPointIndex = -1
        HoveredSegment = Nothing
        HoveredVertex = Nothing
        SnapPoint = Nothing
        HoveredComponent = Nothing
        ContextMenuReferenceComponent = Nothing
        ' Clearing this also makes StandardVertexDragHandler stop treating a snap as aimed at
        ' another vertex.
        ActionableVertex = Nothing  ' Clear actionable vertex cache
        SnapTargetOriginalPosition = Nothing
        TangentSnapData = Nothing
    End Sub

    ''' <summary>
    ''' Clear ALL special state variables. This is the ultimate emergency reset function.
    ''' </summary>
    Public Sub ClearAllState()
        ' Order: drag phases are reset first, then marquee, then drawing and bend placement. Any
        ' other phase is left as it was.
        ClearDragState()
        ClearMouseDownState()  ' Use proper centralized clear
        ClearSelectionRectangle()
        ClearHoverState()      ' Include hover state clearing

        ' Reset phase to Idle and drawing/independent bend state
        If Phase = InteractionPhase.Drawing OrElse Phase = InteractionPhase.PlacingIndependentBend Then
            Phase = InteractionPhase.Idle
            CurrentDrawingPhase = DrawingPhase.WaitingForFirstPoint
        End If
        ' The snap phase and the independent bend fields are reset whatever the current phase is.
        CurrentSnapPhase = SnapPhase.Inactive
        IndependentBendStartPoint = Nothing
        IndependentBendTargetVertex = Nothing
        IndependentBendTargetSegmentDirection = PointF.Empty
        AccurateClickWorldPosition = Nothing
        ConstrainedPreviewPosition = Nothing
    End Sub

End Module
