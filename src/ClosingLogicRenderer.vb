''' <summary>
''' Handles the visual representation of the closing logic in the drawing system.
''' </summary>
''' <remarks>
''' This module is responsible for rendering the interaction between two vertices
''' using circles and tangent lines. It draws previews for tangent snaps, closed shapes,
''' and provides visual feedback to the user during the drawing process.
''' </remarks>
Friend Module ClosingLogicRenderer
    ''' <summary>
    ''' Holds the calculated geometry of a closing snap.
    ''' </summary>
    ''' <remarks>
    ''' These structures are used to pass around the calculated geometry
    ''' of the closing snap, simplifying the drawing logic and
    ''' reducing the need for complex parameter lists.
    ''' </remarks>
    Friend Structure ClosingGeometry
        ' 共通プロパティ
        Public TangentPoint As PointF      ' 描画に使われる主要なエンドポイント
        ''' <summary>
        ''' Where the arc ends. In the two-vertex case this is the actionable vertex itself.
        ''' </summary>
        Public BendSnapEndPoint As PointF  ' 既存のアークのエンドポイント
        Public CircleCenter As PointF      ' スナップ円の中心
        Public CircleRadius As Single      ' スナップ円の半径
        ''' <summary>
        ''' This is the z of the cross product of the incoming and outgoing unit directions. Its
        ''' sign sets the forced sweep direction when applyCrossZDirection is set.
        ''' </summary>
        Public Bend2TurnSign As Single

        Public CanUseCorrect As Boolean  ' ジオメトリは有効か（逆スナップは無効など）
        Public ConvergesToStart As Boolean ' アークが始点に収束するか

        ' 追加プロパティ（描画特化）
        Public FixedBendPoint As PointF ' 2頂点スナップのベンド点ロック
        ''' <summary>
        ''' Used only when ConvergesToStart is True. A value &gt; 0 forces a positive sweep, and
        ''' zero or a negative value forces a negative one.
        ''' </summary>
        Public FixedBendSign As Integer
        Public SecondVertex As Vertex
        Public LastVertexPosition As PointF
    End Structure
    ''' <summary>
    ''' This does the same closing computation as DrawTangentSnapPreview, but in Double. It needs at
    ''' least two active vertices, because ActiveVertices(1) is read. ConvergesToStart is left False
    ''' here.
    ''' </summary>
    Friend Function CalculateClosingGeometry_2V(
        ctx As RenderContext,
        actionableVertex As Vertex,
        correctCircle As TangentSnapLogic.TangentSnapResult,
        snapRadius As Single) As ClosingGeometry
        Dim result As New ClosingGeometry With {
        .CanUseCorrect = True,
        .ConvergesToStart = False,
        .CircleRadius = snapRadius}

        ' ActiveVertices(1) is the second vertex in the list, and the outgoing direction is taken
        ' toward it.
        Dim vertexCount = ctx.Model.ActiveVertices.Count
        Dim PO_Pos = actionableVertex.Position
        Dim firstVertex = ctx.Model.ActiveVertices(1)
        result.SecondVertex = firstVertex
        Dim P_last_vertex As Vertex = ctx.Model.ActiveVertices(vertexCount - 1)
        result.LastVertexPosition = P_last_vertex.Position

        Dim r = snapRadius
        Dim x0 As Double = PO_Pos.X
        Dim y0 As Double = PO_Pos.Y
        Dim x1 As Double = firstVertex.Position.X
        Dim y1 As Double = firstVertex.Position.Y
        Dim p4x As Double = correctCircle.LineStartPoint.X
        Dim p4y As Double = correctCircle.LineStartPoint.Y
        Dim distance As Double = r
        ' ========= 目標となるオフセット点候補を計算 =========
        Dim dx1 = x1 - x0
        Dim dy1 = y1 - y0
        Dim L1 = Math.Sqrt(dx1 * dx1 + dy1 * dy1)
        ' Coincident points give a zero length. Dividing by 1 then keeps a zero vector, so crossZ
        ' becomes 0.
        If L1 < 0.0001 Then L1 = 1.0

        Dim ux1 = dx1 / L1
        Dim uy1 = dy1 / L1

        Dim dxL1 = x0 - p4x
        Dim dyL1 = y0 - p4y
        Dim L = Math.Sqrt(dxL1 * dxL1 + dyL1 * dyL1)
        If L < 0.0001 Then L = 1.0

        Dim uxL = dxL1 / L
        Dim uyL = dyL1 / L

        ' For example, incoming (1,0) and outgoing (0,1) give 1*1 - 0*0 = 1.
        Dim crossZ = uxL * uy1 - uyL * ux1
        result.Bend2TurnSign = CSng(crossZ)

        Dim ux1left = -uy1
        Dim uy1left = ux1
        Dim ux1right = uy1
        Dim uy1right = -ux1

        ' These are two centers, one snapRadius to each side of P0. Either circle passes through
        ' P0 with its tangent along u1.
        Dim P1xL = x0 + ux1left * distance
        Dim P1yL = y0 + uy1left * distance
        Dim P1xR = x0 + ux1right * distance
        Dim P1yR = y0 + uy1right * distance

        ' cross_zの向きに基づいて，目標のオフセット点を選択
        Dim dxOff = P1xL - x0
        Dim dyOff = P1yL - y0
        ' crossV equals distance times (ux1² + uy1²), which is positive for a nonzero direction.
        ' The left center is therefore chosen only when crossZ > 0.
        Dim crossV = ux1 * dyOff - uy1 * dxOff

        Dim targetX As Double
        Dim targetY As Double
        If Math.Sign(crossZ) = Math.Sign(crossV) Then
            targetX = P1xL
            targetY = P1yL
        Else
            targetX = P1xR
            targetY = P1yR
        End If
        Dim SnapPos = New PointF(CSng(targetX), CSng(targetY))

        result.CircleCenter = SnapPos

        Dim u1Direction As New PointF(CSng(ux1), CSng(uy1))

        Dim tangents = GeometryUtils_Bends.FindTangentsOnCircle(
                    SnapPos,
                    snapRadius,
                    correctCircle.LineStartPoint
                )

        result.BendSnapEndPoint = PO_Pos

        ' Exact float equality. On this early return TangentPoint stays unset, and callers must
        ' check CanUseCorrect.
        If tangents.Item1.Equals(correctCircle.LineStartPoint) Then
            If tangents.Item2.Equals(correctCircle.LineStartPoint) Then
                result.CanUseCorrect = False
                Return result
            End If
        End If

        ' Select the outgoing tangent that smoothly curves away from P0.
        Dim bestAlignment As Double = Double.MinValue
        Dim bestTangentPoint As PointF = tangents.Item1 ' Default to the first tangent.

        ' Check both tangent points to find the one that creates a more tangential outgoing line.
        Dim tangentCandidates As PointF() = {tangents.Item1, tangents.Item2}
        For Each tp In tangentCandidates
            ' [1] Input Vector: Prepare the incoming tangent direction.
            Dim angleToP0 As Double = Math.Atan2(tp.Y - SnapPos.Y, tp.X - SnapPos.X)
            Dim angleP0ToP1_rad As Double = Math.Atan2(PO_Pos.Y - SnapPos.Y, PO_Pos.X - SnapPos.X) - angleToP0
            If Double.IsNaN(angleP0ToP1_rad) OrElse Double.IsInfinity(angleP0ToP1_rad) Then angleP0ToP1_rad = 0.0
            angleP0ToP1_rad = angleP0ToP1_rad Mod (2 * Math.PI)
            If angleP0ToP1_rad > Math.PI Then angleP0ToP1_rad -= (2 * Math.PI)
            If angleP0ToP1_rad < -Math.PI Then angleP0ToP1_rad += (2 * Math.PI)

            ' The vector of the incoming fillet (straight segment).
            Dim dirStartToSnap As PointF = GeometryUtils_Core.NormalizeVector(GeometryUtils_Core.SubtractPoints(tp, correctCircle.LineStartPoint))

            ' [2] Generate Tangent Vector: Get the possible tangent lines at the snap point.
            Dim dirSnapToP0 As PointF = GeometryUtils_Core.NormalizeVector(GeometryUtils_Core.SubtractPoints(tp, SnapPos))
            Dim tangentDir As PointF = If(angleP0ToP1_rad > 0,
                                          New PointF(-dirSnapToP0.Y, dirSnapToP0.X),
                                          New PointF(dirSnapToP0.Y, -dirSnapToP0.X))

            ' [3] Extract Bend Direction: Get the vector of the proposed bend.
            Dim dirP0ToP1 As PointF = GeometryUtils_Core.NormalizeVector(GeometryUtils_Core.SubtractPoints(PO_Pos, SnapPos))
            Dim bendDir As PointF = If(angleP0ToP1_rad > 0,
                                       New PointF(-dirP0ToP1.Y, dirP0ToP1.X),
                                       New PointF(dirP0ToP1.Y, -dirP0ToP1.X))

            ' [4] Calculate Alignment: How smoothly does the incoming path flow into the proposed bend?
            ' A high score ("dot product") means the curve flows smoothly.
            Dim alignment As Single = dirStartToSnap.X * tangentDir.X + dirStartToSnap.Y * tangentDir.Y +
                                      (bendDir.X * u1Direction.X + bendDir.Y * u1Direction.Y)

            If alignment > bestAlignment Then
                bestAlignment = alignment
                bestTangentPoint = tp
            End If
        Next
        result.TangentPoint = bestTangentPoint

        ' Reached only when CanUseCorrect is still True.
        DiagnosticOverlayData.SetVertices(actionableVertex, firstVertex, P_last_vertex)

        Return result
    End Function
    ''' <summary>
    ''' Calculates the closing geometry for the general case, choosing the tangent points nearest to the mouse.
    ''' </summary>
    Friend Function CalculateClosingGeometry_GENERAL(
    actionableVertex As Vertex,
    correctCircle As TangentSnapLogic.TangentSnapResult) As ClosingGeometry

        ' 初期化（汎用モードの初期値）
        Dim result As New ClosingGeometry With {
        .CanUseCorrect = True,
        .ConvergesToStart = False,
        .CircleCenter = correctCircle.CorrectCircleCenter,
        .CircleRadius = CSng(correctCircle.CircleRadius)
    }

        ' 始点からの接線候補のうちマウスに近い方を選択
        Dim lineStartTangents = GeometryUtils_Bends.FindTangentsOnCircle(correctCircle.CorrectCircleCenter, CSng(correctCircle.CircleRadius), correctCircle.LineStartPoint)
        ' Mouse and tangent points are both in world units. On equal distances the strict < picks
        ' Item2.
        Dim distToFirstLineTangent As Single = GeometryUtils_Core.Distance(InteractionState.CurrentMouseWorldPosition, lineStartTangents.Item1)
        Dim distToSecondLineTangent As Single = GeometryUtils_Core.Distance(InteractionState.CurrentMouseWorldPosition, lineStartTangents.Item2)
        result.TangentPoint = If(distToFirstLineTangent < distToSecondLineTangent, lineStartTangents.Item1, lineStartTangents.Item2)

        ' 頂点からの接線候補のうちマウスに近い方を選択
        Dim vertexTangents = GeometryUtils_Bends.FindTangentsOnCircle(correctCircle.CorrectCircleCenter, CSng(correctCircle.CircleRadius), actionableVertex.Position)
        Dim distToFirstVertexTangent As Single = GeometryUtils_Core.Distance(InteractionState.CurrentMouseWorldPosition, vertexTangents.Item1)
        Dim distToSecondVertexTangent As Single = GeometryUtils_Core.Distance(InteractionState.CurrentMouseWorldPosition, vertexTangents.Item2)
        result.BendSnapEndPoint = If(distToFirstVertexTangent < distToSecondVertexTangent, vertexTangents.Item1, vertexTangents.Item2)

        Return result
    End Function
    ''' <summary>
    ''' Draws the snap circle, the tangent line, the snap arc and the snap indicators.
    ''' </summary>
    Friend Sub DrawSnapArc(ctx As RenderContext,
                    geom As ClosingGeometry,
                    correctCircle As TangentSnapLogic.TangentSnapResult,
                    is2VertexOvalClosingReady As Boolean)
        Dim snapRadius As Single = geom.CircleRadius
        Dim normalCirclePen As Pen = GdiCache.GetPen(RenderingConstants.WithAlpha(RenderingConstants.ANCHOR_COLOR, 100), ctx.FinePenWidth)
        ctx.G.DrawEllipse(normalCirclePen, geom.CircleCenter.X - snapRadius, geom.CircleCenter.Y - snapRadius, snapRadius * 2, snapRadius * 2)

        Dim normalTangentPen As Pen
        ' A fixed bend point at exactly (0,0) equals PointF.Empty and is treated as absent.
        If geom.ConvergesToStart AndAlso Not geom.FixedBendPoint.Equals(PointF.Empty) Then
            normalTangentPen = GdiCache.GetPen(RenderingConstants.GROUP_COLOR, ctx.StandardPenWidth)

            ctx.G.DrawLine(normalTangentPen, geom.FixedBendPoint, geom.TangentPoint)

        Else
            normalTangentPen = GdiCache.GetPen(RenderingConstants.ERROR_COLOR, ctx.StandardPenWidth)
            ctx.G.DrawLine(normalTangentPen, geom.BendSnapEndPoint, geom.TangentPoint)
        End If
        ' is2VertexOvalClosingReady becomes applyCrossZDirection, which lets Bend2TurnSign force
        ' the sweep direction.
        DrawCircleTangentVisualization2(ctx, geom, is2VertexOvalClosingReady)
        SnapRenderer.DrawSnappingIndicator(ctx, geom.TangentPoint, Color.Lime)
        DrawPreviewSnapIndicator(ctx, geom.TangentPoint)
    End Sub
    ''' <summary>
    ''' Draws the simulated bend arc from the tangent point to the bend snap end point.
    ''' </summary>
    Private Sub DrawCircleTangentVisualization2(
                                         ctx As RenderContext,
                                         geom As ClosingGeometry,
                                         Optional applyCrossZDirection As Boolean = False)
        Dim snapRadius As Single = geom.CircleRadius
        Dim bendVisPen As Pen = GdiCache.GetPen(Color.Purple, ctx.ToWorld(2.5F), Drawing2D.DashStyle.DashDot)

        ' θstart の算出
        Dim vecCenterToTangent_X As Double = CDbl(geom.TangentPoint.X) - CDbl(geom.CircleCenter.X)
        Dim vecCenterToTangent_Y As Double = CDbl(geom.TangentPoint.Y) - CDbl(geom.CircleCenter.Y)
        Dim startAngleRad As Double = Math.Atan2(vecCenterToTangent_Y, vecCenterToTangent_X)

        ' θend の算出
        Dim vecCenterToP0_X As Double = CDbl(geom.BendSnapEndPoint.X) - CDbl(geom.CircleCenter.X)
        Dim vecCenterToP0_Y As Double = CDbl(geom.BendSnapEndPoint.Y) - CDbl(geom.CircleCenter.Y)
        Dim endAngleRad As Double = Math.Atan2(vecCenterToP0_Y, vecCenterToP0_X)

        ' スイープ角度の計算
        Dim sweepAngle As Double = (endAngleRad - startAngleRad) * 180 / Math.PI

        ' 正規化
        If Double.IsNaN(sweepAngle) OrElse Double.IsInfinity(sweepAngle) Then
            sweepAngle = 0.0 ' エラー処理
        End If
        sweepAngle = sweepAngle Mod 360.0
        If sweepAngle > 180.0 Then sweepAngle -= 360.0
        If sweepAngle < -180.0 Then sweepAngle += 360.0

        ' shape方向を強制
        If geom.ConvergesToStart Then
            If geom.FixedBendSign > 0 Then
                If sweepAngle < 0 Then sweepAngle += 360
            Else
                If sweepAngle > 0 Then sweepAngle -= 360
            End If
        ElseIf applyCrossZDirection Then
            If geom.Bend2TurnSign > 0 Then
                If sweepAngle < 0 Then sweepAngle += 360
            ElseIf geom.Bend2TurnSign < 0 Then
                If sweepAngle > 0 Then sweepAngle -= 360
            End If
        End If

        ctx.G.DrawArc(bendVisPen, geom.CircleCenter.X - snapRadius, geom.CircleCenter.Y - snapRadius, snapRadius * 2, snapRadius * 2,
                 CSng(startAngleRad * 180 / Math.PI), CSng(sweepAngle))
    End Sub

    Private Sub DrawPreviewSnapIndicator(ctx As RenderContext, position As PointF)

        ' Base size in screen pixels
        Const screenSize As Single = 25.0F

        ' Convert the screen-pixel size into a world-unit size for drawing
        Dim worldSize As Single = ctx.ToWorld(screenSize)

        ' Use a constant width for the cross lines so they don't change with zoom
        Dim screenPenWidth As Single = ctx.SnapPenWidth()
        Dim translucentPen As Pen = GdiCache.GetPen(Color.Lime, screenPenWidth)

        ' Draw an X-shaped cross using the correct world size, centered on 'position'
        ctx.G.DrawLine(translucentPen, position.X - worldSize, position.Y - worldSize, position.X + worldSize, position.Y + worldSize)
        ctx.G.DrawLine(translucentPen, position.X - worldSize, position.Y + worldSize, position.X + worldSize, position.Y - worldSize)
    End Sub
    Friend Sub DrawCorrectedDualArcBend(ctx As RenderContext, LineStart As PointF, LineEnd As PointF)
        Dim previewPen As Pen = GdiCache.GetPen(RenderingConstants.WARNING_COLOR, ctx.StandardPenWidth, Drawing2D.DashStyle.Dash)
        ctx.G.DrawLine(previewPen, LineStart, LineEnd)
    End Sub
    ''' <summary>
    ''' geom.SecondVertex must be set, as CalculateClosingGeometry_2V does. Unlike the
    ''' LineBendDrawer version, this does not build the topology map.
    ''' </summary>
    Friend Sub DrawLineFromVertexToSnap(geom As ClosingGeometry,
                                         targetVertex As Vertex,
                                         lineStartPoint As PointF,
                                         snapPoint As PointF,
                                         lastVertex As Vertex)
        InteractionState.TangentSnapData = New InteractionState.TangentSnapInfo With {
                        .StartPoint = lineStartPoint,
                        .EndPoint = snapPoint,
                        .BendSnapEndPoint = geom.BendSnapEndPoint
                    }
        InteractionState.SnapPoint = snapPoint
        SimpleShapeCloser.StoreClosingGeometry(targetVertex.Position, geom.SecondVertex.Position, geom.LastVertexPosition, lineStartPoint, snapPoint, geom.BendSnapEndPoint, geom.CircleCenter, geom.CircleRadius, geom.Bend2TurnSign, targetVertex, geom.SecondVertex, lastVertex)
    End Sub
End Module
