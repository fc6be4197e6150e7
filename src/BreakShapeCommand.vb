''' <summary>
''' Represents the command to break (split) a structured shape at a bend or endpoint.
''' This command handles the complex logic of creating new topology, managing vertex
''' ownership, and preserving authoritative geometry during the operation.
''' </summary>
Public Class BreakShapeCommand
    Implements ICommand

    Private ReadOnly _drawingModel As DrawingModel
    Private ReadOnly _shapeToBreak As PolylineShape
    Private ReadOnly _breakVertex As Vertex
    Private ReadOnly _authoritativeSegment As Segment ' The segment whose geometry must be preserved.
    Private ReadOnly _stationaryPosition As PointF ' The calculated new position for the original vertex.
    ''' <summary>
    ''' Both positions are computed by the caller; the command only applies them.
    ''' </summary>
    Private ReadOnly _movingPosition As PointF     ' The calculated new position for the new vertex.

    ' Variables to store the original state of the shape before the break (for Undo).
    Private _originalVertices As List(Of Vertex)
    Private _originalIsClosed As Boolean
    Private _originalPositionOfBreakVertex As PointF
    ' Variables to store the new state created by this command (for Undo/Redo).
    Private _newEndpointVertex As Vertex
    Private _newShape As PolylineShape

    ' --- Public property to expose the newly created vertex ---
    Public ReadOnly Property NewlyCreatedEndpointVertex As Vertex
        Get
            ' Nothing until the first Execute has run.
            Return _newEndpointVertex
        End Get
    End Property

    ''' <summary>
    ''' Initializes a new instance of the <see cref="BreakShapeCommand"/> class.
    ''' The constructor captures the parameters needed to perform the break.
    ''' </summary>
    Public Sub New(drawingModel As DrawingModel, shapeToBreak As PolylineShape, breakVertex As Vertex,
                   authoritativeSegment As Segment, stationaryPosition As PointF, movingPosition As PointF)
        _drawingModel = drawingModel
        _shapeToBreak = shapeToBreak
        _breakVertex = breakVertex
        _authoritativeSegment = authoritativeSegment
        _stationaryPosition = stationaryPosition
        _movingPosition = movingPosition
    End Sub

    ''' <summary>
    ''' Executes the break operation: modifies the shape topology, creates a new shape,
    ''' and updates the <see cref="DrawingModel"/>.
    ''' </summary>
    Public Sub Execute() Implements ICommand.Execute
        ' STEP 1: Capture the original state of the shape. This is only done once on the first execution.
        If _newShape Is Nothing Then ' Capture original state only on the first execution
            ' Capture and topology building happen only while _newShape is Nothing, and redo
            ' reuses the shape built here.
            _originalVertices = _shapeToBreak.Vertices.ToList()
            _originalIsClosed = _shapeToBreak.IsClosed
            _originalPositionOfBreakVertex = _breakVertex.Position

            ' STEP 2: Create the new endpoint vertex at the moving position.
            _newEndpointVertex = _drawingModel.CreateVertex(_movingPosition, _breakVertex.BendRadius)

            ' Set the original vertex's position to its stationary position BEFORE creating new topology.
            _breakVertex.Position = _stationaryPosition

            ' STEP 3: Re-build the vertex order for the original shape. This is critical.
            Dim newOriginalVertexList As New List(Of Vertex)
            Dim n = _originalVertices.Count
            ' The authoritative segment must have the break vertex as one endpoint, and its other
            ' endpoint must belong to this shape.
            Dim originalBreakIndex = _originalVertices.IndexOf(_breakVertex)

            ' Determine geometric direction from the provided segment.
            ' Find the OTHER endpoint of the authoritative segment (the one not equal to _breakVertex)
            Dim otherEndpointOfSegment As Vertex
            If _authoritativeSegment.StartVertex Is _breakVertex Then
                otherEndpointOfSegment = _authoritativeSegment.EndVertex
            Else
                otherEndpointOfSegment = _authoritativeSegment.StartVertex
            End If

            ' Find the INDEX of that other endpoint in the shape's overall list.
            Dim otherEndpointIndex = _originalVertices.IndexOf(otherEndpointOfSegment)

            ' The geometric "next" vertex in the list is the one immediately following the other endpoint.
            Dim geometricNextIndex = (otherEndpointIndex + 1) Mod n

            ' Check if the break vertex's index matches the calculated "geometric next" index.
            If geometricNextIndex = originalBreakIndex Then
                ' Break vertex is the start point of the resulting list.
                For i = originalBreakIndex To n - 1 : newOriginalVertexList.Add(_originalVertices(i)) : Next
                ' Mod n wraps the last index to 0. Example: n = 5, break at 2 and other endpoint
                ' at 1 give the order 2,3,4,0,1.
                For i = 0 To originalBreakIndex - 1 : newOriginalVertexList.Add(_originalVertices(i)) : Next
            Else
                ' Break vertex comes first, followed by the remaining vertices in reverse order.
                newOriginalVertexList.Add(_breakVertex)
                ' Example: n = 5, break at 2 and other endpoint at 3 give the order 2,1,0,4,3. In
                ' both branches the list starts at the break vertex and ends at the segment's
                ' other endpoint, followed by the new endpoint.
                For i = originalBreakIndex - 1 To 0 Step -1 : newOriginalVertexList.Add(_originalVertices(i)) : Next
                For i = n - 1 To originalBreakIndex + 1 Step -1 : newOriginalVertexList.Add(_originalVertices(i)) : Next
            End If

            ' Add the NEW endpoint vertex to the end of the list for this execution.
            newOriginalVertexList.Add(_newEndpointVertex)

            ' STEP 4: Create the NEW shape instance.
            _newShape = New PolylineShape()
            _newShape.SetVertexReferences(newOriginalVertexList, False)
            ' The result is always open, even when the source shape was closed.
            _newShape.IsClosed = False
        Else
            _breakVertex.Position = _stationaryPosition
        End If

        ' STEP 5: Update the DrawingModel with the new topology.
        _drawingModel.RemoveShape(_shapeToBreak)
        ' The original shape object is removed rather than edited, so undo can put it back. Both
        ' shapes share the same vertex objects.
        _drawingModel.AddShape(_newShape) ' The new shape is always added.

        TopologyManager.ReconcileAllBendVertices(_drawingModel)
    End Sub

    ''' <summary>
    ''' Reverts the break operation by restoring the original shape topology and removing the newly created shape and vertex.
    ''' </summary>
    Public Sub UnExecute() Implements ICommand.UnExecute
        ' Step 1: Remove the new shape and endpoint vertex.
        _drawingModel.RemoveShape(_newShape)
        _drawingModel.RemoveVertex(_newEndpointVertex)

        ' Step 2: Restore the original shape to its exact previous state.
        _drawingModel.AddShape(_shapeToBreak)
        ' Reassigns the captured order so the restored shape matches its pre-break vertex list.
        _shapeToBreak.SetVertexReferences(_originalVertices, False)
        _shapeToBreak.IsClosed = _originalIsClosed

        ' Restore the original vertex's position.
        _breakVertex.Position = _originalPositionOfBreakVertex

        TopologyManager.ReconcileAllBendVertices(_drawingModel)
    End Sub
End Class
