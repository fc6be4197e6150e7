''' <summary>
''' Renames a shape template and saves the library after each change; the constructor reads the name
''' before the rename, and UnExecute writes it back.
''' </summary>
Public Class RenameTemplateCommand
    Implements ICommand

    Private ReadOnly _templateToRename As ShapeTemplate
    Private ReadOnly _newName As String
    Private ReadOnly _originalName As String

    Public Sub New(templateToRename As ShapeTemplate, newName As String)
        _templateToRename = templateToRename
        _newName = newName
        _originalName = templateToRename.Name
    End Sub

    Public Sub Execute() Implements ICommand.Execute
        _templateToRename.Name = _newName
        ShapeLibraryManager.SaveTemplates()
    End Sub

    Public Sub UnExecute() Implements ICommand.UnExecute
        _templateToRename.Name = _originalName
        ShapeLibraryManager.SaveTemplates()
    End Sub
End Class
