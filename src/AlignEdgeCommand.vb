''' <summary>
''' Command to align an edge (segment) at a pivot vertex to a specific angle.
''' </summary>
Public Class AlignEdgeCommand
    Implements ICommand

    Private ReadOnly shape As PolylineShape
    Private ReadOnly pivot As Vertex
    ''' <summary>
    ''' Index into shape.Segments of the edge whose direction is measured; an out-of-range value
    ''' makes Execute leave the shape unchanged.
    ''' </summary>
    Private ReadOnly refSegIndex As Integer
    ''' <summary>
    ''' Angle in degrees that the measured edge should end up at, compared against the Atan2 angle
    ''' returned by CalculateActualSegmentAngle.
    ''' </summary>
    Private ReadOnly targetAngle As Single
    Private ReadOnly drawingModel As DrawingModel

    ' Stores original positions for undo and redo
    Private ReadOnly originalPositions As Dictionary(Of Vertex, PointF)
    ''' <summary>
    ''' Exact turns the edge to targetAngle itself; any other mode lets GetClosestEquivalentAngle
    ''' pick the nearest direction parallel to the target.
    ''' </summary>
    Private ReadOnly _targetMode As TargetAngleMode
    ' The turn Execute gave the shape, in degrees, taken back by UnExecute.
    Private _turnDegrees As Single

    Public Sub New(shape As PolylineShape, pivotVertex As Vertex, referenceSegmentIndex As Integer,
               targetAngle As Single, drawingModel As DrawingModel, targetMode As TargetAngleMode)
        Me.shape = shape
        Me.pivot = pivotVertex
        Me.refSegIndex = referenceSegmentIndex
        Me.targetAngle = targetAngle
        Me.drawingModel = drawingModel
        _targetMode = targetMode
        Me.originalPositions = New Dictionary(Of Vertex, PointF)()
    End Sub

    ''' <summary>
    ''' Passing False for isExactAngle, or leaving it out, selects NearestLogical.
    ''' </summary>
    Public Sub New(shape As PolylineShape, pivotVertex As Vertex, referenceSegmentIndex As Integer,
           targetAngle As Single, drawingModel As DrawingModel, Optional isExactAngle As Boolean = False)
        Me.New(shape, pivotVertex, referenceSegmentIndex, targetAngle, drawingModel,
               If(isExactAngle, TargetAngleMode.Exact, TargetAngleMode.NearestLogical))
    End Sub

    Public Sub Execute() Implements ICommand.Execute
        ' Positions are captured only on the first run, so a redo after UnExecute reuses the same
        ' snapshot and therefore the same rotation centre.
        If originalPositions.Count = 0 Then
            StoreOriginalPositions()
        End If

        Dim actualAngle = CalculateActualSegmentAngle()
        ' With no measurable edge the command does nothing, although the snapshot has already been
        ' taken.
        If Not actualAngle.HasValue Then Return

        Dim angleToApply As Single
        If _targetMode = TargetAngleMode.Exact Then
            angleToApply = targetAngle
        Else
            ' Example: actual 100 and target 0 give candidates 0, 180, 360 and -180 with gaps 100,
            ' 80, 100 and 80; 180 comes first, so the edge turns by 80 degrees.
            angleToApply = GetClosestEquivalentAngle(actualAngle.Value, targetAngle)
        End If

        ' The difference is worked in Double and converted to radians for Math.Cos and Math.Sin.
        Dim deltaAngle = (CDbl(angleToApply) - CDbl(actualAngle.Value)) * Math.PI / 180.0
        Dim pivotPosition = GetCurrentShapeCenter()
        Dim centerX = pivotPosition.X
        Dim centerY = pivotPosition.Y

        Dim cosAngle = Math.Cos(deltaAngle)
        Dim sinAngle = Math.Sin(deltaAngle)

        For Each vertex In shape.Vertices
            Dim relativeX = CDbl(vertex.Position.X) - centerX
            Dim relativeY = CDbl(vertex.Position.Y) - centerY

            ' Standard 2D rotation about the centre: every vertex turns by the same delta, so the
            ' shape keeps its form while the measured edge reaches the chosen angle.
            Dim newX = centerX + (relativeX * cosAngle - relativeY * sinAngle)
            Dim newY = centerY + (relativeX * sinAngle + relativeY * cosAngle)

            vertex.Position = New PointF(CSng(newX), CSng(newY))
        Next
        ' A closed shape's stored closing direction turns with it, so its first bend is rebuilt
        ' from the turned direction.
        _turnDegrees = CSng(deltaAngle * 180.0 / Math.PI)
        ClosedShapeGeometryManager.RotateClosingDirection(shape, _turnDegrees)

        ' Bend connections are refreshed only after all vertices have moved, so each update sees
        ' the final neighbour positions.
        UpdateAllBendConnections()
    End Sub

    Public Sub UnExecute() Implements ICommand.UnExecute
        For Each kvp In originalPositions
            kvp.Key.Position = kvp.Value
        Next
        ' Positions come back from the snapshot first, then the closing direction is turned by the
        ' opposite of the recorded turn.
        ClosedShapeGeometryManager.RotateClosingDirection(shape, -_turnDegrees)
        UpdateAllBendConnections()
    End Sub

    ''' <summary>
    ''' Averages the snapshot positions of all vertices, not their live ones, so the centre is the
    ''' same on every run. StoreOriginalPositions must run first, because every vertex is looked up
    ''' in originalPositions.
    ''' </summary>
    Private Function GetCurrentShapeCenter() As PointF
        Dim shapeVertices = shape.Vertices

        If shapeVertices.Count = 0 Then
            Return PointF.Empty
        End If

        Dim sumX As Single = 0
        Dim sumY As Single = 0

        For Each vertex In shapeVertices
            sumX += originalPositions(vertex).X
            sumY += originalPositions(vertex).Y
        Next

        Return New PointF(sumX / shapeVertices.Count, sumY / shapeVertices.Count)
    End Function

    Private Function GetClosestEquivalentAngle(actualAngle As Single, targetAngle As Single) As Single
        ' VB Mod keeps the sign of the dividend, so 225 becomes 45 and -45 stays -45. Each branch
        ' then offers the directions 180 degrees apart, which an undirected edge treats as the
        ' same.
        Dim baseTarget = targetAngle Mod 180
        Dim equivalentTargets As New List(Of Single)

        If baseTarget = 0 Then
            equivalentTargets.AddRange({0.0F, 180.0F, 360.0F, -180.0F})
        ElseIf baseTarget = 90 Then
            equivalentTargets.AddRange({90.0F, 270.0F, -90.0F})
        Else
            equivalentTargets.AddRange({baseTarget, baseTarget + 180, baseTarget - 180})
        End If

        Dim closestTarget = equivalentTargets(0)
        Dim minDifference = Single.MaxValue

        For Each equivTarget In equivalentTargets
            Dim diff = Math.Abs(equivTarget - actualAngle)
            ' Gaps above 180 are measured the short way round. For example, candidate 180
            ' against actual -170 gives 350, which becomes 10, and candidate 360 against -170
            ' gives 530, which becomes 170.
            If diff > 180 Then diff = Math.Abs(360 - diff)

            If diff < minDifference Then
                minDifference = diff
                closestTarget = equivTarget
            End If
        Next

        Return closestTarget
    End Function

    ''' <summary>
    ''' Measures the visible straight part of the segment, from where the start vertex's bend leaves
    ''' toward the end vertex to where the end vertex's bend begins. It returns degrees from Atan2,
    ''' between -180 and 180.
    ''' </summary>
    Private Function CalculateActualSegmentAngle() As Single?
        If refSegIndex < 0 OrElse refSegIndex >= shape.Segments.Count Then Return Nothing

        Dim segment = shape.Segments(refSegIndex)
        Dim origin = segment.StartVertex
        Dim endVertex = segment.EndVertex

        Dim numVertices = shape.VertexCount
        Dim prevIndex = shape.GetVertexIndex(origin)
        ' Closed shapes wrap to the last vertex; an open shape's first vertex gets -1 and so has
        ' no incoming bend.
        Dim prevVertexIndex = If(shape.IsClosed,
                               (prevIndex - 1 + numVertices) Mod numVertices,
                               prevIndex - 1)

        Dim originBulgePoint As PointF
        If prevVertexIndex >= 0 Then
            Dim prevVertex = shape.GetVertexAt(prevVertexIndex)
            Dim bendGeom = GeometryUtils_Bends.CalculateCircleBasedBend(
                prevVertex.Position, origin.Position, endVertex.Position, origin.BendRadius)
            ' When the bend can't be built, the vertex position itself stands in as the segment
            ' end.
            originBulgePoint = If(bendGeom.IsValid, bendGeom.TangentPoint2, origin.Position)
        Else
            originBulgePoint = origin.Position
        End If

        Dim endIndex = shape.GetVertexIndex(endVertex)
        Dim nextVertexIndex = If(shape.IsClosed,
                               (endIndex + 1) Mod numVertices,
                               endIndex + 1)

        Dim endLeavingPoint As PointF
        ' In a closed shape the Mod keeps the index below numVertices, so only an open shape's
        ' last vertex skips this bend.
        If nextVertexIndex < numVertices Then
            Dim nextVertex = shape.GetVertexAt(nextVertexIndex)
            Dim bendGeom = GeometryUtils_Bends.CalculateCircleBasedBend(
                origin.Position, endVertex.Position, nextVertex.Position, endVertex.BendRadius)
            endLeavingPoint = If(bendGeom.IsValid, bendGeom.TangentPoint1, endVertex.Position)
        Else
            endLeavingPoint = endVertex.Position
        End If

        Dim dx = CDbl(endLeavingPoint.X) - CDbl(originBulgePoint.X)
        Dim dy = CDbl(endLeavingPoint.Y) - CDbl(originBulgePoint.Y)

        Dim angle = CSng(Math.Atan2(dy, dx) * 180 / Math.PI)
        Return angle
    End Function

    Private Sub StoreOriginalPositions()
        originalPositions.Clear()
        For Each vertex In shape.Vertices
            originalPositions(vertex) = vertex.Position
        Next
    End Sub

    Private Sub UpdateAllBendConnections()
        For Each vertex In shape.Vertices
            drawingModel.UpdateBendConnections(vertex)
        Next
    End Sub
End Class
