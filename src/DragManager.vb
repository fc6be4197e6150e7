Imports System.Drawing
Imports System.Linq
Imports System.Windows.Forms

''' <summary>
''' Manages the polymorphic drag state for the application.
''' This module holds the active IDragHandler and provides a clean interface
''' for the InputManager to delegate drag operations.
''' </summary>
Public Module DragManager

    ' The single, private, active drag handler for the entire application
    Private _activeDragHandler As IDragHandler = Nothing

    ''' <summary>
    ''' Gets whether the active drag handler provides custom preview rendering.
    ''' Used by RenderPipeline to avoid drawing the standard shape preview during special drag operations.
    ''' </summary>
    Public ReadOnly Property IsSpecialPreviewActive As Boolean
        Get
            ' TypeOf also matches subclasses, so a handler derived from either type also
            ' suppresses the standard preview.
            Return TypeOf _activeDragHandler Is RotationDragHandler OrElse
                   TypeOf _activeDragHandler Is AnchorDragHandler
        End Get
    End Property

    ''' <summary>
    ''' Gets the currently active drag handler (external read access)
    ''' </summary>
    ''' <returns>The active IDragHandler, or Nothing if no drag is active</returns>
    Public Function GetActiveDragHandler() As IDragHandler
        Return _activeDragHandler
    End Function


    ''' <summary>
    ''' Called by InputManager.MouseDown. Analyzes what was clicked and
    ''' creates the appropriate IDragHandler.
    ''' </summary>
    Public Sub InitializeDrag(form As Form1)
        ' When there is no target, the method returns before the clear below, so any existing
        ' handler is kept.
        Dim target As Object = InteractionState.PotentialDragTarget

        ' If nothing was clicked, don't create a handler
        If target Is Nothing Then Return

        ' Clear any existing handler before creating a new one
        _activeDragHandler = Nothing

        ' Determine which handler to create (NEW CONTRACT: selection context)
        If TypeOf target Is String Then
            ' This is a manipulator handle (center, first_point, etc.)
            Dim handleName = CStr(target)

            ' Gather the *current* requests from SelectionManager
            Dim currentShapes = SelectionManager.AllSelectedShapes

            ' Pass these snapshots (as parameters) to the handlers
            Select Case handleName
                ' Handle names must match the strings placed in PotentialDragTarget. An unmatched
                ' name leaves no handler, and the timer is not started.
                Case "anchor_point"
                    ' With an empty selection, no handler is created and DragMode stays unchanged.
                    If currentShapes.Any() OrElse SelectionManager.HasGeometricSelection Then
                        ' Check for Alt+Click on anchor to drag entire selected group
                        If (Control.ModifierKeys And Keys.Alt) = Keys.Alt Then
                            ' Alt + anchor drag = Drag entire selected group using virtual move
                            _activeDragHandler = New AnchorDragHandler(currentShapes, InteractionState.CurrentMouseWorldPosition, form.DrawingModel)
                        ElseIf SelectionManager.HasGeometricSelection Then
                            ' Alt is tested first, so Alt on the anchor ignores a geometric
                            ' selection.
                            _activeDragHandler = New GeometricMoveDragHandler(SelectionManager.CurrentGeometricSelection, InteractionState.CurrentMouseWorldPosition, form.DrawingModel)
                        Else
                            _activeDragHandler = New GroupDragHandler(currentShapes, InteractionState.CurrentMouseWorldPosition, form.DrawingModel)
                        End If
                        ' All three handlers set Group rather than a vertex mode, so
                        ' DynamicStatusText falls back to mode text during these drags.
                        InteractionState.DragMode = DragModeType.Group ' Set drag mode for consistency
                    End If
                Case "rotation_point", ""
                    If currentShapes.Any() Then
                        _activeDragHandler = New RotationDragHandler(currentShapes, InteractionState.CurrentMouseWorldPosition, form.DrawingModel)
                        InteractionState.DragMode = DragModeType.Group ' Set drag mode for consistency
                    End If
                Case "first_point", "rightmost_point", "bottom_point", ""
                    If currentShapes.Any() Then
                        _activeDragHandler = New ScaleDragHandler(currentShapes, InteractionState.CurrentMouseWorldPosition, form.DrawingModel)
                        InteractionState.DragMode = DragModeType.Group ' Set drag mode for consistency
                    End If
            End Select

        ElseIf TypeOf target Is Vertex Then
            ' Start dragging a single vertex leader (using immediate-drag)
            _activeDragHandler = CreateVertexDragHandler(DirectCast(target, Vertex), form.DrawingModel)
            ' Vertex_Standard is set even when the factory returns a bend or geometric rigid
            ' handler.
            InteractionState.DragMode = DragModeType.Vertex_Standard

        End If

        If _activeDragHandler IsNot Nothing Then
            ' The timer runs only while a handler exists; HandleDragEnd stops it.
            form.MovementTimer.Start()
        End If
    End Sub

    ''' <summary>
    ''' Called by InputManager.MouseMove. Commands the active handler to move.
    ''' </summary>
    Public Sub HandleDragMove(form As Form1)
        ' This does nothing when no drag is active.
        _activeDragHandler?.HandleDragMove(form, InteractionState.CurrentMouseWorldPosition)
    End Sub

    ''' <summary>
    ''' Called by InputManager.MouseUp. Finalizes the drag, gets a command,
    ''' and cleans up the handler and state.
    ''' </summary>
    Public Sub HandleDragEnd(form As Form1)
        ' The timer is stopped before finalizing, so no tick runs against a handler that is being
        ' finished.
        form.MovementTimer.Stop()

        If _activeDragHandler IsNot Nothing Then
            Dim command = _activeDragHandler.FinalizeDrag(form, InteractionState.CurrentMouseWorldPosition)
            ' A Nothing command means nothing is pushed to undo; the state is still cleared below.
            If command IsNot Nothing Then
                UndoManager.RegisterAndExecute(command)
            End If
        End If

        ' This might be a redundant call to ClearDragState if FinalizeDrag calls it,
        ' but it's good to be safe.
        ClearDragState()
        ' The command's own refresh ran while the handler was still active, so a rotation left the
        ' handles turned about the old bounds.
        selectionpivot.UpdateSelectionPivot(form)
    End Sub

    ''' <summary>
    ''' Commands the active drag handler to render its preview (pure behavioral polymorphism).
    ''' No type checking - handlers decide what to draw internally.
    ''' </summary>
    ''' <param name="ctx">The rendering context</param>
    ''' <param name="form">The main form for accessing initial state during special handler renders</param>
    Public Sub RenderDragPreview(ctx As RenderContext, form As Form1)
        _activeDragHandler?.RenderPreview(ctx, form)
    End Sub

    ''' <summary>
    ''' Factory method that creates the correct IDragHandler for a given vertex.
    ''' This keeps the drag handler creation logic well-structured and maintainable.
    ''' </summary>
    Private Function CreateVertexDragHandler(vertex As Vertex, drawingModel As DrawingModel) As IDragHandler
        ' A bend handle of a marquee-selected vertex drags the selection, as the vertex does.
        Dim owner As Vertex = If(vertex.IsBendConnection, vertex.BendConnectionParent, vertex)
        If SelectionManager.HasGeometricSelection AndAlso SelectionManager.IsVertexInGeometricSelection(owner) Then
            ' GEOMETRIC RIGID DRAG SETUP: Geometric selection with clicked vertex -> rigid drag
            Return New GeometricRigidDragHandler(owner, SelectionManager.CurrentGeometricSelection, drawingModel)
        ElseIf vertex.IsBendConnection Then
            Select Case vertex.BendConnectionType
                Case BendConnectionType.TangentStart, BendConnectionType.TangentEnd
                    ' Start dragging a bend tangent handle
                    Return New BendTangentDragHandler(vertex, drawingModel)
                Case BendConnectionType.MidHandle
                    ' Start dragging a bend bulge handle
                    Return New BendBulgeDragHandler(vertex, drawingModel)
                ' For other bend types, the drag moves BendConnectionParent, not the clicked
                ' vertex.
                Case Else
                    ' Default fallback to standard handler
                    Return New StandardVertexDragHandler(vertex.BendConnectionParent, InteractionState.CurrentMouseWorldPosition, drawingModel)
            End Select
        Else
            ' Standard vertex drag (String-Theory architecture)
            Return New StandardVertexDragHandler(vertex, InteractionState.CurrentMouseWorldPosition, drawingModel)
        End If
    End Function

    ''' <summary>
    ''' Clears the active drag handler.
    ''' </summary>
    Private Sub ClearDragState()
        ' The state in InteractionState is cleared too, which lets UpdateDrawingMode recompute the
        ' mode again.
        _activeDragHandler = Nothing

        InteractionState.ClearDragState()
    End Sub

    ''' <summary>
    ''' Clears the active drag handler and the drag state on request from other modules.
    ''' </summary>
    Friend Sub ForceClearDragState()
        ClearDragState()
    End Sub


    ''' <summary>
    ''' Starts an immediate drag operation on a vertex.
    ''' Used by detach operations to place a vertex immediately under the mouse cursor.
    ''' This bypasses normal InputManager.MouseDown processing to ensure immediate response.
    ''' </summary>
    ''' <param name="form">The main form for drag timer and canvas access</param>
    ''' <param name="vertexToDrag">The vertex to start dragging</param>
    ''' <param name="startWorldPos">The world position where the drag should start</param>
    Public Sub StartImmediateDrag(form As Form1, vertexToDrag As Vertex, startWorldPos As PointF)
        ' A Nothing vertex returns before any state or timer changes.
        If vertexToDrag Is Nothing Then Return

        ' Set the current mouse position to the start position
        InteractionState.CurrentMouseWorldPosition = startWorldPos

        ' Create and initialize the drag handler for this vertex
        _activeDragHandler = New StandardVertexDragHandler(vertexToDrag, startWorldPos, form.DrawingModel)
        ' This always uses the standard handler, with no bend or geometric-selection check as in
        ' CreateVertexDragHandler. Setting DragMode freezes the drawing mode until the drag ends.
        InteractionState.DragMode = DragModeType.Vertex_Standard

        ' Start the drag timer
        form.MovementTimer.Start()

        ' Request immediate redraw
        form.CanvasControl1.RequestRedraw()
    End Sub


End Module
