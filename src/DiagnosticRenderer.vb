''' <summary>
''' Renders diagnostic information for debugging purposes, including bend simulations,
''' snapping processes, and closing operations.
''' </summary>
''' <remarks>
''' This module provides visual debugging tools to help developers understand the internal
''' state and calculations of the drawing system. It includes functionality for rendering
''' tangent snapping diagnostics, bend simulations, and closing operation diagnostics.
''' </remarks>
Public Module DiagnosticRenderer
    Private Const DIAGNOSTIC_EXTENSION_FACTOR As Single = 10.0F
    Private Const DIAGNOSTIC_NORMALIZATION_EXTENSION As Single = 25.0F
    Private Const DIAGNOSTIC_TANGENT_CIRCLE_RADIUS As Integer = 3

    ''' <summary>
    ''' Holds the last valid result of Calculate2VertexOvalClosing, written at the two-vertex
    ''' branch. Nothing resets it when a later result is invalid, so DrawCircleTangentVisualization
    ''' also needs the current call's hasFixedBendPoint before it uses the snapshot.
    ''' </summary>
    Private _twoVertexOvalResultSnapshot As TangentSnapLogic.TwoVertexOvalResult

    Private _wasClosingReady As Boolean = False
    ''' <summary>
    ''' Whether the previous preview call was in the first-vertex closing state. Comparing it with
    ''' the current state lets OnPotentialClosureEnded fire once, on the change from ready to not
    ''' ready, instead of on every frame.
    ''' </summary>
    Private _wasClosingReady_TwoVertex_Final As Boolean = False
    Private _repeatClickCount As Integer = 0
    Private _lastV0Vertex As Vertex = Nothing
    Private _lastV1Vertex As Vertex = Nothing
    Private _lastVertex As Vertex = Nothing
    ' ★★★ v29.0: 新しい簡約版クロージング関数用のデータキャッシュ ★★★
    Private _newClosingLogicData As NewClosingLogicData
    ''' <summary>
    ''' Set only by DrawLineFromVertexToSnap and reset at the start of each DrawTangentSnapPreview;
    ''' it gates the label overlay in ExecuteClosingLogicNoAlloc.
    ''' </summary>
    Private _hasNewClosingData As Boolean = False

    ''' <summary>
    ''' Copies of the positions that ExecuteClosingLogicNoAlloc converts to screen space and labels,
    ''' plus the radius and turn sign that were passed with them.
    ''' </summary>
    Private Structure NewClosingLogicData
        Public P1_TargetPosition As PointF
        Public P2_SecondPosition As PointF
        Public P3_LastClickedPosition As PointF
        Public P4_LineStartPosition As PointF
        Public P5_SnapPosition As PointF
        Public ArcCenter As PointF
        Public ClosingRadius As Single
        Public CrossZ As Single
    End Structure

    ''' <summary>
    ''' Renders tangent snapping preview visualization when the mouse hovers over a
    ''' circle center, providing visual feedback for the tangent line calculation process.
    ''' </summary>
    ''' <param name="ctx">The render context containing graphics, transformation, and model data.</param>
    ''' <remarks>
    ''' This method handles the visualization of:
    ''' 1. Target circle around the hovered vertex
    ''' 2. Normal circle from the line start point
    ''' 3. Tangent lines connecting the circles with the simulated bend arc
    ''' 4. The closing preview when the first vertex is the actionable vertex
    ''' </remarks>
    Public Sub DrawTangentSnapPreview(ctx As RenderContext)
        ' Cleared first, so that ExecuteClosingLogicNoAlloc labels only closing data produced by
        ' DrawLineFromVertexToSnap within this same call and never data left over from an earlier
        ' frame.
        _hasNewClosingData = False

        ' The snap circle supplies the line start point, the general-case circle center and
        ' radius, and the validity flag that every later branch depends on.
        Dim correctCircle = TangentSnapLogic.GetCorrectCircleForSnap(ctx.Model)

        ' With no usable snap circle, all published and stored closing state is cleared. The form
        ' is notified only if the previous frame was in the first-vertex closing state, so
        ' repeated invalid frames do not notify again.
        If Not correctCircle.IsValid Then
            InteractionState.TangentSnapData = Nothing
            If _wasClosingReady_TwoVertex_Final Then
                _wasClosingReady = False
                _wasClosingReady_TwoVertex_Final = False
                _repeatClickCount = 0
                DirectCast(Application.OpenForms(GetType(Form1).Name), Form1).OnPotentialClosureEnded()
            End If
            SimpleShapeCloser.ClearClosingGeometry()
            ' ★★★ v0.2: クロージングトポロジーキャッシュをクリア ★★★
            ClosingTopologyMap.Clear()
            Return
        End If

        Dim actionableVertex = InteractionState.ActionableVertex
        If actionableVertex IsNot Nothing Then
            Dim vertexCount As Integer = ctx.Model.ActiveVertices.Count
            Dim firstVertex As Vertex = ctx.Model.ActiveVertices.FirstOrDefault()
            ' Closing is ready only when the hovered vertex is the first active vertex and there
            ' is at least one other vertex. With three vertices and the mouse on vertex 0 this is
            ' True; hovering vertex 2 takes the general branch.
            Dim is2VertexOvalClosingReady = (actionableVertex Is firstVertex AndAlso vertexCount > 1)
            ' Leaving the ready state resets the click counter and the topology cache and tells
            ' the form. The flag itself is overwritten just below, which is what makes this fire
            ' only once.
            If Not is2VertexOvalClosingReady AndAlso _wasClosingReady_TwoVertex_Final Then
                _wasClosingReady = False
                _repeatClickCount = 0
                ' ★★★ v0.2: クロージング準備が解除された時にキャッシュをクリア ★★★
                ClosingTopologyMap.Clear()
                DirectCast(Application.OpenForms(GetType(Form1).Name), Form1).OnPotentialClosureEnded()
            End If
            _wasClosingReady_TwoVertex_Final = is2VertexOvalClosingReady
            Dim endPoint As PointF
            Dim bendSnapEndPoint As PointF
            Dim bendSnapCircleCenter As PointF
            Dim snapRadius As Single = CSng(correctCircle.CircleRadius)
            ' Stays True in the two-vertex and general branches. Only the fallback can clear it,
            ' when no tangent from the line start exists, and that switches drawing to the dashed
            ' warning line.
            Dim convergesToLineStart As Boolean = True
            Dim fixedBendPointForLine As PointF = PointF.Empty
            Dim hasFixedBendPoint As Boolean = False
            Dim fixedBendSign As Integer = 0
            Dim closingSecondVertex As Vertex = Nothing
            Dim closingLastPosition As PointF = PointF.Empty
            Dim closingCrossZ As Single = 0
            If is2VertexOvalClosingReady Then
                ' The dedicated calculator is tried only for exactly two vertices. If its result
                ' is invalid, hasFixedBendPoint stays False and the fallback below runs instead.
                If vertexCount = 2 Then
                    ' Try the high-precision calculator for the 2-vertex oval closing case.
                    Dim twoVertexResult = TangentSnapLogic.Calculate2VertexOvalClosing(ctx.Model, snapRadius)
                    If twoVertexResult.IsValid Then
                        endPoint = twoVertexResult.TangentPointOnIncoming
                        bendSnapEndPoint = twoVertexResult.TangentPointOnSegment
                        bendSnapCircleCenter = twoVertexResult.CircleCenter
                        fixedBendPointForLine = twoVertexResult.IncomingLineStart
                        fixedBendSign = twoVertexResult.BendAt2TurnSign
                        hasFixedBendPoint = True
                        _twoVertexOvalResultSnapshot = twoVertexResult
                        endPoint = twoVertexResult.TangentPointOnIncoming
                    End If
                End If
                ' Reached with at least two vertices, because the ready flag requires vertexCount
                ' > 1, so ActiveVertices(1) exists.
                If Not hasFixedBendPoint Then
                    ' Fallback for closing where the high-precision calculation is not used or invalid.
                    Dim P0_arcCenter As PointF = actionableVertex.Position
                    Dim P1_vertex As Vertex = ctx.Model.ActiveVertices(1)
                    Dim P_last_vertex As Vertex = ctx.Model.ActiveVertices(vertexCount - 1)
                    closingSecondVertex = P1_vertex
                    closingLastPosition = P_last_vertex.Position
                    ' P3_direction points from vertex 0 along the first edge, and
                    ' P0_to_P4_direction points from the line start into vertex 0; their cross
                    ' product below gives the turn side at vertex 0.
                    Dim P3_direction As PointF = GeometryUtils_Core.NormalizeVector(GeometryUtils_Core.SubtractPoints(P1_vertex.Position, P0_arcCenter))
                    Dim P0_to_P4_direction As PointF = GeometryUtils_Core.NormalizeVector(GeometryUtils_Core.SubtractPoints(P0_arcCenter, correctCircle.LineStartPoint))
                    ' Example: P0=(0,0), P1=(10,0) and line start (-10,5) give P3=(1,0) and
                    ' P0_to_P4≈(0.894,-0.447), so cross_z ≈ 0.894·0 − (−0.447)·1 ≈ 0.447, which is
                    ' positive.
                    Dim cross_z As Single = CSng(P0_to_P4_direction.X * P3_direction.Y - P0_to_P4_direction.Y * P3_direction.X)
                    closingCrossZ = cross_z
                    ' The two candidate centers lie snapRadius away from vertex 0, perpendicular
                    ' to the first edge, so either circle passes through vertex 0 and touches that
                    ' edge there.
                    Dim perpL As PointF = New PointF(-P3_direction.Y, P3_direction.X)
                    Dim perpR As PointF = New PointF(P3_direction.Y, -P3_direction.X)
                    Dim cL As PointF = New PointF(P0_arcCenter.X + perpL.X * snapRadius, P0_arcCenter.Y + perpL.Y * snapRadius)
                    Dim cR As PointF = New PointF(P0_arcCenter.X + perpR.X * snapRadius, P0_arcCenter.Y + perpR.Y * snapRadius)
                    Dim vecP3CL As PointF = GeometryUtils_Core.SubtractPoints(cL, P0_arcCenter)
                    ' For a unit P3_direction this cross product equals 1, so cL is picked when
                    ' cross_z is positive and cR when it is zero or negative. In the example above
                    ' the center is (0, snapRadius).
                    Dim sign_P3_to_CL As Single = P3_direction.X * vecP3CL.Y - P3_direction.Y * vecP3CL.X
                    Dim snapCenter As PointF

                    If Math.Sign(cross_z) = Math.Sign(sign_P3_to_CL) Then
                        snapCenter = cL
                    Else
                        snapCenter = cR
                    End If
                    ' These are the two points where lines drawn from the line start touch the
                    ' snap circle.
                    Dim tangents = GeometryUtils_Bends.FindTangentsOnCircle(
                            snapCenter,
                            snapRadius,
                            correctCircle.LineStartPoint
                        )
                    Dim p0CenterForBend As PointF = P0_arcCenter
                    ' Both results equal to the line start mean no tangent point was found. The
                    ' scoring loop is then skipped and the dashed warning line is drawn instead.
                    If tangents.Item1.Equals(correctCircle.LineStartPoint) Then
                        If tangents.Item2.Equals(correctCircle.LineStartPoint) Then
                            convergesToLineStart = False
                        End If
                    End If
                    Dim bestAlignment As Double = Double.MinValue
                    Dim bestTangentPoint As PointF = tangents.Item1

                    If convergesToLineStart Then
                        Dim tangentCandidates As PointF() = {tangents.Item1, tangents.Item2}
                        For Each tp In tangentCandidates
                            ' This is the signed angle around the snap center from the candidate
                            ' tangent point to vertex 0. VB Mod keeps the dividend's sign, so two
                            ' folds bring it into [−π, π]. Its sign picks which perpendicular is
                            ' used for both tangentDir and bendDir.
                            Dim angleToP0 As Double = Math.Atan2(tp.Y - snapCenter.Y, tp.X - snapCenter.X)
                            Dim angleP0ToP1_rad As Double = Math.Atan2(p0CenterForBend.Y - snapCenter.Y, p0CenterForBend.X - snapCenter.X) - angleToP0
                            If Double.IsNaN(angleP0ToP1_rad) OrElse Double.IsInfinity(angleP0ToP1_rad) Then angleP0ToP1_rad = 0.0
                            angleP0ToP1_rad = angleP0ToP1_rad Mod (2 * Math.PI)
                            If angleP0ToP1_rad > Math.PI Then angleP0ToP1_rad -= (2 * Math.PI)
                            If angleP0ToP1_rad < -Math.PI Then angleP0ToP1_rad += (2 * Math.PI)
                            Dim dirStartToSnap As PointF = GeometryUtils_Core.NormalizeVector(GeometryUtils_Core.SubtractPoints(tp, correctCircle.LineStartPoint))
                            Dim dirSnapToP0 As PointF = GeometryUtils_Core.NormalizeVector(GeometryUtils_Core.SubtractPoints(tp, snapCenter))
                            Dim tangentDir As PointF = If(angleP0ToP1_rad > 0,
                                                          New PointF(-dirSnapToP0.Y, dirSnapToP0.X),
                                                          New PointF(dirSnapToP0.Y, -dirSnapToP0.X))
                            Dim dirP0ToP1 As PointF = GeometryUtils_Core.NormalizeVector(GeometryUtils_Core.SubtractPoints(p0CenterForBend, snapCenter))
                            Dim bendDir As PointF = If(angleP0ToP1_rad > 0,
                                                       New PointF(-dirP0ToP1.Y, dirP0ToP1.X),
                                                       New PointF(dirP0ToP1.Y, -dirP0ToP1.X))
                            ' The score adds two dot products of unit vectors: the incoming line
                            ' against the circle tangent at tp, and the bend direction at vertex 0
                            ' against the first edge. Each term lies in [−1, 1], so the score lies
                            ' in [−2, 2]. The strict > comparison keeps Item1 on a tie.
                            Dim alignment As Single = dirStartToSnap.X * tangentDir.X + dirStartToSnap.Y * tangentDir.Y +
                                                      (bendDir.X * P3_direction.X + bendDir.Y * P3_direction.Y)
                            If alignment > bestAlignment Then
                                bestAlignment = alignment
                                bestTangentPoint = tp
                            End If
                        Next
                    End If

                    ' The fallback circle passes through vertex 0, so vertex 0 itself is the arc's
                    ' far end.
                    endPoint = bestTangentPoint
                    bendSnapEndPoint = p0CenterForBend
                    bendSnapCircleCenter = snapCenter
                    _lastV0Vertex = actionableVertex
                    _lastV1Vertex = P1_vertex
                    _lastVertex = P_last_vertex
                End If
            Else
                ' Choose the tangent points closest to the mouse position.
                Dim lineStartTangents = GeometryUtils_Bends.FindTangentsOnCircle(correctCircle.CorrectCircleCenter, CSng(correctCircle.CircleRadius), correctCircle.LineStartPoint)
                Dim distToFirstLineTangent As Single = GeometryUtils_Core.Distance(InteractionState.CurrentMouseWorldPosition, lineStartTangents.Item1)
                Dim distToSecondLineTangent As Single = GeometryUtils_Core.Distance(InteractionState.CurrentMouseWorldPosition, lineStartTangents.Item2)
                endPoint = If(distToFirstLineTangent < distToSecondLineTangent, lineStartTangents.Item1, lineStartTangents.Item2)
                Dim vertexTangents = GeometryUtils_Bends.FindTangentsOnCircle(correctCircle.CorrectCircleCenter, CSng(correctCircle.CircleRadius), actionableVertex.Position)
                Dim distToFirstVertexTangent As Single = GeometryUtils_Core.Distance(InteractionState.CurrentMouseWorldPosition, vertexTangents.Item1)
                Dim distToSecondVertexTangent As Single = GeometryUtils_Core.Distance(InteractionState.CurrentMouseWorldPosition, vertexTangents.Item2)
                bendSnapEndPoint = If(distToFirstVertexTangent < distToSecondVertexTangent, vertexTangents.Item1, vertexTangents.Item2)
                bendSnapCircleCenter = correctCircle.CorrectCircleCenter
            End If

            ' ★★★ v29.0 FINAL FIX: Capture data BEFORE any rendering calls ★★★
            ' Capture actual line start position before rendering
            Dim actualLineStart As PointF = correctCircle.LineStartPoint
            ' Publishing happens before drawing. The dashed branch later moves the local endPoint
            ' to the line start for the indicators only; TangentSnapData and SnapPoint keep the
            ' tangent point.
            InteractionState.TangentSnapData = New InteractionState.TangentSnapInfo With {
                .StartPoint = actualLineStart,
                .EndPoint = endPoint,
                .BendSnapEndPoint = bendSnapEndPoint
            }
            InteractionState.SnapPoint = endPoint
            If convergesToLineStart Then
                ' Pass the fixed bend point information for 2-vertex case
                DrawCircleTangentVisualization(ctx, bendSnapCircleCenter, snapRadius, endPoint, bendSnapEndPoint, fixedBendPointForLine, hasFixedBendPoint, fixedBendSign, is2VertexOvalClosingReady, closingCrossZ)
            Else
                ' With no tangent, a dashed line joins the line start directly to the hovered
                ' vertex, and the indicators below are centered on the line start.
                DrawCorrectedDualArcBend(ctx, correctCircle.LineStartPoint, actionableVertex.Position)
                endPoint = correctCircle.LineStartPoint
            End If
            SnapRenderer.DrawSnappingIndicator(ctx, endPoint, Color.Lime)
            DrawPreviewSnapIndicator(ctx, endPoint)
            ' Closing geometry is stored and labelled only for the fallback with a valid tangent.
            ' DrawLineFromVertexToSnap must run first because it fills the cache and sets the flag
            ' that ExecuteClosingLogicNoAlloc checks.
            If is2VertexOvalClosingReady Then
                If Not hasFixedBendPoint Then
                    If convergesToLineStart AndAlso closingSecondVertex IsNot Nothing Then

                        DrawLineFromVertexToSnap(ctx, actionableVertex, closingSecondVertex, closingLastPosition,
                                             correctCircle.LineStartPoint, endPoint, bendSnapEndPoint, bendSnapCircleCenter, snapRadius, closingCrossZ)
                        ExecuteClosingLogicNoAlloc(ctx)
                    End If
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Draws the snap circle, the tangent line and the simulated bend arc.
    ''' </summary>
    Private Sub DrawCircleTangentVisualization(ctx As RenderContext,
                                         snapCenter As PointF,
                                         snapRadius As Single,
                                         tangentPoint As PointF,
                                         bendSnapEndPoint As PointF,
                                         Optional fixedBendPoint As PointF = Nothing,
                                         Optional hasFixedBendPoint As Boolean = False,
                                         Optional fixedBendSign As Integer = 0,
                                         Optional applyCrossZDirection As Boolean = False,
                                         Optional cross_z As Single = 0.0F)
        ' A fixed bend point found in this call means the two-vertex result is drawn in full,
        ' replacing the single-circle view.
        If hasFixedBendPoint AndAlso _twoVertexOvalResultSnapshot.IsValid Then
            DrawTwoVertexOvalTangentVisualization(ctx, _twoVertexOvalResultSnapshot)
            Return
        End If

        Dim normalCirclePen As Pen = GdiCache.GetPen(RenderingConstants.WithAlpha(RenderingConstants.ANCHOR_COLOR, 100), ctx.FinePenWidth)
        ctx.G.DrawEllipse(normalCirclePen, snapCenter.X - snapRadius, snapCenter.Y - snapRadius, snapRadius * 2, snapRadius * 2)

        Dim normalTangentPen As Pen
        ' An omitted fixedBendPoint defaults to PointF.Empty, which selects the red line from the
        ' bend end point to the tangent point.
        If Not fixedBendPoint.Equals(PointF.Empty) Then
            normalTangentPen = GdiCache.GetPen(RenderingConstants.GROUP_COLOR, ctx.StandardPenWidth)
            ctx.G.DrawLine(normalTangentPen, fixedBendPoint, tangentPoint)
        Else
            normalTangentPen = GdiCache.GetPen(RenderingConstants.ERROR_COLOR, ctx.StandardPenWidth)
            ctx.G.DrawLine(normalTangentPen, bendSnapEndPoint, tangentPoint)
        End If

        Dim vecCenterToTangent_X As Double = CDbl(tangentPoint.X) - CDbl(snapCenter.X)
        Dim vecCenterToTangent_Y As Double = CDbl(tangentPoint.Y) - CDbl(snapCenter.Y)
        Dim startAngleRad As Double = Math.Atan2(vecCenterToTangent_Y, vecCenterToTangent_X)

        Dim vecCenterToP0_X As Double = CDbl(bendSnapEndPoint.X) - CDbl(snapCenter.X)
        Dim vecCenterToP0_Y As Double = CDbl(bendSnapEndPoint.Y) - CDbl(snapCenter.Y)
        Dim endAngleRad As Double = Math.Atan2(vecCenterToP0_Y, vecCenterToP0_X)
        ' The sweep runs from the tangent point's angle to the bend end's angle. For example, a
        ' start of 0° and an end of 270° give 270, which is folded to −90 so the arc takes the
        ' short way.
        Dim sweepAngle As Double = (endAngleRad - startAngleRad) * 180 / Math.PI

        If Double.IsNaN(sweepAngle) OrElse Double.IsInfinity(sweepAngle) Then sweepAngle = 0.0
        sweepAngle = sweepAngle Mod 360.0
        If sweepAngle > 180.0 Then sweepAngle -= 360.0
        If sweepAngle < -180.0 Then sweepAngle += 360.0

        ' The turn sign forces the arc's direction even if it must go the long way: −90 becomes
        ' 270 when cross_z is positive. A cross_z of exactly 0, as passed by the general branch,
        ' leaves the sweep unchanged.
        If applyCrossZDirection Then
            If cross_z > 0 AndAlso sweepAngle < 0 Then sweepAngle += 360
            If cross_z < 0 AndAlso sweepAngle > 0 Then sweepAngle -= 360
        End If

        Dim bendVisPen As Pen = GdiCache.GetPen(Color.Purple, ctx.ToWorld(2.5F), Drawing2D.DashStyle.DashDot)
        ' Atan2 and GDI+ DrawArc both work in the same y-down coordinates, so the start angle and
        ' sweep only need converting from radians to degrees.
        ctx.G.DrawArc(bendVisPen, snapCenter.X - snapRadius, snapCenter.Y - snapRadius, snapRadius * 2, snapRadius * 2,
                 CSng(startAngleRad * 180 / Math.PI), CSng(sweepAngle))
    End Sub
    ''' <summary>
    ''' Draws the precomputed two-vertex result as is: both circles, both tangent lines, both arcs
    ''' and the outer tangent markers. No geometry is computed here.
    ''' </summary>
    Private Sub DrawTwoVertexOvalTangentVisualization(ctx As RenderContext, result As TangentSnapLogic.TwoVertexOvalResult)
        ' Draw the circle for Vertex 0 (actionableVertex)
        Dim normalCirclePen As Pen = GdiCache.GetPen(RenderingConstants.WithAlpha(RenderingConstants.ANCHOR_COLOR, 100), ctx.FinePenWidth)
        Dim r0 As Single = result.V0_Radius
        ctx.G.DrawEllipse(normalCirclePen, result.V0_ArcCenter.X - r0, result.V0_ArcCenter.Y - r0, r0 * 2, r0 * 2)

        ' Draw the circle for Vertex 1 (P1)
        Dim r1 As Single = result.V1_Radius
        ctx.G.DrawEllipse(normalCirclePen, result.V1_ArcCenter.X - r1, result.V1_ArcCenter.Y - r1, r1 * 2, r1 * 2)

        ' Draw tangent line from V0
        Dim tangentPen1 As Pen = GdiCache.GetPen(RenderingConstants.GROUP_COLOR, ctx.StandardPenWidth)
        ctx.G.DrawLine(tangentPen1, result.TangentLine1_Start, result.TangentLine1_End)

        ' Draw tangent line from V1 (P1)
        Dim tangentPen2 As Pen = GdiCache.GetPen(Color.Cyan, ctx.StandardPenWidth) ' Cyan for V1 tangent
        ctx.G.DrawLine(tangentPen2, result.TangentLine2_Start, result.TangentLine2_End)

        ' Draw the arc for V0's simulated bend
        Dim bendVisPen As Pen = GdiCache.GetPen(Color.Purple, ctx.ToWorld(2.5F), Drawing2D.DashStyle.DashDot)
        ' A radius of 0.1 world units or less gets no arc, although its circle is still drawn
        ' above.
        If r0 > 0.1F Then
            ctx.G.DrawArc(bendVisPen, result.V0_ArcCenter.X - r0, result.V0_ArcCenter.Y - r0, r0 * 2, r0 * 2, result.V0_StartAngle, result.V0_SweepAngle)
        End If

        ' Draw the arc for V1's simulated bend
        If r1 > 0.1F Then
            ctx.G.DrawArc(bendVisPen, result.V1_ArcCenter.X - r1, result.V1_ArcCenter.Y - r1, r1 * 2, r1 * 2, result.V1_StartAngle, result.V1_SweepAngle)
        End If

        ' Draw the outer tangent points for clarity
        Dim tangentPointSize = ctx.ToWorld(6)
        ' These brushes are created and disposed on every call, unlike the pens, which come from
        ' GdiCache.
        Using brush0 As New SolidBrush(Color.FromArgb(180, 255, 255, 0)) ' Transparent Yellow
            ctx.G.FillEllipse(brush0, result.V0_OuterTangent.X - tangentPointSize, result.V0_OuterTangent.Y - tangentPointSize, tangentPointSize * 2, tangentPointSize * 2)
        End Using
        Using brush1 As New SolidBrush(Color.FromArgb(180, 255, 165, 0)) ' Transparent Orange
            ctx.G.FillEllipse(brush1, result.V1_OuterTangent.X - tangentPointSize, result.V1_OuterTangent.Y - tangentPointSize, tangentPointSize * 2, tangentPointSize * 2)
        End Using
    End Sub
    Private Sub DrawCorrectedDualArcBend(ctx As RenderContext, LineStart As PointF, LineEnd As PointF)
        Dim previewPen As Pen = GdiCache.GetPen(RenderingConstants.WARNING_COLOR, ctx.StandardPenWidth, Drawing2D.DashStyle.Dash)
        ctx.G.DrawLine(previewPen, LineStart, LineEnd)
    End Sub
    ''' <summary>
    ''' The cross's half-size is DIAGNOSTIC_NORMALIZATION_EXTENSION screen pixels, converted to
    ''' world units at the current zoom.
    ''' </summary>
    Private Sub DrawPreviewSnapIndicator(ctx As RenderContext, position As PointF)

        ' Base size in screen pixels
        Const screenSize As Single = DIAGNOSTIC_NORMALIZATION_EXTENSION

        ' Convert the screen-pixel size into a world-unit size for drawing
        Dim worldSize As Single = ctx.ToWorld(screenSize)

        ' Use a constant width for the cross lines so they don't change with zoom
        Dim screenPenWidth As Single = ctx.SnapPenWidth()
        Dim translucentPen As Pen = GdiCache.GetPen(Color.Lime, screenPenWidth)

        ' Draw an X-shaped cross using the correct world size, centered on 'position'
        ctx.G.DrawLine(translucentPen, position.X - worldSize, position.Y - worldSize, position.X + worldSize, position.Y + worldSize)
        ctx.G.DrawLine(translucentPen, position.X - worldSize, position.Y + worldSize, position.X + worldSize, position.Y - worldSize)
    End Sub
    Private Sub DrawRepeatClickIndicator()
    End Sub
    ''' <summary>
    ''' Sends one closing preview to four places in turn: the label cache, InteractionState,
    ''' SimpleShapeCloser and ClosingTopologyMap. The last vertex used for the closer and the map is
    ''' ActiveVertices.Last(), the same vertex the caller read lastVertexPosition from.
    ''' </summary>
    Private Sub DrawLineFromVertexToSnap(ctx As RenderContext,
                                     targetVertex As Vertex,
                                     secondVertex As Vertex,
                                     lastVertexPosition As PointF,
                                     lineStartPosition As PointF,
                                     snapPosition As PointF,
                                     bendSnapEndPosition As PointF,
                                     arcCenter As PointF,
                                     closingRadius As Single,
                                     cross_z As Single)

        ' ★★★ v29.0: 簡約版関数用のデータキャッシュ ★★★
        ' 1. 描画に必要なデータを構造体に格納
        _newClosingLogicData = New NewClosingLogicData With {
            .P1_TargetPosition = targetVertex.Position,
            .P2_SecondPosition = secondVertex.Position,
            .P3_LastClickedPosition = lastVertexPosition,
            .P4_LineStartPosition = lineStartPosition,
            .P5_SnapPosition = snapPosition,
            .ArcCenter = arcCenter,
            .ClosingRadius = closingRadius,
            .CrossZ = cross_z
        }
        ' 2. 構造体にデータが含まれていることを示すフラグを設定
        _hasNewClosingData = True

        InteractionState.TangentSnapData = New InteractionState.TangentSnapInfo With {
            .StartPoint = lineStartPosition,
            .EndPoint = snapPosition,
            .BendSnapEndPoint = bendSnapEndPosition
        }
        InteractionState.SnapPoint = snapPosition

        ' クロージング幾何を保存
        SimpleShapeCloser.StoreClosingGeometry(targetVertex.Position, secondVertex.Position, lastVertexPosition, lineStartPosition, snapPosition, bendSnapEndPosition, arcCenter, closingRadius, cross_z, targetVertex, secondVertex, ctx.Model.ActiveVertices.Last())

        Dim closingData = New ClosingTopologyMap.ClosingPreviewData With {
            .P1_TargetPosition = targetVertex.Position,
            .P2_SecondPosition = secondVertex.Position,
            .P3_LastClickedPosition = lastVertexPosition,
            .P4_LineStartPosition = lineStartPosition,
            .P5_SnapPosition = snapPosition,
            .ArcCenter = arcCenter,
            .ClosingRadius = closingRadius,
            .TargetVertex = targetVertex,
            .SecondVertex = secondVertex,
            .LastVertex = ctx.Model.ActiveVertices.Last()
        }

        ' The topology map is built from the preview first; the call below then computes bend
        ' geometry for all vertices from that map, so the two calls must stay in this order.
        ClosingTopologyMap.BuildFromClosingPreview(ctx.Model.ActiveVertices, closingData, closingRadius)

        ' 全頂点のベンド幾何を計算
        ClosingTopologyMap.CalculateAllBendGeometry()
    End Sub
    ''' <summary>
    ''' Labels the cached closing points in pixel space so their size does not change with zoom or
    ''' pan.
    ''' </summary>
    Private Sub ExecuteClosingLogicNoAlloc(ctx As RenderContext)
        If Not _hasNewClosingData Then Exit Sub

        ' 描画用の一時データをキャッシュから復元（エイリアスを作成）
        Dim d = _newClosingLogicData

        ' The world transform is saved and then reset, so the WorldToScreen results below can be
        ' drawn directly in device pixels.
        Dim originalTransform As Drawing2D.Matrix = ctx.G.Transform
        Try
            ctx.G.ResetTransform()

            ' ワールド座標からスクリーン座標へ変換
            Dim p0Screen = ViewManager.WorldToScreen(d.P1_TargetPosition)
            Dim p0SecondScreen = ViewManager.WorldToScreen(d.P2_SecondPosition)
            Dim p2Screen = ViewManager.WorldToScreen(d.P3_LastClickedPosition)
            Dim p1Screen = ViewManager.WorldToScreen(d.P4_LineStartPosition)
            Dim p3Screen = ViewManager.WorldToScreen(d.P5_SnapPosition)
            Dim p4Screen = ViewManager.WorldToScreen(d.ArcCenter)

            ' 役割ラベル
            Using labelFont As New Font(c.fl.cht(), 12, FontStyle.Bold)
                ' The label offsets are in pixels; this label sits 40 px left of its point and 25
                ' px above it, while the others sit to the right of or above their points.
                DrawPlotlyPointWithLabel(ctx.G, c.fl.cex(), p0Screen, labelFont, Color.Yellow, Color.Black, -40, -25)
                DrawPlotlyPointWithLabel(ctx.G, c.fl.cey(), p0SecondScreen, labelFont, Color.Lime, Color.Black, 15, 0)
                DrawPlotlyPointWithLabel(ctx.G, c.fl.cez(), p2Screen, labelFont, Color.Red, Color.White, 15, 15)
                DrawPlotlyPointWithLabel(ctx.G, c.fl.cdw(), p1Screen, labelFont, Color.Orange, Color.Black, 15, -25)
                DrawPlotlyPointWithLabel(ctx.G, c.fl.cdx(), p3Screen, labelFont, Color.Cyan, Color.Black, 15, 15)
                DrawPlotlyPointWithLabel(ctx.G, c.fl.cil(), p4Screen, labelFont, Color.Gray, Color.White, 0, -25)
            End Using
        Finally
            ' Restores the world transform for later drawing even if label drawing throws, then
            ' releases the saved matrix.
            ctx.G.Transform = originalTransform
            originalTransform.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Draws a point with a label and a leader line, displayed in a Plotly-like style.
    ''' </summary>
    ''' <param name="g">The Graphics object to draw on.</param>
    ''' <param name="labelText">The text for the label.</param>
    ''' <param name="position">The screen position of the point.</param>
    ''' <param name="font">The font to use for the label.</param>
    ''' <param name="pointColor">The color of the point and the label background.</param>
    ''' <param name="textColor">The color of the label text.</param>
    ''' <param name="labelOffsetX">The horizontal offset of the label from the point.</param>
    ''' <param name="labelOffsetY">The vertical offset of the label from the point. (Positive is DOWN)</param>
    Private Sub DrawPlotlyPointWithLabel(
        g As Graphics,
        labelText As String,
        position As PointF,
        font As Font,
        pointColor As Color,
        textColor As Color,
        labelOffsetX As Single,
        labelOffsetY As Single
    )
        ' The offset places the top-left corner of the text. The background grows by 3 px on each
        ' side, so a 30×14 label at (100,50) fills the rectangle (97,47,36,20).
        Dim labelX As Single = position.X + labelOffsetX
        Dim labelY As Single = position.Y + labelOffsetY
        Dim labelSize As SizeF = g.MeasureString(labelText, font)
        Const padding As Single = 3.0F

        ' Label background (rectangle)
        Dim rectF As New RectangleF(
            labelX - padding,
            labelY - padding,
            labelSize.Width + padding * 2,
            labelSize.Height + padding * 2)

        Using fillBrush As New SolidBrush(pointColor)
            g.FillRectangle(fillBrush, rectF)
        End Using

        ' Label border
        Using rectPen As New Pen(Color.Black, 1)
            g.DrawRectangle(rectPen, rectF.X, rectF.Y, rectF.Width, rectF.Height)
        End Using

        ' Label text
        Using textBrush As New SolidBrush(textColor)
            g.DrawString(labelText, font, textBrush, labelX, labelY)
        End Using

        ' Leader line
        Dim lineEndX As Single = labelX + labelSize.Width / 2
        Dim lineEndY As Single = labelY + labelSize.Height / 2

        Using linePen As New Pen(Color.Black, 2)
            g.DrawLine(linePen, lineEndX, lineEndY, position.X, position.Y)
        End Using

        ' Point
        Using pointBrush As New SolidBrush(pointColor)
            ' The marker is a 10 px circle centered on the given screen position, filled first and
            ' then outlined in black.
            g.FillEllipse(pointBrush, position.X - 5, position.Y - 5, 10, 10)
        End Using

        Using pointPen As New Pen(Color.Black, 1)
            g.DrawEllipse(pointPen, position.X - 5, position.Y - 5, 10, 10)
        End Using
    End Sub

End Module
