''' <summary>
''' Command to remove all children from a parent's anchor relationship.
''' </summary>
Public Class RemoveAnchorsCommand
    Implements ICommand

    Private ReadOnly _drawingModel As DrawingModel
    Private ReadOnly _parent As PolylineShape
    Private ReadOnly _children As List(Of PolylineShape)

    Public Sub New(drawingModel As DrawingModel, parentShape As PolylineShape)
        _drawingModel = drawingModel
        _parent = parentShape
        ' Children are captured at construction, so Execute and undo act on the same set even
        ' after the anchors are gone.
        _children = drawingModel.FindChildrenOf(parentShape)
    End Sub

    Public Sub Execute() Implements ICommand.Execute
        ' Simply remove each child.
        If _children IsNot Nothing Then
            For Each child In _children
                _drawingModel.RemoveAnchor(child)
            Next
        End If
    End Sub

    Public Sub UnExecute() Implements ICommand.UnExecute
        ' To undo, we just re-create all the anchor relationships.
        If _parent IsNot Nothing AndAlso _children IsNot Nothing Then
            For Each child In _children
                _drawingModel.CreateAnchor(_parent, child)
            Next
        End If
    End Sub
End Class
