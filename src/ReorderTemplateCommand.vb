''' <summary>
''' Moves a template, found by its Guid, to a new index in the shape library, and moves it back to
''' the index given at construction on undo.
''' </summary>
Public Class ReorderTemplateCommand
    Implements ICommand

    Private ReadOnly _templateId As Guid
    Private ReadOnly _originalIndex As Integer
    Private ReadOnly _newIndex As Integer

    Public Sub New(templateId As Guid, originalIndex As Integer, newIndex As Integer)
        _templateId = templateId
        _originalIndex = originalIndex
        _newIndex = newIndex
    End Sub

    Public Sub Execute() Implements ICommand.Execute
        ShapeLibraryManager.ReorderTemplate(_templateId, _newIndex)
    End Sub

    Public Sub UnExecute() Implements ICommand.UnExecute
        ShapeLibraryManager.ReorderTemplate(_templateId, _originalIndex)
    End Sub
End Class
