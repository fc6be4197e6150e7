Imports System.Drawing

''' <summary>
''' Merges two vertices by moving all references from a "source" vertex to a "target"
''' vertex and then removing the source vertex from the model. This is used to fuse
''' shapes whose bend connection vertices have been dragged into close proximity.
''' </summary>
Public Class MergeVerticesCommand
    Implements LineBendDrawer.ICommand

    Private ReadOnly _drawingModel As LineBendDrawer.DrawingModel
    Private ReadOnly _vertexToMerge As LineBendDrawer.Vertex
    Private ReadOnly _targetVertex As LineBendDrawer.Vertex
    Private _originalPositionOfMergedVertex As System.Drawing.PointF
    Private ReadOnly _originalReferences As New List(Of Tuple(Of LineBendDrawer.PolylineShape, Integer))

    ''' <summary>
    ''' Initializes a new instance of the MergeVerticesCommand.
    ''' </summary>
    ''' <param name="drawingModel">The authoritative DrawingModel.</param>
    ''' <param name="vertexToMerge">The source vertex that will be absorbed and removed.</param>
    ''' <param name="targetVertex">The destination vertex that will remain.</param>
    Public Sub New(drawingModel As LineBendDrawer.DrawingModel, vertexToMerge As LineBendDrawer.Vertex, targetVertex As LineBendDrawer.Vertex)
        Me._drawingModel = drawingModel
        Me._vertexToMerge = vertexToMerge
        Me._targetVertex = targetVertex
    End Sub

    ''' <summary>
    ''' Executes the merge operation.
    ''' </summary>
    Public Sub Execute() Implements LineBendDrawer.ICommand.Execute
        ' The references are captured only on the first run, so redo reapplies the same shape
        ' and index pairs. If the source lies on no shape, the list stays empty and this block
        ' runs again on each Execute.
        If Me._originalReferences.Count = 0 Then
            Me._originalPositionOfMergedVertex = Me._vertexToMerge.Position

            ' Find all connected shapes before we remove the vertex.
            Dim connectedShapes As List(Of LineBendDrawer.PolylineShape) = Me._drawingModel.FindShapesContaining(Me._vertexToMerge)
            For Each shape In connectedShapes
                Dim index As Integer = shape.GetVertexIndex(Me._vertexToMerge)
                ' A shape reported by FindShapesContaining whose index comes back as -1 is
                ' skipped and never re-pointed.
                If index <> -1 Then
                    Me._originalReferences.Add(Tuple.Create(shape, index))
                End If
            Next
        End If

        ' Update all references to point to the target vertex.
        For Each refInfo In Me._originalReferences
            ' References are replaced by position in the list, so each shape's vertex list
            ' must keep its order between undo and redo.
            refInfo.Item1.VertexReferences(refInfo.Item2) = Me._targetVertex
        Next

        ' Remove the old, now unreferenced vertex from the drawing model's authoritative list.
        Me._drawingModel.RemoveVertex(Me._vertexToMerge)

        ' Reconciliation runs after the vertex is removed, so it sees the merged topology.
        LineBendDrawer.TopologyManager.ReconcileAllBendVertices(Me._drawingModel)
    End Sub

    ''' <summary>
    ''' Reverses the merge operation.
    ''' </summary>
    Public Sub UnExecute() Implements LineBendDrawer.ICommand.UnExecute
        ' First, restore the vertex to the drawing model's authoritative list.
        Me._drawingModel.AddExistingVertex(Me._vertexToMerge)

        ' Restore its original geometric position.
        Me._vertexToMerge.Position = Me._originalPositionOfMergedVertex

        ' Reconnect original references.
        For Each refInfo In Me._originalReferences
            ' The vertex goes back into the model before references point to it again, so no
            ' shape refers to a vertex the model lacks.
            refInfo.Item1.VertexReferences(refInfo.Item2) = Me._vertexToMerge
        Next

        LineBendDrawer.TopologyManager.ReconcileAllBendVertices(Me._drawingModel)
    End Sub
End Class
