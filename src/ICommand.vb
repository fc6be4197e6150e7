''' <summary>
''' A reversible action; IDragHandler.FinalizeDrag returns one, and UnExecute is the counterpart of
''' Execute.
''' </summary>
Public Interface ICommand
    Sub Execute()
    Sub UnExecute()
End Interface
