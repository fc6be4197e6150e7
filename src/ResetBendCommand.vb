''' <summary>
''' Represents the command to reset a bend to its neutral 90-degree state.
''' </summary>
Public Class ResetBendCommand
    Implements ICommand

    Private ReadOnly _vertex As Vertex
    Private ReadOnly _drawingModel As DrawingModel

    ' Variables to store the state BEFORE the reset, so we can undo it.
    Private _originalTangentDistance As Single
    Private _originalBulgeFactor As Single

    Public Sub New(vertex As Vertex, drawingModel As DrawingModel)
        _vertex = vertex
        _drawingModel = drawingModel
    End Sub

    ''' <summary>
    ''' Executes the command: stores the original state and resets the vertex.
    ''' </summary>
    Public Sub Execute() Implements ICommand.Execute
        ' Only save the original state on the very first execution.
        ' This is important for the undo history.
        If _originalTangentDistance = 0 Then
            ' A stored tangent distance of zero is treated as not yet captured.
            _originalTangentDistance = _vertex.TangentDistance
            _originalBulgeFactor = _vertex.BulgeFactor
        End If

        ' Reset the vertex to its default 90-degree bend state.
        _vertex.TangentDistance = 0.0F
        ' A tangent distance of 0 with a bulge factor of 1 is the state this command treats as the
        ' neutral 90-degree bend.
        _vertex.BulgeFactor = 1.0F

        TopologyManager.ReconcileAllBendVertices(_drawingModel)
    End Sub

    ''' <summary>
    ''' Reverts the change by restoring the vertex to its previous state.
    ''' </summary>
    Public Sub UnExecute() Implements ICommand.UnExecute
        ' Restore the original tangent distance and bulge factor.
        _vertex.TangentDistance = _originalTangentDistance
        _vertex.BulgeFactor = _originalBulgeFactor
        TopologyManager.ReconcileAllBendVertices(_drawingModel)
    End Sub

End Class
