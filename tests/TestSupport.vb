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

        ''' <summary>Sends a key press to the form's keyboard manager, as Form1's KeyDown does.</summary>
        Public Sub Key(form As Form1, keyData As Keys)
            KeyboardManager.Handle_Form_KeyDown(form, New KeyEventArgs(keyData))
        End Sub

        ''' <summary>Calls a protected On... method, as the control's window message would.</summary>
        Public Sub Raise(target As Control, method As String, args As EventArgs)
            target.GetType().GetMethod(method, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic, Nothing, {args.GetType()}, Nothing).Invoke(target, {args})
        End Sub

    End Module

End Namespace
