Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' A canonical command representing the complete action of splitting a single PolylineShape.
''' This includes the split and the subsequent drag of the newly created shared vertex
''' in the same undoable operation.
''' </summary>
Public Class SingleShapeSplitCommand
    Implements LineBendDrawer.ICommand

#Region "Fields and Properties"

    Private ReadOnly _drawingModel As LineBendDrawer.DrawingModel
    Private ReadOnly _originalShape As LineBendDrawer.PolylineShape
    Private ReadOnly _splitVertex As LineBendDrawer.Vertex
    ''' <summary>
    ''' The split vertex is moved here on each Execute and returned to its old position on
    ''' undo.
    ''' </summary>
    Private ReadOnly _stationaryPosition As PointF
    Private ReadOnly _movingPosition As PointF ' The position where the user released the mouse.
    Private ReadOnly _dragSecondPartOnly As Boolean

    ' State captured internally
    Private _originalVertexReferences As List(Of LineBendDrawer.Vertex)
    Private _newlyCreatedVertex As LineBendDrawer.Vertex
    Private _newShapeBefore As LineBendDrawer.PolylineShape
    Private _newShapeAfter As LineBendDrawer.PolylineShape
    Private _oldPositionOfOldVertex As PointF

    Public ReadOnly Property NewlyCreatedVertex As LineBendDrawer.Vertex
        Get
            Return Me._newlyCreatedVertex
        End Get
    End Property

#End Region

#Region "Constructor"

    Public Sub New(drawingModel As LineBendDrawer.DrawingModel, originalShape As LineBendDrawer.PolylineShape, splitVertex As LineBendDrawer.Vertex, stationaryPosition As PointF, movingPosition As PointF, dragSecondPart As Boolean)
        Me._drawingModel = drawingModel
        Me._originalShape = originalShape
        Me._splitVertex = splitVertex
        Me._stationaryPosition = stationaryPosition
        Me._movingPosition = movingPosition
        Me._dragSecondPartOnly = dragSecondPart
    End Sub

#End Region

#Region "Public Methods (ICommand Implementation)"

    ''' <summary>
    ''' Executes the full operation: split, position the new vertex, and
    ''' reconcile bend vertices of the newly connected shapes.
    ''' </summary>
    Public Sub Execute() Implements LineBendDrawer.ICommand.Execute
        ' On the first execution, all state-capturing and object creation logic runs.
        If Me._newShapeBefore Is Nothing Then
            ' The references and the old position are captured at the first Execute, not at
            ' construction.
            Me._originalVertexReferences = Me._originalShape.Vertices.ToList()
            Me._oldPositionOfOldVertex = Me._splitVertex.Position
            Me._newlyCreatedVertex = Me._drawingModel.CreateVertex(Me._movingPosition, Me._splitVertex.BendRadius)
            ' Set the split vertex position to the stationary position before creating new shapes.
            ' This ensures continuity.
            Me._splitVertex.Position = Me._stationaryPosition

            Me._newShapeBefore = New LineBendDrawer.PolylineShape()
            Me._newShapeAfter = New LineBendDrawer.PolylineShape()

            ' The split vertex must be in the shape's list. IndexOf uses its first occurrence.
            Dim splitIndex As Integer = Me._originalVertexReferences.IndexOf(Me._splitVertex)
            ' When this flag is set, the first half keeps the split vertex as its end and the
            ' second half starts at the new vertex. For example, A,B,C,D split at B gives A,B
            ' and new,C,D.
            If Me._dragSecondPartOnly Then
                Me._newShapeBefore.SetVertexReferences(Me._originalVertexReferences.Take(splitIndex + 1).ToList(), False)
                Me._newShapeAfter.AddVertexReference(Me._newlyCreatedVertex)
                For i As Integer = splitIndex + 1 To Me._originalVertexReferences.Count - 1
                    Me._newShapeAfter.AddVertexReference(Me._originalVertexReferences(i))
                Next
            Else
                ' Otherwise the first half ends at the new vertex and the second half starts
                ' at the split vertex. For example, A,B,C,D split at B gives A,new and B,C,D.
                Me._newShapeBefore.SetVertexReferences(Me._originalVertexReferences.Take(splitIndex).ToList(), False)
                Me._newShapeBefore.AddVertexReference(Me._newlyCreatedVertex)
                Me._newShapeAfter.SetVertexReferences(Me._originalVertexReferences.Skip(splitIndex).ToList(), False)
            End If
        End If

        Me._splitVertex.Position = Me._stationaryPosition

        ' Atomically update the model.
        Me._drawingModel.RemoveShape(Me._originalShape)
        Me._drawingModel.AddShape(Me._newShapeBefore)
        Me._drawingModel.AddShape(Me._newShapeAfter)

        ' Run the canonical bend vertex reconciliation process on the entire model.
        LineBendDrawer.TopologyManager.ReconcileAllBendVertices(Me._drawingModel)
    End Sub

    ''' <summary>
    ''' Reverses the changes made by the Execute method.
    ''' </summary>
    Public Sub UnExecute() Implements LineBendDrawer.ICommand.UnExecute
        ' Both halves are removed before the original is added back, so no vertex belongs to
        ' all three shapes at once.
        Me._drawingModel.RemoveShape(Me._newShapeBefore)
        Me._drawingModel.RemoveShape(Me._newShapeAfter)
        Me._drawingModel.AddShape(Me._originalShape)

        Me._originalShape.SetVertexReferences(Me._originalVertexReferences, False)
        Me._drawingModel.RemoveVertex(Me._newlyCreatedVertex)
        ' The position is restored after the references, so the original shape ends up exactly
        ' as captured.
        Me._splitVertex.Position = Me._oldPositionOfOldVertex

        ' Even on undo, run the canonical bend vertex reconciliation to restore the model to a valid state.
        LineBendDrawer.TopologyManager.ReconcileAllBendVertices(Me._drawingModel)
    End Sub

#End Region

End Class
