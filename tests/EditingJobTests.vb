Imports System.Reflection
Imports Xunit

Namespace LineBendDrawer.Tests

    ''' <summary>
    ''' Editing jobs (E1-E8), each driven through the canvas mouse events, the vertex menu item or
    ''' the toolbar control that the user's gesture reaches in a shown Form1.
    ''' </summary>
    <Collection("Program state")>
    Public Class EditingJobTests

        ''' <summary>An open line through the points whose vertices carry the bend radius, left unselected.</summary>
        Private Shared Function BentLine(form As Form1, radius As Single, ParamArray points As PointF()) As PolylineShape
            ' Each point becomes a vertex with the given radius through a registered command, so
            ' building the line can be undone step by step like user clicks.
            Dim model = form.DrawingModel
            For Each p In points
                UndoManager.RegisterAndExecute(New AddVertexToActiveLineCommand(model, model.CreateVertex(p, radius)))
            Next
            UndoManager.RegisterAndExecute(New CreateShapeFromActiveLineCommand(model))
            ' The selection is cleared so the drag and menu tests start with nothing selected; the
            ' shape is read back as the last one in Shapes.
            SelectionManager.ClearSelection(form)
            Return model.Shapes.Last()
        End Function

        Private Shared Function Args(world As PointF, clicks As Integer) As MouseEventArgs
            ' The handlers take screen pixels, so the world point is converted through the current
            ' view first.
            Dim p = ViewManager.WorldToScreen(world)
            Return New MouseEventArgs(MouseButtons.Left, clicks, p.X, p.Y, 0)
        End Function

        ''' <summary>Presses on a point and moves 10 px, which starts the drag of the hovered vertex or handle.</summary>
        Private Shared Function StartDrag(form As Form1, fromPoint As PointF) As PointF
            ' Instead of a real mouse-down, the mouse position, hover target, held button and
            ' press point are written straight into InteractionState, then the drag target is
            ' captured from that hover.
            InteractionState.CurrentMouseWorldPosition = fromPoint
            HitDetection.UpdateHoverState(form.DrawingModel)
            InteractionState.MouseButtonsDown = MouseButtonState.Left
            InteractionState.MouseDownScreenPoint = ViewManager.WorldToScreen(fromPoint)
            DragInitiationHandler.CapturePotentialDragTarget(form)
            ' The start point is the press point plus 10 in X, passed to screen and back so it
            ' matches the pixel the move handler will see; callers measure their target from it.
            Dim startPoint = ViewManager.ScreenToWorld(ViewManager.WorldToScreen(New PointF(fromPoint.X + 10, fromPoint.Y)))
            MouseEventManager.Handle_DrawingPanel_MouseMove(form, Args(startPoint, 0))
            Return startPoint
        End Function

        ''' <summary>Moves the held mouse to the point, lets the movement timer tick, and releases there.</summary>
        Private Shared Sub MoveAndRelease(form As Form1, toPoint As PointF)
            MouseEventManager.Handle_DrawingPanel_MouseMove(form, Args(toPoint, 0))
            ' HandleDragMove is called directly in place of the movement timer's tick, so the drag
            ' applies before the release.
            DragManager.HandleDragMove(form)
            MouseEventManager.Handle_DrawingPanel_MouseUp(form, Args(toPoint, 1))
        End Sub

        ''' <summary>The vertex menu opened at the vertex, with the pointer just along the shape's first segment from it.</summary>
        Private Shared Function VertexMenu(form As Form1, shape As PolylineShape, vertex As Vertex) As ContextMenuStrip
            ' The pointer is placed 5 units to the left of the vertex, where the menu reads it.
            InteractionState.CurrentMouseWorldPosition = New PointF(vertex.Position.X - 5, vertex.Position.Y)
            Return ContextMenuDirector.CreateVertexContextMenu(form, vertex, shape)
        End Function

        Private Shared Sub Click(menu As ContextMenuStrip, text As String)
            ' First throws InvalidOperationException when no item has that exact text, mnemonic
            ' ampersand included, which fails the test.
            menu.Items.OfType(Of ToolStripMenuItem)().First(Function(i) i.Text = text).PerformClick()
        End Sub

        <Fact>
        Public Sub E1_DraggingAVertexMovesItAsOneUndoStep()
            Using form = ShowForm()
                Dim shape = DrawLine(form.DrawingModel, New PointF(100, 100), New PointF(300, 100), New PointF(300, 300))
                ' With nothing selected, the press on the vertex starts a standard vertex drag.
                SelectionManager.ClearSelection(form)
                Dim corner = shape.Vertices(1)

                Dim startPoint = StartDrag(form, corner.Position)
                Assert.Equal(DragModeType.Vertex_Standard, InteractionState.DragMode)
                MoveAndRelease(form, New PointF(startPoint.X + 40, startPoint.Y + 30))

                ' The drag started at (310,100) and ended at (350,130), so the vertex moves by
                ' that (40,30) difference from (300,100) to (340,130); the 10 px that started the
                ' drag are not added.
                Assert.Equal(New PointF(340, 130), corner.Position)
                Assert.Equal(DragModeType.None, InteractionState.DragMode)
                UndoManager.Undo()
                Assert.Equal(New PointF(300, 100), corner.Position)
            End Using
        End Sub

        <Fact>
        Public Sub E2_ReleasingAVertexDragOnASnapMergesTheVertices()
            Using form = ShowForm()
                Dim a = DrawLine(form.DrawingModel, New PointF(100, 100), New PointF(300, 100))
                Dim b = DrawLine(form.DrawingModel, New PointF(100, 300), New PointF(100, 400))
                SelectionManager.ClearSelection(form)
                Dim target = a.Vertices(0)

                StartDrag(form, b.Vertices(0).Position)
                ' Holding Shift near the target locks this snap while the drag goes on.
                InteractionState.SnapPoint = target.Position
                InteractionState.ActionableVertex = target
                DragManager.HandleDragMove(form)
                MouseEventManager.Handle_DrawingPanel_MouseUp(form, Args(target.Position, 1))

                ' After the release, b's first vertex is the target object itself, so both shapes
                ' now share one vertex.
                Assert.Same(target, b.Vertices(0))
                Assert.Equal(2, form.DrawingModel.FindShapesContaining(target).Count)
            End Using
        End Sub

        <Fact>
        Public Sub E3_DraggingTheMidAndTangentHandlesReshapesTheBend()
            Using form = ShowForm()
                Dim shape = BentLine(form, 40.0F, New PointF(100, 100), New PointF(300, 100), New PointF(300, 300))
                Dim corner = shape.Vertices(1)
                ' The lambda finds the helper vertex whose BendConnectionParent is the corner and
                ' which has the requested type; First throws if the bend has no such handle.
                Dim handle = Function(type As BendConnectionType) form.DrawingModel.Vertices.First(Function(v) v.BendConnectionParent Is corner AndAlso v.BendConnectionType = type)

                Dim mid = handle(BendConnectionType.MidHandle).Position
                Dim bulge = corner.BulgeFactor
                StartDrag(form, mid)
                MoveAndRelease(form, New PointF(mid.X + 30, mid.Y - 30))
                Assert.NotEqual(bulge, corner.BulgeFactor)
                UndoManager.Undo()
                Assert.Equal(bulge, corner.BulgeFactor)
                ' The tangent distance the drag gave the radius bend goes too, back to the arc.
                Assert.Equal(0F, corner.TangentDistance)

                ' TangentStart lies on the horizontal first segment, so moving it 40 to the left
                ' changes only that side's tangent and makes the bend asymmetric.
                Dim tangent = handle(BendConnectionType.TangentStart).Position
                StartDrag(form, tangent)
                MoveAndRelease(form, New PointF(tangent.X - 40, tangent.Y))
                Assert.True(corner.HasAsymmetricTangents)
                UndoManager.Undo()
                Assert.False(corner.HasAsymmetricTangents)
            End Using
        End Sub

        <Fact>
        Public Sub E4_DoubleClickSplitsOrDetachesAndTheNewVertexFollowsTheMouseUntilTheNextClick()
            Using form = ShowForm()
                Dim model = form.DrawingModel
                ' Two releases with one click each at the same point make the double click; the
                ' assertion checks that the new vertex is then being dragged.
                Dim doubleClick = Sub(v As Vertex)
                                      SelectionManager.ClearSelection(form)
                                      For i = 1 To 2
                                          InteractionState.CurrentMouseWorldPosition = v.Position
                                          MouseEventManager.Handle_DrawingPanel_MouseUp(form, Args(v.Position, 1))
                                      Next
                                      Assert.Equal(DragModeType.Vertex_Standard, InteractionState.DragMode)
                                  End Sub

                ' Interior vertex of one shape: split.
                Dim shape = DrawLine(model, New PointF(100, 100), New PointF(300, 100), New PointF(300, 300))
                Dim corner = shape.Vertices(1)
                doubleClick(corner)
                MoveAndRelease(form, New PointF(250, 200))
                ' The split leaves two shapes; the corner stays in one and the other piece gets
                ' the new vertex, which followed the mouse to (250,200).
                Assert.Equal(2, model.Shapes.Count)
                Assert.Contains(model.Shapes, Function(s) s.Vertices.Any(Function(v) v.Position = New PointF(250, 200)))
                Assert.Equal(1, model.FindShapesContaining(corner).Count)
                ' The line the first click of the pair started is gone.
                Assert.Empty(model.ActiveVertices)

                ' Vertex shared by two shapes: detach.
                Dim a = DrawLine(model, New PointF(500, 100), New PointF(700, 100))
                Dim joint = a.Vertices(1)
                ' A second line from the first line's end vertex through (700,300) makes that
                ' vertex shared by two shapes.
                UndoManager.RegisterAndExecute(New AddVertexToActiveLineCommand(model, joint))
                UndoManager.RegisterAndExecute(New AddVertexToActiveLineCommand(model, model.CreateVertex(New PointF(700, 300), 0F)))
                UndoManager.RegisterAndExecute(New CreateShapeFromActiveLineCommand(model))
                Assert.Equal(2, model.FindShapesContaining(joint).Count)
                doubleClick(joint)
                MoveAndRelease(form, New PointF(650, 250))
                ' After the detach, the joint belongs to one shape only, and the other shape's
                ' copy was moved to (650,250).
                Assert.Equal(1, model.FindShapesContaining(joint).Count)
                Assert.Contains(model.Shapes, Function(s) s.Vertices.Any(Function(v) v.Position = New PointF(650, 250)))

                ' A bent corner splits at its tangent points, so each piece keeps its drawn line.
                Dim bent = BentLine(form, 40.0F, New PointF(100, 400), New PointF(300, 400), New PointF(300, 600))
                Dim tangent = Function(type As BendConnectionType) model.Vertices.First(Function(v) v.BendConnectionParent Is bent.Vertices(1) AndAlso v.BendConnectionType = type).Position
                ' The tangent points are read before the double click, since the split changes the
                ' bend.
                Dim ends = {tangent(BendConnectionType.TangentStart), tangent(BendConnectionType.TangentEnd)}
                doubleClick(bent.Vertices(1))
                ' Single also checks that exactly one shape starts at (100,400) and exactly one
                ' ends at (300,600).
                Dim firstPiece = model.Shapes.Single(Function(s) s.Vertices(0).Position = New PointF(100, 400))
                Dim secondPiece = model.Shapes.Single(Function(s) s.Vertices.Last().Position = New PointF(300, 600))
                Assert.InRange(GeometryUtils_Core.Distance(ends(0), firstPiece.Vertices.Last().Position), 0, 0.01)
                Assert.InRange(GeometryUtils_Core.Distance(ends(1), secondPiece.Vertices(0).Position), 0, 0.01)
                MoveAndRelease(form, New PointF(250, 500))
                ' Escape ends the state the double click left behind, before the form is disposed.
                KeyboardManager.Handle_Form_KeyDown(form, New KeyEventArgs(Keys.Escape))
            End Using
        End Sub

        <Fact>
        Public Sub E5_VertexMenuResetsABendWithATangentDistance()
            Using form = ShowForm()
                Dim shape = BentLine(form, 40.0F, New PointF(100, 100), New PointF(300, 100), New PointF(300, 300))
                Dim corner = shape.Vertices(1)
                ' With a zero tangent distance the menu offers no Reset Bend item.
                Assert.DoesNotContain(VertexMenu(form, shape, corner).Items.OfType(Of ToolStripMenuItem)(), Function(i) i.Text = Localizer.CtxMenu_Action_ResetBend())

                ' Setting a tangent distance directly is enough to make the reset item appear.
                corner.TangentDistance = 25.0F
                Click(VertexMenu(form, shape, corner), Localizer.CtxMenu_Action_ResetBend())
                Assert.Equal(0F, corner.TangentDistance)
                UndoManager.Undo()
                Assert.Equal(25.0F, corner.TangentDistance)
            End Using
        End Sub

        <Fact>
        Public Sub E6_VertexMenuDeletesTheVertex()
            Using form = ShowForm()
                Dim shape = DrawLine(form.DrawingModel, New PointF(100, 100), New PointF(300, 100), New PointF(300, 300))
                Dim corner = shape.Vertices(1)
                ' The item is found by its literal text, with the ampersand of its mnemonic.
                Click(VertexMenu(form, shape, corner), "&Delete Vertex")
                Assert.Equal(2, shape.VertexCount)
                Assert.DoesNotContain(corner, shape.Vertices)
                UndoManager.Undo()
                Assert.Same(corner, shape.Vertices(1))

                ' A closed triangle drops to a lens; a delete there does nothing, and undo puts back the same vertices and bends.
                Dim model = form.DrawingModel
                For Each p In {New PointF(500, 100), New PointF(700, 100), New PointF(600, 300)}
                    UndoManager.RegisterAndExecute(New AddVertexToActiveLineCommand(model, model.CreateVertex(p, 0F)))
                Next
                ' This overload, given the first vertex and True, makes the three vertices a
                ' closed triangle.
                UndoManager.RegisterAndExecute(New CreateShapeFromActiveLineCommand(model, model.ActiveVertices(0), True))
                Dim closed = model.Shapes.Last()
                Dim vertices = closed.Vertices.ToList()
                Dim directions = vertices.Select(Function(v) v.OriginalBendDirection).ToList()
                ' Deleting one vertex of the triangle leaves a two-vertex lens; deleting another
                ' from the lens does nothing, so the count stays 2.
                Click(VertexMenu(form, closed, vertices(2)), "&Delete Vertex")
                Click(VertexMenu(form, closed, vertices(1)), "&Delete Vertex")
                Assert.Equal(2, closed.VertexCount)
                ' Undo is called once for each of the two menu clicks.
                UndoManager.Undo()
                UndoManager.Undo()
                Assert.Equal(vertices, closed.Vertices)
                Assert.Equal(directions, vertices.Select(Function(v) v.OriginalBendDirection))
            End Using
        End Sub

        <Fact>
        Public Sub E7_RadiusBoxAndPresetsSetTheBendRadius_AndEditedPresetsAreSaved()
            Using form = ShowForm()
                Dim toolbar = form.ToolbarControl1
                Dim shape = DrawLine(form.DrawingModel, New PointF(100, 100), New PointF(300, 100), New PointF(300, 300), New PointF(500, 300))
                SelectionManager.SelectAllShapes(form.DrawingModel, form)

                toolbar.RadiusValue = 30D
                ' Only the two interior vertices take 30; the open line's first and last vertices
                ' keep 0.
                Assert.Equal({0F, 30.0F, 30.0F, 0F}, shape.Vertices.Select(Function(v) v.BendRadius))

                ' A click on a preset puts its value into the radius box, which applies it.
                Dim onClick = GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance)
                toolbar.txtPreset1.Text = "12"
                onClick.Invoke(toolbar.txtPreset1, {EventArgs.Empty})
                Assert.Equal(12D, toolbar.RadiusValue)
                Assert.Equal(12.0F, shape.Vertices(1).BendRadius)

                ' The edit (double-click, InputBox) ends by saving the three preset boxes.
                Dim saved = My.Settings.Preset3
                Try
                    toolbar.txtPreset3.Text = "42"
                    GetType(ToolbarControl).GetMethod("SavePresetsToSettings", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(toolbar, Nothing)
                    ' Reload reads the saved values back, so the assertion proves that the value
                    ' was written, not merely held in memory.
                    My.Settings.Reload()
                    Assert.Equal("42", My.Settings.Preset3)
                Finally
                    My.Settings.Preset3 = saved
                    My.Settings.Save()
                End Try
            End Using
        End Sub

        <Fact>
        Public Sub E8_VertexMenuMarksTheShapeCompleteAndEditable()
            Using form = ShowForm()
                Dim shape = DrawLine(form.DrawingModel, New PointF(100, 100), New PointF(300, 100))
                ' The Complete menu item sets the shape's state to Completed, and the Edit item
                ' then sets it back to Editable.
                Click(VertexMenu(form, shape, shape.Vertices(1)), Localizer.CtxMenu_Action_Complete())
                Assert.Equal(ShapeState.Completed, shape.State)
                Click(VertexMenu(form, shape, shape.Vertices(1)), Localizer.CtxMenu_Action_Edit())
                Assert.Equal(ShapeState.Editable, shape.State)
            End Using
        End Sub

    End Class

End Namespace
