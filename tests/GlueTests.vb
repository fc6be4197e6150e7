Imports System.Reflection
Imports Xunit

Namespace LineBendDrawer.Tests

    ''' <summary>
    ''' Joined paths between Form1, its child controls and the managers.
    ''' </summary>
    <Collection("Program state")>
    Public Class GlueTests

        ''' <summary>
        ''' Draws a straight two-point line from (0, 0) to (100, 0) into the form's model through
        ''' the shared test helper, and returns the new shape so a test can select it.
        ''' </summary>
        Private Shared Function DrawLine(form As Form1) As PolylineShape
            Return TestSupport.DrawLine(form.DrawingModel, New PointF(0, 0), New PointF(100, 0))
        End Function

        <Fact>
        Public Sub ToolbarUndoRedoFollowsUndoManager()
            Using form = ShowForm()
                DrawLine(form)
                ' The pump gives the toolbar time to pick up the undo manager's change before its
                ' buttons are read: after one drawn line only undo is available, and undoing it
                ' turns redo on.
                Pump(500)
                Assert.True(form.ToolbarControl1.btnUndo.Enabled)
                Assert.False(form.ToolbarControl1.btnRedo.Enabled)

                UndoManager.Undo()
                Pump(500)
                Assert.True(form.ToolbarControl1.btnRedo.Enabled)
            End Using
        End Sub

        <Fact>
        Public Sub WheelZoomUpdatesZoomPanLabel()
            Using form = ShowForm()
                form.UpdateStatusBar()
                Dim before = form.ToolbarControl1.lblZoomPanInfo.Text

                ' No messages are pumped, so only the wheel path can have changed the label.
                Dim onMouseWheel = GetType(Control).GetMethod("OnMouseWheel", BindingFlags.NonPublic Or BindingFlags.Instance)
                ' A delta of 120 is one standard wheel notch, here at panel point (50, 50).
                ' Calling the protected handler by reflection runs the panel's own wheel path
                ' without sending a window message.
                onMouseWheel.Invoke(form.CanvasControl1.Panel, {New MouseEventArgs(MouseButtons.None, 0, 50, 50, 120)})

                Dim after = form.ToolbarControl1.lblZoomPanInfo.Text
                Assert.NotEqual(before, after)
                ' The label must show the zoom factor as a whole percentage; for example, a factor
                ' of 1.25 must appear as "125".
                Assert.Contains(CInt(ViewManager.GetZoomFactor() * 100).ToString(), after)
                ' ViewManager state is shared by all tests, so the zoom goes back to its default
                ' before the next test.
                ViewManager.ResetZoom()
            End Using
        End Sub

        <Fact>
        Public Sub MoveButtonStartsGroupDrag()
            Using form = ShowForm()
                Dim shape = DrawLine(form)
                SelectionManager.SelectComponent(shape, form.DrawingModel, form)

                Dim onMouseDown = GetType(Control).GetMethod("OnMouseDown", BindingFlags.NonPublic Or BindingFlags.Instance)
                ' A left press on the selection toolbar's move button, with the line already
                ' selected, must switch the shared interaction state to group dragging.
                onMouseDown.Invoke(form.SelectionToolbar1.btnMove, {New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0)})

                Assert.Equal(DragModeType.Group, InteractionState.DragMode)
                Assert.IsType(Of GroupDragHandler)(DragManager.GetActiveDragHandler())
                ' The drag state is shared, so it is cleared here; otherwise a later test would
                ' start in the middle of a drag.
                DragManager.ForceClearDragState()
            End Using
        End Sub

    End Class

End Namespace
