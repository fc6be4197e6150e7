''' <summary>
''' Receives mouse down, move and up events together with the Form1 on which they occurred.
''' </summary>
Public Interface IMouseInteractionHandler
    Sub HandleMouseDown(form As Form1, e As MouseEventArgs)
    Sub HandleMouseMove(form As Form1, e As MouseEventArgs)
    Sub HandleMouseUp(form As Form1, e As MouseEventArgs)
End Interface
