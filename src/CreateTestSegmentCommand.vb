''' <summary>
''' Adds an open two-vertex polyline between two fixed points, with undo. The first Execute creates
''' both vertices with a bend radius of zero and builds the shape; redo adds the same shape again.
''' UnExecute removes the shape and then both of its vertices.
''' </summary>
Public Class CreateTestSegmentCommand
    Implements ICommand

    Private ReadOnly _drawingModel As DrawingModel
    Private ReadOnly _startPoint As PointF
    Private ReadOnly _endPoint As PointF
    Private _createdShape As PolylineShape
    Private _startVertex As Vertex
    Private _endVertex As Vertex

    Public Sub New(drawingModel As DrawingModel, startPoint As PointF, endPoint As PointF)
        _drawingModel = drawingModel
        _startPoint = startPoint
        _endPoint = endPoint
    End Sub

    Public Sub Execute() Implements ICommand.Execute
        If _createdShape Is Nothing Then
            _startVertex = _drawingModel.CreateVertex(_startPoint, 0.0F)
            _endVertex = _drawingModel.CreateVertex(_endPoint, 0.0F)
            _createdShape = New PolylineShape()
            _createdShape.SetVertexReferences(New List(Of Vertex) From {_startVertex, _endVertex}, False)
        End If
        _drawingModel.AddShape(_createdShape)
    End Sub

    Public Sub UnExecute() Implements ICommand.UnExecute
        ' The shape is removed before the vertices it references.
        _drawingModel.RemoveShape(_createdShape)
        _drawingModel.RemoveVertex(_startVertex)
        _drawingModel.RemoveVertex(_endVertex)
    End Sub
End Class
