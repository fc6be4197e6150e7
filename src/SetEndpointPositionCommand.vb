Imports System.Collections.Generic
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Drawing
Imports System.Linq

''' <summary>
''' Represents a command to move a segment's endpoint.
''' </summary>
Public Class SetEndpointPositionCommand
    Implements ICommand

    Private ReadOnly _segment As Segment
    Private ReadOnly _vertexToMove As Vertex
    Private ReadOnly _newPosition As PointF
    Private ReadOnly _isRigid As Boolean
    Private ReadOnly _drawingModel As DrawingModel

    ' State for Undo
    Private ReadOnly _initialVertexStates As New Dictionary(Of Vertex, PointF)

    Public Sub New(ByVal segment As Segment,
                   ByVal vertexToMove As Vertex,
                   ByVal newPosition As PointF,
                   ByVal isRigid As Boolean,
                   ByVal drawingModel As DrawingModel)
        Me._segment = segment
        Me._vertexToMove = vertexToMove
        Me._newPosition = newPosition
        Me._isRigid = isRigid
        Me._drawingModel = drawingModel
    End Sub

    Public Sub Execute() Implements ICommand.Execute
        ' Captured only on the first run, so this must happen while the dragged vertex is still at
        ' its start position; redo reuses the same snapshot. If the vertex is not in the segment's
        ' parent shape, nothing is captured and the delta lookup throws KeyNotFoundException.
        If _initialVertexStates.Count = 0 Then
            CaptureInitialStates()
        End If

        ' Calculate the total delta from the drag START position to the FINAL position.
        Dim delta = New PointF(_newPosition.X - _initialVertexStates(_vertexToMove).X,
                               _newPosition.Y - _initialVertexStates(_vertexToMove).Y)

        ' A rigid move shifts every captured vertex by the same delta.
        If _isRigid Then
            ' Positions come from the snapshot, not current values, so repeating Execute gives the
            ' same result. For example, start (10,10) dragged to (15,12) gives delta (5,2), so a
            ' downstream vertex at (30,10) lands on (35,12).
            For Each vtx As Vertex In _initialVertexStates.Keys
                Dim initialPos = _initialVertexStates(vtx)
                vtx.Position = New PointF(initialPos.X + delta.X, initialPos.Y + delta.Y)
            Next
        Else
            ' This is a single vertex drag on a non-rigid chain. Just set the position.
            _vertexToMove.Position = _newPosition
        End If


        ReconcileTopology()
    End Sub

    Public Sub UnExecute() Implements ICommand.UnExecute
        For Each kvp In _initialVertexStates
            kvp.Key.Position = kvp.Value
        Next
        ReconcileTopology()
    End Sub

    Private Sub CaptureInitialStates()
        _initialVertexStates.Clear()
        Dim parentShape = _segment.ParentShape
        Dim startIndex = parentShape.Vertices.IndexOf(_vertexToMove)

        If startIndex <> -1 Then
            If _isRigid Then
                ' Capture all vertices from the dragged vertex to the end of the shape.
                For i As Integer = startIndex To parentShape.Vertices.Count - 1
                    Dim v = parentShape.Vertices(i)
                    ' Add throws ArgumentException if a vertex appears twice from startIndex
                    ' onward.
                    _initialVertexStates.Add(v, v.Position)
                Next
            Else
                ' Non-rigid drags only capture the dragged vertex
                _initialVertexStates.Add(_vertexToMove, _vertexToMove.Position)
            End If
        End If
    End Sub

    Private Sub ReconcileTopology()
        Dim positionsToVerify As New HashSet(Of Vertex)
        For Each vtx In _initialVertexStates.Keys
            positionsToVerify.Add(vtx)
        Next

        Dim parentShape = _segment.ParentShape
        If _initialVertexStates.Count > 0 Then
            ' The vertex before the first captured one is also updated, since the segment leading
            ' into the moved run changes too; a vertex at index 0 has no predecessor.
            Dim startIndex = parentShape.Vertices.IndexOf(_initialVertexStates.Keys.First())
            If startIndex > 0 Then
                positionsToVerify.Add(parentShape.Vertices(startIndex - 1))
            End If
        End If

        For Each vtx In positionsToVerify
            _drawingModel.UpdateBendConnections(vtx)
        Next

        TopologyManager.ReconcileAllBendVertices(_drawingModel)
    End Sub
End Class
