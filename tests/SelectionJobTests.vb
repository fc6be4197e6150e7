Imports Xunit

Namespace LineBendDrawer.Tests

    ''' <summary>
    ''' Selection and group jobs (S1-S12), each driven through the handler, key or menu item that
    ''' the user's click, key or menu choice reaches in a shown Form1.
    ''' </summary>
    <Collection("Program state")>
    Public Class SelectionJobTests

        ''' <summary>Draws two loose shapes and leaves nothing selected (drawing selects the new shape).</summary>
        Private Shared Function TwoShapes(form As Form1) As PolylineShape()
            ' a is an L from (0,0) through (100,0) to (100,100). b is a straight line from (300,0)
            ' to (400,0), so the two shapes are well apart.
            Dim a = DrawLine(form.DrawingModel, New PointF(0, 0), New PointF(100, 0), New PointF(100, 100))
            Dim b = DrawLine(form.DrawingModel, New PointF(300, 0), New PointF(400, 0))
            SelectionManager.ClearSelection(form)
            Return {a, b}
        End Function

        ''' <summary>Draws a line that starts on an existing vertex, as a Shift+click on it does.</summary>
        Private Shared Function DrawFrom(model As DrawingModel, start As Vertex, p As PointF) As PolylineShape
            ' Builds the active line the way a user would: first the existing Vertex object
            ' itself, so it is shared rather than duplicated, then a new vertex at p, and then the
            ' shape. Each step goes through UndoManager. Shapes.Last assumes the new shape is
            ' appended.
            UndoManager.RegisterAndExecute(New AddVertexToActiveLineCommand(model, start))
            UndoManager.RegisterAndExecute(New AddVertexToActiveLineCommand(model, model.CreateVertex(p, 0F)))
            UndoManager.RegisterAndExecute(New CreateShapeFromActiveLineCommand(model))
            Return model.Shapes.Last()
        End Function

        ''' <summary>Clicks the shape's first segment with the selection tool (Ctrl+click, or any click once something is selected).</summary>
        Private Shared Sub ClickShape(form As Form1, shape As PolylineShape)
            ' Clears any vertex left as drag target from an earlier step, so the click is handled
            ' as a click on the segment.
            InteractionState.PotentialDragTarget = Nothing
            Dim s = shape.Segments(0)
            ' Clicks the midpoint of the first segment: for b, from (300,0) to (400,0), that is
            ' (350,0).
            InteractionState.CurrentMouseWorldPosition = New PointF((s.StartPoint.X + s.EndPoint.X) / 2, (s.StartPoint.Y + s.EndPoint.Y) / 2)
            Call New SelectionClickHandler().HandleLeftClick(form)
        End Sub

        ''' <summary>The vertex menu that a right-click on the selection opens at the shape's first vertex (pointer just on its first segment).</summary>
        Private Shared Function VertexMenu(form As Form1, shape As PolylineShape) As ContextMenuStrip
            Dim s = shape.Segments(0)
            ' Puts the pointer one tenth of the way along the first segment, for example (10,0) on
            ' a segment from (0,0) to (100,0). The menu is built directly for the first vertex,
            ' without being shown.
            InteractionState.CurrentMouseWorldPosition = New PointF(s.StartPoint.X + (s.EndPoint.X - s.StartPoint.X) / 10, s.StartPoint.Y + (s.EndPoint.Y - s.StartPoint.Y) / 10)
            Return ContextMenuDirector.CreateVertexContextMenu(form, shape.Vertices(0), shape)
        End Function

        ''' <summary>Clicks the menu item with the text, searching submenus too.</summary>
        Private Shared Sub Click(items As ToolStripItemCollection, text As String)
            ' FindItem returns Nothing when no item has the text, so PerformClick then throws and
            ' the test fails.
            FindItem(items, text).PerformClick()
        End Sub

        Private Shared Function FindItem(items As ToolStripItemCollection, text As String) As ToolStripMenuItem
            ' Searches depth-first. An item is checked before its own submenu, and earlier items
            ' win. OfType skips separators and other items that are not menu items. Texts are
            ' compared exactly, including any & mnemonic marker.
            For Each item In items.OfType(Of ToolStripMenuItem)()
                If item.Text = text Then Return item
                Dim inner = FindItem(item.DropDownItems, text)
                If inner IsNot Nothing Then Return inner
            Next
            Return Nothing
        End Function

        ''' <summary>Shift+Ctrl+drag from one world point to another.</summary>
        Private Shared Sub Marquee(form As Form1, fromPoint As PointF, toPoint As PointF)
            Dim marqueeHandler As New MarqueeSelectionHandler()
            ' One event object serves for press, move and release, and its pixel position is 0,0.
            ' The world position is set in InteractionState before each call.
            Dim press As New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0)
            InteractionState.CurrentMouseWorldPosition = fromPoint
            marqueeHandler.HandleMouseDown(form, press)
            InteractionState.CurrentMouseWorldPosition = toPoint
            marqueeHandler.HandleMouseMove(form, press)
            marqueeHandler.HandleMouseUp(form, press)
        End Sub

        <Fact>
        Public Sub S1_ClickTogglesAShape_AndAGroupMemberTogglesTheGroup()
            Using form = ShowForm()
                Dim shapes = TwoShapes(form)
                ' shapes(1) is a straight horizontal line: its bounds have no height.
                ClickShape(form, shapes(1))
                ' The first click selects b alone and shows the selection toolbar. The second
                ' click on the same shape toggles it off and hides the toolbar.
                Assert.Equal({shapes(1)}, SelectionManager.AllSelectedShapes)
                Assert.True(form.SelectionToolbar1.Visible)

                ClickShape(form, shapes(1))
                Assert.False(SelectionManager.HasSelection)
                Assert.False(form.SelectionToolbar1.Visible)

                ' Once both shapes are in one super group, clicking either member selects the
                ' whole group, which makes the count 2.
                UndoManager.RegisterAndExecute(New CreateSuperGroupCommand(form.DrawingModel, shapes.ToList()))
                SelectionManager.ClearSelection(form)
                ClickShape(form, shapes(1))
                Assert.Equal(2, SelectionManager.SelectionCount)
                Assert.True(SelectionManager.HasSuperGroupSelection)
            End Using
        End Sub

        <Fact>
        Public Sub S2_CtrlAAndCanvasMenuSelectAll()
            Using form = ShowForm()
                TwoShapes(form)
                ' Ctrl+A selects both shapes. The canvas menu is then searched for "Select &All",
                ' with the mnemonic included.
                Key(form, Keys.Control Or Keys.A)
                Assert.Equal(2, SelectionManager.SelectionCount)

                SelectionManager.ClearSelection(form)
                Click(CanvasMenuBuilder.CreateCanvasContextMenu(form).Items, "Select &All")
                Assert.Equal(2, SelectionManager.SelectionCount)
                Assert.True(form.SelectionToolbar1.Visible)
            End Using
        End Sub

        <Fact>
        Public Sub S3_EscapeRightClickAndMenusClearTheSelection()
            Using form = ShowForm()
                Dim shapes = TwoShapes(form)
                ' Selects both shapes again before each way of clearing, so every check starts
                ' from the same two-shape selection.
                Dim selectAll = Sub() SelectionManager.SelectAllShapes(form.DrawingModel, form)

                selectAll()
                Key(form, Keys.Escape)
                Assert.False(SelectionManager.HasSelection)

                selectAll()
                ' (200,500) is away from both shapes, which lie between y 0 and y 100, so the
                ' right-click lands on empty canvas.
                InteractionState.CurrentMouseWorldPosition = New PointF(200, 500)
                Call New SelectionClickHandler().HandleRightClick(form)
                Assert.False(SelectionManager.HasSelection)

                selectAll()
                Click(CanvasMenuBuilder.CreateCanvasContextMenu(form).Items, "&Deselect")
                Assert.False(SelectionManager.HasSelection)

                selectAll()
                ' The vertex menu's clear item embeds the selection count in its text, which is 2
                ' here.
                Click(VertexMenu(form, shapes(0)).Items, String.Format(Localizer.CtxMenu_Selection_ClearCount(), 2))
                Assert.False(SelectionManager.HasSelection)
                Assert.False(form.SelectionToolbar1.Visible)
            End Using
        End Sub

        <Fact>
        Public Sub S4_MarqueeSelectsTheVerticesOfCrossedSegments()
            Using form = ShowForm()
                Dim shapes = TwoShapes(form)
                ClickShape(form, shapes(1))
                ' Records the toolbar's position while b is selected. b's right edge is at x 400,
                ' and the marquee selection below ends at x 100, which is where the 300 in the
                ' later check comes from.
                Dim toolbarLeft = form.SelectionToolbar1.Left
                ' The box from (40,−20) to (60,20) crosses only a's first segment, from (0,0) to
                ' (100,0). Only that segment's two end vertices are expected in the selection.
                Marquee(form, New PointF(40, -20), New PointF(60, 20))

                Dim geo = SelectionManager.CurrentGeometricSelection
                Assert.True(SelectionManager.HasGeometricSelection)
                Assert.True(geo.ContainsVertex(shapes(0).Vertices(0)))
                Assert.True(geo.ContainsVertex(shapes(0).Vertices(1)))
                Assert.False(geo.ContainsVertex(shapes(0).Vertices(2)))
                Assert.False(shapes(1).Vertices.Any(Function(v) geo.ContainsVertex(v)))
                ' The selection handles and toolbar move from the clicked shape onto the marquee selection.
                Assert.Equal(toolbarLeft - 300, form.SelectionToolbar1.Left)
            End Using
        End Sub

        <Fact>
        Public Sub S5_RefinementGrowsShrinksTogglesAndClears()
            Using form = ShowForm()
                Dim shapes = TwoShapes(form)
                Dim corner = shapes(0).Vertices(1)
                Marquee(form, New PointF(40, -20), New PointF(60, 20))
                Dim refine As New GeometricSelectionRefinementHandler()
                ' (50,0) lies on the crossed segment, inside the current geometric selection.
                Dim inside = New PointF(50, 0)

                InteractionState.CurrentMouseWorldPosition = inside
                ' A right-click inside the selection grows it, which brings in a's third vertex at
                ' (100,100).
                refine.HandleRightClick(form)
                Assert.True(SelectionManager.IsVertexInGeometricSelection(shapes(0).Vertices(2)))

                Dim wasSelected = SelectionManager.CurrentGeometricSelection.IsVertexSelected(corner)
                ' Toggling the corner at (100,0) must flip its selected state, whichever state it
                ' started in.
                SelectionManager.ToggleGeometricVertexClassification(corner)
                Assert.NotEqual(wasSelected, SelectionManager.CurrentGeometricSelection.IsVertexSelected(corner))

                ' Records the most recently selected vertex before the click. A left click at the
                ' same point must then remove that vertex.
                Dim last = SelectionManager.LastGeometricallySelectedVertex
                refine.HandleLeftClick(form)
                Assert.False(SelectionManager.IsVertexInGeometricSelection(last))

                ' A right-click away from every shape clears the whole selection and hides the
                ' toolbar.
                InteractionState.CurrentMouseWorldPosition = New PointF(200, 500)
                refine.HandleRightClick(form)
                Assert.False(SelectionManager.HasSelection)
                Assert.False(form.SelectionToolbar1.Visible)
            End Using
        End Sub

        <Fact>
        Public Sub S6_VertexMenuSelectsConnectedShapes_AndRemovesOneFromTheSelection()
            Using form = ShowForm()
                ' b starts on a's first vertex at (0,0) and runs down to (0,100), so the two
                ' shapes are connected through that shared vertex.
                Dim a = DrawLine(form.DrawingModel, New PointF(0, 0), New PointF(200, 0))
                Dim b = DrawFrom(form.DrawingModel, a.Vertices(0), New PointF(0, 100))
                SelectionManager.ClearSelection(form)
                SelectionManager.ToggleIndividualShape(a)

                ' Only a is selected when the item is clicked, but afterwards only b must be
                ' selected.
                Click(VertexMenu(form, a).Items, Localizer.CtxMenu_Selection_SelectAtom())
                Assert.Equal({b}, SelectionManager.AllSelectedShapes)

                SelectionManager.SelectAllShapes(form.DrawingModel, form)
                ' With both shapes selected, the right edge is a's x of 200. Once a is removed,
                ' b's right edge is at 0, so the toolbar should move 200 to the left.
                Dim toolbarLeft = form.SelectionToolbar1.Left
                Click(VertexMenu(form, a).Items, Localizer.CtxMenu_Selection_RemoveFromSelection())
                Assert.Equal({b}, SelectionManager.AllSelectedShapes)
                ' The selection toolbar follows the right edge of what is still selected.
                Assert.Equal(toolbarLeft - 200, form.SelectionToolbar1.Left)
            End Using
        End Sub

        <Fact>
        Public Sub S7_GroupAndUngroupFromTheVertexMenu()
            Using form = ShowForm()
                Dim shapes = TwoShapes(form)
                SelectionManager.SelectAllShapes(form.DrawingModel, form)
                ' Grouping puts both shapes into one super group. That group is then the only
                ' selected group.
                Click(VertexMenu(form, shapes(0)).Items, "Group Selection")
                Dim group = form.DrawingModel.FindSuperGroupContainingShape(shapes(0))
                Assert.Same(group, form.DrawingModel.FindSuperGroupContainingShape(shapes(1)))
                Assert.Equal({group}, SelectionManager.AllSelectedSuperGroups)

                ' The Ungroup item's text includes the group's Name. Ungrouping leaves no groups,
                ' with both shapes still selected as individual shapes.
                Click(VertexMenu(form, shapes(0)).Items, $"Ungroup '{group.Name}'")
                Assert.Empty(form.DrawingModel.SuperGroups)
                Assert.Equal(2, SelectionManager.SelectedIndividualShapes.Count)

                ' Two groups selected: "Add All to New Group" joins their members.
                Dim c = DrawLine(form.DrawingModel, New PointF(0, 300), New PointF(100, 300))
                Dim d = DrawLine(form.DrawingModel, New PointF(300, 300), New PointF(400, 300))
                ' Rebuilds the first group and adds c and d as a second group. Clicking one member
                ' of each group then selects both groups.
                UndoManager.RegisterAndExecute(New CreateSuperGroupCommand(form.DrawingModel, shapes.ToList()))
                UndoManager.RegisterAndExecute(New CreateSuperGroupCommand(form.DrawingModel, New List(Of PolylineShape) From {c, d}))
                SelectionManager.ClearSelection(form)
                ClickShape(form, shapes(0))
                ClickShape(form, c)
                Click(VertexMenu(form, c).Items, "Add All to New Group")
                Dim joined = form.DrawingModel.SuperGroups.Single()
                ' The four shapes of the two groups end up in a single new group.
                Assert.Equal(4, joined.MemberShapes.Count)
                ' Redo takes the two old groups, which undo brought back, away again.
                Key(form, Keys.Control Or Keys.Z)
                Assert.Equal(2, form.DrawingModel.SuperGroups.Count)
                Key(form, Keys.Control Or Keys.Y)
                ' Ctrl+Y must bring back the same group object that was joined, not a newly built
                ' one.
                Assert.Same(joined, form.DrawingModel.SuperGroups.Single())
            End Using
        End Sub

        <Fact>
        Public Sub S8_MergeSelectionJoinsAChainIntoOnePolyline()
            Using form = ShowForm()
                Dim a = DrawLine(form.DrawingModel, New PointF(0, 0), New PointF(100, 0))
                ' b starts on a's end vertex at (100,0), so the two shapes form a chain with three
                ' distinct vertices.
                Dim b = DrawFrom(form.DrawingModel, a.Vertices(1), New PointF(100, 100))
                SelectionManager.SelectAllShapes(form.DrawingModel, form)

                ' Merging gives one shape with three vertices, because the shared vertex is
                ' counted once. The merged shape becomes the selection.
                Click(VertexMenu(form, a).Items, "Merge Selection")
                Dim merged = form.DrawingModel.Shapes.Single()
                Assert.Equal(3, merged.Vertices.Count)
                Assert.Equal({merged}, SelectionManager.AllSelectedShapes)

                UndoManager.Undo()
                ' Undo restores the original two shape objects, in their original order.
                Assert.Equal({a, b}, form.DrawingModel.Shapes)

                ' Three arms meeting at one vertex are a branch, not a chain.
                DrawFrom(form.DrawingModel, a.Vertices(1), New PointF(200, 0))
                SelectionManager.SelectAllShapes(form.DrawingModel, form)
                ' With a branch in the drawing, the menu has no Merge item at all, so FindItem
                ' returns Nothing.
                Assert.Null(FindItem(VertexMenu(form, a).Items, "Merge Selection"))
            End Using
        End Sub

        <Fact>
        Public Sub S9_DeleteKeyRemovesTheSelectedShapes()
            Using form = ShowForm()
                Dim shapes = TwoShapes(form)
                ClickShape(form, shapes(0))
                ' Delete removes a together with its vertices, checked here through a's first
                ' vertex, and clears the selection.
                Key(form, Keys.Delete)
                Assert.Equal({shapes(1)}, form.DrawingModel.Shapes)
                Assert.DoesNotContain(shapes(0).Vertices(0), form.DrawingModel.Vertices)
                Assert.False(SelectionManager.HasSelection)

                UndoManager.Undo()
                ' Undo brings the deleted shape back.
                Assert.Equal(2, form.DrawingModel.Shapes.Count)
            End Using
        End Sub

        <Fact>
        Public Sub S10_AnchorDragOntoAnotherShapeAnchorsTheSelection()
            Using form = ShowForm()
                Dim shapes = TwoShapes(form)
                ClickShape(form, shapes(0))
                ' Alt+drag from the anchor handle creates this handler (DragManager.InitializeDrag).
                Dim drag As New AnchorDragHandler(SelectionManager.AllSelectedShapes, New PointF(50, 0), form.DrawingModel)
                ' Moving and dropping at (350,0), which lies on b, yields a command. Once that
                ' command is registered, b is a's parent.
                drag.HandleDragMove(form, New PointF(350, 0))
                UndoManager.RegisterAndExecute(drag.FinalizeDrag(form, New PointF(350, 0)))
                Assert.Same(shapes(1), form.DrawingModel.FindParentOf(shapes(0)))

                ' A drop at (50,0), back on the dragged shape itself, gives Nothing, so there is
                ' no command to register.
                Assert.Null(New AnchorDragHandler({shapes(0)}.ToList(), PointF.Empty, form.DrawingModel).FinalizeDrag(form, New PointF(50, 0)))
            End Using
        End Sub

        <Fact>
        Public Sub S11_AnchorMenuItemsRemoveAnchors()
            Using form = ShowForm()
                Dim parent = DrawLine(form.DrawingModel, New PointF(0, 0), New PointF(100, 0))
                ' The children are horizontal lines at y 50, 100 and 150, all anchored to the
                ' parent by a single command.
                Dim kids = {50, 100, 150}.Select(Function(y) DrawLine(form.DrawingModel, New PointF(0, y), New PointF(100, y))).ToList()
                UndoManager.RegisterAndExecute(New CreateAnchorsCommand(form.DrawingModel, parent, kids))
                SelectionManager.ClearSelection(form)

                ' These menu texts embed the shapes through string interpolation, so they depend
                ' on how PolylineShape converts to a string.
                Click(VertexMenu(form, kids(0)).Items, $"&Remove Anchor from {parent}")
                Assert.Null(form.DrawingModel.FindParentOf(kids(0)))

                Click(VertexMenu(form, parent).Items, $"Detach {kids(1)}")
                ' Detaching kids(1) from the parent's menu leaves kids(2) as the parent's only
                ' child, because kids(0) was already removed.
                Assert.Equal({kids(2)}, form.DrawingModel.FindChildrenOf(parent))

                Click(VertexMenu(form, parent).Items, $"Detach &Child {kids(2)}")
                Assert.Empty(form.DrawingModel.FindChildrenOf(parent))

                UndoManager.Undo()
                UndoManager.Undo()
                ' The two undos bring back the last two detachments, so the parent has children
                ' again when Detach All is clicked.
                Click(VertexMenu(form, parent).Items, "Detach &All Children")
                Assert.Empty(form.DrawingModel.FindChildrenOf(parent))
            End Using
        End Sub

        <Fact>
        Public Sub S12_ClearAllButtonEmptiesTheDrawingAndTheSelection()
            Using form = ShowForm()
                TwoShapes(form)
                SelectionManager.SelectAllShapes(form.DrawingModel, form)
                ' The Clear button empties the drawing, clears the selection and hides the
                ' selection toolbar.
                form.ToolbarControl1.btnClear.PerformClick()
                Assert.Empty(form.DrawingModel.Shapes)
                Assert.False(SelectionManager.HasSelection)
                Assert.False(form.SelectionToolbar1.Visible)
            End Using
        End Sub

        <Fact>
        Public Sub S12_AfterClearAllUndoBringsNothingBack_AndTheNextClickStartsANewLine()
            Using form = ShowForm()
                TwoShapes(form)
                InteractionState.CurrentMouseWorldPosition = New PointF(200, 200)
                ClickManager.HandleLeftClick(form) ' a line is being drawn
                form.ToolbarControl1.btnClear.PerformClick()
                ' Two undos after Clear all bring back neither the shapes nor the line that was
                ' being drawn.
                Key(form, Keys.Control Or Keys.Z)
                Key(form, Keys.Control Or Keys.Z)
                Assert.Empty(form.DrawingModel.Shapes)
                Assert.Empty(form.DrawingModel.ActiveVertices)

                ' A click at the same point, (200,200), starts a fresh line with one active vertex
                ' and waits for its end point.
                ClickManager.HandleLeftClick(form)
                Assert.Single(form.DrawingModel.ActiveVertices)
                Assert.Equal(DrawingPhase.PlacingLineEnd, InteractionState.CurrentDrawingPhase)
            End Using
        End Sub

    End Class

End Namespace
