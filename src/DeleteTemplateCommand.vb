''' <summary>
''' Deletes one library template with undo: Execute removes it from ShapeLibraryManager by Id, and
''' UnExecute adds back the same template object it kept.
''' </summary>
Public Class DeleteTemplateCommand
    Implements ICommand

    Private ReadOnly _templateToDelete As ShapeTemplate

    Public Sub New(templateToDelete As ShapeTemplate)
        _templateToDelete = templateToDelete
    End Sub

    Public Sub Execute() Implements ICommand.Execute
        ShapeLibraryManager.RemoveTemplate(_templateToDelete.Id)
    End Sub

    Public Sub UnExecute() Implements ICommand.UnExecute
        ' Re-add the template to the library.
        ShapeLibraryManager.AddTemplate(_templateToDelete)
    End Sub
End Class
