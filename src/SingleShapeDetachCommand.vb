''' <summary>
''' A canonical command representing the complete action of detaching a single vertex
''' from a PolylineShape, which functionally splits that shape into two.
''' It handles the creation of a new vertex and the replacement of one original
''' shape with two new shapes.
''' </summary>
Public Class SingleShapeDetachCommand
    Implements LineBendDrawer.ICommand

#Region "Fields and Properties"

    Private ReadOnly _drawingModel As LineBendDrawer.DrawingModel
    Private ReadOnly _originalShape As LineBendDrawer.PolylineShape
    Private ReadOnly _originalVertex As LineBendDrawer.Vertex
    Private ReadOnly _vertexIndex As Integer
    Private ReadOnly _finalPosition As PointF

    ''' <summary>
    ''' This snapshot is taken at construction, not at Execute. It is used to build both halves
    ''' and to restore the original shape on undo.
    ''' </summary>
    Private ReadOnly _originalVertexReferences As List(Of LineBendDrawer.Vertex)

    ' State stored for undo
    Private _newSharedVertex As LineBendDrawer.Vertex
    Private _newShapeBefore As LineBendDrawer.PolylineShape
    Private _newShapeAfter As LineBendDrawer.PolylineShape

#End Region

#Region "Constructor"

    Public Sub New(drawingModel As LineBendDrawer.DrawingModel, originalShape As LineBendDrawer.PolylineShape, originalVertex As LineBendDrawer.Vertex, detachIndex As Integer, ByVal finalPosition As System.Drawing.PointF)
        Me._drawingModel = drawingModel
        Me._originalShape = originalShape
        Me._originalVertex = originalVertex
        Me._vertexIndex = detachIndex
        Me._finalPosition = finalPosition

        Me._originalVertexReferences = Me._originalShape.Vertices.ToList()
    End Sub

#End Region

#Region "Public Methods (ICommand Implementation)"

    ''' <summary>
    ''' Executes the command. Splits the original shape into two new shapes and adds a new
    ''' vertex at the point of detachment.
    ''' </summary>
    Public Sub Execute() Implements LineBendDrawer.ICommand.Execute
        ' Redo reuses both halves and the new vertex, so the objects stay the same across undo
        ' and redo.
        If Me._newShapeBefore Is Nothing Then
            ' First execution: Create all new objects.
            Me._newSharedVertex = New LineBendDrawer.Vertex(Me._finalPosition, Me._originalVertex.BendRadius)
            Me._drawingModel.AddExistingVertex(Me._newSharedVertex)

            Me._newShapeBefore = New PolylineShape()
            ' The first half keeps vertices 0 to index-1 and ends at the new vertex. For
            ' example, A,B,C,D split at index 2 gives A,B,new and C,D.
            For i As Integer = 0 To Me._vertexIndex - 1
                Me._newShapeBefore.AddVertexReference(Me._originalVertexReferences(i))
            Next
            Me._newShapeBefore.AddVertexReference(Me._newSharedVertex)

            Me._newShapeAfter = New LineBendDrawer.PolylineShape()
            ' The second half starts with the original vertex, so that vertex keeps its
            ' position and its later neighbours.
            Me._newShapeAfter.AddVertexReference(Me._originalVertex)
            For i As Integer = Me._vertexIndex + 1 To Me._originalVertexReferences.Count - 1
                Me._newShapeAfter.AddVertexReference(Me._originalVertexReferences(i))
            Next
        End If

        ' Atomically update the model.
        Me._drawingModel.RemoveShape(Me._originalShape)
        Me._drawingModel.AddShape(Me._newShapeBefore)
        Me._drawingModel.AddShape(Me._newShapeAfter)
    End Sub

    ''' <summary>
    ''' Reverses the changes made by the Execute method.
    ''' </summary>
    Public Sub UnExecute() Implements LineBendDrawer.ICommand.UnExecute
        Me._drawingModel.RemoveShape(Me._newShapeBefore)
        Me._drawingModel.RemoveShape(Me._newShapeAfter)
        Me._drawingModel.AddShape(Me._originalShape)

        ' The reference snapshot is written back so the original shape matches its state at
        ' construction.
        Me._originalShape.SetVertexReferences(Me._originalVertexReferences, False)
        Me._drawingModel.RemoveVertex(Me._newSharedVertex)
    End Sub

#End Region

End Class
