Public Module ContextMenuDirector
    ''' <summary>
    ''' Central function to create the vertex context menu by delegating to specialist builders.
    ''' Uses PolylineShape instead of LineBendDrawingTool for context parameters.
    ''' </summary>
    Public Function CreateVertexContextMenu(form As Form1, vertex As Vertex, initialTargetShape As PolylineShape) As ContextMenuStrip
        ' Initialize hasOpenDialog flag for dialog-opening items
        Dim hasOpenDialog As Boolean = False

        ' Validate initial parameters
        If vertex Is Nothing OrElse initialTargetShape Is Nothing OrElse form Is Nothing Then
            ' These disabled menus return before the highlight is set, so they need no Closed
            ' handler.
            Return CreateDisabledContextMenu("Cannot show vertex menu (missing data)")
        End If

        ' Use the parent vertex for bend connections
        Dim targetVertex As Vertex = If(vertex.IsBendConnection, vertex.BendConnectionParent, vertex)

        ' Verify we have a valid target vertex.
        If targetVertex Is Nothing Then
            Return CreateDisabledContextMenu("Cannot show vertex menu (target vertex not found)")
        End If

        ' Determine the target segment and shape.
        Dim targetSegment = HitTestManager.FindClosestSegmentAtJunction(form.DrawingModel, targetVertex, InteractionState.CurrentMouseWorldPosition)

        ' Verify we have a valid target shape
        If targetSegment Is Nothing Then
            Return CreateDisabledContextMenu("Cannot show vertex menu (target segment not found)")
        End If

        ' The shape comes from the segment nearest the cursor at this vertex. It can differ from
        ' initialTargetShape, which is only null-checked.
        Dim targetShape = targetSegment.ParentShape

        ' Set visual indicators
        InteractionState.ContextMenuReferenceComponent = targetSegment
        ' Only the Closed handler below clears this highlight. Any early return added after this
        ' point must clear it as well.
        form.CanvasControl1.Panel.Invalidate()

        ' Create the context menu
        Dim menu = New ContextMenuStrip()

        ' Captured now, so the clipboard and transform items act on the selection as it was when
        ' the menu opened.
        Dim allSelectedShapes As List(Of PolylineShape) = SelectionManager.AllSelectedShapes

        ' --- DELEGATE to each builder ---

        ' Selection, grouping and anchor options; add separator between attachment options and transform options
        If hasOpenDialog Or
           AddSelectionMenuItems(menu, form, targetVertex, targetShape) Or
           AddGroupingMenuItems(menu, form) Or
           AddAnchorMenuItems(menu, form, targetShape) Then
            ' The condition uses Or, not OrElse, so every builder runs and adds its items even
            ' after an earlier one returned True.
            menu.Items.Add(New ToolStripSeparator())
        End If

        ' Clipboard options
        AddClipboardMenuItems(menu, form, allSelectedShapes)

        ' Transform options (flip and rotate)
        AddTransformMenuItems(menu, form, allSelectedShapes)

        ' Add separator before properties and delete
        menu.Items.Add(New ToolStripSeparator())

        ' Add properties options
        AddShapeActionMenuItems(menu, form, targetVertex, targetShape, targetSegment)

        ' Add alignment options
        AddAlignEdgeMenuItems(menu, form, targetShape, targetVertex)

        ' Add separator
        menu.Items.Add(New ToolStripSeparator())

        ' Delete vertex
        ContextMenuItemBuilder.AddMenuItem(menu, "&Delete Vertex", Sub()
                                                                       ' Create and execute the delete vertex command
                                                                       UndoManager.RegisterAndExecute(New DeleteVertexCommand(form.DrawingModel, targetShape, targetVertex))

                                                                       ' Refresh the inspector to show the properties of the newly selected component
                                                                       InspectorManager.RefreshInspector(form.InspectorControl)
                                                                   End Sub)

        ' Set up a handler to clear the highlight when the menu is closed
        AddHandler menu.Closed, Sub(sender, e)
                                    ' Clear the highlight when the menu is closed
                                    InteractionState.ContextMenuReferenceComponent = Nothing
                                    form.CanvasControl1.Panel.Invalidate()
                                End Sub

        Return menu
    End Function

    ''' <summary>
    ''' Creates a basic disabled context menu with an error message.
    ''' </summary>
    Private Function CreateDisabledContextMenu(message As String) As ContextMenuStrip
        Dim menu As New ContextMenuStrip()

        ' The & makes the first character of the message an access key. The item is disabled, so
        ' it only informs.
        Dim item As New ToolStripMenuItem($"&{message}") With {
            .Enabled = False
        }

        menu.Items.Add(item)

        Return menu

    End Function

End Module
