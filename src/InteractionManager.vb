''' <summary>
''' Passes the drawing panel's mouse events and the form's key events straight on to
''' MouseEventManager and KeyboardManager, and offers vertex lookup, resume checks, hover updates
''' and status text for a form. It keeps no state of its own.
''' </summary>
Public Module InteractionManager


    Public Sub Handle_DrawingPanel_MouseDown(form As Form1, e As MouseEventArgs)
        MouseEventManager.Handle_DrawingPanel_MouseDown(form, e)
    End Sub

    Public Sub Handle_DrawingPanel_MouseMove(form As Form1, e As MouseEventArgs)
        MouseEventManager.Handle_DrawingPanel_MouseMove(form, e)
    End Sub

    Public Sub Handle_DrawingPanel_MouseUp(form As Form1, e As MouseEventArgs)
        MouseEventManager.Handle_DrawingPanel_MouseUp(form, e)
    End Sub

    Public Sub Handle_Form_KeyDown(form As Form1, e As KeyEventArgs)
        KeyboardManager.Handle_Form_KeyDown(form, e)
    End Sub

    Public Sub Handle_Form_KeyUp(form As Form1, e As KeyEventArgs)
        KeyboardManager.Handle_Form_KeyUp(form, e)
    End Sub

    ''' <summary>
    ''' Only the form's drawing model reaches HitDetection; worldPoint is not passed on.
    ''' </summary>
    Public Function FindVertexAtPoint(form As Form1, worldPoint As PointF) As Vertex
        Return HitDetection.FindVertexAtPoint(form.DrawingModel)
    End Function

    Public Function CanResumeFrom(form As Form1, vertex As Vertex) As Boolean
        Return HitDetection.CanResumeFrom(form.DrawingModel, vertex)
    End Function

    ''' <summary>
    ''' Nothing goes to HitDetection as the second argument.
    ''' </summary>
    Public Sub UpdateHoverState(form As Form1)
        HitDetection.UpdateHoverState(form.DrawingModel, Nothing)
    End Sub

    ''' <summary>
    ''' The text comes from the shared MouseNotifications instance, so vertexUnderMouse does not
    ''' change it.
    ''' </summary>
    Public Function GetStatusText(form As Form1, vertexUnderMouse As Vertex) As String
        Return MouseNotifications.Instance.StatusText
    End Function
End Module
