''' <summary>
''' One library entry: a named set of shapes in the copy/paste format, filed under a category
''' path. It is also the ListViewItem.Tag and the drag-drop payload of the library panel.
''' </summary>
Public Class ShapeTemplate
    Private _category As String = Loc.NoneCategory

    ''' <summary>
    ''' Identifies the template across undo/redo, drag-drop and reloads of the library file.
    ''' </summary>
    Public Property Id As Guid = Guid.NewGuid()

    Public Property Name As String

    ''' <summary>
    ''' Full category path, stored normalised ("A|B" or "All/A/B" both give "A/B"). A template
    ''' never sits on the root: the root or an empty path gives General.
    ''' </summary>
    Public Property Category As String
        Get
            Return _category
        End Get
        Set(value As String)
            _category = ShapeLibraryManager.NormalizePath(value)
            If _category = "" Then _category = Loc.NoneCategory
        End Set
    End Property

    ''' <summary>
    ''' The shapes in world coordinates at the time of capture, as PlaceTemplateCommand reads them.
    ''' </summary>
    Public Property GeometricData As SelectionManager.ClipboardData

    ''' <summary>
    ''' PNG thumbnail for the gallery; Nothing when none could be drawn.
    ''' </summary>
    Public Property ThumbnailBytes As Byte()
End Class
