Public Module TransformMenuBuilder
    ''' <summary>
    ''' Adds transform-related options to the context menu.
    ''' </summary>
    ''' <param name="menu">The context menu to add options to.</param>
    ''' <param name="form">A reference to the main form for access to shape collections and refreshing invalidation.</param>
    ''' <param name="allSelectedShapes">List of all selected shapes.</param>
    Public Sub AddTransformMenuItems(menu As ContextMenuStrip, form As Form1,
                                    allSelectedShapes As List(Of PolylineShape))
        ' Add Reverse option to the menu if any shape is selected
        ' This option reverses the direction of the shape, changing winding order
        If allSelectedShapes.Count > 0 Then
            ' Reverse
            ContextMenuItemBuilder.AddMenuItem(menu, "&Reverse Shapes", Sub()
                                                                            ' Create and execute the reverse command for each selected shape
                                                                            For Each shape In allSelectedShapes
                                                                                ' Each shape registers its own undo step, so undoing
                                                                                ' a reverse of N shapes takes N undos.
                                                                                UndoManager.RegisterAndExecute(New ReverseShapeCommand(shape, form.LineBendDrawingTool1))
                                                                            Next

                                                                            ' Refresh the canvas
                                                                            form.CanvasControl1.Panel.Invalidate()

                                                                        End Sub)
        End If

        ' Normalize Bezier handle orientation to ensure smooth curves
        If allSelectedShapes.Any() Then
            ContextMenuItemBuilder.AddMenuItem(menu, "&Normalize Bezier Handles", Sub()
                                                                                      ' Create and execute the Bezier normalization command
                                                                                      Dim command As New NormalizeBezierHandlesCommand(allSelectedShapes, form.LineBendDrawingTool1)
                                                                                      ' Unlike reverse, all shapes share one command and
                                                                                      ' therefore one undo step.
                                                                                      UndoManager.RegisterAndExecute(command)
                                                                                      form.CanvasControl1.Panel.Invalidate()
                                                                                      form.ShowNotification($"Bezier handles normalized for {allSelectedShapes.Count} shape(s).", NotificationType.Success)
                                                                                  End Sub)
        End If
    End Sub

    ''' <summary>
    ''' Adds commands for aligning shape edges to the context menu.
    ''' </summary>
    ''' <param name="menu">The context menu to add options to.</param>
    ''' <param name="form">A reference to the main form.</param>
    ''' <param name="shape">The shape whose edge will be aligned.</param>
    ''' <param name="vertex">The vertex on the edge to align.</param>
    ''' <returns>True if any align commands were added, false otherwise.</returns>
    Public Function AddAlignEdgeMenuItems(menu As ContextMenuStrip, form As Form1, shape As PolylineShape, vertex As Vertex) As Boolean
        Dim addedItems As Boolean = False

        ' A missing shape or vertex yields no items and returns False.
        If shape Is Nothing OrElse vertex Is Nothing Then Return addedItems

        Dim canvasControl = form.CanvasControl1
        Dim targetVertexIndex As Integer = -1
        Dim isTargetEdgeSelected = False

        ' Find the edge's start vertex index and check for selection
        For i = 0 To shape.Vertices.Count - 1
            Dim v1 = shape.Vertices(i)
            ' Mod wraps the last index to 0, so the closing edge is checked too: with 4 vertices,
            ' i = 3 pairs vertex 3 with vertex 0.
            Dim v2 = shape.Vertices((i + 1) Mod shape.Vertices.Count)
            ' Bend-connection vertices whose parent is the clicked vertex count as the clicked
            ' vertex. The first match wins, so a vertex at index 2 matches at i = 1, as v2.
            If v1 Is vertex OrElse (v1.IsBendConnection AndAlso v1.BendConnectionParent Is vertex) OrElse
               v2 Is vertex OrElse (v2.IsBendConnection AndAlso v2.BendConnectionParent Is vertex) Then
                targetVertexIndex = i
                ' An edge is selected if both its defining vertices are selected
                isTargetEdgeSelected = v1.IsSelected AndAlso v2.IsSelected
                Exit For
            End If
        Next

        ' No edge touches the vertex, which includes a shape with no vertices, so no align items
        ' are offered.
        If targetVertexIndex = -1 Then Return addedItems

        ' --- "Align Selected Edges" (for multiple selected edges) ---
        ' Step 1: Gather all unique, selected edges that will be part of the operation.
        Dim selectedEdges As New List(Of SelectionManager.EdgeIdentifier)
        ' Duplicates are detected by EdgeIdentifier equality. The target edge goes in first, so a
        ' selected target is listed only once.
        Dim seenIdentifiers As New HashSet(Of SelectionManager.EdgeIdentifier)

        ' If the target edge is also selected, it's part of the operation.
        If isTargetEdgeSelected Then
            Dim targetEdgeId As New SelectionManager.EdgeIdentifier(shape, targetVertexIndex)
            selectedEdges.Add(targetEdgeId)
            seenIdentifiers.Add(targetEdgeId)
        End If

        ' Add all other selected edges from the SelectionManager's list.
        For Each selectedId In SelectionManager.SelectedEdgeIdentifiers
            If Not seenIdentifiers.Contains(selectedId) Then
                selectedEdges.Add(selectedId)
                seenIdentifiers.Add(selectedId)
            End If
        Next

        ' Step 2: If we have 2 or more unique edges, create the operation.
        If selectedEdges.Count >= 2 Then
            ' The command is built now to test WasExecutedSuccessfully, and that same instance is
            ' registered on click.
            Dim alignSelectedCommand As New AlignEdgesCommand(form.LineBendDrawingTool1, selectedEdges)
            If alignSelectedCommand.WasExecutedSuccessfully Then
                ContextMenuItemBuilder.AddMenuItem(menu, "&Align Selected Edges", Sub()
                                                                                       UndoManager.RegisterAndExecute(alignSelectedCommand)
                                                                                       InspectorManager.RefreshInspector(form.InspectorControl)
                                                                                       canvasControl.Panel.Invalidate()
                                                                                   End Sub)
                addedItems = True
            End If
        End If

        ' --- "Align Chain from Selection" option (uses the same alignment command) ---
        Dim shapeChain = form.LineBendDrawingTool1.GetShapeAndNeighborSCs(shape)
        Dim edgesForChainOperation As List(Of SelectionManager.EdgeIdentifier) = Nothing
        Dim containsSelectedEdge = False

        ' Check if the target edge is part of the current multiple edge selection.
        If SelectionManager.SelectedEdgeIdentifiers.Contains(New SelectionManager.EdgeIdentifier(shape, targetVertexIndex)) Then
            ' If the clicked edge is part of a multi-selection, treat it as a single edge operation.
            edgesForChainOperation = New List(Of SelectionManager.EdgeIdentifier) From {
                New SelectionManager.EdgeIdentifier(shape, targetVertexIndex)
            }
            ' A clicked edge that is already in the edge selection is aligned on its own rather
            ' than as a chain.
            containsSelectedEdge = True
        Else
            ' Otherwise, perform a chain operation starting from the right-clicked edge.
            edgesForChainOperation = form.LineBendDrawingTool1.GetEdgeChainFromSCs(shapeChain, containsSelectedEdge, shape, targetVertexIndex)
        End If

        ' Add the "Align Chain" menu item if a valid chain was found.
        If edgesForChainOperation IsNot Nothing AndAlso edgesForChainOperation.Count > 0 Then
            ' If a chain is found, a command is created. Its evaluation determines if it's valid and executable.
            Dim alignChainCommand As New AlignEdgesCommand(form.LineBendDrawingTool1, edgesForChainOperation)

            ' Only a command reporting WasExecutedSuccessfully gets an item. The same instance
            ' runs on click.
            If alignChainCommand.WasExecutedSuccessfully Then
                ' Add the "Align Chain" menu item only if the command can be executed.
                ContextMenuItemBuilder.AddMenuItem(menu, "Align Cha&in from Selection", Sub()
                                                                                            UndoManager.RegisterAndExecute(alignChainCommand)
                                                                                            InspectorManager.RefreshInspector(form.InspectorControl)
                                                                                            canvasControl.Panel.Invalidate()
                                                                                        End Sub)
                addedItems = True
            End If
        End If

        ' True when either align item was added.
        Return addedItems
    End Function

End Module
