''' <summary>
''' Renames a shape-library category through ShapeLibraryManager, and undoes it by renaming the new
''' name back to the old one.
''' </summary>
Public Class RenameCategoryCommand
    Implements ICommand

    Private ReadOnly _oldName As String
    Private ReadOnly _newName As String

    Public Sub New(oldName As String, newName As String)
        _oldName = oldName
        _newName = newName
    End Sub

    Public Sub Execute() Implements ICommand.Execute
        ShapeLibraryManager.RenameCategory(_oldName, _newName)
    End Sub

    Public Sub UnExecute() Implements ICommand.UnExecute
        ShapeLibraryManager.RenameCategory(_newName, _oldName)
    End Sub
End Class
