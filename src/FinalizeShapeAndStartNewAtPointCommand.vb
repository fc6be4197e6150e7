''' <summary>
''' A composite command that inserts a breaking point at a specific location within the current drawing,
''' finalizing the current shape and preparing to start a new shape from that exact point.
''' This command fully supports the undo/redo of breaking a shape mid-draw.
''' </summary>
Public Class FinalizeShapeAndStartNewAtPointCommand
    Implements ICommand

    Private ReadOnly _drawingModel As DrawingModel
    Private ReadOnly _finalPosition As PointF

    ' State needed for UnExecute
    Private ReadOnly _originalVertices As List(Of Vertex)
    ''' <summary>
    ''' Stays at its default when the active line was empty at construction. Execute and UnExecute
    ''' both call Last() and need at least one active vertex.
    ''' </summary>
    Private ReadOnly _originalPosition As PointF
    Private _createdShape As PolylineShape
    Private _createdVertex As Vertex ' The vertex where the new line begins

    Public Sub New(drawingModel As DrawingModel, finalPosition As PointF)
        _drawingModel = drawingModel
        _finalPosition = finalPosition
        ' ToList takes a copy, so ClearActiveLine in Execute does not empty this snapshot.
        _originalVertices = _drawingModel.ActiveVertices.ToList()
        If _originalVertices.Any() Then
            _originalPosition = _originalVertices.Last().Position
        End If
    End Sub

    Public Sub Execute() Implements ICommand.Execute
        ' --- STEP 1: Finalize the previous shape permanently ---
        ' First, update the position of the vertex that was BEING DRAWN.
        _originalVertices.Last().Position = _finalPosition

        ' Second, commit the previous line into a PolylineShape object.
        ' On first execution, create it. On redos, re-add the existing object.
        If _createdShape Is Nothing Then
            ' The same shape object is re-added on redo, so it stays the one that UnExecute
            ' removes.
            _createdShape = New PolylineShape()
            _createdShape.SetVertexReferences(_originalVertices, False)
        End If
        _drawingModel.AddShape(_createdShape)
        ' The active line is cleared only after its vertices are committed to the shape.
        _drawingModel.ClearActiveLine()

        ' --- STEP 2: Create the new starting vertex for the new line ---
        ' This vertex is placed exactly where the new line should begin.
        If _createdVertex Is Nothing Then
            ' The radius comes from the toolbar value at first execution. Redo re-adds this same
            ' vertex with that radius.
            _createdVertex = _drawingModel.CreateVertex(_finalPosition, CSng(CType(Application.OpenForms(KnownForms.Form1), Form1).ToolbarControl1.RadiusValue))
        Else
            ' On a Redo, don't re-create the vertex, just re-add the existing one to the drawing model.
            _drawingModel.AddExistingVertex(_createdVertex)
        End If

        ' Add the new starting vertex to a fresh active line.
        _drawingModel.AddVertexToActiveLine(_createdVertex)

        ' --- STEP 3: Set the application state for drawing the new shape ---
        InteractionState.Phase = InteractionPhase.Drawing
        ' The new line holds only its start vertex, so the next click places a line end.
        InteractionState.CurrentDrawingPhase = DrawingPhase.PlacingLineEnd
        TopologyManager.ReconcileAllBendVertices(_drawingModel)
    End Sub

    ''' <summary>
    ''' The shape and the new vertex are removed before the active line is rebuilt from the
    ''' snapshot.
    ''' </summary>
    Public Sub UnExecute() Implements ICommand.UnExecute
        ' 1. Remove the shape that was created.
        _drawingModel.RemoveShape(_createdShape)

        ' 2. Remove the new starting vertex that was created for the new line.
        _drawingModel.RemoveVertex(_createdVertex)

        ' 3. Clear any other temporary vertices that might be in the model.
        _drawingModel.ClearActiveLine()

        ' 4. Re-add the original array of vertices to the active line, restoring the previous state.
        For Each vertex In _originalVertices
            _drawingModel.AddVertexToActiveLine(vertex)
        Next

        ' 5. Restore the moved vertex to its original position.
        _originalVertices.Last().Position = _originalPosition

        ' 6. Restore the application state to "PlacingBendEnd".
        InteractionState.Phase = InteractionPhase.Drawing
        ' The phase is set to PlacingBendEnd rather than to a captured value.
        InteractionState.CurrentDrawingPhase = DrawingPhase.PlacingBendEnd
        TopologyManager.ReconcileAllBendVertices(_drawingModel)
    End Sub

End Class
