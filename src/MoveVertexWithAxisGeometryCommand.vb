' Moves one vertex and sets or clears its stored axis geometry. Execute applies the final position
' and axis snapshot, and UnExecute restores the original ones. Both then run the same refresh.
' That refresh updates bend connections for the moved vertex and for every other vertex of the
' polyline shapes that contain it. It also rebuilds axis geometry on those vertices that have
' asymmetric tangents, then reports the moved position to the measurement updater. All snapshots
' arrive through the constructor, so the command holds no live references except the vertex and
' the model.
Imports System.Drawing

''' <summary>
''' Command to move a vertex while preserving axis geometry
''' </summary>
Public Class MoveVertexWithAxisGeometryCommand
    Implements ICommand

    Private ReadOnly vertex As Vertex
    Private ReadOnly drawingModel As DrawingModel
    Private ReadOnly fromPosition As PointF
    Private ReadOnly toPosition As PointF
    Private ReadOnly hadOriginalAxisGeometry As Boolean
    Private ReadOnly originalAxisPoint As PointF
    Private ReadOnly originalLine1Direction As PointF
    Private ReadOnly originalLine2Direction As PointF
    Private ReadOnly hasFinalAxisGeometry As Boolean
    Private ReadOnly finalAxisPoint As PointF
    Private ReadOnly finalLine1Direction As PointF
    Private ReadOnly finalLine2Direction As PointF

    Public Sub New(vertex As Vertex, fromPos As PointF, toPos As PointF,
                   hadOriginalAxisGeom As Boolean, origAxisPoint As PointF, origLine1Dir As PointF, origLine2Dir As PointF,
                   hasFinalAxisGeom As Boolean, finalAxisPt As PointF, finalLine1Dir As PointF, finalLine2Dir As PointF,
                   drawingModel As DrawingModel)
        Me.vertex = vertex
        Me.drawingModel = drawingModel
        Me.fromPosition = fromPos
        Me.toPosition = toPos
        Me.hadOriginalAxisGeometry = hadOriginalAxisGeom
        Me.originalAxisPoint = origAxisPoint
        Me.originalLine1Direction = origLine1Dir
        Me.originalLine2Direction = origLine2Dir
        Me.hasFinalAxisGeometry = hasFinalAxisGeom
        Me.finalAxisPoint = finalAxisPt
        Me.finalLine1Direction = finalLine1Dir
        Me.finalLine2Direction = finalLine2Dir
    End Sub

    Public Sub Execute() Implements ICommand.Execute
        vertex.Position = toPosition

        ' When the final state had no axis geometry, it is cleared rather than left over from the
        ' previous state, so redo and undo both reach an exact snapshot.
        If hasFinalAxisGeometry Then
            vertex.SetAxisGeometry(finalAxisPoint, finalLine1Direction, finalLine2Direction)
        Else
            vertex.ClearStoredAxisGeometry()
        End If

        UpdateGeometryAndConnections()
    End Sub

    Public Sub UnExecute() Implements ICommand.UnExecute
        vertex.Position = fromPosition

        If hadOriginalAxisGeometry Then
            vertex.SetAxisGeometry(originalAxisPoint, originalLine1Direction, originalLine2Direction)
        Else
            vertex.ClearStoredAxisGeometry()
        End If

        UpdateGeometryAndConnections()
    End Sub

    Private Sub UpdateGeometryAndConnections()
        ' The moved vertex is refreshed first, before the loop; the loop skips it, so it is
        ' refreshed only here.
        drawingModel.UpdateBendConnections(vertex)

        Dim ownerShapes = drawingModel.FindShapesContaining(vertex)

        For Each shape As PolylineShape In ownerShapes

            For Each v As Vertex In shape.Vertices
                If v IsNot vertex Then
                    ' Only vertices with both stored axis geometry and asymmetric tangents get
                    ' their axis rebuilt; every other vertex only has its bend connections
                    ' refreshed.
                    If v.HasStoredAxisGeometry AndAlso v.HasAsymmetricTangents Then
                        UpdateSharedVertex(v)
                    End If

                    drawingModel.UpdateBendConnections(v)
                End If
            Next
        Next

        ' The dictionary holds the single moved vertex at its current position, which is
        ' toPosition after Execute and fromPosition after UnExecute.
        Dim movedVertexDict As New Dictionary(Of Vertex, PointF) From {
    {vertex, vertex.Position}
}
        MeasurementUpdateManager.UpdateFromVertexPositions(movedVertexDict, drawingModel)

    End Sub

    ''' <summary>
    ''' Updates a shared vertex's axis geometry based on its current neighbors' tangent points
    ''' </summary>
    Private Sub UpdateSharedVertex(sharedVertex As Vertex)
        ' 1. Get current neighbors of the shared vertex
        Dim neighbors = TopologyManager.GetVertexNeighbors(drawingModel, sharedVertex)
        ' A vertex missing either neighbor, such as an open polyline end, keeps its old axis
        ' geometry.
        If neighbors.Item1 Is Nothing OrElse neighbors.Item2 Is Nothing Then Return

        Dim neighborV1 As Vertex = neighbors.Item1
        Dim neighborV2 As Vertex = neighbors.Item2

        ' 2. Get the CONVERGING tangent points from the two neighbors that face the shared vertex.
        Dim tangentPointOnV1Arc As PointF
        ' Each neighbor's anchor is chosen in order: its stored bend tangent facing the shared
        ' vertex, else a point on its axis line, else its plain position.
        If neighborV1.HasStoredBendGeometry Then
            ' Neighbor 1 is V0 (a bent vertex), its relevant tangent is TangentPoint2, which already faces the shared vertex.
            tangentPointOnV1Arc = neighborV1.StoredBendTangent2
        ElseIf neighborV1.HasStoredAxisGeometry Then
            ' Neighbor 1 is a standalone line end (V2). Use its standard tangent distance.
            Dim tangentDist = neighborV1.EffectiveTangentDistance2
            tangentPointOnV1Arc = New PointF(neighborV1.StoredAxisPoint.X + tangentDist * neighborV1.StoredLine2Direction.X, neighborV1.StoredAxisPoint.Y + tangentDist * neighborV1.StoredLine2Direction.Y)
        Else
            tangentPointOnV1Arc = neighborV1.Position ' Fallback for no geometry
        End If

        ' Both points are the same position, so the two lines pass through the shared vertex. When
        ' they are not parallel, their intersection lands on the shared vertex position.
        Dim pSharedV2 As PointF = sharedVertex.Position
        Dim pSharedV3 As PointF = sharedVertex.Position

        Dim tangentPointOnV4Arc As PointF
        If neighborV2.HasStoredBendGeometry Then
            ' Neighbor 2 is a bent vertex, its relevant tangent is TangentPoint1.
            tangentPointOnV4Arc = neighborV2.StoredBendTangent1
        ElseIf neighborV2.HasStoredAxisGeometry Then
            ' Neighbor 2 is a standalone line start. Use its standard tangent distance.
            Dim tangentDist = neighborV2.EffectiveTangentDistance1
            tangentPointOnV4Arc = New PointF(neighborV2.StoredAxisPoint.X + tangentDist * neighborV2.StoredLine1Direction.X, neighborV2.StoredAxisPoint.Y + tangentDist * neighborV2.StoredLine1Direction.Y)
        Else
            tangentPointOnV4Arc = neighborV2.Position ' Fallback for no geometry
        End If

        ' 3. Recalculate the new axis geometry using the converging tangent points as anchors
        Dim line1Vec As PointF = GeometryUtils_Core.SubtractPoints(pSharedV2, tangentPointOnV1Arc)
        Dim line1_len As Single = CSng(Math.Sqrt(line1Vec.X * line1Vec.X + line1Vec.Y * line1Vec.Y))
        ' A neighbor anchor lying on the shared vertex leaves no direction to derive, so the
        ' existing axis geometry is kept.
        If line1_len < 0.001F Then Return

        Dim line2Vec As PointF = GeometryUtils_Core.SubtractPoints(tangentPointOnV4Arc, pSharedV3)
        Dim line2_len As Single = CSng(Math.Sqrt(line2Vec.X * line2Vec.X + line2Vec.Y * line2Vec.Y))
        If line2_len < 0.001F Then Return

        Dim newAxisPoint As PointF
        Dim intersectionFound As Boolean = LineIntersection(tangentPointOnV1Arc, pSharedV2, pSharedV3, tangentPointOnV4Arc, newAxisPoint)

        ' Parallel or collinear lines give no intersection, and the shared vertex position is used
        ' as the axis point instead.
        If Not intersectionFound Then
            newAxisPoint = sharedVertex.Position
        End If

        Dim newLine1Dir As PointF
        Dim finalLine1Vec As PointF = GeometryUtils_Core.SubtractPoints(tangentPointOnV1Arc, newAxisPoint)
        Dim finalLine1_len = CSng(Math.Sqrt(finalLine1Vec.X * finalLine1Vec.X + finalLine1Vec.Y * finalLine1Vec.Y))
        If finalLine1_len > 0.001F Then
            newLine1Dir = New PointF(finalLine1Vec.X / finalLine1_len, finalLine1Vec.Y / finalLine1_len)
        Else
            ' The negated line1Vec points from the shared vertex toward neighbor 1's anchor, which
            ' is the same sense as the normal branch.
            newLine1Dir = New PointF(-line1Vec.X / line1_len, -line1Vec.Y / line1_len)
        End If

        Dim newLine2Dir As PointF
        Dim finalLine2Vec As PointF = GeometryUtils_Core.SubtractPoints(tangentPointOnV4Arc, newAxisPoint)
        Dim finalLine2_len = CSng(Math.Sqrt(finalLine2Vec.X * finalLine2Vec.X + finalLine2Vec.Y * finalLine2Vec.Y))
        If finalLine2_len > 0.001F Then
            newLine2Dir = New PointF(finalLine2Vec.X / finalLine2_len, finalLine2Vec.Y / finalLine2_len)
        Else
            ' line2Vec already points from the shared vertex toward neighbor 2's anchor, so it
            ' needs no negation.
            newLine2Dir = New PointF(line2Vec.X / line2_len, line2Vec.Y / line2_len)
        End If

        sharedVertex.SetAxisGeometry(newAxisPoint, newLine1Dir, newLine2Dir)

    End Sub

    Private Function LineIntersection(ByVal p1 As PointF, ByVal p2 As PointF,
                                          ByVal p3 As PointF, ByVal p4 As PointF,
                                          ByRef result As PointF) As Boolean
        Dim dx1 As Double = p2.X - p1.X
        Dim dy1 As Double = p2.Y - p1.Y
        Dim dx2 As Double = p4.X - p3.X
        Dim dy2 As Double = p4.Y - p3.Y
        ' denom is the 2D cross product of the two direction vectors; near zero means the lines
        ' are parallel. Only the lines' directions matter, not the segment bounds.
        Dim denom As Double = dx1 * dy2 - dy1 * dx2
        If Math.Abs(denom) < 0.0001 Then
            result = PointF.Empty
            Return False
        End If

        Dim dx3 As Double = p3.X - p1.X
        Dim dy3 As Double = p3.Y - p1.Y
        ' t is measured along p1 to p2 and may fall outside 0 to 1. For example, p1=(0,0),
        ' p2=(2,0), p3=(1,-1), p4=(1,1) give denom 4 and t 0.5, so the result is (1,0).
        Dim t As Double = (dx3 * dy2 - dy3 * dx2) / denom

        result = New PointF(CSng(p1.X + t * dx1), CSng(p1.Y + t * dy1))
        Return True
    End Function
End Class
