''' <summary>
''' Builds anchor items for one shape: removing its own anchor to a parent, and detaching any
''' children anchored to it.
''' </summary>
Public Module AnchorMenuBuilder
    ''' <summary>
    ''' Adds anchor-related options to the context menu.
    ''' </summary>
    ''' <param name="menu">The context menu to add options to.</param>
    ''' <param name="form">A reference to the main form for access to shape collections and refreshing invalidation.</param>
    ''' <param name="targetShape">The shape to be anchored.</param>
    ''' <returns>True if any anchor options were added, false otherwise.</returns>
    Public Function AddAnchorMenuItems(menu As ContextMenuStrip, form As Form1, targetShape As PolylineShape) As Boolean
        ' Returns True when any item was added. The director then puts a separator after this
        ' group.
        Dim addedItems As Boolean = False

        ' Add removal option if applicable
        Dim parent = form.DrawingModel.FindParentOf(targetShape)
        ' FindParentOf returns Nothing for a shape with no parent, so no removal item appears.
        If parent IsNot Nothing Then
            Dim menuText As String = $"&Remove Anchor from {parent.ToString()}"
            ' RemoveAnchorCommand is given the target shape itself here, and each child in the
            ' detach items below. Each click is one undo step.
            ContextMenuItemBuilder.AddMenuItem(menu, menuText, Sub()
                                                                   ' Execute the command
                                                                   UndoManager.RegisterAndExecute(New RemoveAnchorCommand(form.DrawingModel, targetShape))
                                                                   form.ShowNotification($"&Anchor removed", NotificationType.Success)
                                                                   form.CanvasControl1.Panel.Invalidate()
                                                               End Sub)
            addedItems = True
        End If

        ' Add detachment option if applicable
        Dim children = form.DrawingModel.FindChildrenOf(targetShape)

        If children.Count > 0 Then
            ' One child gets a direct item. Two or more get a submenu, so the top-level menu holds
            ' a single detach entry.
            If children.Count = 1 Then
                ' Single child - create simple direct menu item
                Dim child = children.First()
                Dim menuText As String = $"Detach &Child {child.ToString()}"
                ContextMenuItemBuilder.AddMenuItem(menu, menuText, Sub()
                                                                       ' Execute the command
                                                                       UndoManager.RegisterAndExecute(New RemoveAnchorCommand(form.DrawingModel, child))
                                                                       form.ShowNotification($"&Child anchor removed", NotificationType.Success)
                                                                       form.CanvasControl1.Panel.Invalidate()
                                                                   End Sub)
            Else
                ' Multiple children - create a submenu
                Dim detachMenu As New ToolStripMenuItem($"Detach &Children")

                ' Add each child as a submenu item
                For Each child In children
                    ' Create a local copy of the child for the lambda capture
                    Dim capturedChild = child
                    ' Each item captures its own child, so a click detaches only that child.
                    ContextMenuItemBuilder.AddMenuItem(detachMenu, $"Detach {capturedChild.ToString()}", Sub()
                                                                                                             ' Execute the command
                                                                                                             UndoManager.RegisterAndExecute(New RemoveAnchorCommand(form.DrawingModel, capturedChild))
                                                                                                             form.ShowNotification($"&Child anchor removed", NotificationType.Success)
                                                                                                             form.CanvasControl1.Panel.Invalidate()
                                                                                                         End Sub)
                Next

                ' Add a separator before "Detach All" option
                detachMenu.DropDownItems.Add(New ToolStripSeparator())

                ' Add option to detach all children at once
                ContextMenuItemBuilder.AddMenuItem(detachMenu, "Detach &All Children", Sub()
                                                                                           ' Execute the command
                                                                                           UndoManager.RegisterAndExecute(New RemoveAnchorsCommand(form.DrawingModel, targetShape))
                                                                                           ' The command above detaches every child of
                                                                                           ' targetShape in one undo step. The count shown
                                                                                           ' comes from the children list found when the menu
                                                                                           ' was built.
                                                                                           form.ShowNotification($"&{children.Count} child anchors removed", NotificationType.Success)
                                                                                           form.CanvasControl1.Panel.Invalidate()
                                                                                       End Sub)

                ' Add the submenu to the main menu
                menu.Items.Add(detachMenu)
            End If
            addedItems = True
        End If

        Return addedItems
    End Function
End Module
