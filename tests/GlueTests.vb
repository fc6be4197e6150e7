Imports System.Reflection
Imports System.Threading
Imports Xunit

Namespace LineBendDrawer.Tests

    ''' <summary>
    ''' Joined paths between Form1, its child controls and the managers. Each test shows a Form1 on an
    ''' STA thread (the library tree and the canvas register for drag and drop).
    ''' </summary>
    Public Class GlueTests

        Private Shared Sub RunOnForm(body As Action(Of Form1))
            Dim failure As Exception = Nothing
            Dim t As New Thread(Sub()
                                    Try
                                        Using form As New Form1()
                                            form.Show()
                                            Application.DoEvents()
                                            body(form)
                                            form.Close()
                                        End Using
                                    Catch ex As Exception
                                        failure = ex
                                    End Try
                                End Sub)
            t.SetApartmentState(ApartmentState.STA)
            t.Start()
            t.Join()
            If failure IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(failure).Throw()
        End Sub

        ''' <summary>Lets the form's timers tick for the given time.</summary>
        Private Shared Sub Pump(milliseconds As Integer)
            Dim watch = Stopwatch.StartNew()
            While watch.ElapsedMilliseconds < milliseconds
                Application.DoEvents()
                Thread.Sleep(10)
            End While
        End Sub

        Private Shared Function DrawLine(form As Form1) As PolylineShape
            Dim model = form.DrawingModel
            UndoManager.RegisterAndExecute(New AddVertexToActiveLineCommand(model, model.CreateVertex(New PointF(0, 0), 0F)))
            UndoManager.RegisterAndExecute(New AddVertexToActiveLineCommand(model, model.CreateVertex(New PointF(100, 0), 0F)))
            UndoManager.RegisterAndExecute(New CreateShapeFromActiveLineCommand(model))
            Return model.Shapes.Last()
        End Function

        <Fact>
        Public Sub ToolbarUndoRedoFollowsUndoManager()
            RunOnForm(Sub(form)
                          UndoManager.Clear()
                          DrawLine(form)
                          Pump(500)
                          Assert.True(form.ToolbarControl1.btnUndo.Enabled)
                          Assert.False(form.ToolbarControl1.btnRedo.Enabled)

                          UndoManager.Undo()
                          Pump(500)
                          Assert.True(form.ToolbarControl1.btnRedo.Enabled)
                      End Sub)
        End Sub

        <Fact>
        Public Sub WheelZoomUpdatesZoomPanLabel()
            RunOnForm(Sub(form)
                          ViewManager.ResetZoom()
                          form.UpdateStatusBar()
                          Dim before = form.ToolbarControl1.lblZoomPanInfo.Text

                          ' No messages are pumped, so only the wheel path can have changed the label.
                          Dim onMouseWheel = GetType(Control).GetMethod("OnMouseWheel", BindingFlags.NonPublic Or BindingFlags.Instance)
                          onMouseWheel.Invoke(form.CanvasControl1.Panel, {New MouseEventArgs(MouseButtons.None, 0, 50, 50, 120)})

                          Dim after = form.ToolbarControl1.lblZoomPanInfo.Text
                          Assert.NotEqual(before, after)
                          Assert.Contains(CInt(ViewManager.GetZoomFactor() * 100).ToString(), after)
                          ViewManager.ResetZoom()
                      End Sub)
        End Sub

        <Fact>
        Public Sub MoveButtonStartsGroupDrag()
            RunOnForm(Sub(form)
                          Dim shape = DrawLine(form)
                          SelectionManager.SelectComponent(shape, form.DrawingModel, form)

                          Dim onMouseDown = GetType(Control).GetMethod("OnMouseDown", BindingFlags.NonPublic Or BindingFlags.Instance)
                          onMouseDown.Invoke(form.SelectionToolbar1.btnMove, {New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0)})

                          Assert.Equal(DragModeType.Group, InteractionState.DragMode)
                          Assert.IsType(Of GroupDragHandler)(DragManager.GetActiveDragHandler())
                          DragManager.ForceClearDragState()
                      End Sub)
        End Sub

    End Class

End Namespace
