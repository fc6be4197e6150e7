Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Linq
Imports System.Reflection
Imports System.Windows.Forms
Imports Xunit

Namespace Global.LineBendDrawer.Tests

    ''' <summary>
    ''' The parts issue: context menu, closing topology grid, group align/distribute/equalize,
    ''' copy and paste, dirty regions. Each goes through the path Form1 uses.
    ''' </summary>
    <Collection("Program state")>
    Public Class PartsTests

        ''' <summary>Records every tool strip that paints, to see which menus opened.</summary>
        Private Class SeenStrips
            Inherits ToolStripProfessionalRenderer
            ''' <summary>
            ''' Strips grows each time a tool strip paints its background, with no check for
            ''' duplicates, so a strip that repaints is added again. A test installs an instance as
            ''' the global renderer so that any menu shown afterwards is recorded here.
            ''' </summary>
            Public ReadOnly Strips As New List(Of ToolStrip)
            Protected Overrides Sub OnRenderToolStripBackground(e As ToolStripRenderEventArgs)
                Strips.Add(e.ToolStrip)
                MyBase.OnRenderToolStripBackground(e)
            End Sub
        End Class

        ''' <summary>
        ''' Creates each vertex through the model, with 0 as the second argument, and passes the
        ''' list to a new PolylineShape with the flag False. The shape is then added to the model
        ''' directly, with no command going through UndoManager.
        ''' </summary>
        Private Shared Function AddLine(f As Form1, ParamArray points As PointF()) As PolylineShape
            Dim shape As New PolylineShape()
            shape.SetVertexReferences(points.Select(Function(p) f.DrawingModel.CreateVertex(p, 0.0F)).ToList(), False)
            f.DrawingModel.AddShape(shape)
            Return shape
        End Function

        ''' <summary>
        ''' Clears the shared selection first so that shapes selected in earlier steps or tests do
        ''' not carry over. Each shape is then toggled, so passing the same shape twice would leave
        ''' it deselected.
        ''' </summary>
        Private Shared Sub SelectOnly(ParamArray shapes As PolylineShape())
            SelectionManager.ClearSelection()
            For Each s In shapes
                SelectionManager.ToggleIndividualShape(s)
            Next
        End Sub

        ''' <summary>Builds the selection's transform menu and clicks submenu ▸ item.</summary>
        Private Shared Sub ClickTransform(f As Form1, submenu As String, item As String)
            ' Builds a new menu from the current selection on each call. First throws if the
            ' submenu or item text is missing, so the test fails instead of clicking nothing.
            ' Callers take the texts from Localizer, so the lookup matches whatever language the
            ' menu was built in.
            Dim menu As New ContextMenuStrip()
            TransformMenuBuilder.AddTransformMenuItems(menu, f, SelectionManager.AllSelectedShapes)
            Dim parent = menu.Items.OfType(Of ToolStripMenuItem)().First(Function(i) i.Text = submenu)
            parent.DropDownItems.OfType(Of ToolStripMenuItem)().First(Function(i) i.Text = item).PerformClick()
        End Sub

        Private Shared Function Dist(a As Vertex, b As Vertex) As Double
            Return Math.Sqrt((a.Position.X - b.Position.X) ^ 2 + (a.Position.Y - b.Position.Y) ^ 2)
        End Function

        <Fact>
        Public Sub RightClickOnEmptyCanvasOpensCreationMenu()
            Using f = ShowForm()
                Dim seen As New SeenStrips()
                ' The renderer must be set before the right-click, so that the menu's first paint
                ' already goes through SeenStrips.
                ToolStripManager.Renderer = seen
                ' Resets the shared interaction state so that the right-click finds no interaction
                ' under way and no pending tangent snap.
                InteractionState.Phase = InteractionPhase.Idle
                InteractionState.TangentSnapData = Nothing

                ClickManager.HandleRightClick(f)
                ' Pumps the message loop so the menu can appear and paint. Without this, nothing
                ' would reach SeenStrips.
                For i = 1 To 20
                    Application.DoEvents()
                Next

                ' Only a context menu that is visible counts. It is closed afterwards so that it
                ' does not stay open into later tests.
                Dim menu = seen.Strips.OfType(Of ContextMenuStrip)().FirstOrDefault(Function(m) m.Visible)
                Assert.NotNull(menu)
                menu.Close()
            End Using
        End Sub

        <Fact>
        Public Sub TopologyGridListsTheEntriesOfAClosableLine()
            Using f = ShowForm()
                ' Builds an open three-point line. The preview puts P4 at (0,100) and P5 at
                ' (0,50), and the last argument is 10.
                Dim line = {New PointF(0, 0), New PointF(100, 0), New PointF(100, 100)}.
                    Select(Function(p) f.DrawingModel.CreateVertex(p, 0.0F)).ToList()
                ClosingTopologyMap.BuildFromClosingPreview(line, New ClosingTopologyMap.ClosingPreviewData With {
                    .P4_LineStartPosition = New PointF(0, 100), .P5_SnapPosition = New PointF(0, 50)}, 10.0F)

                ' Opens the inspector pane first. F11 is then sent through the protected
                ' Control.OnKeyDown via reflection, so it follows the same path as a real key
                ' press reaching the form.
                f.ToggleInspectorPane()
                ' F11, as the user presses it.
                GetType(Control).GetMethod("OnKeyDown", BindingFlags.Instance Or BindingFlags.NonPublic).
                    Invoke(f, New Object() {New KeyEventArgs(Keys.F11)})

                Assert.True(f.ClosingTopologyGrid1.Visible)
                Dim grid = f.ClosingTopologyGrid1.Controls.OfType(Of DataGridView)().Single()
                ' Expects one row per line vertex plus two more: with 3 vertices, that is 5 rows.
                ' The first three rows show the indices 0, 1 and 2 in their first cell.
                Assert.Equal(line.Count + 2, grid.Rows.Count)
                Assert.Equal({"0", "1", "2"}, Enumerable.Range(0, 3).Select(Function(i) CStr(grid.Rows(i).Cells(0).Value)))
            End Using
        End Sub

        <Fact>
        Public Sub AlignLeftAndDistributeMoveShapesAndUndo()
            Using f = ShowForm()
                ' a spans x 10..50 and b spans x 80..120, so aligning left should move b's left
                ' edge to 10, the leftmost edge in the selection.
                Dim a = AddLine(f, New PointF(10, 0), New PointF(50, 0))
                Dim b = AddLine(f, New PointF(80, 40), New PointF(120, 40))

                SelectOnly(a, b)
                ClickTransform(f, Localizer.CtxMenu_Group_Transforms(), Localizer.CtxMenu_Group_AlignH())
                Assert.Equal(10.0, b.Vertices(0).Position.X, 3)
                UndoManager.Undo()
                Assert.Equal(80.0, b.Vertices(0).Position.X, 3)

                ' A group of two lines sharing a corner moves as one: the corner moves once.
                Dim g1 = AddLine(f, New PointF(40, 100), New PointF(60, 100))
                ' g2 starts on g1's second vertex, the same Vertex object, so the two lines share
                ' the corner at (60,100).
                Dim g2 As New PolylineShape()
                g2.SetVertexReferences({g1.Vertices(1), f.DrawingModel.CreateVertex(New PointF(60, 120), 0.0F)}.ToList(), False)
                f.DrawingModel.AddShape(g2)
                UndoManager.RegisterAndExecute(New CreateSuperGroupCommand(f.DrawingModel, New List(Of PolylineShape) From {g1, g2}))
                ' SelectOnly(a) leaves a selected, and then the group is added. The group's left
                ' edge at 40 aligns to a's 10, a shift of −30: 40 becomes 10, and 60 becomes 30.
                ' If the shared corner were shifted twice, it would land at 0 instead.
                SelectOnly(a)
                SelectionManager.SelectSuperGroup(f.DrawingModel.FindSuperGroupContainingShape(g1))
                ClickTransform(f, Localizer.CtxMenu_Group_Transforms(), Localizer.CtxMenu_Group_AlignH())
                Assert.Equal({10.0F, 30.0F, 30.0F}, {g1.Vertices(0).Position.X, g1.Vertices(1).Position.X, g2.Vertices(1).Position.X})
                UndoManager.Undo()

                ' Widths 40, 40, 10 over 10..110 leave gaps of 5: b moves to 55.
                Dim c = AddLine(f, New PointF(100, 80), New PointF(110, 80))
                SelectOnly(a, b, c)
                ClickTransform(f, Localizer.CtxMenu_Group_Transforms(), Localizer.CtxMenu_Group_DistH())
                ' After distributing, only b's position is checked, and undo must bring it back to
                ' its original x of 80.
                Assert.Equal(55.0, b.Vertices(0).Position.X, 3)
                UndoManager.Undo()
                Assert.Equal(80.0, b.Vertices(0).Position.X, 3)
            End Using
        End Sub

        <Fact>
        Public Sub EqualizeLengthsMakesSegmentLengthsEqual()
            Using f = ShowForm()
                ' Builds three shapes, each with a 10-unit horizontal segment followed by a
                ' 30-unit vertical one, stacked 100 apart in y.
                Dim shapes = Enumerable.Range(0, 3).Select(Function(i) AddLine(f, New PointF(0, i * 100), New PointF(10, i * 100), New PointF(10, i * 100 + 30))).ToArray()

                SelectOnly(shapes)
                ClickTransform(f, Localizer.CtxMenu_Group_Equalize(), Localizer.CtxMenu_Group_EqualizeLengths())

                For Each s In shapes
                    ' Each shape's two segments must end up equal to within 3 decimal places. The
                    ' test does not pin down what the common length is.
                    Assert.Equal(Dist(s.Vertices(0), s.Vertices(1)), Dist(s.Vertices(1), s.Vertices(2)), 3)
                Next
            End Using
        End Sub

        <Fact>
        Public Sub CopyThenPasteDuplicatesAShape()
            Using f = ShowForm()
                Dim s = AddLine(f, New PointF(0, 0), New PointF(40, 0), New PointF(40, 40))
                SelectOnly(s)

                ' Ctrl+C and then Ctrl+V both go through KeyboardManager, as key presses on the
                ' form.
                KeyboardManager.Handle_Form_KeyDown(f, New KeyEventArgs(Keys.Control Or Keys.C))
                KeyboardManager.Handle_Form_KeyDown(f, New KeyEventArgs(Keys.Control Or Keys.V))

                Assert.Equal(2, f.DrawingModel.Shapes.Count)
                Dim copy = f.DrawingModel.Shapes.Last()
                Assert.NotSame(s, copy)
                ' The paste lands 50 units to the right: x values 0, 40, 40 become 50, 90, 90.
                ' Only x is compared.
                Assert.Equal(s.Vertices.Select(Function(v) v.Position.X + 50), copy.Vertices.Select(Function(v) v.Position.X))
            End Using
        End Sub

        <Fact>
        Public Sub DragMarksADirtyRegionInsideTheCanvas()
            Using f = ShowForm()
                ' With measurements shown the drag repaints everything instead.
                For Each box In {f.ToolbarControl1.chkShowLengths, f.ToolbarControl1.ChkShowAngles, f.ToolbarControl1.chkShowBendRadius,
                                 f.ToolbarControl1.chkShowMeasurements, f.ToolbarControl1.chkShowLineAngles}
                    box.Checked = False
                Next
                Dim s = AddLine(f, New PointF(20, 20), New PointF(60, 20))
                Dim v = s.Vertices(1)
                ' Clears the tracker after the line is added, so that only the drag's own region
                ' is tested.
                DirtyRegionTracker.Clear()

                ' Puts the pointer on the vertex and makes it the potential drag target, so that
                ' InitializeDrag takes it. The pointer then moves to (70,30).
                InteractionState.CurrentMouseWorldPosition = v.Position
                InteractionState.PotentialDragTarget = v
                DragManager.InitializeDrag(f)
                InteractionState.CurrentMouseWorldPosition = New PointF(70, 30)
                DragManager.HandleDragMove(f)

                Assert.True(DirtyRegionTracker.HasDirtyRegion)
                ' The dirty region, in screen coordinates, must overlap the canvas panel's client
                ' area.
                Assert.True(f.CanvasControl1.Panel.ClientRectangle.IntersectsWith(DirtyRegionTracker.GetDirtyRegionScreen()))
                ' Ends the drag so that the shared drag state does not carry into other tests.
                DragManager.HandleDragEnd(f)
            End Using
        End Sub

    End Class

End Namespace
