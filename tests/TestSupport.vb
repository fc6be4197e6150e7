Namespace LineBendDrawer.Tests

    ''' <summary>
    ''' Shared steps of the tests: a shown Form1 with the program's shared state reset, message
    ''' pumping for its timers, and shapes added the way the program's commands add them.
    ''' </summary>
    Public Module TestSupport

        ''' <summary>Shows a new main form, with selection, undo history and view reset.</summary>
        Public Function ShowForm() As Form1
            ViewManager.ResetZoom()
            SelectionManager.ClearSelection()
            UndoManager.Clear()
            Dim form As New Form1()
            form.Show()
            Application.DoEvents()
            Return form
        End Function

        ''' <summary>Lets the form's timers tick for the given time.</summary>
        Public Sub Pump(milliseconds As Integer)
            Dim watch = Stopwatch.StartNew()
            While watch.ElapsedMilliseconds < milliseconds
                Application.DoEvents()
                Threading.Thread.Sleep(10)
            End While
        End Sub

        ''' <summary>Adds an open polyline through the points, drawn and finished with the program's commands.</summary>
        Public Function DrawLine(model As DrawingModel, ParamArray points As PointF()) As PolylineShape
            For Each p In points
                UndoManager.RegisterAndExecute(New AddVertexToActiveLineCommand(model, model.CreateVertex(p, 0F)))
            Next
            UndoManager.RegisterAndExecute(New CreateShapeFromActiveLineCommand(model))
            Return model.Shapes.Last()
        End Function

    End Module

End Namespace
