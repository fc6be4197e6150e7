''' <summary>
''' Translates the selected vertices live by the mouse delta. On release it reverts them and returns
''' a MoveVerticesCommand built from the original state and the total delta.
''' </summary>
Public Class GeometricMoveDragHandler
    Implements IDragHandler

    ' Store the initial state at the START of the drag
    Private ReadOnly _selectionState As GeometricSelectionState
    Private ReadOnly _drawingModel As DrawingModel
    Private ReadOnly _dragStartWorldPos As PointF
    ' Add a dictionary to store original positions
    Private ReadOnly _originalPositions As New Dictionary(Of Vertex, PointF)

    Public Sub New(selectionState As GeometricSelectionState, dragStartWorldPos As PointF, drawingModel As DrawingModel)
        _selectionState = selectionState
        _drawingModel = drawingModel
        _dragStartWorldPos = dragStartWorldPos
        ' Store original vertex positions
        For Each v In _selectionState.SelectedVertices
            ' Snapshot taken once. A vertex added to the selection later has no entry, and the
            ' lookups during move and finalize would throw.
            _originalPositions(v) = v.Position
        Next
    End Sub

    ' This handler operates directly on the "live" state
    Public Sub HandleDragMove(form As Form1, currentMousePos As PointF) Implements IDragHandler.HandleDragMove
        Dim delta = New PointF(currentMousePos.X - _dragStartWorldPos.X, currentMousePos.Y - _dragStartWorldPos.Y)

        ' UPDATE vertices in the selection state in real-time
        For Each vertexToMove In _selectionState.SelectedVertices
            Dim originalPos = _originalPositions(vertexToMove)
            ' Built from the original position plus the total delta, not step by step, so repeated
            ' moves do not accumulate error.
            vertexToMove.Position = New PointF(originalPos.X + delta.X, originalPos.Y + delta.Y)
        Next

        ' Also update the connected bend/tangent handles in real-time
        For Each vertexToMove In _selectionState.SelectedVertices
            ' Runs in a separate pass after all positions are set, so each update sees its
            ' neighbours' final positions.
            _drawingModel.UpdateBendConnections(vertexToMove)
        Next

        ' Update measurements from the current vertex positions
        MeasurementUpdateManager.UpdateFromVertexPositions(
            _selectionState.SelectedVertices.ToDictionary(Function(v) v, Function(v) v.Position), _drawingModel, True)
    End Sub

    ' Creates a command based on the final movement.
    Public Function FinalizeDrag(form As Form1, endMousePos As PointF) As ICommand Implements IDragHandler.FinalizeDrag
        Dim delta = New PointF(endMousePos.X - _dragStartWorldPos.X, endMousePos.Y - _dragStartWorldPos.Y)

        ' 1. REVERT the live vertex changes back to their original state.
        For Each vertexToMove In _selectionState.SelectedVertices
            ' Live positions go back to the original before the command is created, so the command
            ' starts from the pre-drag state.
            vertexToMove.Position = _originalPositions(vertexToMove)
        Next

        ' Update bend connections AFTER reverting positions
        For Each vertexToMove In _selectionState.SelectedVertices
            _drawingModel.UpdateBendConnections(vertexToMove)
        Next

        ' 2. Create a command only if there was a meaningful movement.
        If Math.Abs(delta.X) > 0.01F OrElse Math.Abs(delta.Y) > 0.01F Then
            Return New MoveVerticesCommand(_selectionState.SelectedVertices.ToList(), delta, _drawingModel)
        End If

        Return Nothing
    End Function

    Public Sub RenderPreview(ctx As RenderContext, form As Form1) Implements IDragHandler.RenderPreview
        ' No custom preview rendering beyond live state and measurements for move.
    End Sub
End Class
