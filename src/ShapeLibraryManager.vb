Imports System.IO
Imports System.Runtime.Serialization

''' <summary>
''' The shape library: the templates in library order (kept as the user arranges them, never
''' sorted), the categories, and the file they persist in. Category paths use "/" and compare
''' ignoring case. The root (Loc.All) is no category, and General (Loc.NoneCategory) always
''' exists. Every change is saved at once and raises LibraryChanged.
''' </summary>
Public Module ShapeLibraryManager
    Public Const CategoryPathSeparator As String = "/"

    ''' <summary>
    ''' One node of the category tree built by GetCategoryHierarchy. The root has
    ''' Name = FullPath = Loc.All.
    ''' </summary>
    Public Class CategoryNode
        ''' <summary>Last path segment, shown as the node text.</summary>
        Public Property Name As String
        Public Property FullPath As String
        Public Property Children As New List(Of CategoryNode)
    End Class

    ''' <summary>
    ''' The content of the library file. Categories holds the categories created empty, which no
    ''' template path would otherwise keep.
    ''' </summary>
    <DataContract>
    Private Class LibraryFile
        <DataMember> Public Templates As New List(Of ShapeTemplate)
        <DataMember> Public Categories As New List(Of String)
    End Class

    ''' <summary>
    ''' Raised after every change, including those made by undo and redo, so the panel rebuilds.
    ''' </summary>
    Public Event LibraryChanged As EventHandler

    Private _filePath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "LineBendDrawer", "ShapeLibrary.xml")
    Private ReadOnly _serializer As New DataContractSerializer(GetType(LibraryFile))
    Private _library As LibraryFile

    ''' <summary>
    ''' Loads the file on first use; a missing file gives an empty library.
    ''' </summary>
    Private ReadOnly Property Library As LibraryFile
        Get
            If _library Is Nothing Then
                If File.Exists(_filePath) Then
                    Using stream = File.OpenRead(_filePath)
                        _library = DirectCast(_serializer.ReadObject(stream), LibraryFile)
                    End Using
                Else
                    _library = New LibraryFile()
                End If
            End If
            Return _library
        End Get
    End Property

    ''' <summary>
    ''' The templates in library order. Callers edit the templates in it, then call
    ''' NotifyModelChanged or SaveTemplates.
    ''' </summary>
    Public ReadOnly Property AllTemplates As IReadOnlyList(Of ShapeTemplate)
        Get
            Return Library.Templates.AsReadOnly()
        End Get
    End Property

    Public Sub AddTemplate(template As ShapeTemplate)
        Library.Templates.Add(template)
        NotifyModelChanged()
    End Sub

    Public Sub RemoveTemplate(id As Guid)
        Library.Templates.RemoveAll(Function(t) t.Id = id)
        NotifyModelChanged()
    End Sub

    ''' <summary>
    ''' Moves the template so that it ends at newIndex (clamped to the list). Because the index is
    ''' the final one, moving back to the old index undoes the move exactly.
    ''' </summary>
    Public Sub ReorderTemplate(id As Guid, newIndex As Integer)
        Dim template = Library.Templates.Find(Function(t) t.Id = id)
        If template Is Nothing Then Return
        Library.Templates.Remove(template)
        Library.Templates.Insert(Math.Max(0, Math.Min(newIndex, Library.Templates.Count)), template)
        NotifyModelChanged()
    End Sub

    ''' <summary>
    ''' Writes the library file, then raises LibraryChanged. A failed write is reported and
    ''' leaves the library in memory as it is.
    ''' </summary>
    Public Sub SaveTemplates()
        Try
            Directory.CreateDirectory(Path.GetDirectoryName(_filePath))
            Using stream = File.Create(_filePath)
                _serializer.WriteObject(stream, Library)
            End Using
        Catch ex As Exception
            MessageBox.Show(ex.Message, Get_Saving_Failed_Message(), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        RaiseEvent LibraryChanged(Nothing, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Called after a change made directly on a template; saves and notifies the panel.
    ''' </summary>
    Public Sub NotifyModelChanged()
        SaveTemplates()
    End Sub

    ''' <summary>
    ''' Returns one root node (Loc.All) whose children are the top-level categories, each level
    ''' sorted by name.
    ''' </summary>
    Public Function GetCategoryHierarchy() As List(Of CategoryNode)
        Dim root As New CategoryNode With {.Name = Loc.All, .FullPath = Loc.All}
        Dim nodes As New Dictionary(Of String, CategoryNode)(StringComparer.OrdinalIgnoreCase)
        ' The sorted list puts every parent before its children.
        For Each categoryPath In GetUniqueCategoryNames()
            Dim node As New CategoryNode With {.Name = categoryPath.Substring(categoryPath.LastIndexOf(CategoryPathSeparator, StringComparison.Ordinal) + 1), .FullPath = categoryPath}
            Dim parentPath = GetParentPath(categoryPath)
            If parentPath = "" Then root.Children.Add(node) Else nodes(parentPath).Children.Add(node)
            nodes(categoryPath) = node
        Next
        Return New List(Of CategoryNode) From {root}
    End Function

    ''' <summary>
    ''' Every category path except the root: General, the empty categories, the template
    ''' categories and all their ancestors, once each (the first spelling wins), sorted.
    ''' </summary>
    Public Function GetUniqueCategoryNames() As List(Of String)
        Dim names As New List(Of String) From {Loc.NoneCategory}
        For Each categoryPath In Library.Categories.Concat(Library.Templates.Select(Function(t) t.Category))
            ' Example: "A/B/C" adds "A", "A/B" and "A/B/C".
            Dim parts = categoryPath.Split(CategoryPathSeparator(0))
            For i = 1 To parts.Length
                names.Add(String.Join(CategoryPathSeparator, parts, 0, i))
            Next
        Next
        Return names.Distinct(StringComparer.OrdinalIgnoreCase).OrderBy(Function(n) n, StringComparer.OrdinalIgnoreCase).ToList()
    End Function

    ''' <summary>
    ''' The part before the last separator; "" for a top-level category.
    ''' </summary>
    Public Function GetParentPath(categoryPath As String) As String
        Dim i = categoryPath.LastIndexOf(CategoryPathSeparator, StringComparison.Ordinal)
        Return If(i < 0, "", categoryPath.Substring(0, i))
    End Function

    ''' <summary>
    ''' Adds a category that holds no template yet. The root and existing paths are ignored.
    ''' </summary>
    Public Sub AddEmptyCategory(categoryPath As String)
        KeepCategory(NormalizePath(categoryPath))
        NotifyModelChanged()
    End Sub

    ''' <summary>
    ''' Renames a category given by full paths, carrying along its templates and subcategories.
    ''' Renaming onto an existing path merges the two. The old parent stays, even when empty.
    ''' </summary>
    Public Sub RenameCategory(oldPath As String, newPath As String)
        Dim oldCategory = NormalizePath(oldPath)
        Dim newCategory = NormalizePath(newPath)
        If oldCategory = "" OrElse newCategory = "" Then Return

        ' Example: renaming "A/B" to "C" turns "A/B/D" into "C/D".
        For Each template In Library.Templates.Where(Function(t) IsSameOrUnder(t.Category, oldCategory))
            template.Category = newCategory & template.Category.Substring(oldCategory.Length)
        Next
        For i = 0 To Library.Categories.Count - 1
            If IsSameOrUnder(Library.Categories(i), oldCategory) Then
                Library.Categories(i) = newCategory & Library.Categories(i).Substring(oldCategory.Length)
            End If
        Next
        KeepCategory(GetParentPath(oldCategory))
        NotifyModelChanged()
    End Sub

    ''' <summary>
    ''' Moves a category under a new parent; "" or Loc.All stands for the root. A move into the
    ''' category itself or one of its descendants is ignored.
    ''' </summary>
    Public Sub MoveCategory(sourcePath As String, newParentPath As String)
        Dim source = NormalizePath(sourcePath)
        Dim newParent = NormalizePath(newParentPath)
        If IsSameOrUnder(newParent, source) Then Return
        RenameCategory(source, newParent & CategoryPathSeparator & source.Substring(source.LastIndexOf(CategoryPathSeparator, StringComparison.Ordinal) + 1))
    End Sub

    ''' <summary>
    ''' Deletes a category and its subcategories. Their templates are kept and moved to General,
    ''' so DeleteCategoryCommand's undo can find them by Id and restore their paths. The root
    ''' and General cannot be deleted.
    ''' </summary>
    Public Sub DeleteCategory(categoryPath As String)
        Dim category = NormalizePath(categoryPath)
        If category = "" OrElse category.Equals(Loc.NoneCategory, StringComparison.OrdinalIgnoreCase) Then Return

        For Each template In Library.Templates.Where(Function(t) IsSameOrUnder(t.Category, category))
            template.Category = Loc.NoneCategory
        Next
        Library.Categories.RemoveAll(Function(c) IsSameOrUnder(c, category))
        KeepCategory(GetParentPath(category))
        NotifyModelChanged()
    End Sub

    ''' <summary>
    ''' Gives a path its canonical form: "|" (used by frmSelectCategory) becomes "/", parts are
    ''' trimmed, empty parts and a leading root name are dropped. Example: "All| Pipes |Tee" gives
    ''' "Pipes/Tee". The root, "" and Nothing give "".
    ''' </summary>
    Public Function NormalizePath(categoryPath As String) As String
        Dim parts = If(categoryPath, "").Split("/"c, "|"c).Select(Function(p) p.Trim()).Where(Function(p) p <> "").ToList()
        If parts.Count > 0 AndAlso parts(0).Equals(Loc.All, StringComparison.OrdinalIgnoreCase) Then parts.RemoveAt(0)
        Return String.Join(CategoryPathSeparator, parts)
    End Function

    ''' <summary>
    ''' True when the path is the category itself or lies beneath it. The separator keeps
    ''' "Tools2" from counting as under "Tools".
    ''' </summary>
    Private Function IsSameOrUnder(categoryPath As String, category As String) As Boolean
        Return categoryPath.Equals(category, StringComparison.OrdinalIgnoreCase) OrElse
               categoryPath.StartsWith(category & CategoryPathSeparator, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Records a category as existing even without templates. The root ("") and paths already
    ''' recorded are skipped.
    ''' </summary>
    Private Sub KeepCategory(category As String)
        If category <> "" AndAlso Not Library.Categories.Contains(category, StringComparer.OrdinalIgnoreCase) Then
            Library.Categories.Add(category)
        End If
    End Sub
End Module
