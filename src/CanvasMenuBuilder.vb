''' <summary>
''' Builds the menu for a right-click on empty canvas. Every item is conditional, and a disabled
''' placeholder keeps the menu from opening empty.
''' </summary>
Public Module CanvasMenuBuilder
    ''' <summary>
    ''' Creates a context menu for the canvas (empty areas)
    ''' </summary>
    ''' <param name="form">The main form reference</param>
    ''' <returns>The created context menu strip</returns>
    Public Function CreateCanvasContextMenu(form As Form1) As ContextMenuStrip
        Dim menu As New ContextMenuStrip()

        ' Get the mouse position in world coordinates for paste operations
        Dim mouseWorldPos As PointF = InteractionState.CurrentMouseWorldPosition

        ' ===== Selection Options =====

        ' Select All (if there are shapes to select and not all are selected)
        If form.DrawingModel.Shapes.Any() AndAlso SelectionManager.SelectionCount < form.DrawingModel.Shapes.Count Then
            ' Shown only when at least one shape is not yet selected. With every shape selected,
            ' this item would change nothing.
            AddMenuItem(menu, "Select &All", Sub()
                                                 SelectionManager.SelectAllShapes(form.DrawingModel, form)
                                                 InspectorManager.RefreshInspector(form.InspectorControl)
                                                 form.CanvasControl1.Panel.Invalidate()
                                             End Sub)
        End If

        ' Deselect (if something is selected)
        If SelectionManager.HasSelection Then
            AddMenuItem(menu, "&Deselect", Sub()
                                               SelectionManager.ClearSelection(form)
                                               InspectorManager.RefreshInspector(form.InspectorControl)
                                               form.CanvasControl1.Panel.Invalidate()
                                           End Sub)
        End If

        ' The separator goes in only after a selection item, so the menu never starts with one.
        If menu.Items.Count > 0 Then
            menu.Items.Add(New ToolStripSeparator())
        End If

        ' ===== Clipboard Options =====

        ' Copy (if something is selected)
        If SelectionManager.HasSelection Then
            AddMenuItem(menu, "&Copy", Sub() SelectionManager.CopySelectionToAllClipboards(form.DrawingModel))
        End If

        ' Paste (if clipboard has data)
        If SelectionManager.HasClipboardData Then
            ' mouseWorldPos was read when the menu was built, so the paste lands where the
            ' right-click happened, not where the pointer is at click time.
            AddMenuItem(menu, "&Paste", Sub()
                                            ' Access clipboard data here instead of capturing it
                                            Dim clipboardData = SelectionManager.ClipboardContent

                                            ' An empty vertex list does nothing here. Min throws
                                            ' on an empty sequence.
                                            If clipboardData IsNot Nothing AndAlso clipboardData.UniqueVertexData.Any() Then
                                                ' Find min X and Y among vertices
                                                Dim minX As Single = clipboardData.UniqueVertexData.Min(Function(v) v.Position.X)
                                                Dim minY As Single = clipboardData.UniqueVertexData.Min(Function(v) v.Position.Y)

                                                ' Calculate offset so paste top-left aligns with mouse world position
                                                Dim pasteOffset As New PointF(mouseWorldPos.X - minX, mouseWorldPos.Y - minY)

                                                ' Create and execute the paste command
                                                Dim cmd = SelectionManager.CreatePasteCommand(form.DrawingModel, pasteOffset)
                                                ' The offset moves the clipboard's top-left corner
                                                ' onto the cursor: min (10, 20) with mouse (100, 50)
                                                ' gives offset (90, 30). A Nothing command registers
                                                ' nothing and skips the repaint.
                                                If cmd IsNot Nothing Then
                                                    UndoManager.RegisterAndExecute(cmd)
                                                    InspectorManager.RefreshInspector(form.InspectorControl)
                                                    form.CanvasControl1.Panel.Invalidate()
                                                End If
                                            End If
                                        End Sub)
        End If

        ' If no options were added, add a disabled "No Actions Available" item
        If menu.Items.Count = 0 Then
            ' The disabled item keeps an otherwise empty menu visible and explains why it has no
            ' actions.
            Dim noActionsItem As New ToolStripMenuItem("No Actions Available") With {
                .Enabled = False
            }
            menu.Items.Add(noActionsItem)
        End If

        Return menu
    End Function

    ''' <summary>
    ''' Helper method to add menu items 
    ''' </summary>
    ''' <param name="parent">The parent menu or menu item</param>
    ''' <param name="text">Menu item text</param>
    ''' <param name="action">Action to perform when clicked</param>
    Private Sub AddMenuItem(parent As Object, text As String, action As System.Action)
        ' Same as ContextMenuItemBuilder.AddMenuItem without the enabled flag. A parent of any
        ' other type gets no item.
        Dim menuItem As ToolStripMenuItem = New ToolStripMenuItem(text)

        ' Wire up click handler if action provided
        If action IsNot Nothing Then
            AddHandler menuItem.Click, Sub(sender, e) action()
        End If

        ' Add to parent
        If TypeOf parent Is ToolStripMenuItem Then
            CType(parent, ToolStripMenuItem).DropDownItems.Add(menuItem)
        ElseIf TypeOf parent Is ContextMenuStrip Then
            CType(parent, ContextMenuStrip).Items.Add(menuItem)
        End If
    End Sub
End Module
