Imports System.Reflection
Imports Xunit

Namespace LineBendDrawer.Tests

    ''' <summary>
    ''' Drawing jobs D1-D9 and undo/redo U1, driven through the canvas mouse handlers, the click
    ''' manager, the keyboard manager and the toolbar as Form1 joins them.
    ''' </summary>
    <Collection("Program state")>
    Public Class DrawingJobTests

        ''' <summary>Shows the form with an idle drawing state and the given toolbar radius.</summary>
        Friend Shared Function NewDrawing(radius As Decimal) As Form1
            ' InteractionState is shared static state, so it is cleared and set to an idle,
            ' wait-for-first-point state before the form is shown; the "Program state" collection
            ' makes xUnit run these tests one after another rather than in parallel, so no other
            ' test changes this state meanwhile.
            InteractionState.ClearAllState()
            InteractionState.Phase = InteractionPhase.Idle
            InteractionState.CurrentDrawingPhase = DrawingPhase.WaitingForFirstPoint
            Dim form = ShowForm()
            ' The radius is set after the form is shown, and later clicks place vertices with this
            ' toolbar value (D1 checks 20).
            form.ToolbarControl1.RadiusValue = radius
            Return form
        End Function

        ''' <summary>Moves the mouse over the canvas to a world point (the view is reset, so world = panel pixels).</summary>
        Friend Shared Sub MoveTo(form As Form1, x As Single, y As Single)
            ' MouseEventArgs takes whole pixels, so CInt rounds the coordinates (for example 52.5
            ' becomes 52, because VB rounds halves to even); MouseButtons.None makes this a plain
            ' hover move.
            MouseEventManager.Handle_DrawingPanel_MouseMove(form, New MouseEventArgs(MouseButtons.None, 0, CInt(x), CInt(y), 0))
        End Sub

        ''' <summary>A left click as the drawing handler hands it on, at the current mouse position.</summary>
        Friend Shared Sub ClickAt(form As Form1, x As Single, y As Single)
            ' HandleLeftClick takes no coordinates, so the click lands wherever the preceding move
            ' left the mouse; the move must come first.
            MoveTo(form, x, y)
            ClickManager.HandleLeftClick(form)
        End Sub

        ''' <summary>
        ''' Holds modifier keys the way the X11 driver of Mono's WinForms records them, so that
        ''' Control.ModifierKeys reports them as a user holding the keys would.
        ''' </summary>
        Friend Shared Sub Hold(modifiers As Keys, held As Boolean)
            ' Works only under Mono's WinForms: on another runtime the type or field lookup gives
            ' Nothing and the chained GetField or GetValue call throws NullReferenceException.
            Dim driver = GetType(Control).Assembly.GetType("System.Windows.Forms.XplatUI").
                GetField("driver", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
            Dim keyboard = driver.GetType().GetField("Keyboard", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
            ' key_state_table is indexed by virtual-key code, so Keys.ShiftKey, Keys.ControlKey
            ' and Keys.Menu (the Alt key) pick the Shift, Ctrl and Alt slots.
            Dim table = DirectCast(keyboard.GetType().GetField("key_state_table", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(keyboard), Byte())
            ' The high bit (&H80) marks a key as down, following the Windows key-state convention;
            ' 0 releases it.
            Dim state As Byte = If(held, CByte(&H80), CByte(0))
            ' Each modifier flag is tested on its own, so Keys.Control Or Keys.Shift sets both
            ' slots in one call.
            If (modifiers And Keys.Shift) = Keys.Shift Then table(Keys.ShiftKey) = state
            If (modifiers And Keys.Control) = Keys.Control Then table(Keys.ControlKey) = state
            If (modifiers And Keys.Alt) = Keys.Alt Then table(Keys.Menu) = state
            ' No key event reaches the form, so the drawing mode is recomputed here; without this,
            ' CurrentMode would keep the old modifiers (D6 asserts AltAdjustRadius right after
            ' Hold).
            DrawingStateManager.UpdateDrawingMode()
        End Sub

        <Fact>
        Public Sub D1_ClicksPlaceVerticesWithTheToolbarRadius()
            Using form = NewDrawing(20D)
                ClickAt(form, 50, 50)
                ClickAt(form, 250, 50)
                ClickAt(form, 250, 200)

                ' No finish gesture has been made, so the points are still the in-progress line in
                ' ActiveVertices, not a shape.
                Dim active = form.DrawingModel.ActiveVertices
                Assert.Equal(InteractionPhase.Drawing, InteractionState.Phase)
                Assert.Equal({New PointF(50, 50), New PointF(250, 50), New PointF(250, 200)}, active.Select(Function(v) v.Position))
                ' Every placed vertex carries the toolbar radius of 20 given to NewDrawing.
                Assert.All(active, Sub(v) Assert.Equal(20.0F, v.BendRadius))
            End Using
        End Sub

        <Fact>
        Public Sub D2_RightClickOrBackslashFinishesTheLine_ARightClickOnOnePointDiscardsIt()
            Using form = NewDrawing(20D)
                ClickAt(form, 50, 50)
                ClickAt(form, 250, 50)
                ClickAt(form, 250, 200)
                ' Right-clicking with three points turns the active line into exactly one shape
                ' and empties ActiveVertices.
                ClickManager.HandleRightClick(form)
                Assert.Equal(1, form.DrawingModel.Shapes.Count)
                Assert.Equal(3, form.DrawingModel.Shapes(0).Vertices.Count)
                Assert.Empty(form.DrawingModel.ActiveVertices)
                Assert.Equal(InteractionPhase.Idle, InteractionState.Phase)

                Key(form, Keys.Escape) ' the finished shape is selected; a plain click would only clear that
                ClickAt(form, 50, 300)
                ClickAt(form, 250, 300)
                ' The backslash key finishes the line just as a right click does, here with two
                ' vertices.
                Key(form, Keys.OemBackslash)
                Assert.Equal(2, form.DrawingModel.Shapes.Count)
                Assert.Equal(2, form.DrawingModel.Shapes(1).Vertices.Count)

                Key(form, Keys.Escape)
                ' A single point followed by a right click makes no shape: the count stays at 2
                ' and the line is dropped.
                ClickAt(form, 300, 50)
                ClickManager.HandleRightClick(form)
                Assert.Equal(2, form.DrawingModel.Shapes.Count)
                Assert.Empty(form.DrawingModel.ActiveVertices)
                Assert.Equal(InteractionPhase.Idle, InteractionState.Phase)
            End Using
        End Sub

        <Fact>
        Public Sub D3_EscapeCancelsTheLine_AndItsStepsLeaveTheUndoHistory()
            Using form = NewDrawing(20D)
                Dim shape = DrawLine(form.DrawingModel, New PointF(50, 50), New PointF(250, 50))
                Key(form, Keys.Escape) ' the new shape is selected
                ClickAt(form, 50, 300)
                ClickAt(form, 250, 300)
                Try
                    ' Alt plus a mouse press is a radius step (see D6), so this Escape test also
                    ' checks that such a step is removed from the history with the line's other
                    ' steps.
                    Hold(Keys.Alt, True) ' an Alt radius step is one of the line's steps too
                    ' The right press is at the last placed point, (250,300), the same way D6
                    ' grows the radius.
                    Dim press As New MouseEventArgs(MouseButtons.Right, 1, 250, 300, 0)
                    MouseEventManager.Handle_DrawingPanel_MouseDown(form, press)
                    MouseEventManager.Handle_DrawingPanel_MouseUp(form, press)
                Finally
                    Hold(Keys.Alt, False)
                End Try
                ' A third point is placed, then Backspace removes it, then Escape cancels what is
                ' left of the line.
                ClickAt(form, 250, 400)
                Key(form, Keys.Back)
                Key(form, Keys.Escape)

                Assert.Empty(form.DrawingModel.ActiveVertices)
                Assert.Equal({shape}, form.DrawingModel.Shapes)
                Assert.Equal(InteractionPhase.Idle, InteractionState.Phase)
                ' Undo takes back the shape before; redo does not bring the cancelled line back.
                Key(form, Keys.Control Or Keys.Z)
                Assert.Empty(form.DrawingModel.Shapes)
                Key(form, Keys.Control Or Keys.Y)
                ' A second redo is issued after the shape's redo; if any step of the cancelled
                ' line were still in the history, it would bring the line back here.
                Key(form, Keys.Control Or Keys.Y)
                Assert.Equal({shape}, form.DrawingModel.Shapes)
                Assert.Empty(form.DrawingModel.ActiveVertices)

                ' The cancelled points left the model, so the same line drawn again closes on its start.
                Key(form, Keys.Escape)
                ClickAt(form, 50, 300)
                ClickAt(form, 250, 300)
                ClickAt(form, 250, 400)
                ' Three points are placed before the line is closed on its start.
                CloseOnStart(form)
                Assert.True(form.DrawingModel.Shapes.Last().IsClosed)
            End Using
        End Sub

        <Fact>
        Public Sub D4_BackspaceRemovesTheLastPoint_AndTheLastOneEndsDrawing()
            Using form = NewDrawing(20D)
                ClickAt(form, 50, 50)
                ClickAt(form, 250, 50)
                Key(form, Keys.Back)
                Assert.Equal({New PointF(50, 50)}, form.DrawingModel.ActiveVertices.Select(Function(v) v.Position))
                Assert.Equal(InteractionPhase.Drawing, InteractionState.Phase)

                Key(form, Keys.Back)
                Assert.Empty(form.DrawingModel.ActiveVertices)
                Assert.Equal(InteractionPhase.Idle, InteractionState.Phase)
            End Using
        End Sub

        <Fact>
        Public Sub D5_CtrlConstrainsTheNextPointTo45Degrees()
            ' Radius 0 here; the assertions only check the constrained vertex positions.
            Using form = NewDrawing(0D)
                ClickAt(form, 50, 50)
                Try
                    Hold(Keys.Control, True)
                    ' From (50,50), a click at (250,60) is atan(10/200) ≈ 2.9° off the horizontal,
                    ' so Ctrl snaps it to the horizontal and its Y becomes 50.
                    ClickAt(form, 250, 60)  ' 2.9° off the horizontal
                    ' This click is steep enough from the previous point that the nearest 45°
                    ' direction is the diagonal, so the stored offset has equal X and Y parts.
                    ClickAt(form, 330, 150) ' 48° off the horizontal, from (250,50)
                Finally
                    Hold(Keys.Control, False)
                End Try

                Dim active = form.DrawingModel.ActiveVertices
                Assert.Equal(3, active.Count)
                ' The third argument is the number of decimal places compared, allowing for float
                ' rounding in the constraint.
                Assert.Equal(50.0F, active(1).Position.Y, 3)
                Dim d = GeometryUtils_Core.SubtractPoints(active(2).Position, active(1).Position)
                Assert.Equal(d.X, d.Y, 3)
            End Using
        End Sub

        <Fact>
        Public Sub D6_AltWithMousePressesChangesTheRadiusAsOneUndoStep()
            Using form = NewDrawing(20D)
                ClickAt(form, 50, 50)
                ClickAt(form, 250, 50)
                Dim last = form.DrawingModel.ActiveVertices.Last()
                Try
                    Hold(Keys.Alt, True)
                    ' Hold calls UpdateDrawingMode, so the mode already shows Alt before any
                    ' press.
                    Assert.Equal(DrawingMode.AltAdjustRadius, DrawingStateManager.CurrentMode)
                    ' A right press at the last vertex is the one that grows the radius; the next
                    ' test's left press shrinks it.
                    Dim press As New MouseEventArgs(MouseButtons.Right, 1, 250, 50, 0)
                    MouseEventManager.Handle_DrawingPanel_MouseDown(form, press)
                    Pump(300) ' holding repeats through the stepper timer
                    MouseEventManager.Handle_DrawingPanel_MouseUp(form, press)
                Finally
                    Hold(Keys.Alt, False)
                End Try

                ' The radius ends above 21, so the held press stepped it up from 20 beyond a
                ' single small change.
                Assert.True(last.BendRadius > 21.0F)
                ' The toolbar box follows the vertex; CDec converts the Single radius to the
                ' Decimal that RadiusValue holds.
                Assert.Equal(CDec(last.BendRadius), form.ToolbarControl1.RadiusValue)
                Assert.Equal(2, form.DrawingModel.ActiveVertices.Count) ' the presses placed no point

                ' One Ctrl+Z puts back 20, so the whole press, repeats included, counts as one
                ' undo step, and the two points stay.
                Key(form, Keys.Control Or Keys.Z)
                Assert.Equal(20.0F, last.BendRadius)
                Assert.Equal(2, form.DrawingModel.ActiveVertices.Count)
            End Using
        End Sub

        <Fact>
        Public Sub D6_AMoveDuringTheAltPressKeepsAdjusting_AndTheLeftReleasePlacesNoClickCross()
            Using form = NewDrawing(20D)
                ClickAt(form, 50, 50)
                ClickAt(form, 250, 50)
                Dim last = form.DrawingModel.ActiveVertices.Last()
                ' With the click cross on, a plain left release would record a point in
                ' ClickPoints; the assertion below checks that this Alt release records none.
                form.ToolbarControl1.ShowClickCross = True
                Try
                    Hold(Keys.Alt, True)
                    ' A left press with Alt shrinks the radius (below 19 afterwards); it is away
                    ' from the line, at (400,300).
                    Dim press As New MouseEventArgs(MouseButtons.Left, 1, 400, 300, 0)
                    MouseEventManager.Handle_DrawingPanel_MouseDown(form, press)
                    ' A 10 px move with the left button held would otherwise start a drag; here
                    ' the radius adjustment has to go on.
                    MouseEventManager.Handle_DrawingPanel_MouseMove(form, New MouseEventArgs(MouseButtons.Left, 0, 410, 300, 0))
                    Pump(300)
                    MouseEventManager.Handle_DrawingPanel_MouseUp(form, press)
                Finally
                    Hold(Keys.Alt, False)
                End Try

                Assert.True(last.BendRadius < 19.0F)
                Assert.Empty(form.DrawingModel.ClickPoints)
                Key(form, Keys.Control Or Keys.Z)
                Assert.Equal(20.0F, last.BendRadius)
                Assert.Equal(2, form.DrawingModel.ActiveVertices.Count)
            End Using
        End Sub

        <Fact>
        Public Sub D7_ShiftClickResumesAnOpenShape_OrConnectsTheLineToAVertex()
            Using form = NewDrawing(20D)
                Dim shape = DrawLine(form.DrawingModel, New PointF(50, 50), New PointF(250, 50), New PointF(250, 200))
                Dim first = shape.Vertices(0)
                Try
                    Hold(Keys.Shift, True)
                    ' Shift-clicking 2 px from the open shape's first vertex resumes that shape:
                    ' it leaves Shapes and its three vertices become the active line, ending with
                    ' the clicked vertex.
                    ClickAt(form, 52, 51)
                Finally
                    Hold(Keys.Shift, False)
                End Try
                Assert.DoesNotContain(shape, form.DrawingModel.Shapes)
                Assert.Same(first, form.DrawingModel.ActiveVertices.Last())
                Assert.Equal(3, form.DrawingModel.ActiveVertices.Count)
                Assert.Equal(InteractionPhase.Drawing, InteractionState.Phase)

                ' Right click finishes the resumed line without adding the hovered point, and
                ' Escape clears the selection of the new shape.
                MoveTo(form, 150, 150)
                ClickManager.HandleRightClick(form)
                Key(form, Keys.Escape)
                ' Vertices(1) is still the old (250,50) corner, since the middle of a three-vertex
                ' line stays in the middle when the line is reversed.
                Dim middle = form.DrawingModel.Shapes.Last().Vertices(1)
                ClickAt(form, 400, 300)
                Try
                    Hold(Keys.Shift, True)
                    ' Shift-clicking next to an existing vertex connects the new line to that very
                    ' vertex object instead of placing a new one.
                    ClickAt(form, middle.Position.X + 2, middle.Position.Y + 2)
                Finally
                    Hold(Keys.Shift, False)
                End Try
                Assert.Same(middle, form.DrawingModel.ActiveVertices.Last())
            End Using
        End Sub

        <Fact>
        Public Sub D7_UndoingAResumeDuringALineGivesTheLineItsDrawingPhaseBack()
            Using form = NewDrawing(20D)
                Dim shape = DrawLine(form.DrawingModel, New PointF(50, 300), New PointF(250, 300), New PointF(250, 400))
                Key(form, Keys.Escape) ' the new shape is selected
                ClickAt(form, 50, 50)
                ClickAt(form, 250, 50)
                ' The phase of the two-point line in progress is recorded so the test can check
                ' that undoing the resume gives it back.
                Dim phase = InteractionState.CurrentDrawingPhase
                ' The resume is registered directly through UndoManager, as a Shift-click would
                ' do, while another line is being drawn.
                UndoManager.RegisterAndExecute(New ResumeDrawingCommand(form.DrawingModel, shape, shape.Vertices.Last()))
                Key(form, Keys.Control Or Keys.Z)
                Assert.Equal(2, form.DrawingModel.ActiveVertices.Count)
                Assert.Equal(phase, InteractionState.CurrentDrawingPhase)
            End Using
        End Sub

        ''' <summary>Shift locks onto the start vertex, a paint stores the closing preview, then the click closes.</summary>
        Private Shared Sub CloseOnStart(form As Form1)
            ' Only the start vertex's position is read; the mouse is then moved 2 px off it so
            ' that Shift locks onto it.
            Dim start = form.DrawingModel.ActiveVertices(0).Position
            Try
                Hold(Keys.Shift, True)
                MoveTo(form, start.X + 2, start.Y + 2)
                ' Refresh paints synchronously, which is when the closing preview is stored; a
                ' click before any paint would not close the shape.
                form.CanvasControl1.Panel.Refresh()
                ClickManager.HandleLeftClick(form)
            Finally
                ' Shift is released in Finally even if a step throws, so the static key table does
                ' not leave Shift held for the next test.
                Hold(Keys.Shift, False)
            End Try
        End Sub

        <Fact>
        Public Sub D8_ClickOnTheStartVertexClosesTheShape_TwoVerticesMakeAnOval()
            Using form = NewDrawing(20D)
                ClickAt(form, 50, 50)
                ClickAt(form, 250, 50)
                ClickAt(form, 250, 200)
                ClickAt(form, 60, 220)
                CloseOnStart(form)
                ' Single also asserts that exactly one shape exists, the closed four-point one.
                Dim closed = form.DrawingModel.Shapes.Single()
                Assert.True(closed.IsClosed)
                Assert.Empty(form.DrawingModel.ActiveVertices)
                Assert.Equal(InteractionPhase.Idle, InteractionState.Phase)

                Key(form, Keys.Escape)
                ClickAt(form, 50, 350)
                ClickAt(form, 250, 350)
                ' Closing a two-vertex line gives an oval: a closed shape with only two vertices.
                CloseOnStart(form)
                Dim oval = form.DrawingModel.Shapes.Last()
                Assert.NotSame(closed, oval)
                Assert.True(oval.IsClosed)
                Assert.Equal(2, oval.Vertices.Count)

                ' Drawn right to left, the oval bends clockwise; redo bends it the same way.
                Key(form, Keys.Escape)
                ClickAt(form, 250, 500)
                ClickAt(form, 50, 500)
                CloseOnStart(form)
                oval = form.DrawingModel.Shapes.Last()
                ' For each vertex, the bend direction and its stored centre are captured as a
                ' tuple, so that after an undo and a redo they can be compared one vertex at a
                ' time.
                Dim bends = oval.Vertices.Select(Function(v) (v.OriginalBendDirection, v.StoredBendCenter)).ToList()
                Key(form, Keys.Control Or Keys.Z)
                Key(form, Keys.Control Or Keys.Y)
                Assert.Equal(bends, oval.Vertices.Select(Function(v) (v.OriginalBendDirection, v.StoredBendCenter)))
            End Using
        End Sub

        <Fact>
        Public Sub D9_ShiftHoverOnABendSnapsTangentAndTheClickCommitsTheLine()
            Using form = NewDrawing(20D)
                ' The target is a vertical line at x = 300, and the hover below is 2 px off its
                ' first vertex (300,50).
                Dim target = DrawLine(form.DrawingModel, New PointF(300, 50), New PointF(300, 250))
                Key(form, Keys.Escape) ' the new shape is selected
                ClickAt(form, 50, 300)
                ClickAt(form, 150, 200)
                Try
                    Hold(Keys.Shift, True)
                    MoveTo(form, 302, 52)
                    ' The paint computes the tangent snap, so TangentSnapData has a value only
                    ' after Refresh; .Value would throw if it stayed empty.
                    form.CanvasControl1.Panel.Refresh()
                    Assert.True(InteractionState.TangentSnapData.HasValue)
                    Dim snapEnd = InteractionState.TangentSnapData.Value.EndPoint
                    ClickManager.HandleLeftClick(form)

                    Dim line = form.DrawingModel.Shapes.Last()
                    Assert.NotSame(target, line)
                    ' The committed line has the two clicked points plus one vertex at the snap's
                    ' end point, and committing it also ends the drawing (checked after the Using
                    ' block's Finally).
                    Assert.Equal(3, line.Vertices.Count)
                    Assert.Equal(snapEnd, line.Vertices.Last().Position)
                Finally
                    Hold(Keys.Shift, False)
                End Try
                Assert.Empty(form.DrawingModel.ActiveVertices)
                Assert.Equal(InteractionPhase.Idle, InteractionState.Phase)
            End Using

            ' Closing with a toolbar radius other than the last bend's: the closing line leaves the
            ' last bend's circle (centre 230,200, radius 20) tangent to the start's circle (centre
            ' 50,90, radius 40).
            Using form = NewDrawing(0D)
                ClickAt(form, 50, 50)
                ClickAt(form, 250, 50)
                ' The radius is changed between clicks, so (250,200) gets 20 while the first two
                ' vertices keep 0; the 40 set next is what the closing bend at the start would
                ' use.
                form.ToolbarControl1.RadiusValue = 20D
                ClickAt(form, 250, 200)
                form.ToolbarControl1.RadiusValue = 40D
                Try
                    Hold(Keys.Shift, True)
                    MoveTo(form, 52, 52)
                    form.CanvasControl1.Panel.Refresh()
                    ' StartPoint is where the closing line leaves the last bend's circle.
                    Dim start = InteractionState.TangentSnapData.Value.StartPoint
                    ' (nx, ny) is the vector from the last bend's centre (230,200) to StartPoint,
                    ' divided by its radius 20; it is a unit normal only if StartPoint lies on
                    ' that circle, which the next assert checks.
                    Dim nx = (start.X - 230.0) / 20.0, ny = (start.Y - 200.0) / 20.0
                    Assert.Equal(1.0, nx * nx + ny * ny, 3)
                    ' The tangent at StartPoint is perpendicular to n, so |(centre −
                    ' StartPoint)·n| is the distance from the start circle's centre (50,90) to
                    ' that line; 40, its radius, means the line touches that circle too.
                    Assert.Equal(40.0, Math.Abs((50.0 - start.X) * nx + (90.0 - start.Y) * ny), 1)
                Finally
                    Hold(Keys.Shift, False)
                End Try
            End Using
        End Sub

        <Fact>
        Public Sub U1_CtrlZYAndTheToolbarButtonsUndoAndRedo()
            Using form = NewDrawing(20D)
                ClickAt(form, 50, 50)
                ' Each click is one undo step: Ctrl+Z removes the only point and Ctrl+Y puts it
                ' back.
                Key(form, Keys.Control Or Keys.Z)
                Assert.Empty(form.DrawingModel.ActiveVertices)
                Key(form, Keys.Control Or Keys.Y)
                Assert.Single(form.DrawingModel.ActiveVertices)

                ClickAt(form, 250, 50)
                ClickManager.HandleRightClick(form)
                Dim shape = form.DrawingModel.Shapes.Single()

                ' Undoing the finish removes the shape and gives the two points back to the active
                ' line.
                Key(form, Keys.Control Or Keys.Z)
                Assert.Empty(form.DrawingModel.Shapes)
                Assert.Equal(2, form.DrawingModel.ActiveVertices.Count)
                Key(form, Keys.Control Or Keys.Y)
                ' Assert.Same checks that redo restores the same shape object, not a copy.
                Assert.Same(shape, form.DrawingModel.Shapes.Single())

                Pump(300) ' the UI timer enables the buttons
                ' PerformClick raises Click only when the button can be selected, so a button that
                ' is still disabled would ignore it.
                form.ToolbarControl1.btnUndo.PerformClick()
                Assert.Empty(form.DrawingModel.Shapes)
                Pump(300)
                form.ToolbarControl1.btnRedo.PerformClick()
                Assert.Same(shape, form.DrawingModel.Shapes.Single())

                ' Undoing every point from the toolbar also leaves the drawing state.
                form.ToolbarControl1.btnUndo.PerformClick()
                form.ToolbarControl1.btnUndo.PerformClick()
                form.ToolbarControl1.btnUndo.PerformClick()
                Assert.Empty(form.DrawingModel.ActiveVertices)
                Assert.Equal(InteractionPhase.Idle, InteractionState.Phase)
            End Using
        End Sub

    End Class

End Namespace
