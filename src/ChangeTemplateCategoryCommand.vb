''' <summary>
''' Undoable change of one template's category path. The previous path is read at construction,
''' so build the command before anything else edits the category.
''' </summary>
Public Class ChangeTemplateCategoryCommand
    Implements ICommand

    Private ReadOnly _templateToChange As ShapeTemplate
    Private ReadOnly _newCategory As String
    Private ReadOnly _originalCategory As String

    Public Sub New(templateToChange As ShapeTemplate, newCategory As String)
        _templateToChange = templateToChange
        _newCategory = newCategory
        _originalCategory = templateToChange.Category ' Store the category before it changes
    End Sub

    Public Sub Execute() Implements ICommand.Execute
        ' Direct model manipulation. Do NOT refresh UI here.
        _templateToChange.Category = _newCategory

        ' Fire "model changed" event
        ShapeLibraryManager.NotifyModelChanged()
    End Sub

    Public Sub UnExecute() Implements ICommand.UnExecute
        ' Restores the path captured at construction.
        _templateToChange.Category = _originalCategory

        ' Fire "model changed" event
        ShapeLibraryManager.NotifyModelChanged()
    End Sub
End Class
