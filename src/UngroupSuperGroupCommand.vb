Public Class UngroupSuperGroupCommand
    Implements ICommand

    Private ReadOnly _drawingModel As DrawingModel
    Private ReadOnly _groupToUngroup As SuperGroup
    Private ReadOnly _memberShapes As List(Of PolylineShape)

    Public Sub New(drawingModel As DrawingModel, groupToUngroup As SuperGroup)
        _drawingModel = drawingModel
        _groupToUngroup = groupToUngroup
        ' Remember the members so we can de/reselect them correctly.
        _memberShapes = groupToUngroup.MemberShapes.ToList()
    End Sub

    Public Sub Execute() Implements ICommand.Execute
        ' Remove the SuperGroup from the model.
        _drawingModel.RemoveSuperGroup(_groupToUngroup)
        ' Update selection state.
        SelectionManager.DeselectSuperGroup(_groupToUngroup)
        ' Visually select the now-individual shapes.
        For Each shape In _memberShapes
            ' Execute and undo toggle the same shapes. They stay symmetric only if the
            ' selection is not changed in between.
            SelectionManager.ToggleIndividualShape(shape)
        Next
    End Sub

    Public Sub UnExecute() Implements ICommand.UnExecute
        ' Re-add the SuperGroup to the model.
        _drawingModel.AddSuperGroup(_groupToUngroup)
        ' Visually deselect the individual shapes.
        For Each shape In _memberShapes
            SelectionManager.ToggleIndividualShape(shape)
        Next
        ' Select the SuperGroup again.
        SelectionManager.SelectSuperGroup(_groupToUngroup)
    End Sub
End Class
