''' <summary>
''' Command for adding a vertex to the currently active line during interactive drawing.
''' Execute adds the vertex to the active line; UnExecute removes it again.
''' </summary>
''' <remarks>
''' The add-to-active-line action must be undoable for proper interactive editing.
''' This command tracks the vertex being added to the current active line so it
''' can be properly removed during undo.
''' </remarks>
Public Class AddVertexToActiveLineCommand : Implements ICommand

    ''' <summary>
    ''' The vertex is kept by reference, and the undo test compares it with Is, so an equal but
    ''' different vertex at the same position does not match.
    ''' </summary>
    Private ReadOnly model As DrawingModel
    Private ReadOnly addedVertex As Vertex

    ''' <summary>
    ''' Creates a new AddVertexToActiveLineCommand to track adding a vertex to the active line
    ''' </summary>
    ''' <param name="drawingModel">The DrawingModel containing the active vertices</param>
    ''' <param name="vertex">The vertex being added to the active line</param>
    Public Sub New(drawingModel As DrawingModel, vertex As Vertex)
        Me.model = drawingModel
        Me.addedVertex = vertex
    End Sub

    ''' <summary>
    ''' Executes the command (adds the vertex to the active line)
    ''' </summary>
    Public Sub Execute() Implements ICommand.Execute
        ' Add the vertex to ActiveVertices
        model.AddVertexToActiveLine(addedVertex)
    End Sub

    ''' <summary>
    ''' Undoes the command (removes the vertex from the active line)
    ''' </summary>
    ''' <remarks>
    ''' Only removes the vertex when it is still the last active vertex.
    ''' </remarks>
    Public Sub UnExecute() Implements ICommand.UnExecute
        ' Remove the vertex if it is the last one in ActiveVertices
        If model.ActiveVertices.Count > 0 AndAlso model.ActiveVertices.Last() Is addedVertex Then
            ' Removal happens only while this vertex is still last; if later vertices are
            ' still on the line, or it was already removed, undo does nothing rather than
            ' removing a different vertex.
            model.RemoveLastActiveVertex()
        End If
    End Sub
End Class
