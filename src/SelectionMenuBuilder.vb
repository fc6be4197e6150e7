''' <summary>
''' Adds selection items for the right-clicked vertex. They appear only when exactly one vertex is
''' selected.
''' </summary>
Public Module SelectionMenuBuilder
    ''' <summary>
    ''' Adds all selection-related options to the context menu.
    ''' Uses PolylineShape instead of LineBendDrawingTool for more efficient parameter passing and reduces nested Subs.
    ''' </summary>
    ''' <param name="menu">The ContextMenuStrip to add options to</param>
    ''' <param name="form">Reference to the main form</param>
    ''' <param name="targetVertex">The vertex that was right-clicked</param>
    ''' <param name="targetShape">The shape that is the current target of selection scope</param>
    ''' <returns>True if selection options were added, false otherwise</returns>
    Public Function AddSelectionMenuItems(menu As ContextMenuStrip, form As Form1, targetVertex As Vertex, targetShape As PolylineShape) As Boolean
        ' Initialize a flag for dialog-opening items
        Dim hasOpenDialog As Boolean = False

        ' Get selected vertices from SelectionManager
        Dim allSelectedVertices = SelectionManager.SelectedIndividualVerticies

        ' This shows when a single vertex is selected
        ' Offers two cases for vertex selection: when its parent shape is selected or when it is not.
        If allSelectedVertices.Count = 1 Then
            ' Case A: If targetVertex's parentShape is not selected, select it
            If targetVertex IsNot Nothing AndAlso Not SelectionManager.IsSelected(targetVertex.ParentShape) Then
                Dim menuItemText As String = $"Select ''&{targetVertex.ParentShape.ToString()}''"
                ' Selecting the shape clears everything first, so the single selected vertex is
                ' dropped. When the director builds the menu, targetVertex is already the
                ' bend-connection parent, so ParentShape belongs to that owning vertex.
                ContextMenuItemBuilder.AddMenuItem(menu, menuItemText, Sub()
                                                                           ' Clear any existing selection first
                                                                           SelectionManager.ClearSelection(form)

                                                                           ' Then set selection to the targetVertex.ParentShape
                                                                           SelectionManager.SetSelection(targetVertex.ParentShape, form)

                                                                           ' Make sure inspector shows the container shape properties
                                                                           InspectorManager.RefreshInspector(form.InspectorControl)

                                                                           ' Maximize the inspector panel using the controller pattern
                                                                           form.InspectorControl.MaximizeInspectorPanel()

                                                                           ' Refresh the canvas
                                                                           form.CanvasControl1.Panel.Invalidate()
                                                                       End Sub)
                ' Returning True makes the director add a separator after the selection, grouping
                ' and anchor items.
                hasOpenDialog = True

                ' Case B: Add select individual vertex option if the vertex is the only one in the list
            ElseIf targetVertex IsNot Nothing AndAlso SelectionManager.SelectedIndividualVerticies.Count = 1 Then
                Dim menuItemText As String = $"Select &Vertex"
                ' Unlike the shape item above, this selects the vertex without clearing the
                ' existing selection first.
                ContextMenuItemBuilder.AddMenuItem(menu, menuItemText, Sub()
                                                                           ' Select the targetVertex itself using the controller
                                                                           SelectionManager.SetSelection(targetVertex, form)

                                                                           ' Make sure inspector shows the vertex properties
                                                                           InspectorManager.RefreshInspector(form.InspectorControl)

                                                                           ' Maximize the inspector panel using the controller pattern
                                                                           form.InspectorControl.MaximizeInspectorPanel()

                                                                           ' Refresh the canvas
                                                                           form.CanvasControl1.Panel.Invalidate()
                                                                       End Sub)
                hasOpenDialog = True
            End If
        End If

        Return hasOpenDialog
    End Function
End Module
