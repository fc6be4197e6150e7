Imports System.Drawing

''' <summary>
''' A canonical command representing the complete action of detaching a single shared (orange) vertex.
''' This includes creating a new vertex, adding it to the drawing model, and re-referencing the shape
''' to the new orange vertex.
''' </summary>
Public Class SharedVertexDetachCommand
    Implements LineBendDrawer.ICommand

#Region "Fields"

    Private ReadOnly _drawingModel As LineBendDrawer.DrawingModel
    Private ReadOnly _shapeToModify As LineBendDrawer.PolylineShape
    ''' <summary>
    ''' The index is fixed at construction, so the shape's vertex list must not be reordered
    ''' between construction, Execute and UnExecute.
    ''' </summary>
    Private ReadOnly _vertexIndex As Integer
    Private ReadOnly _finalPosition As PointF

    ' State for Undo/Redo
    Private _oldVertex As LineBendDrawer.Vertex
    ''' <summary>
    ''' Both vertices are kept so that undo and redo only swap one slot in the shape's list.
    ''' </summary>
    Private _newVertex As LineBendDrawer.Vertex

    ''' <summary>
    ''' This is Nothing until the first Execute. After that, it is the same object on every
    ''' redo.
    ''' </summary>
    Public ReadOnly Property NewlyCreatedVertex As LineBendDrawer.Vertex
        Get
            Return Me._newVertex
        End Get
    End Property

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Initializes a new instance of the SharedVertexDetachCommand.
    ''' </summary>
    ''' <param name="drawingModel">The authoritative DrawingModel.</param>
    ''' <param name="shapeToModify">The PolylineShape that will have its vertex reference changed.</param>
    ''' <param name="vertexIndex">The index of the vertex within the shape's list to be modified.</param>
    ''' <param name="finalPosition">The world-space position for the new detached vertex.</param>
    Public Sub New(drawingModel As LineBendDrawer.DrawingModel, shapeToModify As LineBendDrawer.PolylineShape, vertexIndex As Integer, ByVal finalPosition As System.Drawing.PointF)
        Me._drawingModel = drawingModel
        Me._shapeToModify = shapeToModify
        Me._vertexIndex = vertexIndex
        Me._finalPosition = finalPosition
    End Sub

#End Region

#Region "Public Methods (ICommand Implementation)"

    ''' <summary>
    ''' Executes the command. Creates a new detached vertex, adds it to the model, and re-references the shape.
    ''' </summary>
    Public Sub Execute() Implements LineBendDrawer.ICommand.Execute
        ' On the first execution, capture the state.
        If Me._oldVertex Is Nothing Then
            ' 1. Query and cache the old vertex.
            Me._oldVertex = Me._shapeToModify.Vertices(Me._vertexIndex)
        End If

        ' The vertex is created once, so redo puts back the same object that later commands
        ' may refer to. It copies the old vertex's BendRadius and OriginalBendDirection, and
        ' only its position differs.
        If Me._newVertex Is Nothing Then
            ' 2. Create the new vertex.
            Me._newVertex = New LineBendDrawer.Vertex(
                Me._finalPosition,
                Me._oldVertex.BendRadius,
                Me._oldVertex.OriginalBendDirection
            )

            Dim oldDirection As Integer = Me._oldVertex.OriginalBendDirection
            Dim newDirection As Integer = Me._newVertex.OriginalBendDirection
        End If

        ' 3. Add the NEW vertex to the DrawingModel's authoritative list.
        Me._drawingModel.AddExistingVertex(_newVertex)

        ' 4. Re-reference the Shape in its vertex chain.
        Me._shapeToModify.Vertices(Me._vertexIndex) = Me._newVertex
    End Sub

    ''' <summary>
    ''' Reverses the changes made by the Execute method.
    ''' </summary>
    Public Sub UnExecute() Implements LineBendDrawer.ICommand.UnExecute
        ' 1. Re-reference the Shape back to the OLD vertex.
        Me._shapeToModify.Vertices(Me._vertexIndex) = Me._oldVertex

        ' 2. Remove the NEW vertex from the DrawingModel's authoritative list.
        Me._drawingModel.RemoveVertex(Me._newVertex)
    End Sub

#End Region

End Class
