Public Module DragInitiationHandler

    ''' <summary>
    ''' Screen pixels, compared against each axis separately.
    ''' </summary>
    Private Const DRAG_THRESHOLD As Integer = 5 ' Pixels threshold to initiate drag

    ''' <summary>
    ''' Captures the current hovered vertex as the potential drag target on MouseDown.
    ''' </summary>
    Public Sub CapturePotentialDragTarget(form As Form1) ' Pass form if needed, currently not used
        ' Capture PotentialDragTarget (used for Vertex Drag)
        InteractionState.PotentialDragTarget = Nothing
        ' Cleared first, so a press away from any vertex never reuses a stale target.
        If InteractionState.HoveredVertex IsNot Nothing Then
            InteractionState.PotentialDragTarget = InteractionState.HoveredVertex
        End If
    End Sub

    ''' <summary>
    ''' Checks if the mouse has moved beyond the threshold to initiate a Vertex drag.
    ''' </summary>
    Public Sub CheckAndInitiateDrag(form As Form1, e As MouseEventArgs)
        ' Do not drag in shift snap mode - this is for vertex dragging only
        If DrawingStateManager.CurrentMode = DrawingMode.ShiftSnap Then Return

        ' Conditions: Idle state, Left button down, Potential target set
        If InteractionState.DragMode = DragModeType.None AndAlso
               InteractionState.MouseButtonsDown = MouseButtonState.Left AndAlso
               TypeOf InteractionState.PotentialDragTarget Is Vertex Then
            If HasMouseMovedBeyondThreshold(e.Location) Then
                DragManager.InitializeDrag(form) ' Initiate the vertex drag via DragManager
            End If
        End If
    End Sub

    ''' <summary>
    ''' Helper function to determine if the mouse has moved beyond the DRAG_THRESHOLD.
    ''' </summary>
    Private Function HasMouseMovedBeyondThreshold(currentLocation As Point) As Boolean
        ' The check is per axis, not by distance. A 4-pixel move on both axes (about 5.7 px
        ' diagonally) does not start a drag; 6 pixels on one axis does. Exactly 5 does not.
        Return (Math.Abs(currentLocation.X - InteractionState.MouseDownScreenPoint.X) > DRAG_THRESHOLD OrElse
                Math.Abs(currentLocation.Y - InteractionState.MouseDownScreenPoint.Y) > DRAG_THRESHOLD)
    End Function
End Module
