' Makes adding a single ClickMeasurement undoable: Execute passes it to AddMeasurement and
' UnExecute passes the same instance to RemoveMeasurement.
Imports LineBendDrawer.MeasurementTool_Core

Public Class CreateMeasurementCommand
    Implements ICommand

    Private ReadOnly _measurement As ClickMeasurement

    Public Sub New(measurement As ClickMeasurement)
        _measurement = measurement
    End Sub

    Public Sub Execute() Implements ICommand.Execute
        AddMeasurement(_measurement)
    End Sub

    Public Sub UnExecute() Implements ICommand.UnExecute
        RemoveMeasurement(_measurement)
    End Sub
End Class
