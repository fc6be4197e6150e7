Public Class PasteCommand
    Implements ICommand

    Private ReadOnly _drawingModel As DrawingModel
    Private ReadOnly _clipboardData As SelectionManager.ClipboardData
    Private ReadOnly _offset As PointF

    ' State to make Undo/Redo work
    Private _newShapes As List(Of PolylineShape)
    Private _newVertices As List(Of Vertex)

    Public Sub New(drawingModel As DrawingModel, clipboardData As SelectionManager.ClipboardData, offset As PointF)
        _drawingModel = drawingModel
        _clipboardData = clipboardData
        _offset = offset
    End Sub

    Public Sub Execute() Implements ICommand.Execute
        ' Redo re-adds the vertices and shapes created on the first run, so objects held
        ' elsewhere still match the model's instances.
        If _newShapes IsNot Nothing Then
            ' Redo: Re-add the exact same objects
            For Each v In _newVertices
                _drawingModel.AddExistingVertex(v)
            Next
            For Each shape In _newShapes
                _drawingModel.AddShape(shape)
            Next
        Else
            ' First-time execution: Create the new data
            _newShapes = New List(Of PolylineShape)()
            _newVertices = New List(Of Vertex)()
            Dim newVerticesForReconciliation As New List(Of Vertex)()

            ' Step 1: Create all unique, translated vertices
            For Each vData In _clipboardData.UniqueVertexData
                Dim newVertex = _drawingModel.CreateVertex(vData.Position, vData.BendRadius)
                newVertex.TangentDistance = vData.TangentDistance
                newVertex.BulgeFactor = vData.BulgeFactor
                ' Asymmetric distances are applied when either side is zero or more. Negative
                ' on both sides means none were stored.
                If vData.TangentDistance1 >= 0 OrElse vData.TangentDistance2 >= 0 Then
                    newVertex.SetAsymmetricTangentDistances(vData.TangentDistance1, vData.TangentDistance2)
                End If

                ' Restore the stored geometry for the new bend vertex.
                If vData.StoredGeometry IsNot Nothing Then
                    newVertex.RestoreStoredGeometry(vData.StoredGeometry)
                End If

                ' Translation comes after restoring stored geometry, so the offset is applied
                ' last.
                newVertex.Translate(_offset.X, _offset.Y)

                newVerticesForReconciliation.Add(newVertex)
                _newVertices.Add(newVertex)
            Next

            ' Step 2: Create new shapes and link them to the new vertices
            Dim numberOfShapes = _clipboardData.ShapeVertexIndices.Count - 1
            For i As Integer = 0 To numberOfShapes
                Dim newShape As New PolylineShape()
                newShape.IsClosed = _clipboardData.ShapeProperties(i).Item1
                newShape.Thickness = _clipboardData.ShapeProperties(i).Item2
                For Each vertexIndex In _clipboardData.ShapeVertexIndices(i)
                    newShape.AddVertexReference(newVerticesForReconciliation(vertexIndex))
                Next
                ' Add the final, linked shape to the model
                _drawingModel.AddShape(newShape)
                _newShapes.Add(newShape)
            Next
        End If

        ' Common logic for both redo and first-run
        ' The newly added shapes start selected so that the user can immediately move them.
        ' To be consistent with the undo/redo behavior, the redo also starts with the pasted
        ' objects selected.
        TopologyManager.ReconcileAllBendVertices(_drawingModel)
        SelectionManager.ClearSelection(Nothing)
        For Each shape In _newShapes
            SelectionManager.ToggleIndividualShape(shape)
        Next
    End Sub

    Public Sub UnExecute() Implements ICommand.UnExecute
        ' Selection is cleared only if every pasted shape is still selected. Otherwise the
        ' user's changed selection is kept.
        If _newShapes.All(Function(s) SelectionManager.IsShapeSelected(s)) Then
            SelectionManager.ClearSelection(Nothing)
        End If

        For Each shape In _newShapes
            _drawingModel.RemoveShape(shape)
        Next
        For Each v In _newVertices
            ' A pasted vertex still referenced by another shape stays in the model.
            If _drawingModel.GetVertexReferenceCount(v) = 0 Then
                _drawingModel.RemoveVertex(v)
            End If
        Next
        TopologyManager.ReconcileAllBendVertices(_drawingModel)
    End Sub
End Class
