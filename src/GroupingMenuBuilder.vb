''' <summary>
''' Builds the grouping part of the vertex context menu from the current selection: ungroup entries
''' for selected super groups, a group entry for loose shapes, an entry that pools several selected
''' groups into one new group, and a merge entry. Each clicked item hands a command to
''' UndoManager.RegisterAndExecute, then refreshes the inspector and repaints the canvas. The
''' Boolean it returns tells ContextMenuDirector whether a separator should follow the selection,
''' grouping and anchor items.
''' </summary>
Public Module GroupingMenuBuilder
    ''' <summary>
    ''' Adds grouping-related options to the context menu.
    ''' </summary>
    ''' <param name="menu">The context menu to add options to.</param>
    ''' <param name="form">A reference to the main form for access to shape collections and refreshing invalidation.</param>
    ''' <returns>True if any grouping options were added, false otherwise.</returns>
    Public Function AddGroupingMenuItems(menu As ContextMenuStrip, form As Form1) As Boolean
        ' Track dialog state
        Dim hasOpenDialog As Boolean = False

        ' --- Self-Contained Grouping & Ungrouping Logic ---

        ' Get items specific to this menu builder from SelectionManager
        Dim associatedSuperGroups As List(Of SuperGroup) = SelectionManager.AllSelectedSuperGroups.ToList()
        ' ToList takes snapshots; the click lambdas below capture these lists, so each action
        ' works on the selection as it stood when the menu was built.
        Dim individuallySelectedShapes As List(Of PolylineShape) = SelectionManager.SelectedIndividualShapes.ToList()

        ' --- UNGROUPING ---
        If associatedSuperGroups.Count = 1 Then
            Dim groupToUngroup = associatedSuperGroups.First()
            ' With exactly one selected group, its ungroup item goes straight onto the menu, with
            ' the group name in quotes.
            AddMenuItem(menu, $"Ungroup '{groupToUngroup.Name}'", Sub()
                                                                      UndoManager.RegisterAndExecute(New UngroupSuperGroupCommand(form.DrawingModel, groupToUngroup))
                                                                      InspectorManager.RefreshInspector(form.InspectorControl)
                                                                      form.CanvasControl1.Panel.Invalidate()
                                                                  End Sub)
            ' Despite its name, hasOpenDialog only records that at least one item was added, and
            ' it becomes the return value.
            hasOpenDialog = True
        ElseIf associatedSuperGroups.Count > 1 Then
            ' Multiple superGroups - creates submenu of children to individually ungroup
            Dim ungroupMenu As New ToolStripMenuItem($"Ungroup...")
            ' Each group gets its own item inside the "Ungroup..." submenu, because AddMenuItem
            ' adds to DropDownItems when the parent is a ToolStripMenuItem; three selected groups
            ' give three entries.
            For Each groupToUngroup In associatedSuperGroups
                ' Create a local copy for the lambda
                Dim superGroupCopy = groupToUngroup
                AddMenuItem(ungroupMenu, superGroupCopy.Name, Sub()
                                                                  UndoManager.RegisterAndExecute(New UngroupSuperGroupCommand(form.DrawingModel, superGroupCopy))
                                                                  InspectorManager.RefreshInspector(form.InspectorControl)
                                                                  form.CanvasControl1.Panel.Invalidate()
                                                              End Sub)
            Next
            ' The submenu is attached only after all of its children have been added.
            menu.Items.Add(ungroupMenu)
            hasOpenDialog = True
        End If

        ' --- GROUPING ---
        If individuallySelectedShapes.Count >= 2 Then
            ' Requires at least two loose shapes, because a single shape gives nothing to group.
            AddMenuItem(menu, "Group Selection", Sub()
                                                     UndoManager.RegisterAndExecute(New CreateSuperGroupCommand(form.DrawingModel, individuallySelectedShapes))
                                                     InspectorManager.RefreshInspector(form.InspectorControl)
                                                     form.CanvasControl1.Panel.Invalidate()
                                                 End Sub)
            hasOpenDialog = True
        End If

        ' --- Add All Shapes to Group ---
        If associatedSuperGroups.Count >= 2 AndAlso individuallySelectedShapes.Count = 0 Then
            ' Offered only when the selection is two or more groups and no loose shapes; the
            ' members are flattened at click time, so groups of 2 and 3 shapes become one new
            ' group of 5.
            AddMenuItem(menu, "Add All to New Group", Sub()
                                                          Dim allMemberShapesOfOtherGroups = associatedSuperGroups.SelectMany(Function(g) g.MemberShapes).ToList()
                                                          UndoManager.RegisterAndExecute(New CreateSuperGroupCommand(form.DrawingModel, allMemberShapesOfOtherGroups))
                                                          InspectorManager.RefreshInspector(form.InspectorControl)
                                                          form.CanvasControl1.Panel.Invalidate()
                                                      End Sub)
            hasOpenDialog = True
        End If

        ' --- MERGING ---
        If individuallySelectedShapes.Count >= 2 AndAlso New MergeShapesCommand(form.DrawingModel, individuallySelectedShapes).WasExecutedSuccessfully Then
            ' The item appears only if a trial MergeShapesCommand, built while the menu is
            ' assembled, reports WasExecutedSuccessfully; that trial is discarded, and the click
            ' builds a new command over the same captured list.
            AddMenuItem(menu, "Merge Selection", Sub()
                                                     UndoManager.RegisterAndExecute(New MergeShapesCommand(form.DrawingModel, individuallySelectedShapes))
                                                     InspectorManager.RefreshInspector(form.InspectorControl)
                                                     form.CanvasControl1.Panel.Invalidate()
                                                 End Sub)
            hasOpenDialog = True
        End If
        ' True when any ungroup, group, add-all or merge item was added.
        Return hasOpenDialog
    End Function
End Module
