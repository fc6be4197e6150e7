''' <summary>
''' Undoable move of a category under a new parent. An empty parent path stands for the root.
''' </summary>
Public Class MoveCategoryCommand
    Implements ICommand

    Private ReadOnly _sourcePath As String
    Private ReadOnly _targetParentPath As String
    ''' <summary>
    ''' Supplied by the caller, not read from the library, so undo moves the category to
    ''' whatever parent is passed here.
    ''' </summary>
    Private ReadOnly _originalParentPath As String

    ''' <summary>
    ''' Initializes a new instance of the MoveCategoryCommand class.
    ''' </summary>
    ''' <param name="sourcePath">The full path of the category to be moved.</param>
    ''' <param name="newParentPath">The full path of the new parent category. Use String.Empty for the root.</param>
    ''' <param name="originalParentPath">The original parent path, required for undo. Use String.Empty for the root.</param>
    Public Sub New(sourcePath As String, newParentPath As String, originalParentPath As String)
        _sourcePath = sourcePath
        _targetParentPath = newParentPath
        _originalParentPath = originalParentPath
    End Sub

    Public Sub Execute() Implements ICommand.Execute
        ShapeLibraryManager.MoveCategory(_sourcePath, _targetParentPath)
    End Sub

    Public Sub UnExecute() Implements ICommand.UnExecute
        ' After the move the category lives at new parent/leaf; "All/leaf" normalises to "leaf".
        ShapeLibraryManager.MoveCategory(_targetParentPath & ShapeLibraryManager.CategoryPathSeparator & _sourcePath.Split("/"c).Last(), _originalParentPath)
    End Sub
End Class
