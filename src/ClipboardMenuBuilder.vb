''' <summary>
''' Adds library, copy and paste items for the vertex menu.
''' </summary>
Public Module ClipboardMenuBuilder
    ''' <summary>
    ''' Adds clipboard-related options to the context menu.
    ''' </summary>
    ''' <param name="menu">The context menu to add options to.</param>
    ''' <param name="form">A reference to the main form for access to shape collections and refreshing invalidation.</param>
    ''' <param name="allSelectedShapes">List of all selected shapes.</param>
    Public Sub AddClipboardMenuItems(menu As ContextMenuStrip, form As Form1,
                                    allSelectedShapes As List(Of PolylineShape))
        ' Add "Add to Library" option if any shape is selected
        If allSelectedShapes.Any() Then
            ' The command gets the selection list captured when the menu was built, and registers
            ' as one undo step.
            ContextMenuItemBuilder.AddMenuItem(menu, "&Add Selection to Library", Sub()
                                                                                      ' Create and execute the add to library command
                                                                                      Dim command As New AddShapeToLibraryCommand(
                                                                                          allSelectedShapes,
                                                                                          form.DrawingModel,
                                                                                          form)

                                                                                      UndoManager.RegisterAndExecute(command)
                                                                                  End Sub)
        End If

        ' This separator is added unconditionally, splitting the library item from copy and paste.
        menu.Items.Add(New ToolStripSeparator())

        ' Copy (if something is selected)
        If allSelectedShapes.Any() Then
            ContextMenuItemBuilder.AddMenuItem(menu, "&Copy", Sub() SelectionManager.CopySelectionToAllClipboards(form.DrawingModel))
        End If


        ' Paste (if clipboard has data)
        If SelectionManager.HasClipboardData Then
            ' Unlike the canvas menu, this paste passes a fixed offset of (50, 50) rather than one
            ' derived from the cursor position.
            ContextMenuItemBuilder.AddMenuItem(menu, "&Paste", Sub()
                                                                   ' Create and execute a paste command with a default position
                                                                   Dim cmd = SelectionManager.CreatePasteCommand(form.DrawingModel, New PointF(50, 50))
                                                                   ' A Nothing command registers nothing, but the
                                                                   ' canvas is still repainted.
                                                                   If cmd IsNot Nothing Then
                                                                       UndoManager.RegisterAndExecute(cmd)
                                                                   End If

                                                                   ' Force a redraw
                                                                   form.CanvasControl1.Panel.Invalidate()
                                                               End Sub)
        End If
    End Sub
End Module
