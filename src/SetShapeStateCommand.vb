''' <summary>
''' A command to set the state of a multi-state shape (like a PolylineShape).
''' </summary>
Public Class SetShapeStateCommand
    Implements ICommand

    Private ReadOnly _targetShape As PolylineShape
    Private ReadOnly _newState As ShapeState
    Private ReadOnly _oldState As ShapeState

    Public Sub New(targetShape As PolylineShape, newState As ShapeState)
        _targetShape = targetShape
        _newState = newState
        ' The old state is read at construction, so undo restores the state from that moment even
        ' if it changed before Execute.
        _oldState = targetShape.State
    End Sub

    Public Sub Execute() Implements ICommand.Execute
        _targetShape.State = _newState
    End Sub

    Public Sub UnExecute() Implements ICommand.UnExecute
        _targetShape.State = _oldState
    End Sub
End Class
