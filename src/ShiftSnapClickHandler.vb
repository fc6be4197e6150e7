''' <summary>
''' Shift+click snaps to an existing vertex: it either resumes an open shape or adds the vertex
''' itself to the active line.
''' </summary>
Public Class ShiftSnapClickHandler
    Implements IClickHandler

    Public Sub HandleLeftClick(form As Form1) Implements IClickHandler.HandleLeftClick
        Dim snapTarget As Vertex = InteractionState.ActionableVertex
        If snapTarget IsNot Nothing Then
            ' --- Check for resume drawing scenario ---
            Dim parentShape = snapTarget.FindParentShape()
            ' Resuming needs the idle state and an endpoint of an open shape. Any other case,
            ' including a closed shape or a middle vertex, adds the vertex.
            If InteractionState.Phase = InteractionPhase.Idle AndAlso parentShape IsNot Nothing AndAlso
               Not parentShape.IsClosed AndAlso parentShape.IsEndpoint(snapTarget) Then

                ' User is snapping to an existing open shape - resume drawing from this endpoint
                UndoManager.RegisterAndExecute(New ResumeDrawingCommand(form.DrawingModel, parentShape, snapTarget))
            Else
                ' Standard behavior: snap and start a new line
                Dim vertexToAdd As Vertex

                ' Both branches add the same vertex and create no bend. Only the idle branch
                ' switches into drawing.
                If InteractionState.Phase = InteractionPhase.Drawing Then
                    ' Currently drawing: just add the vertex without creating a bend
                    vertexToAdd = snapTarget
                Else
                    ' First click in idle mode: start line normally without bend
                    vertexToAdd = snapTarget
                    InteractionState.Phase = InteractionPhase.Drawing
                    InteractionState.CurrentDrawingPhase = DrawingPhase.PlacingLineEnd
                End If

                UndoManager.RegisterAndExecute(New AddVertexToActiveLineCommand(form.DrawingModel, vertexToAdd))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Delegates to the normal handler so a right click behaves the same with or without Shift.
    ''' </summary>
    Public Sub HandleRightClick(form As Form1) Implements IClickHandler.HandleRightClick
        ' For simplicity, let's have SHIFT+Right-Click do the same as a normal Right-Click.
        ' It will end the drawing or show the creation menu.
        Dim clickHandler As New NormalDrawClickHandler()
        clickHandler.HandleRightClick(form)
    End Sub

End Class
