''' <summary>
''' Unified command to handle all types of segment endpoint detachment operations.
''' Supports detach, split, and break-to-active-line variants with computed tangent target positions.
''' </summary>
Public Class DetachSegmentEndpointCommand
    Implements ICommand

    ' --- Core State ---
    Private ReadOnly _model As DrawingModel
    Private ReadOnly _segment As Segment
    Private ReadOnly _whichEnd As SegmentEndpoint
    Private ReadOnly _originalShape As PolylineShape
    Private ReadOnly _originalVertex As Vertex
    ' Store the actual click location
    Private ReadOnly _clickPoint As PointF
    ''' <summary>
    ''' Break moves the original vertex to A and creates the new vertex at B; detach creates it at
    ''' B too. Split swaps them, because there the original vertex stays on the detached segment.
    ''' </summary>
    Private ReadOnly _positionA As PointF ' Position A: stationary tangent point
    Private ReadOnly _positionB As PointF ' Position B: moving tangent point
    Private ReadOnly _actionKind As DetachActionKind

    ' --- Created Objects ---
    Private _newlyCreatedVertex As Vertex
    Private _originalIsClosed As Boolean
    ''' <summary>
    ''' A copy of the original order. Split and break build their pieces from it, and undo
    ''' restores it.
    ''' </summary>
    Private _originalVertices As List(Of Vertex)

    ' --- Split/Break Specific State ---
    Private _originalVertexPosition As PointF
    Private _originalVertexRadius As Single
    Private _originalVertexTangent As Single
    Private _originalVertexDir As Integer

    ' For split operations (shape 1 is also the broken shape for break operations)
    Private _newShape1 As PolylineShape
    Private _newShape2 As PolylineShape

    ' Break flag
    Private _wasConvertedToActiveLine As Boolean = False

    ' For break operations: reordered vertices used for the active line
    Private _breakVertices As List(Of Vertex)


    ''' <summary>
    ''' Creates a new DetachSegmentEndpointCommand.
    ''' The action kind is determined by DetachLogic.AnalyzeDetachOptions().
    ''' </summary>
    ''' <param name="model">The drawing model</param>
    ''' <param name="segment">The segment to detach an endpoint from</param>
    ''' <param name="whichEnd">Which endpoint to detach</param>
    ''' <param name="clickPoint">The click location</param>
    Public Sub New(model As DrawingModel, segment As Segment, whichEnd As SegmentEndpoint, clickPoint As PointF)
        _model = model
        _segment = segment
        _whichEnd = whichEnd
        _originalShape = segment.ParentShape
        _clickPoint = clickPoint

        ' Determine original vertex and action based on whichEnd
        _originalVertex = If(whichEnd = SegmentEndpoint.StartPoint, segment.StartVertex, segment.EndVertex)
        ' Get preferred action from analyzer based on topology evidence
        Dim options = DetachLogic.AnalyzeDetachOptions(model, _originalVertex, segment)
        ' The action is fixed here. Execute and UnExecute both branch on it, so an undo always
        ' matches its execute.
        _actionKind = options.PreferredAction

        ' Calculate the two bend target positions (A and B) for the original shape
        Dim positions = ComputeBendTargetPositions()
        _positionA = positions.Item1
        _positionB = positions.Item2

        ' Store original vertex state for undo operations
        _originalVertexPosition = _originalVertex.Position
        _originalVertexRadius = _originalVertex.BendRadius
        _originalVertexTangent = _originalVertex.TangentDistance
        _originalVertexDir = _originalVertex.OriginalBendDirection

        ' Store original shape state for undo
        _originalIsClosed = _originalShape.IsClosed
        _originalVertices = _originalShape.Vertices.ToList()
    End Sub

    ''' <summary>
    ''' Calculates the two bend target positions needed for the original shape,
    ''' taken from the tangent points of the bend at the detached vertex.
    ''' </summary>
    ''' <returns>Tuple of (BendTarget1_A, BendTarget2_B) coordinates</returns>
    Private Function ComputeBendTargetPositions() As Tuple(Of PointF, PointF)
        ' Get the bend geometry for the vertex we are about to detach by recalculating it.

        Dim bendGeometry As GeometryUtils_Bends.BendGeometry = Nothing
        ' We need a cache to do this, so we create a temporary one.
        ' This is safe because we are only reading from it.
        Dim tangentCache As New Dictionary(Of Vertex, GeometryUtils_Bends.BendGeometry)

        ' We need to populate the cache to get the necessary data point.
        Dim vertices As List(Of Vertex) = _originalShape.Vertices
        Dim vertexCount = vertices.Count
        If vertexCount >= 2 Then
            ' Calculate the start effectiveStart for the loop (needed for correct cache calculation)
            Dim effectiveStart As PointF
            If _originalShape.IsClosed Then
                ' In a closed shape, vertex 0 bends between the last vertex and vertex 1. Its
                ' exit tangent point starts the walk.
                Dim bendPrev_For_V0 = GeometryUtils_Bends.CalculateBend(VertexPositionCache.CreateCachedVertex(vertices(vertexCount - 1)), VertexPositionCache.CreateCachedVertex(vertices(0)), VertexPositionCache.CreateCachedVertex(vertices(1)))
                tangentCache(vertices(0)) = bendPrev_For_V0
                effectiveStart = If(bendPrev_For_V0.IsValid, bendPrev_For_V0.TangentPoint2, VertexPositionCache.GetPosition(vertices(0)))
            Else
                effectiveStart = VertexPositionCache.GetPosition(vertices(0))
            End If

            For i = 1 To vertexCount - 1
                Dim vP = vertices(i - 1)
                Dim vCurr = vertices(i)
                ' Closed shapes wrap: with 4 vertices, i = 3 takes vertex 0 as next. The last
                ' vertex of an open shape has no next.
                Dim vN = If(_originalShape.IsClosed, vertices((i + 1) Mod vertexCount), If(i < vertexCount - 1, vertices(i + 1), Nothing))
                ' The previous vertex is replaced by a copy at effectiveStart, so each bend
                ' starts where the previous arc ended rather than at the previous corner.
                Dim replacementV0 = New Vertex(effectiveStart, vP.BendRadius) With {.TangentDistance = vP.TangentDistance, .BulgeFactor = vP.BulgeFactor}
                Dim cachedCurrent = VertexPositionCache.CreateCachedVertex(vCurr)
                ' With no next vertex, a zero-radius vertex at the current position is passed
                ' as next.
                Dim cachedNext = If(vN IsNot Nothing, VertexPositionCache.CreateCachedVertex(vN), New Vertex(cachedCurrent.Position, 0.0F))
                Dim bendCurr = GeometryUtils_Bends.CalculateBend(replacementV0, cachedCurrent, cachedNext)
                tangentCache(vCurr) = bendCurr
                ' If the bend is invalid, the walk continues from the vertex's own position.
                effectiveStart = If(bendCurr.IsValid, bendCurr.TangentPoint2, VertexPositionCache.GetPosition(vCurr))
            Next
        End If

        ' Now that the cache is populated, get the data directly.
        If tangentCache.ContainsKey(_originalVertex) Then
            bendGeometry = tangentCache(_originalVertex)
        End If

        ' We need to determine if the detached vertex is the start or end of its segment.
        ' We can do this by checking if it's the segment's StartVertex.
        Dim isDetachedVertexTheStart As Boolean = (_segment.StartVertex Is _originalVertex)
        Dim positionA As New PointF()
        Dim positionB As New PointF()

        ' Without a valid bend, A equals B equals the vertex position, so split and break
        ' leave the original vertex where it is.
        If bendGeometry.IsValid Then
            If isDetachedVertexTheStart Then
                ' The detached vertex is the start of the segment. The "Drawing" Point (A) is TangentPoint1.
                positionA = bendGeometry.TangentPoint1
                positionB = bendGeometry.TangentPoint2
            Else
                ' The detached vertex is the end of the segment. The "Drawing" Point (A) is TangentPoint2.
                positionA = bendGeometry.TangentPoint2
                positionB = bendGeometry.TangentPoint1
            End If
        Else
            ' Fallback: No valid bend, so A and B are the same.
            positionA = _originalVertex.Position
            positionB = _originalVertex.Position
        End If

        Return Tuple.Create(positionA, positionB)

    End Function

    ''' <summary>
    ''' Gets whether the command was converted to an active line (can be set after construction for break-to-active-line operations)
    ''' </summary>
    Public ReadOnly Property WasConvertedToActiveLine() As Boolean
        Get
            Return _wasConvertedToActiveLine
        End Get
    End Property

    ''' <summary>
    ''' Enables break-to-active-line mode. Call this before Execute() to force break behavior.
    ''' </summary>
    Public Sub EnableBreakToActiveLineMode()
        ' Must be called before Execute. It only matters for the Break action, where both
        ' ExecuteBreak and UnExecuteBreak read it.
        _wasConvertedToActiveLine = True
    End Sub


    ' --- Properties ---
    Public ReadOnly Property NewlyCreatedVertex As Vertex
        Get
            Return _newlyCreatedVertex
        End Get
    End Property

    ''' <summary>
    ''' Gets the shape created by a split or break operation.
    ''' </summary>
    Public ReadOnly Property NewShape As PolylineShape
        Get
            ' After a split, both shapes exist and the second is returned. After a break, only
            ' shape 1 exists and is returned. Before Execute, the result is Nothing.
            If _newShape1 Is Nothing OrElse _newShape2 IsNot Nothing Then
                Return _newShape2
            Else
                Return _newShape1
            End If

        End Get
    End Property

    ''' <summary>
    ''' Gets the detachment action kind (Detach, Split, or Break)
    ''' </summary>
    Public ReadOnly Property DetachmentType As DetachActionKind
        Get
            Return _actionKind
        End Get
    End Property

    ''' <summary>
    ''' Gets the stationary position (A).
    ''' </summary>
    Public ReadOnly Property StationaryPosition As PointF
        Get
            Return _positionA
        End Get
    End Property

    ''' <summary>
    ''' Gets the moving position (B).
    ''' </summary>
    Public ReadOnly Property MovingPosition As PointF
        Get
            Return _positionB
        End Get
    End Property

    Public Sub Execute() Implements ICommand.Execute
        ' Create the new vertex for all detachment types
        If Me._newlyCreatedVertex Is Nothing Then
            ' The new vertex keeps the original's radius and bend direction, placed at B.
            Me._newlyCreatedVertex = New Vertex(Me._positionB, Me._originalVertexRadius, Me._originalVertexDir)
        End If
        ' Execute based on action type
        Select Case Me._actionKind
            Case DetachActionKind.Detach
                ExecuteDetach()
            Case DetachActionKind.Split
                ExecuteSplit()
            Case DetachActionKind.Break
                ExecuteBreak()
        End Select

        ' Reconcile all bend vertices for any action  
        TopologyManager.ReconcileAllBendVertices(Me._model)
    End Sub

    Public Sub UnExecute() Implements ICommand.UnExecute
        Select Case Me._actionKind
            Case DetachActionKind.Detach
                UnExecuteDetach()
            Case DetachActionKind.Split
                UnExecuteSplit()
            Case DetachActionKind.Break
                UnExecuteBreak()
        End Select

        ' Restore original vertex position and state
        Me._originalVertex.Position = Me._originalVertexPosition
        Me._originalVertex.BendRadius = Me._originalVertexRadius
        Me._originalVertex.TangentDistance = Me._originalVertexTangent
        Me._originalVertex.OriginalBendDirection = Me._originalVertexDir

        ' Reconcile all bend vertices for undo
        TopologyManager.ReconcileAllBendVertices(Me._model)
    End Sub

    ''' <summary>
    ''' The shape keeps its vertex count; only the reference at the detached vertex's index is
    ''' swapped. The original vertex stays in the model and does not move.
    ''' </summary>
    Private Sub ExecuteDetach()
        ' Add the new vertex to the model
        Me._model.AddExistingVertex(Me._newlyCreatedVertex)

        ' Replace the reference to the original vertex with the new one
        Dim originalIndex = Me._originalShape.GetVertexIndex(Me._originalVertex)
        If originalIndex <> -1 Then
            Me._originalShape.VertexReferences(originalIndex) = Me._newlyCreatedVertex
        End If
    End Sub
    Private Sub ExecuteSplit()
        ' Add the new vertex to the model
        Me._model.AddExistingVertex(Me._newlyCreatedVertex)

        ' STEP 1: Update the original vertex position first. Each piece ends at the tangent point
        ' on its own line: the original vertex at B, the new vertex at A.
        Me._originalVertex.Position = Me._positionB
        Me._newlyCreatedVertex.Position = Me._positionA

        ' STEP 2: Split the shape if we haven't already
        ' For split operations (start vs end endpoint)
        If Me._newShape1 Is Nothing Then
            Me._newShape1 = New PolylineShape()
            Me._newShape2 = New PolylineShape()
            ' The index comes from the constructor's snapshot, not from the current shape.
            Dim detachVertexIndex = Me._originalVertices.IndexOf(Me._originalVertex)
            If Me._whichEnd = SegmentEndpoint.StartPoint Then

                ' --- SPLIT FOR "+---" CASE ---
                ' 1. Create and assign Shape 1 ("Stem")
                '    It gets all vertices from the start up to the detached one.
                Me._newShape1.SetVertexReferences(Me._originalVertices.Take(detachVertexIndex).ToList(), False)
                ' 2. Add the new tip vertex TO THE END of Shape 1. This is the anchor.
                Me._newShape1.AddVertexReference(Me._newlyCreatedVertex)

                ' 3. Create and assign Shape 2 ("The Free End")
                '    It starts at the detached vertex and goes to the end.
                Me._newShape2.SetVertexReferences(Me._originalVertices.Skip(detachVertexIndex).ToList(), False)
                ' --- END SPLIT ---

            Else
                ' --- SPLIT FOR "---+" CASE ---
                ' 1. Create and assign Shape 1 ("The Long Part")
                '    It must include the original path UP TO AND INCLUDING the detached vertex.
                Me._newShape1.SetVertexReferences(Me._originalVertices.Take(detachVertexIndex + 1).ToList(), False)

                ' 2. Start Shape 2 with the new tip vertex.
                Me._newShape2.AddVertexReference(Me._newlyCreatedVertex)
                ' 3. Complete Shape 2 ("The Free End")
                ' It continues with all vertices after the original detached one.
                For i = detachVertexIndex + 1 To Me._originalVertices.Count - 1
                    _newShape2.AddVertexReference(Me._originalVertices(i))
                Next


            End If
        End If
        ' The original shape is replaced rather than edited; undo removes both pieces and adds
        ' it back.
        Me._model.RemoveShape(Me._originalShape)
        Me._model.AddShape(Me._newShape1)
        Me._model.AddShape(Me._newShape2)




    End Sub

    Private Sub ExecuteBreak()
        ' BREAK OPERATION: Either finalize shape OR create active line

        ' STEP 1: Update the original vertex position first
        Me._originalVertex.Position = Me._positionA
        ' Built once, so redo reuses the same broken shape and vertex order.
        If Me._newShape1 Is Nothing Then
            ' Break the shape open - reorder the original vertices so the path starts at the detached vertex
            Dim vertexList As New List(Of Vertex)
            Dim totalVertexCount As Integer = Me._originalVertices.Count
            Dim detachedIndex As Integer = Me._originalVertices.IndexOf(Me._originalVertex)
            Dim connectedEndpoint As Vertex = If(Me._segment.StartVertex Is Me._originalVertex, Me._segment.EndVertex, Me._segment.StartVertex)
            Dim connectedIndex As Integer = Me._originalVertices.IndexOf(connectedEndpoint)
            ' With 5 vertices and v2 detached: if v1 is connected, the order is v2, v3, v4,
            ' v0, v1. If v3 is connected, it is v2, v1, v0, v4, v3. Either way the path ends
            ' at the connected vertex.
            If (connectedIndex + 1) Mod totalVertexCount = detachedIndex Then
                ' Connected vertex comes before detached vertex (connected at vertex i, detached at vertex i+1)
                ' Start from detached vertex and go to the end, then back to connected vertex
                For i = detachedIndex To totalVertexCount - 1
                    vertexList.Add(Me._originalVertices(i))
                Next
                For i = 0 To detachedIndex - 1
                    vertexList.Add(Me._originalVertices(i))
                Next
            Else
                ' Connected vertex comes after detached vertex (connected at vertex i+1, detached at vertex i)
                ' Start from detached vertex and go backward to the beginning, then to the end back to connected vertex
                vertexList.Add(Me._originalVertex)
                For i = detachedIndex - 1 To 0 Step -1
                    vertexList.Add(Me._originalVertices(i))
                Next
                For i = totalVertexCount - 1 To detachedIndex + 1 Step -1
                    vertexList.Add(Me._originalVertices(i))
                Next
            End If
            ' Store the reordered vertex list for the active line
            Me._breakVertices = vertexList.ToList

            ' Append the new tip vertex
            vertexList.Add(Me._newlyCreatedVertex)
            ' Create the broken shape that replaces the original
            _newShape1 = New PolylineShape()
            _newShape1.SetVertexReferences(vertexList, False)
            _newShape1.IsClosed = False


        End If
        Me._model.RemoveShape(Me._originalShape)

        If Me._wasConvertedToActiveLine Then

            ' BreakToActiveLine variant: Add vertices to active line instead of shape
            ' NOTE: Do NOT add shapes to model when converting to active line - only working shapes live in the model
            Me._model.ClearActiveLine()

            For Each breakVertex In Me._breakVertices
                Me._model.AddVertexToActiveLine(breakVertex)
            Next

            ' Switch to the line-end placing phase of drawing
            InteractionState.Phase = InteractionPhase.Drawing
            InteractionState.CurrentDrawingPhase = DrawingPhase.PlacingLineEnd
        Else

            ' Regular Break variant: Add broken shape to model
            Me._model.AddExistingVertex(Me._newlyCreatedVertex)
            Me._model.AddShape(Me._newShape1)
        End If
    End Sub

    Private Sub UnExecuteDetach()
        ' Remove the new vertex and restore the original
        Dim currentIndex = Me._originalShape.GetVertexIndex(Me._newlyCreatedVertex)
        If currentIndex <> -1 Then
            ' Found by looking up the new vertex, then swapped back to the original.
            Me._originalShape.VertexReferences(currentIndex) = Me._originalVertex
        End If

        ' Remove the new vertex from the model
        Me._model.RemoveVertex(Me._newlyCreatedVertex)
    End Sub

    Private Sub UnExecuteSplit()
        ' Remove both new shapes
        Me._model.RemoveShape(Me._newShape1)
        Me._model.RemoveShape(Me._newShape2)

        ' Restore the original shape
        Me._model.AddShape(Me._originalShape)
        ' References are restored from the constructor's snapshot, in their original order.
        Me._originalShape.SetVertexReferences(Me._originalVertices, False)

        ' Remove the new vertex from the model
        Me._model.RemoveVertex(Me._newlyCreatedVertex)
    End Sub

    Private Sub UnExecuteBreak()
        If Me._wasConvertedToActiveLine Then
            ' Remove from active line if it was converted from Active Line
            Me._model.ClearActiveLine()
        Else
            ' Remove the broken shape and restore the original
            Me._model.RemoveShape(Me._newShape1)
            Me._model.RemoveVertex(Me._newlyCreatedVertex)
        End If

        ' Restore the original shape state
        Me._model.AddShape(Me._originalShape)
        Me._originalShape.SetVertexReferences(Me._originalVertices, False)
        ' Restores the closed flag captured at construction.
        Me._originalShape.IsClosed = Me._originalIsClosed

        ' Restore drawing phase to idle
        InteractionState.Phase = InteractionPhase.Idle
        InteractionState.CurrentDrawingPhase = DrawingPhase.WaitingForFirstPoint

    End Sub

End Class
