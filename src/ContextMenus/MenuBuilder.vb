Imports LineBendDrawer
Namespace Global.ContextMenus
''' <summary>
''' Forwards to the LineBendDrawer builders, so callers in the ContextMenus namespace reach them
''' through one module. It adds no behaviour of its own.
''' </summary>
Module MenuBuilder
    ''' <summary>
    ''' Creates a context menu for a specific vertex
    ''' </summary>
    Public Function CreateVertexContextMenu(form As Form1, vertex As Vertex, targetShape As PolylineShape) As ContextMenuStrip
        Return ContextMenuDirector.CreateVertexContextMenu(form, vertex, targetShape)
    End Function

    ''' <summary>
    ''' Creates a context menu when right-clicking on an empty canvas area
    ''' </summary>
    Public Function CreateCanvasContextMenu(form As Form1) As ContextMenuStrip
        Return CanvasMenuBuilder.CreateCanvasContextMenu(form)
    End Function

    ''' <summary>
    ''' Adds menu items for moving a shape template to different categories
    ''' </summary>
    ''' <param name="menu">The context menu to add items to</param>
    ''' <param name="template">The shape template to move</param>
    ''' <param name="form">Reference to the main form</param>
    Public Sub AddMoveToCategoryMenuItems(menu As ContextMenuStrip, template As ShapeTemplate, form As Form1)
        LibraryMenuBuilder.AddMoveToCategoryMenuItems(menu, template, form)
    End Sub

End Module
End Namespace
