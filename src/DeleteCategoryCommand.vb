''' <summary>
''' A self-contained command that handles deleting a category and all
''' of its contents, including subcategories. It stores the complete state (including
''' child paths) so that it can be undone.
''' </summary>
Public Class DeleteCategoryCommand
    Implements ICommand

    Private ReadOnly _categoryName As String
    ''' <summary>
    ''' Filled only on the first Execute and kept for redo, so each entry holds the path as it
    ''' stood before any delete ran.
    ''' </summary>
    Private ReadOnly _movedTemplatesInfo As New List(Of Tuple(Of Guid, String)) ' Stores Template ID and its ORIGINAL path

    Public Sub New(categoryName As String)
        _categoryName = categoryName
    End Sub

    Public Sub Execute() Implements ICommand.Execute
        ' --- First-Run Logic: Gather ALL state before any changes are made ---
        ' This gathers the full, original path of every template being deleted,
        ' which is essential for a correct "undo" on nested categories.
        If _movedTemplatesInfo.Count = 0 Then
            For Each template In ShapeLibraryManager.AllTemplates
                ' Matches the category itself or any path beneath it, ignoring case. The
                ' separator suffix keeps a sibling such as "Tools2" from matching "Tools".
                If template.Category.Equals(_categoryName, StringComparison.OrdinalIgnoreCase) OrElse
               template.Category.StartsWith(_categoryName & Get_PATH_SEPARATOR_Message(), StringComparison.OrdinalIgnoreCase) Then
                    _movedTemplatesInfo.Add(Tuple.Create(template.Id, template.Category))
                End If
            Next
        End If

        ' The manager performs the whole delete operation.
        ShapeLibraryManager.DeleteCategory(_categoryName)
    End Sub

    Public Sub UnExecute() Implements ICommand.UnExecute
        ' To undo, we simply restore the original category path for every
        ' template that was affected, which implicitly re-creates the category structure.
        For Each info In _movedTemplatesInfo
            ' Templates are looked up by Id, so one that is no longer in the library is
            ' skipped rather than restored.
            Dim templateToRestore = ShapeLibraryManager.AllTemplates.FirstOrDefault(Function(t) t.Id = info.Item1)
            If templateToRestore IsNot Nothing Then
                templateToRestore.Category = info.Item2
            End If
        Next

        ' Fire "model changed" event to notify the UI
        ShapeLibraryManager.NotifyModelChanged()
    End Sub
End Class
