''' <summary>
''' An IClickHandler implementation for the IndependentBend interaction context.
''' Its primary function is to abort an in-progress independent bend drawing operation.
''' </summary>
Public Class IndependentBendClickHandler
    Implements IClickHandler

    ''' <summary>
    ''' This resets independent-bend drawing state, hover and snapping to idle, then notifies the
    ''' user and repaints. Both buttons abort the same way and differ only in their message.
    ''' </summary>
    Private Sub RevertToIdle(form As Form1, notificationText As String)
        InteractionState.Phase = InteractionPhase.Idle
        InteractionState.CurrentDrawingPhase = DrawingPhase.WaitingForFirstPoint
        InteractionState.IndependentBendStartPoint = Nothing
        InteractionState.IndependentBendTargetVertex = Nothing
        InteractionState.IndependentBendTargetSegmentDirection = Nothing

        InteractionState.ClearHoverState()
        InteractionState.CurrentSnapPhase = SnapPhase.Inactive

        form.ShowNotification(notificationText, NotificationType.Info)
        form.CanvasControl1.Panel.Invalidate()
    End Sub

    Public Sub HandleLeftClick(form As Form1) Implements IClickHandler.HandleLeftClick
        RevertToIdle(form, InteractionLogic.Messages.IndependentBend_AbortedFirstPoint())
    End Sub

    Public Sub HandleRightClick(form As Form1) Implements IClickHandler.HandleRightClick
        RevertToIdle(form, InteractionLogic.Messages.IndependentBend_AbortedByRightClick())
    End Sub

End Class
