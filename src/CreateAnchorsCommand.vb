''' <summary>
''' Command to create one or more anchor relationships.
''' </summary>
Public Class CreateAnchorsCommand
    Implements ICommand

    Private ReadOnly _drawingModel As DrawingModel
    Private ReadOnly _parent As PolylineShape
    Private ReadOnly _children As List(Of PolylineShape)

    Public Sub New(drawingModel As DrawingModel, parentShape As PolylineShape, childShapes As List(Of PolylineShape))
        _drawingModel = drawingModel
        _parent = parentShape
        ' A copy, so undo acts on exactly these children even if the caller's list changes.
        _children = childShapes.ToList()
    End Sub

    Public Sub Execute() Implements ICommand.Execute
        For Each child In _children
            _drawingModel.CreateAnchor(_parent, child)
        Next
    End Sub

    Public Sub UnExecute() Implements ICommand.UnExecute
        ' Undo removes each child's anchor by child alone and does not check that the parent is
        ' still the same.
        For Each child In _children
            _drawingModel.RemoveAnchor(child)
        Next
    End Sub
End Class
