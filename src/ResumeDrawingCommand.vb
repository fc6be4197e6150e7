''' <summary>
''' Represents the command to resume the drawing of a shape by converting it back into an active line.
''' </summary>
Public Class ResumeDrawingCommand
    Implements ICommand

    Private ReadOnly _drawingModel As DrawingModel
    Private ReadOnly _shapeToResume As PolylineShape
    Private ReadOnly _clickedVertex As Vertex ' The vertex that was clicked to start the resume action.
    Private ReadOnly _originalActiveVertices As List(Of Vertex)
    Private ReadOnly _originalPhase As InteractionPhase
    Private ReadOnly _originalDrawingPhase As DrawingPhase

    Public Sub New(drawingModel As DrawingModel, shapeToResume As PolylineShape, clickedVertex As Vertex)
        _drawingModel = drawingModel
        _shapeToResume = shapeToResume
        _clickedVertex = clickedVertex
        ' Copied at construction. UnExecute restores this line after putting the shape back.
        _originalActiveVertices = drawingModel.ActiveVertices.ToList() ' Save the state for unexecute.
        _originalPhase = InteractionState.Phase
        _originalDrawingPhase = InteractionState.CurrentDrawingPhase
    End Sub

    Public Sub Execute() Implements ICommand.Execute
        ' Convert the static shape back to an active line.
        _drawingModel.RemoveShape(_shapeToResume)
        ' The shape's vertices become the new active line. Any line in progress is dropped here
        ' and kept only in the snapshot.
        _drawingModel.ClearActiveLine()

        ' Ensure consistent vertex order.
        ' Get the shape's vertices in a list that we can modify
        Dim verticesToReAdd As List(Of Vertex) = _shapeToResume.Vertices.ToList()

        ' Check if the vertex that was clicked is the FIRST vertex of the list.
        If _clickedVertex Is verticesToReAdd.First() AndAlso verticesToReAdd.Count > 1 Then
            ' If so, reverse the list before re-adding them.
            ' This ensures that the clicked vertex always ends up at the end of the active line.
            verticesToReAdd.Reverse()
        End If

        ' Reverse acts on a copy, so the shape's own vertex order is unchanged. A clicked last or
        ' interior vertex keeps the original order.
        For Each vertex In verticesToReAdd
            _drawingModel.AddVertexToActiveLine(vertex)
        Next

        ' Set interaction state based on the number of vertices in the new active line.
        InteractionState.Phase = InteractionPhase.Drawing
        ' Example: 1 vertex places a line end, 4 vertices place a bend end, and 3 vertices place a
        ' line end.
        If verticesToReAdd.Count = 1 Then
            InteractionState.CurrentDrawingPhase = DrawingPhase.PlacingLineEnd
        ElseIf verticesToReAdd.Count Mod 2 = 0 Then
            InteractionState.CurrentDrawingPhase = DrawingPhase.PlacingBendEnd
        Else
            InteractionState.CurrentDrawingPhase = DrawingPhase.PlacingLineEnd
        End If

        TopologyManager.ReconcileAllBendVertices(_drawingModel)
    End Sub

    Public Sub UnExecute() Implements ICommand.UnExecute
        ' Revert the active line back to a static shape.
        _drawingModel.ClearActiveLine()
        _drawingModel.AddShape(_shapeToResume)
        ' Add the original active vertices back.
        For Each vertex In _originalActiveVertices
            _drawingModel.AddVertexToActiveLine(vertex)
        Next

        ' Revert interaction state to what it was before.
        If _originalActiveVertices.Count = 0 Then
            InteractionState.Phase = InteractionPhase.Idle
            InteractionState.CurrentDrawingPhase = DrawingPhase.WaitingForFirstPoint
        Else
            InteractionState.Phase = _originalPhase
            InteractionState.CurrentDrawingPhase = _originalDrawingPhase
        End If
        TopologyManager.ReconcileAllBendVertices(_drawingModel)
    End Sub

End Class
