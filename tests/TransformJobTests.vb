Imports System.Reflection
Imports Xunit

Namespace LineBendDrawer.Tests

    ''' <summary>
    ''' The transform and clipboard jobs (T1-T9, C1-C3), each driven through the control, key or
    ''' menu path that Form1 joins to it. C4 (the S-key code export) has no test: it writes into
    ''' My Documents and, started from the test runner, would open a folder dialog.
    ''' </summary>
    <Collection("Program state")>
    Public Class TransformJobTests

        ''' <summary>
        ''' Builds a single left-button press at a screen point with zero wheel delta; the same
        ''' arguments serve for down, move and up, on both the canvas panel and toolbar buttons.
        ''' </summary>
        Private Shared Function Mouse(p As Point) As MouseEventArgs
            Return New MouseEventArgs(MouseButtons.Left, 1, p.X, p.Y, 0)
        End Function

        ''' <summary>Presses on a canvas point, drags to another and releases, as the mouse does.</summary>
        Private Shared Sub DragOnCanvas(form As Form1, fromWorld As PointF, toWorld As PointF)
            ' Works in world coordinates and converts each point with the view's current
            ' transform, so the drag lands on the intended world points at whatever zoom ShowForm
            ' left in place.
            Dim panel = form.CanvasControl1.Panel
            ' The shared world position is set to the start point before the press, so code that
            ' reads InteractionState during the press sees the press point and not a position left
            ' over from an earlier test.
            InteractionState.CurrentMouseWorldPosition = fromWorld
            ' Only one move is raised between press and release, so the result depends on the end
            ' point alone and not on a path of intermediate positions.
            Raise(panel, "OnMouseDown", Mouse(ViewManager.WorldToScreen(fromWorld)))
            Raise(panel, "OnMouseMove", Mouse(ViewManager.WorldToScreen(toWorld)))
            Raise(panel, "OnMouseUp", Mouse(ViewManager.WorldToScreen(toWorld)))
        End Sub

        ''' <summary>Builds the selection's transform menu and clicks the item with this text.</summary>
        Private Shared Sub ClickTransformItem(form As Form1, text As String)
            ' The menu is built fresh from the current selection each time and disposed after the
            ' click, so no items or handlers carry over between calls.
            Using menu As New ContextMenuStrip()
                TransformMenuBuilder.AddTransformMenuItems(menu, form, SelectionManager.AllSelectedShapes)
                ' First throws when no item has exactly this text, so the lookup goes through the
                ' same Localizer strings the builder uses rather than literal labels.
                menu.Items.OfType(Of ToolStripMenuItem)().First(Function(i) i.Text = text).PerformClick()
            End Using
        End Sub

        ''' <summary>A triangle with radius-20 bends, closed on its first corner as the drawing tool closes it.</summary>
        Private Shared Function ClosedTriangle(model As DrawingModel, ParamArray corners As PointF()) As PolylineShape
            ' Each corner gets bend radius 20; CreateVertex is given the radius here, while
            ' DrawLine passes 0 and gets sharp corners.
            For Each p In corners
                UndoManager.RegisterAndExecute(New AddVertexToActiveLineCommand(model, model.CreateVertex(p, 20.0F)))
            Next
            ' Passing the first active vertex with True closes the line on its first corner, which
            ' is how the drawing tool closes a shape.
            UndoManager.RegisterAndExecute(New CreateShapeFromActiveLineCommand(model, model.ActiveVertices(0), True))
            ' Single fails unless the model holds exactly one shape, so this must run on a freshly
            ' shown form.
            Return model.Shapes.Single()
        End Function

        ''' <summary>
        ''' Heading of the segment from vertex index to index + 1, in degrees from Atan2, so in the
        ''' range -180 to 180; for example (0,0) to (100,0) gives 0 and (100,0) to (100,50) gives
        ''' 90. The index must be below the last vertex.
        ''' </summary>
        Private Shared Function Direction(shape As PolylineShape, index As Integer) As Double
            Dim a = shape.Vertices(index).Position, b = shape.Vertices(index + 1).Position
            Return Math.Atan2(b.Y - a.Y, b.X - a.X) * 180.0 / Math.PI
        End Function

        ''' <summary>
        ''' Straight distance between the same two vertices, ignoring any bend; (0,0) to (100,0)
        ''' gives 100.
        ''' </summary>
        Private Shared Function Length(shape As PolylineShape, index As Integer) As Double
            Return GeometryUtils_Core.Distance(shape.Vertices(index).Position, shape.Vertices(index + 1).Position)
        End Function

        ''' <summary>
        ''' X coordinates in vertex order, for exact array comparison against Single literals.
        ''' </summary>
        Private Shared Function Xs(shape As PolylineShape) As Single()
            Return shape.Vertices.Select(Function(v) v.Position.X).ToArray()
        End Function

        ''' <summary>
        ''' Drags the toolbar Move button with no selection call first and expects the just-drawn
        ''' line to move by the button offset. The test then expects a marquee selection of vertices
        ''' to move under the same drag.
        ''' </summary>
        <Fact>
        Public Sub T1_MoveButtonDragMovesTheSelectionOrTheMarqueeVertices()
            Using form = ShowForm()
                Dim shape = DrawLine(form.DrawingModel, New PointF(0, 0), New PointF(100, 0), New PointF(100, 50))
                Dim btn = form.SelectionToolbar1.btnMove

                ' Press at (5,5), move to (45,25): the button-local offset (40,20) shows up
                ' unchanged in world units, taking x from 0,100,100 to 40,140,140 and the last y
                ' from 50 to 70.
                Raise(btn, "OnMouseDown", Mouse(New Point(5, 5)))
                Raise(btn, "OnMouseMove", Mouse(New Point(45, 25)))
                Raise(btn, "OnMouseUp", Mouse(New Point(45, 25)))
                Assert.Equal({40.0F, 140.0F, 140.0F}, Xs(shape))
                Assert.Equal(70.0F, shape.Vertices(2).Position.Y)
                ' A single Undo restores all three vertices, so the whole drag is recorded as one
                ' undo step.
                UndoManager.Undo()
                Assert.Equal({0.0F, 100.0F, 100.0F}, Xs(shape))

                ' A marquee selection alone moves its vertices.
                SelectionManager.SelectGeometricRegion(New RectangleF(-10, -10, 130, 80), form.DrawingModel)
                ' The marquee (-10,-10) to (120,70) encloses every vertex, and the offset (10,0)
                ' adds 10 to each x.
                Raise(btn, "OnMouseDown", Mouse(New Point(5, 5)))
                Raise(btn, "OnMouseMove", Mouse(New Point(15, 5)))
                Raise(btn, "OnMouseUp", Mouse(New Point(15, 5)))
                Assert.Equal({10.0F, 110.0F, 110.0F}, Xs(shape))
            End Using
        End Sub

        ''' <summary>
        ''' Three Right presses and one Shift+Down are expected to add (3,10) to a vertex, moving
        ''' (100,50) to (103,60). Each press repaints at once, and one Undo takes back the whole
        ''' sequence.
        ''' </summary>
        <Fact>
        Public Sub T2_ArrowKeysNudgeTheSelectionAsOneUndoStep()
            Using form = ShowForm()
                Dim shape = DrawLine(form.DrawingModel, New PointF(0, 0), New PointF(100, 0), New PointF(100, 50))
                ' Lets pending timers and paints finish before the counter is attached, so it
                ' counts only paints caused by the key presses.
                Pump(50)
                Dim paints = 0
                AddHandler form.CanvasControl1.Panel.Paint, Sub() paints += 1
                For i = 1 To 3
                    KeyboardManager.Handle_Form_KeyDown(form, New KeyEventArgs(Keys.Right))
                Next
                KeyboardManager.Handle_Form_KeyDown(form, New KeyEventArgs(Keys.Shift Or Keys.Down))
                ' Each step is painted at once.
                Assert.Equal(4, paints)
                ' The key-up ends the nudge sequence; the single Undo below expects all four
                ' presses to form one step.
                KeyboardManager.Handle_Form_KeyUp(form, New KeyEventArgs(Keys.Down))

                Assert.Equal(New PointF(103, 60), shape.Vertices(2).Position)
                UndoManager.Undo()
                Assert.Equal(New PointF(100, 50), shape.Vertices(2).Position)
            End Using
        End Sub

        ''' <summary>
        ''' With a marquee over all vertices, each Ctrl+Up is expected to turn the selection rigidly
        ''' by 1 degree. Two presses change the first edge's heading from 0 to -2 while its length
        ''' stays 100.
        ''' </summary>
        <Fact>
        Public Sub T3_CtrlArrowsAndVertexDragMoveAMarqueeSelectionRigidly()
            Using form = ShowForm()
                Dim shape = DrawLine(form.DrawingModel, New PointF(0, 0), New PointF(100, 0), New PointF(100, 50))
                SelectionManager.SelectGeometricRegion(New RectangleF(-10, -10, 130, 80), form.DrawingModel)
                Dim before = Direction(shape, 0)

                KeyboardManager.Handle_Form_KeyDown(form, New KeyEventArgs(Keys.Control Or Keys.Up))
                ' The first press's repaint is pumped away here, so the counter sees only what the
                ' second press triggers.
                Pump(50)
                Dim paints = 0
                AddHandler form.CanvasControl1.Panel.Paint, Sub() paints += 1
                KeyboardManager.Handle_Form_KeyDown(form, New KeyEventArgs(Keys.Control Or Keys.Up))
                ' The second step, with nothing else left to paint, is painted at once.
                Assert.Equal(1, paints)
                KeyboardManager.Handle_Form_KeyUp(form, New KeyEventArgs(Keys.Up))
                Assert.Equal(before - 2.0, Direction(shape, 0), 2)
                Assert.Equal(100.0, Length(shape, 0), 2)
                ' One Undo returns vertex 0 to (0,0), so both turn steps share one undo entry.
                UndoManager.Undo()
                Assert.Equal(New PointF(0, 0), shape.Vertices(0).Position)

                ' Dragging a selected vertex carries the others along.
                Dim v = shape.Vertices(1)
                InteractionState.CurrentMouseWorldPosition = v.Position
                InteractionState.PotentialDragTarget = v
                ' Drag state is set directly: the press point and target are placed in
                ' InteractionState before InitializeDrag picks the handler, with no mouse events
                ' raised.
                DragManager.InitializeDrag(form)
                Assert.IsType(Of GeometricRigidDragHandler)(DragManager.GetActiveDragHandler())
                InteractionState.CurrentMouseWorldPosition = New PointF(v.Position.X + 20, v.Position.Y + 10)
                ' No HandleDragMove call is made; the end position alone gives the offset (20,10),
                ' which is expected on the unclicked vertices 0 and 2 as well.
                DragManager.HandleDragEnd(form)
                Assert.Equal(New PointF(20, 10), shape.Vertices(0).Position)
                Assert.Equal(New PointF(120, 60), shape.Vertices(2).Position)
            End Using
        End Sub

        ''' <summary>
        ''' On the vertical line (0,0) to (0,100), Ctrl+Right is expected to move vertex 0 one unit
        ''' along Y; the sign is not checked. Ctrl+Left must then bring it back to exactly (0,0), so
        ''' the two keys act in opposite directions.
        ''' </summary>
        <Fact>
        Public Sub T3_CtrlLeftAndRightSlideAlongAVerticalReferenceInOppositeWays()
            Using form = ShowForm()
                Dim shape = DrawLine(form.DrawingModel, New PointF(0, 0), New PointF(0, 100))
                SelectionManager.SelectGeometricRegion(New RectangleF(-10, -10, 20, 120), form.DrawingModel)

                KeyboardManager.Handle_Form_KeyDown(form, New KeyEventArgs(Keys.Control Or Keys.Right))
                KeyboardManager.Handle_Form_KeyUp(form, New KeyEventArgs(Keys.Right))
                Assert.Equal(1.0F, Math.Abs(shape.Vertices(0).Position.Y))
                KeyboardManager.Handle_Form_KeyDown(form, New KeyEventArgs(Keys.Control Or Keys.Left))
                KeyboardManager.Handle_Form_KeyUp(form, New KeyEventArgs(Keys.Left))
                Assert.Equal(New PointF(0, 0), shape.Vertices(0).Position)
            End Using
        End Sub

        ''' <summary>
        ''' A corner with bend radius 3 is the only vertex inside the marquee (90,-10) to (110,10).
        ''' A press on it hits the tangent handle at tangent distance 0, yet the rigid handler is
        ''' still expected to take the drag and move the corner.
        ''' </summary>
        <Fact>
        Public Sub T3_DraggingAMarqueeSelectedBentCornerMovesTheSelectionRigidly()
            Using form = ShowForm()
                Dim shape = DrawLine(form.DrawingModel, New PointF(0, 0), New PointF(100, 0), New PointF(100, 50))
                Dim corner = shape.Vertices(1)
                UndoManager.RegisterAndExecute(New ChangeBendRadiusCommand(corner, 3, form.DrawingModel))
                SelectionManager.SelectGeometricRegion(New RectangleF(90, -10, 20, 20), form.DrawingModel)

                ' The press hits the corner's tangent handle, which lies on it at tangent distance 0.
                InteractionState.CurrentMouseWorldPosition = corner.Position
                HitDetection.UpdateHoverState(form.DrawingModel)
                DragInitiationHandler.CapturePotentialDragTarget(form)
                DragManager.InitializeDrag(form)
                Assert.IsType(Of GeometricRigidDragHandler)(DragManager.GetActiveDragHandler())
                InteractionState.CurrentMouseWorldPosition = New PointF(120, -20)
                DragManager.HandleDragEnd(form)
                Assert.Equal(0F, corner.TangentDistance)
                Assert.NotEqual(New PointF(100, 0), corner.Position)
            End Using

            ' A turn about the boundary vertex lands the arc where the preview turned it.
            Using form = DrawingJobTests.NewDrawing(20D)
                form.ToolbarControl1.ShowBendCross = True
                For Each p In {New PointF(0, 300), New PointF(100, 300), New PointF(200, 350), New PointF(200, 450)}
                    DrawingJobTests.ClickAt(form, p.X, p.Y)
                Next
                ClickManager.HandleRightClick(form)
                Dim bent = form.DrawingModel.Shapes.Single().Vertices(2)
                ' The region spans x 150 to 250 and y 320 to 470, so it takes the vertices at
                ' (200,350) and (200,450) and leaves (0,300) and (100,300) out.
                SelectionManager.SelectGeometricRegion(New RectangleF(150, 320, 100, 150), form.DrawingModel)
                InteractionState.CurrentMouseWorldPosition = bent.Position
                InteractionState.PotentialDragTarget = bent
                DragManager.InitializeDrag(form)
                InteractionState.CurrentMouseWorldPosition = New PointF(100, 400)
                DragManager.HandleDragMove(form)
                ' The bend centre shown after one drag move is captured, and the release must
                ' leave exactly the same centre.
                Dim preview = bent.StoredBendCenter
                DragManager.HandleDragEnd(form)
                Assert.Equal(preview, bent.StoredBendCenter)
            End Using
        End Sub

        ''' <summary>
        ''' The rotation handle sits 30 units above the top centre of the selection box. Dragging it
        ''' to a point right of the centre turns the pointer's direction from straight up to
        ''' straight right, a quarter turn, so the first edge's heading goes from 0 to 90.
        ''' </summary>
        <Fact>
        Public Sub T4_RotationHandleAndMenuTurnTheSelection()
            Using form = ShowForm()
                Dim shape = DrawLine(form.DrawingModel, New PointF(0, 0), New PointF(100, 0), New PointF(100, 50))
                SelectionManager.SelectAllShapes(form.DrawingModel, form)
                Dim b = SelectionManager.GetOverallSelectionBounds()
                Dim centre As New PointF(b.Left + b.Width / 2, b.Top + b.Height / 2)

                ' From the handle above the box to the right of the centre: a quarter turn.
                DragOnCanvas(form, New PointF(centre.X, b.Top - 30), New PointF(centre.X + 200, centre.Y))
                ' With a box of (0,0) to (100,50) and centre (50,25), vertex 0 at offset (-50,-25)
                ' turns to (25,-50), giving (75,-25). A turn about the vertex mean (66.7,16.7)
                ' would land elsewhere.
                Assert.Equal(90.0, Direction(shape, 0), 0)
                Assert.Equal(100.0, Length(shape, 0), 1)
                ' It lands where the preview turned it: about the box centre, not the vertex mean.
                Assert.InRange(GeometryUtils_Core.Distance(New PointF(75, -25), shape.Vertices(0).Position), 0, 0.1)
                ' The handles sit on the turned selection again.
                b = SelectionManager.GetOverallSelectionBounds()
                Assert.Equal("rotation_point", selectionpivot.HandleTest(New PointF(b.Left + b.Width / 2, b.Top - 30)))

                ' Another quarter turn from the menu takes the heading to ±180. Atan2 may give
                ' either sign, so only the absolute value is compared.
                ClickTransformItem(form, Localizer.CtxMenu_Group_Rotate90CW())
                Assert.Equal(180.0, Math.Abs(Direction(shape, 0)), 0)
                ' Two Undos are needed to restore (100,0): the handle turn and the menu turn are
                ' separate steps.
                UndoManager.Undo()
                UndoManager.Undo()
                Assert.Equal(New PointF(100, 0), shape.Vertices(1).Position)
            End Using
        End Sub

        ''' <summary>
        ''' The target is the bottom-right corner reflected through itself away from the centre,
        ''' which doubles the corner's distance from the centre. With corner (100,50) and centre
        ''' (50,25) the target is (150,75), so lengths 100 and 50 become 200 and 100, and vertex 0
        ''' goes to (50,25) + 2·(-50,-25) = (-50,-25).
        ''' </summary>
        <Fact>
        Public Sub T5_CornerHandleScalesTheSelection()
            Using form = ShowForm()
                Dim shape = DrawLine(form.DrawingModel, New PointF(0, 0), New PointF(100, 0), New PointF(100, 50))
                SelectionManager.SelectAllShapes(form.DrawingModel, form)
                Dim b = SelectionManager.GetOverallSelectionBounds()
                Dim centre As New PointF(b.Left + b.Width / 2, b.Top + b.Height / 2)
                Dim corner As New PointF(b.Right, b.Bottom)

                DragOnCanvas(form, corner, New PointF(2 * corner.X - centre.X, 2 * corner.Y - centre.Y))
                Assert.Equal(200.0, Length(shape, 0), 0)
                Assert.Equal(100.0, Length(shape, 1), 0)
                ' Scaled about the box centre, as the preview was.
                Assert.InRange(GeometryUtils_Core.Distance(New PointF(-50, -25), shape.Vertices(0).Position), 0, 0.1)
            End Using
        End Sub

        ''' <summary>
        ''' ActualDrawnLength includes the radius-20 bends, so equal values to one decimal after the
        ''' turn and after Undo show that the bends were rebuilt to the same size.
        ''' </summary>
        <Fact>
        Public Sub T4_RotationHandleAndUndoKeepTheBendsOfAClosedShape()
            Using form = ShowForm()
                Dim model = form.DrawingModel
                Dim shape = ClosedTriangle(model, New PointF(0, 0), New PointF(150, 0), New PointF(75, 150))
                Dim drawn = shape.ActualDrawnLength
                SelectionManager.SelectAllShapes(model, form)
                Dim b = SelectionManager.GetOverallSelectionBounds()

                DragOnCanvas(form, New PointF(b.Left + b.Width / 2, b.Top - 30), New PointF(300, 0))
                Assert.Equal(drawn, shape.ActualDrawnLength, 1)
                UndoManager.Undo()
                Assert.Equal(drawn, shape.ActualDrawnLength, 1)
            End Using
        End Sub

        <Fact>
        Public Sub T9_T6_T3_T7_AlignFlipRigidTurnAndEqualizeUndoKeepTheBendsOfAClosedShape()
            Using form = ShowForm()
                Dim model = form.DrawingModel
                ' The corners are listed in a different order from the other triangle test, so
                ' vertex 0, whose sweep angle is recorded, is the (150,0) corner.
                Dim shape = ClosedTriangle(model, New PointF(150, 0), New PointF(75, 150), New PointF(0, 0))
                Dim drawn = shape.ActualDrawnLength
                Dim firstBend = shape.Vertices(0).StoredBendSweepAngle

                ' Align edge turns the shape; the flip's reconcile rebuilds it mirrored.
                Using menu As New ContextMenuStrip()
                    TransformMenuBuilder.AddAlignEdgeMenuItems(menu, form, shape, shape.Vertices(1))
                    menu.Items.OfType(Of ToolStripMenuItem)().Single().DropDownItems.OfType(Of ToolStripMenuItem)().First(Function(i) i.Text = Localizer.CtxMenu_Segment_AlignEdge_Vertical()).PerformClick()
                End Using
                SelectionManager.SelectAllShapes(model, form)
                Raise(form.SelectionToolbar1.btnFlipHorizontal, "OnClick", EventArgs.Empty)
                ' A horizontal flip mirrors the shape, so the recorded bend is expected to sweep
                ' the other way with the same size, while the drawn length is unchanged.
                Assert.Equal(-firstBend, shape.Vertices(0).StoredBendSweepAngle, 0)
                Assert.Equal(drawn, shape.ActualDrawnLength, 1)
                UndoManager.Undo()
                Assert.Equal(drawn, shape.ActualDrawnLength, 1)

                SelectionManager.SelectGeometricRegion(New RectangleF(-100, -100, 400, 400), model)
                ' Ctrl+Shift+Up is the rigid turn step; the key-up ends it before the length check
                ' and Undo.
                Key(form, Keys.Control Or Keys.Shift Or Keys.Up)
                KeyboardManager.Handle_Form_KeyUp(form, New KeyEventArgs(Keys.Up))
                Assert.Equal(drawn, shape.ActualDrawnLength, 1)
                UndoManager.Undo()
                Assert.Equal(drawn, shape.ActualDrawnLength, 1)

                SelectionManager.SelectAllShapes(model, form)
                ClickTransformItem(form, Localizer.CtxMenu_Group_EqualizeSegments())
                ' Only the state after Undo is checked here: equalizing must take back cleanly
                ' without changing the closed shape's drawn length.
                UndoManager.Undo()
                Assert.Equal(drawn, shape.ActualDrawnLength, 1)
            End Using
        End Sub

        ''' <summary>
        ''' The mirrors work about the vertex mean (60,20), not the box centre (50,30). Flipping x
        ''' gives 120 - x, so 0,100,80 become 120,20,40. Mirroring y gives 40 - y, so 0,0,60 become
        ''' 40,40,-20.
        ''' </summary>
        <Fact>
        Public Sub T6_ToolbarAndMenuFlipMirrorAboutTheCentre()
            Using form = ShowForm()
                ' The vertices average to (60, 20).
                Dim shape = DrawLine(form.DrawingModel, New PointF(0, 0), New PointF(100, 0), New PointF(80, 60))
                SelectionManager.SelectAllShapes(form.DrawingModel, form)

                Raise(form.SelectionToolbar1.btnFlipHorizontal, "OnClick", EventArgs.Empty)
                Assert.Equal({120.0F, 20.0F, 40.0F}, Xs(shape))

                ClickTransformItem(form, Localizer.CtxMenu_Group_MirrorV())
                Assert.Equal({40.0F, 40.0F, -20.0F}, shape.Vertices.Select(Function(v) v.Position.Y).ToArray())
                UndoManager.Undo()
                UndoManager.Undo()
                Assert.Equal(New PointF(80, 60), shape.Vertices(2).Position)
            End Using
        End Sub

        <Fact>
        Public Sub T7_EqualizeSegmentsMakesTheSegmentsOfAShapeEqual()
            Using form = ShowForm()
                ' The segments start at lengths 120 and 40; equalizing must make them the same
                ' length while keeping their headings of 0 and 90 degrees.
                Dim shape = DrawLine(form.DrawingModel, New PointF(0, 0), New PointF(120, 0), New PointF(120, 40))
                SelectionManager.SelectAllShapes(form.DrawingModel, form)

                ClickTransformItem(form, Localizer.CtxMenu_Group_EqualizeSegments())
                Assert.Equal(Length(shape, 0), Length(shape, 1), 2)
                Assert.Equal(0.0, Direction(shape, 0), 2)
                Assert.Equal(90.0, Direction(shape, 1), 2)
            End Using
        End Sub

        <Fact>
        Public Sub T9_AlignEdgeTurnsTheReferenceEdgeToTheChosenAngle()
            Using form = ShowForm()
                Dim shape = DrawLine(form.DrawingModel, New PointF(0, 0), New PointF(100, 0), New PointF(100, 50))
                Using menu As New ContextMenuStrip()
                    TransformMenuBuilder.AddAlignEdgeMenuItems(menu, form, shape, shape.Vertices(0))
                    ' Building the menu for vertex 0 records that vertex's outgoing segment as the
                    ' reference the align items act on.
                    Assert.Same(shape.Segments(0), InteractionState.ContextMenuReferenceSegment)
                    Dim align = menu.Items.OfType(Of ToolStripMenuItem)().Single()
                    align.DropDownItems.OfType(Of ToolStripMenuItem)().First(Function(i) i.Text = Localizer.CtxMenu_Segment_AlignEdge_45Deg()).PerformClick()
                    Assert.Equal(45.0, Direction(shape, 0), 1)

                    ' A typed angle applies on Enter.
                    Dim box = align.DropDownItems.OfType(Of ToolStripControlHost)().Select(Function(h) h.Control).OfType(Of TextBox)().Single()
                    ' The typed value applies only on Enter, which Raise delivers through the text
                    ' box's protected OnKeyDown; a 60-degree edge keeps its length of 100.
                    box.Text = "60"
                    Raise(box, "OnKeyDown", New KeyEventArgs(Keys.Enter))
                    Assert.Equal(60.0, Direction(shape, 0), 1)
                    Assert.Equal(100.0, Length(shape, 0), 1)
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' The edge runs from (100,1) to (0,0), heading about -179.43 degrees. Aligning it
        ''' horizontally should turn it about 0.57 degrees to ±180, not roughly 179 degrees to 0, so
        ''' the absolute heading must be 180.
        ''' </summary>
        <Fact>
        Public Sub T9_AlignEdgeHorizontalTurnsAnEdgeNear180TheShortWay()
            Using form = ShowForm()
                ' Atan2 gives this edge -179.43 degrees.
                Dim shape = DrawLine(form.DrawingModel, New PointF(100, 1), New PointF(0, 0), New PointF(0, -50))
                Using menu As New ContextMenuStrip()
                    TransformMenuBuilder.AddAlignEdgeMenuItems(menu, form, shape, shape.Vertices(0))
                    Dim align = menu.Items.OfType(Of ToolStripMenuItem)().Single()
                    align.DropDownItems.OfType(Of ToolStripMenuItem)().First(Function(i) i.Text = Localizer.CtxMenu_Segment_AlignEdge_Horizontal()).PerformClick()
                End Using
                Assert.Equal(180.0, Math.Abs(Direction(shape, 0)), 1)
            End Using
        End Sub

        <Fact>
        Public Sub C1_C2_ToolbarCopyThenCanvasMenuPastePutsTheCopyAtTheClickedPoint()
            Using form = ShowForm()
                Dim shape = DrawLine(form.DrawingModel, New PointF(10, 20), New PointF(110, 20), New PointF(110, 70))
                SelectionManager.SelectAllShapes(form.DrawingModel, form)
                Raise(form.SelectionToolbar1.btnCopy, "OnClick", EventArgs.Empty)

                ' The paste point is read from the shared mouse position, here (300,200), when the
                ' canvas menu is built and clicked.
                InteractionState.CurrentMouseWorldPosition = New PointF(300, 200)
                Using menu = CanvasMenuBuilder.CreateCanvasContextMenu(form)
                    ' This item is matched by its literal caption with its mnemonic ampersand, not
                    ' through Localizer.
                    menu.Items.OfType(Of ToolStripMenuItem)().First(Function(i) i.Text = "&Paste").PerformClick()
                End Using

                Assert.Equal(2, form.DrawingModel.Shapes.Count)
                Dim copy = form.DrawingModel.Shapes.Last()
                ' The copy keeps the original's offsets from its first vertex, (100,0) and
                ' (100,50), with that first vertex placed at the clicked point, giving x
                ' 300,400,400 and y 200. The new copy also ends up selected.
                Assert.Equal({300.0F, 400.0F, 400.0F}, Xs(copy))
                Assert.Equal(200.0F, copy.Vertices(0).Position.Y)
                Assert.True(SelectionManager.IsShapeSelected(copy))
            End Using
        End Sub

        <Fact>
        Public Sub C3_TextOnTheSystemClipboardImportsAsAShapeInTheView()
            Using form = ShowForm()
                ' Points are written as x,y pairs separated by spaces. This replaces whatever text
                ' the system clipboard held before.
                Clipboard.SetText("0,0 100,0 100,50")
                Assert.True(Clipboard.ContainsText(TextDataFormat.Text))

                ' Ctrl+V comes here when nothing was copied inside the program.
                Assert.True(ExternalImportManager.TryPasteFromExternalClipboard(form))

                Dim shape = form.DrawingModel.Shapes.Single()
                Assert.False(shape.IsClosed)
                ' Three points give an open shape with two segments whose straight lengths, 100
                ' and 50, match the typed coordinates.
                Assert.Equal(3, shape.VertexCount)
                Assert.Equal(100.0, Length(shape, 0), 3)
                Assert.Equal(50.0, Length(shape, 1), 3)
                Assert.True(SelectionManager.IsShapeSelected(shape))
            End Using
        End Sub

    End Class

End Namespace
