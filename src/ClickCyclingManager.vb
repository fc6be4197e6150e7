''' <summary>
''' State of click cycling between overlapping items.
''' </summary>
Public Module ClickCyclingManager

    ''' <summary>
    ''' Passed to ShapeLibraryControl.ClearFocus when focus returns to the canvas; Nothing while no
    ''' cycle is in progress.
    ''' </summary>
    Public Property CurrentState As Object

End Module
