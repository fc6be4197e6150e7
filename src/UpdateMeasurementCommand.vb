''' <summary>
''' Applies a measurement edit as an undoable step. Execute writes the after-snapshot and UnExecute
''' writes the before-snapshot through MeasurementTool_Core.UpdateMeasurement, each keyed by its own
''' snapshot's Id, so undo and redo reach the same entry only when both Ids match.
''' </summary>
Public Class UpdateMeasurementCommand
    Implements ICommand

    Private ReadOnly _stateBefore As MeasurementTool_Core.ClickMeasurement
    Private ReadOnly _stateAfter As MeasurementTool_Core.ClickMeasurement

    Public Sub New(stateBefore As MeasurementTool_Core.ClickMeasurement, stateAfter As MeasurementTool_Core.ClickMeasurement)
        _stateBefore = stateBefore
        _stateAfter = stateAfter
    End Sub

    Public Sub Execute() Implements ICommand.Execute
        MeasurementTool_Core.UpdateMeasurement(_stateAfter.Id, _stateAfter)
    End Sub

    Public Sub UnExecute() Implements ICommand.UnExecute
        MeasurementTool_Core.UpdateMeasurement(_stateBefore.Id, _stateBefore)
    End Sub
End Class
