''' <summary>
''' MoveVertexCommand for standard moves, bend connection moves, tangent and bulge adjustments
''' </summary>
Public Class MoveVertexCommand
    Implements ICommand

    ''' <summary>
    ''' The move type decides which of the fields below Execute and UnExecute read; fields for the
    ''' other types stay at their defaults.
    ''' </summary>
    Private Enum MoveType
        Standard = 0
        BendConnection = 1
        TangentAdjust = 2
        BulgeAdjust = 3
    End Enum

    Private _vertex As Vertex
    Private _drawingModel As DrawingModel
    Private _moveType As MoveType
    Private _originalPosition As PointF
    Private _newPosition As PointF

    ' Bend connection specific fields
    Private _parentVertex As Vertex
    ''' <summary>
    ''' Tangent and bulge fields apply to TangentAdjust and BulgeAdjust; _parentShape and
    ''' _originalIndex are filled lazily on the first BendConnection Execute.
    ''' </summary>
    Private _originalTangentDistance As Single
    Private _newTangentDistance As Single
    Private _originalBendRadius As Single
    Private _originalBulgeFactor As Single
    Private _newBulgeFactor As Single
    Private _wasBendConnection As Boolean
    Private _connectionTypeBeforeMove As BendConnectionType
    Private _parentShape As PolylineShape
    Private _originalIndex As Integer

    ''' <summary>
    ''' The constructor itself decides between Standard and BendConnection from the vertex's current
    ''' state, so callers use this factory for both.
    ''' </summary>
    Public Shared Function CreateForStandardMove(vertex As Vertex, originalPosition As PointF, newPosition As PointF, drawingModel As DrawingModel) As MoveVertexCommand
        Return New MoveVertexCommand(vertex, originalPosition, newPosition, drawingModel)
    End Function

    Public Shared Function CreateForTangentAdjust(ByVal parentVertex As Vertex, ByVal originalTangentDistance As Single,
                                                  ByVal newTangentDistance As Single, ByVal drawingModel As DrawingModel) As MoveVertexCommand
        ' The parameterless constructor leaves _vertex as Nothing, so Execute, UnExecute and
        ' UpdateConnections work on _parentVertex for this type.
        Dim command As New MoveVertexCommand()
        command._moveType = MoveType.TangentAdjust
        command._parentVertex = parentVertex
        command._originalTangentDistance = originalTangentDistance
        command._newTangentDistance = newTangentDistance
        command._drawingModel = drawingModel
        ' The radius and bulge are captured here because Execute forces the bulge to 1 and
        ' UnExecute restores all three values together.
        command._originalBendRadius = parentVertex.BendRadius
        command._originalBulgeFactor = parentVertex.BulgeFactor
        Return command
    End Function

    Public Shared Function CreateForBulgeAdjust(ByVal parentVertex As Vertex, ByVal originalBulgeFactor As Single,
                                              ByVal newBulgeFactor As Single, ByVal drawingModel As DrawingModel) As MoveVertexCommand
        ' Only the bulge factor is recorded, so undo restores nothing else on the parent vertex.
        Dim command As New MoveVertexCommand()
        command._moveType = MoveType.BulgeAdjust
        command._parentVertex = parentVertex
        command._originalBulgeFactor = originalBulgeFactor
        command._newBulgeFactor = newBulgeFactor
        command._drawingModel = drawingModel
        Return command
    End Function

    Private Sub New()
        ' Private constructor for specific type creation
    End Sub

    Private Sub New(ByVal vertex As Vertex, ByVal originalPosition As PointF, ByVal newPosition As PointF, ByVal drawingModel As DrawingModel)
        _vertex = vertex
        _originalPosition = originalPosition
        _newPosition = newPosition
        _drawingModel = drawingModel
        ' The type is fixed once, from the vertex state at creation, and Execute and UnExecute
        ' never classify it again.
        _wasBendConnection = _vertex.IsBendConnection

        If _wasBendConnection Then
            _moveType = MoveType.BendConnection
            _parentVertex = _vertex.BendConnectionParent
            _connectionTypeBeforeMove = _vertex.BendConnectionType
        Else
            _moveType = MoveType.Standard
        End If
    End Sub

    Public Sub Execute() Implements ICommand.Execute
        ' Apply the new state
        Select Case _moveType
            Case MoveType.Standard
                _vertex.Position = _newPosition

            Case MoveType.BendConnection
                ' If this is the first time executing this command, capture the current index
                If _parentShape Is Nothing Then
                    ' The shape and index are looked up only once, on the first Execute, before
                    ' the vertex is inserted. Later redos reuse them, so repeating the command
                    ' does not shift the insertion point.
                    _parentShape = _drawingModel.FindShapesContaining(_parentVertex).FirstOrDefault()
                    If _parentShape IsNot Nothing Then
                        Dim parentIndex = _parentShape.GetVertexIndex(_parentVertex)
                        ' TangentStart goes before its parent and the other connection types go
                        ' after it; for example, a parent at index 3 gives 3 for TangentStart and
                        ' 4 otherwise.
                        _originalIndex = If(_connectionTypeBeforeMove = BendConnectionType.TangentStart, parentIndex, parentIndex + 1)
                    End If
                End If

                ' Move the vertex INTO the shape (redo the unbending)
                _vertex.BendConnectionParent = Nothing
                ' Clearing the parent link and type turns the vertex into an ordinary shape vertex
                ' before it is inserted.
                _vertex.BendConnectionType = BendConnectionType.None

                ' Add vertex to shape vertices at the SAME index where it was originally
                If _parentShape IsNot Nothing AndAlso _originalIndex >= 0 Then
                    _parentShape.InsertVertexReference(_originalIndex, _vertex)
                End If

                ' The position is set after insertion, so the shape already holds the vertex when
                ' it moves.
                _vertex.Position = _newPosition

            Case MoveType.TangentAdjust
                _parentVertex.TangentDistance = _newTangentDistance
                ' Any previous bulge is discarded here; only UnExecute brings it back from
                ' _originalBulgeFactor.
                _parentVertex.BulgeFactor = 1.0F ' Reset bulge factor

            Case MoveType.BulgeAdjust
                _parentVertex.BulgeFactor = _newBulgeFactor
        End Select

        ' Connections are refreshed before measurements, so the measurement update sees the
        ' reconciled geometry.
        UpdateConnections()

        ' CRITICAL: Update all measurements connected to the moved vertex FROM VERTEX POSITIONS
        Dim movedVertex = If(_moveType = MoveType.TangentAdjust OrElse _moveType = MoveType.BulgeAdjust, _parentVertex, _vertex)
        If movedVertex IsNot Nothing Then
            ' The dictionary holds only the affected vertex, mapped to its position after the
            ' change.
            MeasurementUpdateManager.UpdateFromVertexPositions(New Dictionary(Of Vertex, PointF) From {
                {movedVertex, movedVertex.Position}
            }, _drawingModel)
        End If
    End Sub

    Public Sub UnExecute() Implements ICommand.UnExecute
        ' Restore the previous state
        Select Case _moveType
            Case MoveType.Standard
                _vertex.Position = _originalPosition

            Case MoveType.BendConnection
                ' Move the vertex back to the pair and restore bend connection
                _vertex.Position = _originalPosition

                ' Remove vertex from shape vertices list (move back to pair)
                If _parentShape IsNot Nothing Then
                    ' _parentShape is set only by Execute, so an UnExecute without an earlier
                    ' Execute skips the removal and only restores the link.
                    _parentShape.RemoveVertexReference(_vertex)
                End If

                ' The parent link is restored after the vertex leaves the shape list, reversing
                ' the order used in Execute.
                _vertex.BendConnectionParent = _parentVertex
                _vertex.BendConnectionType = _connectionTypeBeforeMove

            Case MoveType.TangentAdjust
                _parentVertex.TangentDistance = _originalTangentDistance
                ' The radius is restored along with the tangent distance, because both were
                ' captured together in CreateForTangentAdjust.
                _parentVertex.BendRadius = _originalBendRadius
                _parentVertex.BulgeFactor = _originalBulgeFactor

            Case MoveType.BulgeAdjust
                _parentVertex.BulgeFactor = _originalBulgeFactor
        End Select

        UpdateConnections()

        ' CRITICAL: Update all measurements connected to the restored vertex FROM VERTEX POSITIONS
        Dim movedVertex = If(_moveType = MoveType.TangentAdjust OrElse _moveType = MoveType.BulgeAdjust, _parentVertex, _vertex)
        If movedVertex IsNot Nothing Then
            MeasurementUpdateManager.UpdateFromVertexPositions(New Dictionary(Of Vertex, PointF) From {
                {movedVertex, movedVertex.Position}
            }, _drawingModel)
        End If
    End Sub

    ''' <summary>
    ''' Refreshes bend data around the changed vertex, then for every other vertex of the shapes
    ''' that contain it, and finally for the whole model.
    ''' </summary>
    Private Sub UpdateConnections()
        If _drawingModel Is Nothing Then Exit Sub

        ' For a bend connection move the parent vertex is used as the primary vertex even though
        ' _vertex moved, because the connection was defined relative to that parent.
        Dim primaryVertex = If(_moveType = MoveType.TangentAdjust OrElse _moveType = MoveType.BulgeAdjust, _parentVertex, If(_wasBendConnection, _parentVertex, _vertex))

        ' Update shapes
        Dim movedShapes As New HashSet(Of PolylineShape)
        If primaryVertex IsNot Nothing Then
            Dim primaryShapes = _drawingModel.FindShapesContaining(primaryVertex)
            For Each shape In primaryShapes
                movedShapes.Add(shape)
            Next
        End If

        ' Update bend connections
        If primaryVertex IsNot Nothing Then
            _drawingModel.UpdateBendConnections(primaryVertex)
        End If

        For Each shape In movedShapes
            For Each vertex In shape.Vertices
                ' The primary vertex is skipped here because it was already updated above.
                If vertex IsNot primaryVertex Then
                    _drawingModel.UpdateBendConnections(vertex)
                End If
            Next
        Next

        ' Reconcile all bend geometries globally to maintain G1 continuity
        TopologyManager.ReconcileAllBendVertices(_drawingModel)
    End Sub
End Class
