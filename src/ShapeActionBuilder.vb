''' <summary>
''' Adds the Properties item, which every vertex menu shows. If the vertex is already selected, the
''' current selection is left unchanged.
''' </summary>
Module ShapeActionBuilder
    ''' <summary>
    ''' Adds shape actions to the menu (Properties)
    ''' </summary>
    Friend Sub AddShapeActionMenuItems(menu As ContextMenuStrip, form As Form1, vertex As Vertex, targetShape As PolylineShape, targetSegment As Segment)
        ' Properties - always present
        ContextMenuItemBuilder.AddMenuItem(menu, "&Properties", Sub()
                                                                    ' If not already selected, select the shape and vertex in hierarchy order
                                                                    If Not vertex.IsSelected Then
                                                                        ' First clear any existing selection and select the shape container
                                                                        SelectionManager.ClearSelection(form)
                                                                        SelectionManager.SetSelection(targetShape, form)

                                                                        ' Then select the vertex
                                                                        SelectionManager.SetSelection(vertex, form)
                                                                    End If

                                                                    ' Make sure inspector shows the appropriate properties
                                                                    InspectorManager.RefreshInspector(form.InspectorControl)

                                                                    ' Maximize the inspector panel for easier editing (only if it's not already maximized)
                                                                    Dim parentSplitContainer As SplitContainer = form.InspectorControl.ParentOuterSplitContainer
                                                                    ' The inspector counts as already maximized when
                                                                    ' SplitterDistance is within 2 of Panel2MinSize. For
                                                                    ' example, 101 against 100 differs by 1, so
                                                                    ' MaximizeInspectorPanel is skipped.
                                                                    Const epsilon As Integer = 2
                                                                    If parentSplitContainer IsNot Nothing AndAlso
                                                                       Math.Abs(parentSplitContainer.SplitterDistance - parentSplitContainer.Panel2MinSize) > epsilon Then
                                                                        form.InspectorControl.MaximizeInspectorPanel()
                                                                    End If

                                                                    ' Make sure UI is refreshed
                                                                    form.CanvasControl1.Panel.Invalidate()
                                                                End Sub)
    End Sub

End Module
