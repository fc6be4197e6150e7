Imports System.Drawing
Imports System.Reflection
Imports Xunit

Namespace LineBendDrawer.Tests

    ''' <summary>
    ''' Measurement jobs (M1-M8) and view jobs (V2-V7), driven through the handlers and managers
    ''' that Form1's mouse, key and toolbar paths reach. Wheel zoom (V1) is in GlueTests.
    ''' </summary>
    <Collection("Program state")>
    Public Class MeasureViewJobTests
        Implements IDisposable

        ''' <summary>Records every tool strip that paints, to find the label menu once it opens.</summary>
        Private Class SeenStrips
            Inherits ToolStripProfessionalRenderer
            ''' <summary>
            ''' Filled by the override below, once for each strip that paints its background while
            ''' this renderer is installed, so a strip shows up here only after it has painted.
            ''' </summary>
            Public ReadOnly Strips As New List(Of ToolStrip)
            Protected Overrides Sub OnRenderToolStripBackground(e As ToolStripRenderEventArgs)
                Strips.Add(e.ToolStrip)
                MyBase.OnRenderToolStripBackground(e)
            End Sub
        End Class

        ''' <summary>
        ''' xUnit builds a new instance for each test, so this runs before every test and clears
        ''' measurements, hover state and both interaction phases that an earlier test in the shared
        ''' collection may have left behind.
        ''' </summary>
        Public Sub New()
            MeasurementTool_Core.ClearAllMeasurements()
            InteractionState.ClearHoverState()
            InteractionState.Phase = InteractionPhase.Idle
            InteractionState.CurrentDrawingPhase = DrawingPhase.WaitingForFirstPoint
        End Sub

        ''' <summary>Leaves the shared modules as a fresh program has them.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Leaving measurement mode comes first, and the view settings changed through the
            ' toolbar are then put back one by one, because these modules are static and outlive
            ' the form each test disposes.
            DrawingStateManager.ExitMeasurementMode()
            MeasurementTool_Core.ClearAllMeasurements()
            ViewManager.EnableSnapToGrid = False
            ViewManager.SetGridToRadiusMode(False)
            ViewManager.IsGridVisible = True
            ViewManager.ResetZoom()
            ClosedShapeDebugOverlay.Enabled = False
            InteractionState.Phase = InteractionPhase.Idle
            InteractionState.CurrentDrawingPhase = DrawingPhase.WaitingForFirstPoint
        End Sub

        ''' <summary>A mouse release on the canvas at a world point, as the canvas hands it on.</summary>
        Private Shared Sub Release(form As Form1, button As MouseButtons, p As PointF)
            ' The event args below carry pixel 0,0, so the world point is handed to the handler
            ' only through these two shared fields; both are set so either reading gives the same
            ' point.
            InteractionState.CurrentMouseWorldPosition = p
            InteractionState.AccurateClickWorldPosition = p
            MouseEventManager.Handle_DrawingPanel_MouseUp(form, New MouseEventArgs(button, 1, 0, 0, 0))
        End Sub

        ''' <summary>Two left clicks in measurement mode; returns the measurement they made.</summary>
        Private Shared Function Measure(form As Form1, a As PointF, b As PointF) As MeasurementTool_Core.ClickMeasurement
            Release(form, MouseButtons.Left, a)
            Release(form, MouseButtons.Left, b)
            ' The newest measurement is the one these two clicks made; Last throws if the clicks
            ' added none.
            Return MeasurementTool_Core.AllMeasurements.Last()
        End Function

        Private Shared Function LabelAt(form As Form1, m As MeasurementTool_Core.ClickMeasurement) As PointF
            ' The label position depends on measured text size, so a real Graphics from the canvas
            ' panel is needed to get the same position the renderer draws at.
            Using g = form.CanvasControl1.Panel.CreateGraphics()
                Return MeasurementToolRenderer.GetPositionedMeasurementInfo(g, m).ActualTextPosition
            End Using
        End Function

        ''' <summary>Right-clicks the measurement's label and clicks the menu item with the given text.</summary>
        Private Shared Sub ChooseFromLabelMenu(form As Form1, m As MeasurementTool_Core.ClickMeasurement, itemText As String)
            ' ToolStripManager.Renderer is process-wide, so it is swapped in only for this call
            ' and restored in Finally even when the lookup below throws.
            Dim seen As New SeenStrips()
            Dim previous = ToolStripManager.Renderer
            ToolStripManager.Renderer = seen
            Try
                ' A right click on the label's own position, unlike the off-label right click in
                ' the first test, opens the label menu.
                Release(form, MouseButtons.Right, LabelAt(form, m))
                ' The menu is recorded only once it paints, so this step has to come before the
                ' search.
                Pump(200)
                ' Last visible context menu is taken because strips from earlier menus may still
                ' be in the list; this throws if no menu opened.
                Dim menu = seen.Strips.OfType(Of ContextMenuStrip)().Last(Function(s) s.Visible)
                ' Item text is compared exactly with the resource string the caller passes; First
                ' throws if no item matches.
                menu.Items.OfType(Of ToolStripMenuItem)().First(Function(i) i.Text = itemText).PerformClick()
                ' Closing the menu keeps it from being picked up as the last visible strip by a
                ' later call.
                menu.Close()
            Finally
                ToolStripManager.Renderer = previous
            End Try
        End Sub

        <Fact>
        Public Sub MeasurementMode_IsLeftByEscapeOrByARightClickOffTheLabels()
            Using form = ShowForm()
                DrawingStateManager.EnterMeasurementMode()
                Assert.Equal(DrawingMode.MeasureMode, DrawingStateManager.CurrentMode)
                KeyboardManager.Handle_Form_KeyDown(form, New KeyEventArgs(Keys.Escape))
                Assert.Equal(DrawingMode.NormalDraw, DrawingStateManager.CurrentMode)

                DrawingStateManager.EnterMeasurementMode()
                ' No label lies at 400,300, so this right click leaves measurement mode instead of
                ' opening the label menu.
                Release(form, MouseButtons.Right, New PointF(400, 300))
                Assert.Equal(DrawingMode.NormalDraw, DrawingStateManager.CurrentMode)
                Assert.Equal(MessageCatalog.Message.Measurement_Stop, form.CanvasControl1.lblNotification.Text)
            End Using
        End Sub

        <Fact>
        Public Sub TwoClicksMeasureTheDistance_AndUndoRemovesIt()
            Using form = ShowForm()
                DrawingStateManager.EnterMeasurementMode()
                Release(form, MouseButtons.Left, New PointF(0, 0))
                ' After the first click, a preview toward the second point is available, reported
                ' by the tuple's first item.
                Assert.True(MeasurementTool_Core.GetCurrentPreview(New PointF(30, -40)).Item1)
                Release(form, MouseButtons.Left, New PointF(30, -40))

                Dim m = MeasurementTool_Core.AllMeasurements.Single()
                ' A 3-4-5 triangle: sqrt(30² + 40²) = 50, checked to three decimal places.
                Assert.Equal(50.0F, m.Distance, 3)
                ' The measurement is a single undo step, so one Undo empties the list.
                UndoManager.Undo()
                Assert.Empty(MeasurementTool_Core.AllMeasurements)
            End Using
        End Sub

        <Fact>
        Public Sub DraggingALabelInEditModeMovesIt_AsOneUndoStep()
            Using form = ShowForm()
                DrawingStateManager.EnterMeasurementMode()
                ' A horizontal 200-unit measurement whose default label position is read before
                ' the drag.
                Dim m = Measure(form, New PointF(100, 100), New PointF(300, 100))
                Dim label = LabelAt(form, m)

                ' Ctrl held: MeasureEditMode, in which the measurement handler drags labels.
                DrawingStateManager.SetMode(DrawingMode.MeasureEditMode)
                ' A fresh handler is driven directly with down, move and up, the order a drag
                ' needs, starting on the label point.
                Dim handler As New MeasurementHandler()
                Dim e As New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0)
                InteractionState.CurrentMouseWorldPosition = label
                handler.HandleMouseDown(form, e)
                InteractionState.CurrentMouseWorldPosition = New PointF(label.X, label.Y + 40)
                handler.HandleMouseMove(form, e)
                handler.HandleMouseUp(form, e)

                Dim moved = MeasurementTool_Core.AllMeasurements.Single()
                ' The custom label position lands 40 units below the original, and the renderer's
                ' computed position follows it.
                Assert.Equal(label.Y + 40, moved.CustomLabelPosition.Value.Y, 2)
                Assert.Equal(label.Y + 40, LabelAt(form, moved).Y, 2)
                UndoManager.Undo()
                ' A single Undo clears the custom position, so the whole drag was recorded as one
                ' step and not one per move.
                Assert.False(MeasurementTool_Core.AllMeasurements.Single().CustomLabelPosition.HasValue)
            End Using
        End Sub

        <Fact>
        Public Sub TabOnALabelCyclesAlignedHorizontalVertical()
            Using form = ShowForm()
                DrawingStateManager.EnterMeasurementMode()
                Dim m = Measure(form, New PointF(0, 0), New PointF(30, -40))
                Assert.Equal(MeasurementDisplayMode.AlignedDimension, m.DisplayMode)

                ' The Tab key's path in MeasureEditMode: the label under the mouse, then the cycle.
                Dim hit As MeasurementTool_Core.ClickMeasurement?
                Using g = form.CanvasControl1.Panel.CreateGraphics()
                    ' ClickMeasurement is a value type (it is made nullable with ?), so the hit
                    ' result and m are separate copies compared by Id.
                    hit = MeasurementMouseHandler_Core.HitTestLabel(LabelAt(form, m), g)
                End Using
                Assert.Equal(m.Id, hit.Value.Id)

                ' Each call re-reads the measurement from the list, because m is a copy that the
                ' cycle does not update.
                Dim cycle = Function() As MeasurementTool_Core.ClickMeasurement
                                MeasurementTool_Core.CycleMeasurementDisplayMode(m.Id)
                                Return MeasurementTool_Core.AllMeasurements.Single()
                            End Function
                Dim horizontal = cycle()
                Assert.Equal(MeasurementDisplayMode.HorizontalDimension, horizontal.DisplayMode)
                ' Horizontal shows only the x extent of (0,0) to (30,-40), which is 30; vertical
                ' would show 40 and aligned 50, and three cycles return to aligned.
                Assert.Equal(String.Format(My.Resources.Strings.format_0_0, 30.0F), horizontal.DisplayText)
                Assert.Equal(MeasurementDisplayMode.VerticalDimension, cycle().DisplayMode)
                Assert.Equal(MeasurementDisplayMode.AlignedDimension, cycle().DisplayMode)

                ' A long measurement puts its label tens of thousands of pixels away; it is out of reach.
                Measure(form, New PointF(0, 0), New PointF(100000, 0))
                Using g = form.CanvasControl1.Panel.CreateGraphics()
                    ' Hit testing at m's label still finds m, not the far-away label of the
                    ' 100000-unit measurement just added.
                    Assert.Equal(m.Id, MeasurementMouseHandler_Core.HitTestLabel(LabelAt(form, m), g).Value.Id)
                End Using
            End Using
        End Sub

        <Fact>
        Public Sub LabelMenuResetsAMovedLabel_AndDeletesAMeasurement()
            Using form = ShowForm()
                DrawingStateManager.EnterMeasurementMode()
                Dim kept = Measure(form, New PointF(100, 100), New PointF(300, 100))
                Dim deleted = Measure(form, New PointF(100, 400), New PointF(300, 400))
                ' kept is a value copy, so its new label position has to be written back with
                ' UpdateMeasurement; the local copy still holds 200,200, so LabelAt right-clicks
                ' where the moved label now is.
                kept.CustomLabelPosition = New PointF(200, 200)
                MeasurementTool_Core.UpdateMeasurement(kept.Id, kept)

                ChooseFromLabelMenu(form, kept, My.Resources.Strings.reset_label_position)
                ChooseFromLabelMenu(form, deleted, My.Resources.Strings.delete_label)

                ' Single checks that exactly one measurement remains, the one whose label was
                ' reset rather than deleted.
                Dim left = MeasurementTool_Core.AllMeasurements.Single()
                Assert.Equal(kept.Id, left.Id)
                Assert.False(left.CustomLabelPosition.HasValue)
            End Using
        End Sub

        <Fact>
        Public Sub ShowMeasurementsHidesAndShowsAll_AndClearRemovesAll()
            Using form = ShowForm()
                DrawingStateManager.EnterMeasurementMode()
                Measure(form, New PointF(0, 0), New PointF(100, 0))
                Measure(form, New PointF(0, 50), New PointF(100, 50))

                ' Unchecking only hides measurements: the visible list empties while both stay
                ' stored.
                form.ToolbarControl1.chkShowMeasurements.Checked = False
                Assert.Empty(MeasurementTool_Core.VisibleMeasurements)
                Assert.Equal(2, MeasurementTool_Core.AllMeasurements.Count)
                form.ToolbarControl1.chkShowMeasurements.Checked = True
                Assert.Equal(2, MeasurementTool_Core.VisibleMeasurements.Count)

                ' Clear deletes every measurement, not only the visible ones.
                form.ToolbarControl1.btnClearMeasurements.PerformClick()
                Assert.Empty(MeasurementTool_Core.AllMeasurements)
            End Using
        End Sub

        <Fact>
        Public Sub EachDimensionCheckboxDrawsItsLabelsOnTheSelectedShape()
            Using form = ShowForm()
                Dim model = form.DrawingModel
                ' Three vertices with radius 10 make an open two-segment shape with one bent
                ' corner at 300,100.
                For Each p In {New PointF(100, 100), New PointF(300, 100), New PointF(300, 250)}
                    UndoManager.RegisterAndExecute(New AddVertexToActiveLineCommand(model, model.CreateVertex(p, 10.0F)))
                Next
                UndoManager.RegisterAndExecute(New CreateShapeFromActiveLineCommand(model))
                SelectionManager.ClearSelection()
                ' The dimension labels under test are drawn for the selected shape, so the shape
                ' is selected alone.
                SelectionManager.ToggleIndividualShape(model.Shapes.Last())

                Dim boxes = {form.ToolbarControl1.chkShowLengths, form.ToolbarControl1.ChkShowAngles,
                             form.ToolbarControl1.chkShowBendRadius, form.ToolbarControl1.chkShowLineAngles}
                Dim render = Function() As Bitmap
                                 Dim panel = form.CanvasControl1.Panel
                                 ' The panel is rendered off-screen, so the comparison does not
                                 ' depend on the window being on top.
                                 Dim bmp As New Bitmap(panel.Width, panel.Height)
                                 panel.DrawToBitmap(bmp, New Rectangle(0, 0, panel.Width, panel.Height))
                                 Return bmp
                             End Function
                Dim differs = Function(a As Bitmap, b As Bitmap) As Boolean
                                  ' Every second pixel in 50..400 by 50..320 is sampled, a box
                                  ' around the shape's 100..300 by 100..250 extent where its
                                  ' labels are drawn.
                                  For x = 50 To 400 Step 2
                                      For y = 50 To 320 Step 2
                                          If a.GetPixel(x, y) <> b.GetPixel(x, y) Then Return True
                                      Next
                                  Next
                                  Return False
                              End Function

                ' All four boxes are unchecked first so the baseline has no dimension labels at
                ' all.
                For Each box In boxes
                    box.Checked = False
                Next
                Dim bare = render()
                For Each box In boxes
                    box.Checked = True
                    ' Each box alone must change some sampled pixel; the box name appears in the
                    ' failure message to tell which one drew nothing.
                    Assert.True(differs(bare, render()), box.Name)
                    box.Checked = False
                Next
                ' All four are left checked and the selection cleared, since the toolbar and
                ' SelectionManager state carry into later tests.
                For Each box In boxes
                    box.Checked = True
                Next
                SelectionManager.ClearSelection()
            End Using
        End Sub

        <Fact>
        Public Sub MiddleDragPans_AndClickingTheZoomLabelResetsTheView()
            Using form = ShowForm()
                ' Pixel coordinates are used here because panning works on screen movement: the
                ' drag goes from 100,100 to 150,130.
                MouseEventManager.Handle_DrawingPanel_MouseDown(form, New MouseEventArgs(MouseButtons.Middle, 1, 100, 100, 0))
                MouseEventManager.Handle_DrawingPanel_MouseMove(form, New MouseEventArgs(MouseButtons.Middle, 0, 150, 130, 0))
                Assert.Equal(Cursors.Hand, form.CanvasControl1.Panel.Cursor)
                MouseEventManager.Handle_DrawingPanel_MouseUp(form, New MouseEventArgs(MouseButtons.Middle, 1, 150, 130, 0))
                ' The pan offset is the drag distance, 150 − 100 = 50 and 130 − 100 = 30.
                Assert.Equal(New PointF(50, 30), ViewManager.GetPanOffset())
                Assert.Equal(Cursors.Default, form.CanvasControl1.Panel.Cursor)

                ' A Label has no PerformClick, so the protected OnClick is invoked by reflection
                ' to raise Click as a real click would.
                Dim onClick = GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance)
                onClick.Invoke(form.ToolbarControl1.lblZoomPanInfo, {EventArgs.Empty})
                Assert.Equal(PointF.Empty, ViewManager.GetPanOffset())
                Assert.Equal(1.0F, ViewManager.GetZoomFactor())
                ' A reset view reports a zoom factor of 1 and shows 100% on the label.
                Assert.Contains("100%", form.ToolbarControl1.lblZoomPanInfo.Text)
            End Using
        End Sub

        <Fact>
        Public Sub GridButtonHidesAndShowsTheGrid()
            Using form = ShowForm()
                form.ToolbarControl1.btnToggleGrid.PerformClick()
                Assert.False(ViewManager.IsGridVisible)
                ' The button's LightGreen background marks the grid as shown; any other color
                ' means hidden.
                Assert.NotEqual(Color.LightGreen, form.ToolbarControl1.btnToggleGrid.BackColor)
                form.ToolbarControl1.btnToggleGrid.PerformClick()
                Assert.True(ViewManager.IsGridVisible)
                Assert.Equal(Color.LightGreen, form.ToolbarControl1.btnToggleGrid.BackColor)
            End Using
        End Sub

        <Fact>
        Public Sub SnapToGridPlacesClicksOnTheGrid_WhoseSpacingCanFollowTheRadius()
            Using form = ShowForm()
                form.ToolbarControl1.chkSnapToGrid.Checked = True
                Release(form, MouseButtons.Left, New PointF(123, 456))
                ' A 50-unit grid rounding to the nearest line gives this point: 123 → 100 and 456
                ' → 450.
                Assert.Equal(New PointF(100, 450), form.DrawingModel.ActiveVertices.Last().Position)

                form.ToolbarControl1.RadiusValue = 20
                form.ToolbarControl1.chkGridToRadius.Checked = True
                Release(form, MouseButtons.Left, New PointF(331, 449))
                ' With spacing taken from the radius of 20, 331 → 340 and 449 → 440, where a
                ' 50-unit grid would give 350 and 450.
                Assert.Equal(New PointF(340, 440), form.DrawingModel.ActiveVertices.Last().Position)
                KeyboardManager.Handle_Form_KeyDown(form, New KeyEventArgs(Keys.Escape))
            End Using
        End Sub

        <Fact>
        Public Sub ClickAndBendMarkersAreRecordedWhileOn_AndClearedWhenTurnedOff()
            Using form = ShowForm()
                Dim toolbar = form.ToolbarControl1
                toolbar.btnToggleClickCross.PerformClick()
                toolbar.btnToggleBendCross.PerformClick()
                For Each p In {New PointF(0, 0), New PointF(100, 0), New PointF(150, 80)}
                    Release(form, MouseButtons.Left, p)
                Next
                ' Each left release records one click point while the click marker is on.
                Assert.Equal(3, form.DrawingModel.ClickPoints.Count)
                ' Only NotEmpty is checked for bend end points, since the corner at 100,0 is their
                ' only source and their count is not asserted.
                Assert.NotEmpty(form.DrawingModel.BendEndPoints)

                ' Turning each marker off also clears what it recorded, not just its drawing.
                toolbar.btnToggleClickCross.PerformClick()
                toolbar.btnToggleBendCross.PerformClick()
                Assert.Empty(form.DrawingModel.ClickPoints)
                Assert.Empty(form.DrawingModel.BendEndPoints)
                KeyboardManager.Handle_Form_KeyDown(form, New KeyEventArgs(Keys.Escape))
            End Using
        End Sub

        <Fact>
        Public Sub F12TogglesTheClosedShapeDebugOverlay()
            Using form = ShowForm()
                ' OnKeyDown is protected; invoking it on the form raises the form's KeyDown path
                ' as a real F12 press would.
                Dim onKeyDown = GetType(Control).GetMethod("OnKeyDown", BindingFlags.NonPublic Or BindingFlags.Instance)
                onKeyDown.Invoke(form, {New KeyEventArgs(Keys.F12)})
                Assert.True(ClosedShapeDebugOverlay.Enabled)
                Assert.Contains("Enabled", form.CanvasControl1.lblNotification.Text)
                ' A second F12 turns the overlay off again, so the key toggles it.
                onKeyDown.Invoke(form, {New KeyEventArgs(Keys.F12)})
                Assert.False(ClosedShapeDebugOverlay.Enabled)
            End Using
        End Sub

    End Class

End Namespace
