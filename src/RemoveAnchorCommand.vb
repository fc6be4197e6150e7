Public Class RemoveAnchorCommand
    Implements ICommand

    Private ReadOnly _drawingModel As DrawingModel
    Private ReadOnly _child As PolylineShape
    Private ReadOnly _parent As PolylineShape ' For undo operation

    Public Sub New(drawingModel As DrawingModel, childShape As PolylineShape)
        _drawingModel = drawingModel
        _child = childShape
        ' Store the parent right away for the undo operation
        _parent = drawingModel.FindParentOf(childShape)
    End Sub

    Public Sub Execute() Implements ICommand.Execute
        ' Update the data model by removing the anchor.
        If _child IsNot Nothing Then
            _drawingModel.RemoveAnchor(_child)
        End If
    End Sub

    Public Sub UnExecute() Implements ICommand.UnExecute
        ' To undo, we simply re-create the anchor relationship.
        If _parent IsNot Nothing AndAlso _child IsNot Nothing Then
            _drawingModel.CreateAnchor(_parent, _child)
        End If
    End Sub
End Class
