Public Class CreateSuperGroupCommand
    Implements ICommand

    Private ReadOnly _drawingModel As DrawingModel
    Private ReadOnly _shapesToGroup As List(Of PolylineShape)
    Private _createdSuperGroup As SuperGroup
    Private ReadOnly _originalParentGroups As New List(Of SuperGroup)

    Public Sub New(drawingModel As DrawingModel, shapesToGroup As List(Of PolylineShape))
        _drawingModel = drawingModel
        _shapesToGroup = shapesToGroup.ToList()
    End Sub

    ''' <summary>
    ''' On the first run every existing group holding one of the shapes is removed, then one new
    ''' group is built over all the shapes. On redo the same new group instance is re-added.
    ''' </summary>
    Public Sub Execute() Implements ICommand.Execute
        ' --- First-Run Logic (only runs once) ---
        If _createdSuperGroup Is Nothing Then
            ' Step 1: Find and remember all SuperGroups that will be affected/destroyed.
            For Each shape In _shapesToGroup
                Dim parentGroup = _drawingModel.FindSuperGroupContainingShape(shape)
                ' Several shapes can share one group. The check keeps each group once, so it
                ' is removed and restored only once.
                If parentGroup IsNot Nothing AndAlso Not _originalParentGroups.Contains(parentGroup) Then
                    _originalParentGroups.Add(parentGroup)
                End If
            Next

            ' Step 2: Remove the old groups from the model.
            For Each group In _originalParentGroups
                _drawingModel.RemoveSuperGroup(group)
            Next

            ' Step 3: Create the new SuperGroup and remember it.
            _createdSuperGroup = _drawingModel.CreateSuperGroup(_shapesToGroup)
        Else
            ' If we've already run once, remove the old groups that undo restored and re-add the
            ' SuperGroup we created before.
            For Each group In _originalParentGroups
                _drawingModel.RemoveSuperGroup(group)
            Next
            _drawingModel.AddSuperGroup(_createdSuperGroup)
        End If

        ' --- Common Execute Logic ---
        ' Visually deselect the now-merged individual shapes
        For Each shape In _shapesToGroup
            ' Toggling is meant to deselect here, so each shape should be individually
            ' selected when the command runs.
            SelectionManager.ToggleIndividualShape(shape)
        Next

        ' Deselect parents, select new SuperGroup
        For Each group In _originalParentGroups
            SelectionManager.DeselectSuperGroup(group)
        Next
        SelectionManager.SelectSuperGroup(_createdSuperGroup)
    End Sub

    Public Sub UnExecute() Implements ICommand.UnExecute
        ' 1. Remove the new SuperGroup from the model
        _drawingModel.RemoveSuperGroup(_createdSuperGroup)

        ' 2. Re-add the original groups back to the model
        For Each group In _originalParentGroups
            _drawingModel.AddSuperGroup(group)
        Next

        ' 3. Update the UI selection state
        ' Deselect the new group
        SelectionManager.DeselectSuperGroup(_createdSuperGroup)

        ' Select the individual shapes that were released from their parents
        For Each shape In _shapesToGroup
            ' Only shapes that none of the restored groups contain are toggled back. Members
            ' of a restored group show as selected through that group.
            If _originalParentGroups.All(Function(g) Not g.MemberShapes.Contains(shape)) Then
                SelectionManager.ToggleIndividualShape(shape)
            End If
        Next

        ' Reselect the original parent groups
        For Each group In _originalParentGroups
            SelectionManager.SelectSuperGroup(group)
        Next
    End Sub
End Class
