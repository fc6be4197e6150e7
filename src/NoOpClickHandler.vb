''' <summary>
''' An IClickHandler that performs no action. It is used for interaction contexts
''' (like the View Modes) that explicitly disable mouse clicks.
''' </summary>
Public Class NoOpClickHandler
    Implements IClickHandler
    ''' <summary>
    ''' The empty bodies let a context take a click handler with no click effect.
    ''' </summary>
    Public Sub HandleLeftClick(form As Form1) Implements IClickHandler.HandleLeftClick
    End Sub

    Public Sub HandleRightClick(form As Form1) Implements IClickHandler.HandleRightClick
    End Sub
End Class
