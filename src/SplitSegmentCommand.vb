Imports System.Drawing

''' <summary>
''' An atomic command that inserts a single new vertex into the vertex reference list
''' of a single shape. This command is one half of a canonical split operation.
''' </summary>
Public Class SplitSegmentCommand
    Implements LineBendDrawer.ICommand

#Region "Fields and Properties"

    Private ReadOnly _drawingModel As LineBendDrawer.DrawingModel
    Private ReadOnly _shape As LineBendDrawer.PolylineShape
    Private ReadOnly _insertIndex As Integer
    Private ReadOnly _splitPosition As PointF
    Private ReadOnly _bendRadius As Single
    Private _newVertex As LineBendDrawer.Vertex

#End Region

#Region "Constructor"

    Public Sub New(drawingModel As LineBendDrawer.DrawingModel, shape As LineBendDrawer.PolylineShape, insertIndex As Integer, splitPosition As PointF, bendRadius As Single)
        Me._drawingModel = drawingModel
        Me._shape = shape
        Me._insertIndex = insertIndex
        Me._splitPosition = splitPosition
        Me._bendRadius = bendRadius
    End Sub

#End Region

#Region "Public Methods (ICommand Implementation)"


    ''' <summary>
    ''' The insert index is fixed at construction, so the shape's list must be in the same state
    ''' when Execute and UnExecute run.
    ''' </summary>
    Public Sub Execute() Implements LineBendDrawer.ICommand.Execute
        If Me._newVertex Is Nothing Then
            ' First execution: Create the new model object.
            Me._newVertex = Me._drawingModel.CreateVertex(Me._splitPosition, Me._bendRadius)
        Else
            ' Subsequent executions (redo): Re-add the vertex to the authoritative list.
            Me._drawingModel.AddExistingVertex(Me._newVertex)
        End If
        Me._shape.InsertVertexReference(Me._insertIndex, Me._newVertex)
    End Sub

    ''' <summary>
    ''' Reverses the changes made by the Execute method.
    ''' </summary>
    Public Sub UnExecute() Implements LineBendDrawer.ICommand.UnExecute
        ' Removal goes by object, not by index, so any later reordering of the shape does not
        ' matter here.
        Me._shape.RemoveVertexReference(Me._newVertex)

        ' Rule for vertex existence: An undo action removes unreferenced vertices.
        If Me._drawingModel.GetVertexReferenceCount(Me._newVertex) = 0 Then
            Me._drawingModel.RemoveVertex(Me._newVertex)
        End If
    End Sub

#End Region

End Class
