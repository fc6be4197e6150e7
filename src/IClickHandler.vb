''' <summary>
''' Acts on left and right clicks, receiving the Form1 on which they occurred.
''' </summary>
Public Interface IClickHandler
    Sub HandleLeftClick(form As Form1)
    Sub HandleRightClick(form As Form1)
End Interface
