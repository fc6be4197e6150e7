Imports System.Drawing

''' <summary>
''' Manages the reconciliation of "desired" circular connections with the "actual" drawn vertices.
''' This is the core logic for maintaining topological integrity during add/remove operations.
''' </summary>
Public Module TopologyManager

    ''' <summary>
    ''' A reusable utility function to get the immediate neighbors of a specific vertex.
    ''' This provides a single source of truth for determining a vertex's link neighbors.
    ''' </summary>
    Public Function GetVertexNeighbors(drawingModel As DrawingModel, vertex As Vertex) As Tuple(Of Vertex, Vertex)
        Dim prevNeighbor As Vertex = Nothing
        Dim nextNeighbor As Vertex = Nothing
        ' A vertex can belong to several shapes. A closed shape ends the search and overrides
        ' anything found earlier; for open shapes the first neighbor found on each side is kept.
        Dim associatedShapes As List(Of PolylineShape) = drawingModel.FindShapesContaining(vertex)
        For Each shape In associatedShapes

            Dim count As Integer = shape.VertexCount
            If count < 2 Then Continue For

            Dim vertexIndex As Integer = shape.GetVertexIndex(vertex)
            If vertexIndex <> -1 Then
                If shape.IsClosed Then
                    ' Indices wrap. Example: four vertices, index 0 gives previous 3 and next 1;
                    ' in a closed two-vertex shape both neighbors are the same vertex.
                    prevNeighbor = shape.GetVertexAt((vertexIndex - 1 + count) Mod count)
                    nextNeighbor = shape.GetVertexAt((vertexIndex + 1) Mod count)
                    Exit For
                Else
                    If vertexIndex > 0 AndAlso prevNeighbor Is Nothing Then prevNeighbor = shape.GetVertexAt(vertexIndex - 1)
                    If vertexIndex < count - 1 AndAlso nextNeighbor Is Nothing Then nextNeighbor = shape.GetVertexAt(vertexIndex + 1)
                End If
            End If
        Next

        ' The active path is consulted only when no shape supplied either neighbor.
        If prevNeighbor Is Nothing AndAlso nextNeighbor Is Nothing AndAlso drawingModel.ActiveVertices.Contains(vertex) Then
            Dim vertices = drawingModel.ActiveVertices.ToList()
            Dim vIndex = vertices.IndexOf(vertex)
            If vIndex > 0 Then prevNeighbor = vertices(vIndex - 1)
            If vIndex < vertices.Count - 1 Then nextNeighbor = vertices(vIndex + 1)
        End If
        ' Either item may be Nothing at an open end.
        Return Tuple.Create(prevNeighbor, nextNeighbor)
    End Function

    ''' <summary>
    ''' (Reconciliation Logic v2)
    ''' The definitive entry point for maintaining topological integrity for a bend's connections.
    ''' This function is the single source of truth for managing the "desired" links.
    ''' </summary>
    Public Sub ReconcileAllBendVertices(drawingModel As DrawingModel)

        ' --- Stage 1: Update all circular geometry (in polyline objects) ---
        For Each shape In drawingModel.Shapes
            ' Stored geometry is recomputed before Stage 2 so the HasStoredBendGeometry checks
            ' there see current values.
            If shape.IsClosed Then
                If shape.VertexCount = 2 Then
                    ' --- 2-Vertex Shape: レンズ形状の円弧計算 ---
                    CalculateAndStore2VertexBezierGeometry(shape)
                ElseIf shape.VertexCount >= 3 Then
                    ' --- 3-Vertex Shape: 従来の円弧計算 ---
                    ClosedShapeGeometryManager.RecalculateAllStoredGeometry(shape)
                End If
            End If
        Next

        ' --- Stage 2: Reconcile "Actual" Drawn Vertices with "Desired" Links (Vertex.Parent influenced logic) ---
        For Each vertex In drawingModel.Vertices.ToList()
            ' Bend helper vertices never get helpers of their own. The loop walks a snapshot, so
            ' helpers created or removed in it are not visited.
            If vertex.IsBendConnection Then Continue For

            Dim bendVertices = drawingModel.Vertices.Where(Function(v) v.BendConnectionParent Is vertex).ToList()
            Dim neighbors = GetVertexNeighbors(drawingModel, vertex)
            Dim hasBothNeighbors = (neighbors.Item1 IsNot Nothing AndAlso neighbors.Item2 IsNot Nothing)
            Dim radius As Boolean = ((Math.Abs(vertex.BendRadius) > 0.01F) OrElse (vertex.TangentDistance > 0.01F))

            ' Endpoints never bend; a vertex with both neighbors bends when either its bend radius
            ' or its tangent distance exceeds 0.01.
            Dim shouldBeBent As Boolean = hasBothNeighbors AndAlso radius

            If shouldBeBent Then
                Dim hasValidGeometry As Boolean = False
                ' Trusted stored geometry is accepted as is; otherwise a trial CalculateBend only
                ' decides validity, and its result is not stored here.
                If vertex.HasStoredBendGeometry AndAlso vertex.IsGeometryTrusted Then
                    hasValidGeometry = True
                Else
                    Dim newGeo = GeometryUtils_Bends.CalculateBend(neighbors.Item1, vertex, neighbors.Item2)
                    hasValidGeometry = newGeo.IsValid
                End If

                If hasValidGeometry Then
                    ' Creation happens only when no helper exists; a partial set goes to the
                    ' update call instead.
                    If bendVertices.Count = 0 Then
                        ' --- Case A: No bend vertices exist. CREATE them. ---
                        CreateAllThreeBendVertices(drawingModel, vertex)
                    Else
                        ' --- Case B: Bend vertices already exist. UPDATE their positions. ---
                        drawingModel.UpdateBendConnections(vertex)
                    End If
                Else
                    ' A wanted bend whose geometry is invalid still loses its helpers.
                    drawingModel.RemoveBendConnections(vertex)
                End If
            Else
                ' --- Case C: The desired bend does NOT exist. REMOVE any remaining bend vertices. ---
                If Not shouldBeBent AndAlso bendVertices.Count > 0 Then
                    drawingModel.RemoveBendConnections(vertex)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Calculates and stores the bend geometry of both vertices of a closed 2-vertex shape,
    ''' joined by a common tangent line on the bend side.
    ''' </summary>
    ''' <param name="shape">The closed shape with exactly two vertices.</param>
    Private Sub CalculateAndStore2VertexBezierGeometry(shape As PolylineShape)
        If shape.VertexCount <> 2 OrElse Not shape.IsClosed Then Return

        Dim v0 As Vertex = shape.GetVertexAt(0)
        Dim v1 As Vertex = shape.GetVertexAt(1)
        If v0 Is Nothing OrElse v1 Is Nothing Then Exit Sub

        ' 既存の半径がなければ、仮の値を設定します。
        Dim r0 As Double = Math.Abs(CDbl(v0.BendRadius))
        Dim r1 As Double = Math.Abs(CDbl(v1.BendRadius))
        ' Unlike Calculate2VertexOvalClosing, small radii are not rejected: a radius under 0.1
        ' becomes 10 for this calculation only, and the vertices' BendRadius values stay
        ' unchanged.
        If r0 < 0.1 Then r0 = 10.0 ' デフォルト半径
        If r1 < 0.1 Then r1 = 10.0 ' デフォルト半径

        Dim p0 As PointF = v0.Position
        Dim p1 As PointF = v1.Position

        Dim dx As Double = p1.X - p0.X
        Dim dy As Double = p1.Y - p0.Y
        Dim baseLineLength As Double = Math.Sqrt(dx * dx + dy * dy)
        If baseLineLength < 0.1 Then Exit Sub

        Dim unitV As Double = dx / baseLineLength
        Dim unitQ As Double = dy / baseLineLength
        Dim normalP As Double = -unitQ
        Dim normalQ As Double = unitV

        ' 曲がり方が左右どちらかを維持します
        Dim bendSign As Double
        ' The side comes from v0's stored direction, not the cursor. On first use +1 is written to
        ' both vertices so later recalculations keep the same side.
        If v0.OriginalBendDirection <> 0 Then
            bendSign = v0.OriginalBendDirection
        Else
            bendSign = 1.0
            v0.OriginalBendDirection = 1
            v1.OriginalBendDirection = 1
        End If

        ' 両端の円の中心を計算
        Dim c0X As Double = p0.X + normalP * r0 * bendSign
        Dim c0Y As Double = p0.Y + normalQ * r0 * bendSign
        Dim c1X As Double = p1.X + normalP * r1 * bendSign
        Dim c1Y As Double = p1.Y + normalQ * r1 * bendSign

        Dim distX As Double = c1X - c0X
        Dim distY As Double = c1Y - c0Y
        Dim centerDist As Double = Math.Sqrt(distX * distX + distY * distY)
        ' On failure the method returns before storing, leaving the previous geometry and cached
        ' path as they were.
        If centerDist <= Math.Abs(r0 - r1) + 0.01 Then Exit Sub

        Dim angleBetweenCenters As Double = Math.Atan2(distY, distX)
        Dim alphaOffset As Double = Math.Acos((r0 - r1) / centerDist)
        Dim angleToTangentPoint As Double = If(bendSign > 0.0, angleBetweenCenters + alphaOffset, angleBetweenCenters - alphaOffset)

        Dim t0_InnerPoint As PointF = p0
        Dim t0_OuterPoint As PointF = New PointF(CSng(c0X + r0 * Math.Cos(angleToTangentPoint)), CSng(c0Y + r0 * Math.Sin(angleToTangentPoint)))
        Dim t1_InnerPoint As PointF = p1
        Dim t1_OuterPoint As PointF = New PointF(CSng(c1X + r1 * Math.Cos(angleToTangentPoint)), CSng(c1Y + r1 * Math.Sin(angleToTangentPoint)))

        Dim startAngle0 As Double = Math.Atan2(t0_OuterPoint.Y - c0Y, t0_OuterPoint.X - c0X)
        Dim startAngle1 As Double = Math.Atan2(t1_InnerPoint.Y - c1Y, t1_InnerPoint.X - c1X)

        ' The tangent points go in opposite order for the two vertices, matching each arc's start:
        ' v0 starts at its outer point, v1 at its vertex.
        v0.StoreBendGeometry(New PointF(CSng(c0X), CSng(c0Y)), t0_OuterPoint, t0_InnerPoint, CSng(startAngle0 * 180 / Math.PI), CSng(180 * bendSign), True)
        v1.StoreBendGeometry(New PointF(CSng(c1X), CSng(c1Y)), t1_InnerPoint, t1_OuterPoint, CSng(startAngle1 * 180 / Math.PI), CSng(180 * bendSign), True)

        ' キャッシュは無効化
        GraphicsPathCache.Invalidate(shape)
    End Sub

    ''' <summary>
    ''' A private helper function that encapsulates the logic for creating all three bend vertices.
    ''' </summary>
    Private Sub CreateAllThreeBendVertices(drawingModel As DrawingModel, parent As Vertex)
        ' The three helpers are created in the order TangentStart, MidHandle, TangentEnd.
        drawingModel.CreateBendConnectedVertex(parent, BendConnectionType.TangentStart, 0)
        drawingModel.CreateBendConnectedVertex(parent, BendConnectionType.MidHandle, 0)
        drawingModel.CreateBendConnectedVertex(parent, BendConnectionType.TangentEnd, 0)
    End Sub

End Module
