''' <summary>
''' Renders connection-related features: junction indicators, anchor dots, and active editing handles.
''' </summary>
Public Module ConnectionRenderer
    ' --- Junction Style Constants (World Units) ---
    Private Const JUNCTION_MAX_RADIUS_WORLD_DS As Single = 9.0F
    ''' <summary>
    ''' These sizes all pass through ctx.ToWorld before drawing, so handles keep the same on-screen
    ''' size at every zoom.
    ''' </summary>
    Private Const JUNCTION_OUTER_SIZE_WORLD_DS As Single = 8.0F
    Private Const BEND_HANDLE_SIZE_WORLD_DS As Single = 8.0F
    Private Const BEND_HANDLE_LINE_LENGTH_WORLD_DS As Single = 12.0F
    Private Const JUNCTION_HOVERED_ENLARGEMENT_DS As Single = 1.3F ' Hover enlargement factor
    Private Const BEND_HANDLE_ENLARGEMENT_DS As Single = 1.4F      ' Enlargement factor for bend handles during hover
    Private Const T2_HANDLE_ENLARGEMENT_DS As Single = 1.2F ' Specific enlargement factor for MidHandle triangle
    ''' <summary>
    ''' Also sizes the inner disc of junction markers, at 0.6 of the outer diameter.
    ''' </summary>
    Private Const PARENT_HANDLE_SHRINK_FACTOR_DS As Single = 0.6F

    ''' <summary>
    ''' Draws the anchor point(s) and the indicator line(s) from their parent shape's center to the anchor.
    ''' </summary>
    ''' <param name="ctx">The rendering context.</param>
    Public Sub DrawAnchorIndicators(ctx As RenderContext)
        ' Returns before any pen or brush is fetched when there is nothing to draw.
        If ctx.Model Is Nothing OrElse ctx.Model.Anchors.Count = 0 Then Return

        ' Skip anchor indicators at far zoom
        If Not LevelOfDetail.ShouldRenderConnectionLines() Then Return

        ' Pen and brush are fetched once and shared by every anchor in the loop.
        Dim indicatorLinePen As Pen = GdiCache.GetPen(RenderingConstants.WithAlpha(RenderingConstants.ANCHOR_COLOR, 100), ctx.ThinPenWidth(), System.Drawing.Drawing2D.DashStyle.Dash)
        Dim anchorDotBrush As SolidBrush = GdiCache.GetBrush(RenderingConstants.WithAlpha(RenderingConstants.ANCHOR_COLOR, 150)) ' Slightly more opaque brush

        For Each anchorData In ctx.Model.Anchors
            Dim sourceShape As PolylineShape = anchorData.Item1
            Dim anchoredShape As PolylineShape = anchorData.Item2

            ' Uses the mean of the vertex positions, so moving any vertex of either shape moves
            ' the indicator line.
            Dim sourceCenter As PointF = GetShapeCenter(sourceShape)
            Dim anchoredCenter As PointF = GetShapeCenter(anchoredShape) ' Anchor dot is at the anchored shape's center

            ' Draw line from source center to anchor point (anchored shape's center)
            If sourceShape IsNot Nothing AndAlso sourceShape.Vertices.Count > 0 AndAlso anchoredShape IsNot Nothing AndAlso anchoredShape.Vertices.Count > 0 Then
                ctx.G.DrawLine(indicatorLinePen, sourceCenter, anchoredCenter)
                Dim anchorRadius As Single = ctx.IndicatorRadius()
                ' Radius is converted to a bounding box, so the dot is centred on the anchored
                ' shape's centre.
                ctx.G.FillEllipse(anchorDotBrush, anchoredCenter.X - anchorRadius, anchoredCenter.Y - anchorRadius, anchorRadius * 2, anchorRadius * 2)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Calculates the geometric center of a PolylineShape.
    ''' </summary>
    ''' <param name="shape">The shape to calculate the center for.</param>
    ''' <returns>A PointF representing the geometric center, or PointF.Empty if the shape is null or has no vertices.</returns>
    Friend Function GetShapeCenter(shape As PolylineShape) As PointF
        If shape Is Nothing OrElse shape.Vertices.Count = 0 Then Return PointF.Empty

        Dim avgX As Single = 0
        Dim avgY As Single = 0
        For Each v In shape.Vertices
            avgX += v.Position.X
            avgY += v.Position.Y
        Next
        ' This is the vertex average, not the area centroid. For (0,0), (4,0) and (4,2) it gives
        ' (2.67, 0.67).
        Return New PointF(avgX / shape.Vertices.Count, avgY / shape.Vertices.Count)
    End Function

    ''' <summary>
    ''' Draws junction indicators for shared vertices when model representations are hidden.
    ''' </summary>
    ''' <param name="ctx">The current RenderContext.</param>
    ''' <param name="hoveredShape">The shape currently under the mouse cursor (can be Nothing).</param>
    Public Sub DrawJunctionIndicators(ctx As RenderContext, hoveredShape As PolylineShape)
        If ctx.Model Is Nothing Then Return

        ' --- Calculate Radii ---
        ' Use the drawing context's world scale directly
        Dim maxRadiusWorld = ctx.ToWorld(JUNCTION_OUTER_SIZE_WORLD_DS)
        ' Half the outer size. It is used as the offset that centres a circle whose diameter is
        ' maxRadiusWorld.
        Dim minRadiusWorld = maxRadiusWorld / 2.0F
        ' --- End Calculate Radii ---

        Dim processedVerticesForIndicator As New HashSet(Of Vertex)

        Dim junctionViewPen As Pen = GdiCache.GetPen(RenderingConstants.COMPLETED_COLOR, ctx.ThinPenWidth())

        ' Brush for junction's background
        Dim junctionViewBrush As SolidBrush = GdiCache.GetBrush(Color.White) ' Use cached brush

        For Each shape In ctx.Model.Shapes ' Check all shapes
            For Each v In shape.Vertices
                ' A vertex counted by more than one reference is a junction. The set draws it once
                ' even when several shapes list it.
                If Not processedVerticesForIndicator.Contains(v) AndAlso ctx.Model.GetVertexReferenceCount(v) > 1 Then
                    processedVerticesForIndicator.Add(v)

                    ' Draw the indicator circle when no shape is hovered, or when this vertex is part of the hovered shape.
                    If hoveredShape Is Nothing OrElse hoveredShape.ContainsVertex(v) Then
                        ' Offset is minRadiusWorld and width is maxRadiusWorld, so the circle is
                        ' centred on the vertex. With a world size of 4, the offset is 2 and the
                        ' diameter 4.
                        ctx.G.DrawEllipse(junctionViewPen, v.Position.X - minRadiusWorld, v.Position.Y - minRadiusWorld, maxRadiusWorld, maxRadiusWorld)

                        ' Inner disc is 0.6 of the outer diameter. A diameter of 4 gives 2.4, and
                        ' the white fill hides the line beneath the junction.
                        Dim innerSizeWorld = maxRadiusWorld * PARENT_HANDLE_SHRINK_FACTOR_DS
                        Dim innerRadiusWorld = innerSizeWorld / 2.0F

                        ctx.G.FillEllipse(junctionViewBrush, v.Position.X - innerRadiusWorld, v.Position.Y - innerRadiusWorld, innerSizeWorld, innerSizeWorld)
                        ctx.G.DrawEllipse(junctionViewPen, v.Position.X - innerRadiusWorld, v.Position.Y - innerRadiusWorld, innerSizeWorld, innerSizeWorld)
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Draws handles for actively edited or interacted with vertices.
    ''' </summary>
    ''' <param name="ctx">The rendering context.</param>
    Public Sub DrawActiveEditingHandles(ctx As RenderContext)
        If ctx.Model Is Nothing Then Return ' Check on model

        ' --- Step 1: Determine Relevant Shapes ---
        Dim relevantShapes As New HashSet(Of PolylineShape)

        ' Add selected shapes
        For Each selectedShp In SelectionManager.AllSelectedShapes
            relevantShapes.Add(selectedShp)
        Next

        ' Add shape under hovered component (vertex or segment)
        Dim hoveredComp As Object = InteractionState.HoveredComponent
        If hoveredComp IsNot Nothing Then
            Dim parentShapeForHover As PolylineShape = Nothing
            If TypeOf hoveredComp Is Vertex Then
                ' A hovered vertex or segment adds its whole shape, so handles appear before the
                ' shape is selected.
                parentShapeForHover = DirectCast(hoveredComp, Vertex).FindParentShape()
            ElseIf TypeOf hoveredComp Is Segment Then
                parentShapeForHover = DirectCast(hoveredComp, Segment).ParentShape
            End If
            If parentShapeForHover IsNot Nothing Then relevantShapes.Add(parentShapeForHover)
        End If

        ' Add shape associated with hovered vertex (could be redundant but safe)
        Dim hoveredVtx As Vertex = InteractionState.HoveredVertex
        If hoveredVtx IsNot Nothing Then
            ' A hovered tangent or mid handle is mapped to its parent vertex, so hovering a bend
            ' handle keeps that bend's shape in the set.
            Dim mainHoveredVtx = If(hoveredVtx.IsBendConnection, hoveredVtx.BendConnectionParent, hoveredVtx)
            Dim baseShapeForHoveredVertex = If(mainHoveredVtx IsNot Nothing, mainHoveredVtx.FindParentShape(), Nothing)
            If baseShapeForHoveredVertex IsNot Nothing Then relevantShapes.Add(baseShapeForHoveredVertex)
        End If

        ' If no relevant shapes, nothing more to draw for handles
        If relevantShapes.Count = 0 Then Return

        ' --- Step 2: Draw Parent/Endpoint/Anchor Handles and MidHandle Lines ---
        Dim processedParentHandles As New HashSet(Of Vertex)

        For Each shapeToProcess In relevantShapes
            For Each parentVertex In shapeToProcess.Vertices
                If Not processedParentHandles.Contains(parentVertex) AndAlso Not parentVertex.IsBendConnection Then
                    ' Only process parent vertices (endpoints, anchors, midpoints)
                    If Not shapeToProcess.IsEndpoint(parentVertex) Or (shapeToProcess.IsEndpoint(parentVertex) AndAlso Not shapeToProcess.IsClosed) Then
                        ' Draw the small square handle for the parent vertex
                        DrawParentHandle(ctx, parentVertex)
                        Dim bendPoints = GeometryUtils_Connections.GetBendConnectionPoints(ctx.Model, parentVertex)
                        If bendPoints.HasBend Then
                            ' Only parents with a bend are recorded, so a shared bent vertex draws
                            ' its construction lines and bend handles once across shapes.
                            processedParentHandles.Add(parentVertex)
                            DrawMidHandleWithLines(ctx, parentVertex, bendPoints)

                            ' Draw T1, T2 handles (BendConnections of this Parent)
                            For Each tangentVertex In ctx.Model.Vertices.Where(Function(v) v.BendConnectionParent Is parentVertex)
                                ' Get the position for the tangent handle
                                Dim tangentPosition As PointF
                                ' Handles are drawn at the computed bend points rather than the
                                ' stored vertex position, so they follow the current bend
                                ' geometry.
                                Select Case tangentVertex.BendConnectionType
                                    Case BendConnectionType.TangentStart
                                        tangentPosition = bendPoints.StartTangent
                                    Case BendConnectionType.TangentEnd
                                        tangentPosition = bendPoints.EndTangent
                                    Case BendConnectionType.MidHandle
                                        tangentPosition = bendPoints.MidPoint
                                    Case Else
                                        ' Default to its own position
                                        tangentPosition = tangentVertex.Position
                                End Select
                                ' Draw the handle itself by calling DrawBendHandle
                                DrawBendHandle(ctx, tangentVertex, tangentPosition)
                            Next
                        End If ' End If parentHasBend
                    End If
                End If
            Next
        Next

    End Sub

    ''' <summary>
    ''' Draws the square handle for a parent vertex and the leader line to it.
    ''' </summary>
    ''' <param name="ctx">The rendering context.</param>
    ''' <param name="v">The parent vertex.</param>
    Private Sub DrawParentHandle(ctx As RenderContext, v As Vertex)
        ' The handle sits at an offset position, not on the vertex, and the leader line below ties
        ' it back.
        Dim centerPos As PointF = GeometryUtils_Connections.GetParentHandleOffsetPosition(ctx.Model, v)
        Dim isHovered As Boolean = (InteractionState.HoveredVertex Is v)
        ' The side length is 9 units, or 9 × 1.3 = 11.7 when hovered, before conversion to world
        ' units.
        Dim handleSize As Single = ctx.ToWorld(If(isHovered, JUNCTION_MAX_RADIUS_WORLD_DS * JUNCTION_HOVERED_ENLARGEMENT_DS, JUNCTION_MAX_RADIUS_WORLD_DS))
        Dim halfHandle As Single = handleSize / 2.0F
        ' Set outline width based on hover state
        Dim outlineWidth As Single = If(isHovered, ctx.StandardPenWidth(), ctx.ThinPenWidth())
        ' Set fill color to white
        Dim fillColor As Color = Color.White
        Dim currentOutlineColor As Color = If(isHovered, RenderingConstants.MOVABLE_COLOR, RenderingConstants.COMPLETED_COLOR)

        ' Leader line from the handle to the vertex, or to the bend midpoint when the vertex has a bend
        Dim leaderEnd As PointF = v.Position
        ' With a bend, the leader ends at the bend midpoint, because the vertex itself lies off
        ' the drawn curve.
        Dim bendPoints = GeometryUtils_Connections.GetBendConnectionPoints(ctx.Model, v)
        If bendPoints.HasBend Then
            leaderEnd = bendPoints.MidPoint
        End If
        Dim leaderPen As Pen = GdiCache.GetPen(RenderingConstants.WithAlpha(RenderingConstants.ANCHOR_COLOR, 100), ctx.ThinPenWidth())
        ctx.G.DrawLine(leaderPen, centerPos, leaderEnd)

        Dim fillBrush As SolidBrush = GdiCache.GetBrush(fillColor)
        Dim currentOutlinePen As Pen = GdiCache.GetPen(currentOutlineColor, outlineWidth)
        Dim handleRect As New RectangleF(centerPos.X - halfHandle, centerPos.Y - halfHandle, handleSize, handleSize)
        ctx.G.FillRectangle(fillBrush, handleRect)
        ctx.G.DrawRectangle(currentOutlinePen, handleRect.X, handleRect.Y, handleRect.Width, handleRect.Height)
    End Sub
    ''' <summary>
    ''' Draws the indicator circle or triangle for a bend connection vertex.
    ''' Takes the FINAL world position as an argument.
    ''' </summary>
    ''' <param name="ctx">The rendering context.</param>
    ''' <param name="v">The bend connection vertex.</param>
    ''' <param name="finalPosition">The final calculated world position to draw the handle at.</param>
    Private Sub DrawBendHandle(ctx As RenderContext, v As Vertex, finalPosition As PointF)
        Dim centerPos As PointF = finalPosition ' Use the passed position
        Dim isHovered As Boolean = (InteractionState.HoveredVertex Is v)
        Dim baseSize As Single = BEND_HANDLE_SIZE_WORLD_DS ' For T1, T2, MidHandle base
        ' Base size is 8, or 8 × 1.4 = 11.2 when hovered, before ToWorld.
        Dim handleSize As Single = ctx.ToWorld(If(isHovered, baseSize * BEND_HANDLE_ENLARGEMENT_DS, baseSize)) ' Use ToWorld
        Dim halfHandle As Single = handleSize / 2.0F
        Dim outlineWidth As Single = If(isHovered, ctx.StandardPenWidth(), ctx.FinePenWidth())

        ' Bend handle styling based on BendConnectionType
        Dim bendType As BendConnectionType = v.BendConnectionType
        ' Colour tells the handles apart: success colour for the start tangent, error colour for
        ' the end tangent, and an orange triangle for the mid handle.
        Select Case bendType
            Case BendConnectionType.TangentStart
                Dim fillBrush = GdiCache.GetBrush(Color.White)
                Dim outlinePen = GdiCache.GetPen(RenderingConstants.SUCCESS_COLOR, outlineWidth)
                ctx.G.FillEllipse(fillBrush, centerPos.X - halfHandle, centerPos.Y - halfHandle, handleSize, handleSize)
                ctx.G.DrawEllipse(outlinePen, centerPos.X - halfHandle, centerPos.Y - halfHandle, handleSize, handleSize)
            Case BendConnectionType.TangentEnd
                Dim fillBrush = GdiCache.GetBrush(Color.White)
                Dim outlinePen = GdiCache.GetPen(RenderingConstants.ERROR_COLOR, outlineWidth)
                ctx.G.FillEllipse(fillBrush, centerPos.X - halfHandle, centerPos.Y - halfHandle, handleSize, handleSize)
                ctx.G.DrawEllipse(outlinePen, centerPos.X - halfHandle, centerPos.Y - halfHandle, handleSize, handleSize)
            Case BendConnectionType.MidHandle
                ' Half-extent of the triangle, enlarged a further 1.2 times. A handleSize of 8
                ' gives s = 4.8, so the triangle is 9.6 wide and 9.6 tall.
                Dim s = handleSize * T2_HANDLE_ENLARGEMENT_DS / 2.0F
                Dim pTop = New PointF(centerPos.X, centerPos.Y - s)
                ' The apex is above the centre and the base corners below it, giving an
                ' upward-pointing triangle.
                Dim pRight = New PointF(centerPos.X + s, centerPos.Y + s)
                Dim pLeft = New PointF(centerPos.X - s, centerPos.Y + s)
                Dim pts = {pTop, pRight, pLeft}
                Dim fill = GdiCache.GetBrush(RenderingConstants.WARNING_COLOR)
                Dim trianglePen = GdiCache.GetPen(Color.DarkOrange, ctx.ThinPenWidth())
                ctx.G.FillPolygon(fill, pts) : ctx.G.DrawPolygon(trianglePen, pts)
            Case Else ' Unknown BendConnectionType
                ' Draw a default filled square for unknown types
                Dim defaultBrush = GdiCache.GetBrush(RenderingConstants.ANCHOR_COLOR)
                ctx.G.FillRectangle(defaultBrush, centerPos.X - halfHandle, centerPos.Y - halfHandle, handleSize, handleSize)
        End Select
    End Sub

    ''' <summary>
    ''' Draws the dashed construction lines between a parent vertex and the tangent points of its bend.
    ''' </summary>
    ''' <param name="ctx">The rendering context.</param>
    ''' <param name="referenceVertex">The parent vertex of the bend.</param>
    ''' <param name="parentBend">The bend connection points of the parent vertex.</param>
    Private Sub DrawMidHandleWithLines(ctx As RenderContext, referenceVertex As Vertex, parentBend As GeometryUtils_Connections.BendConnectionPoints)
        ' --- Draw Connecting Lines ---
        Dim linePen As Pen = GdiCache.GetPen(RenderingConstants.CONSTRUCTION_COLOR, ctx.ThinPenWidth(), System.Drawing.Drawing2D.DashStyle.Dash)
        ' These three dashed lines form the triangle of tangent start, vertex and tangent end that
        ' the bend is built in.
        ctx.G.DrawLine(linePen, parentBend.StartTangent, referenceVertex.Position)
        ctx.G.DrawLine(linePen, referenceVertex.Position, parentBend.EndTangent)
        ctx.G.DrawLine(linePen, parentBend.StartTangent, parentBend.EndTangent)
    End Sub

    ''' <summary>
    ''' Draws visual indicators for vertices that are endpoints and eligible
    ''' to resume drawing when snap is enabled.
    ''' </summary>
    ''' <param name="ctx">The rendering context.</param>
    ''' <param name="isInSnapMode">Indicates if snap mode is currently enabled.</param>
    Public Sub DrawResumeFromIndicators(ctx As RenderContext, isInSnapMode As Boolean)
        If ctx.Model Is Nothing Then Return

        ' Only draw when snap is active and not currently drawing
        If isInSnapMode AndAlso InteractionState.Phase <> InteractionPhase.Drawing Then
            For Each shape In ctx.Model.Shapes
                For i As Integer = 0 To shape.Vertices.Count - 1
                    Dim v = shape.Vertices(i)
                    ' Check if it's an endpoint
                    If shape.IsEndpoint(v) Then
                        DrawResumeFromPoint(ctx, v.Position)
                    End If
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Draws the visual style for a single "Resume From" point.
    ''' </summary>
    ''' <param name="ctx">The rendering context.</param>
    ''' <param name="p">The position of the point.</param>
    Private Sub DrawResumeFromPoint(ctx As RenderContext, p As PointF)
        ' Style for "Resume From" point:
        Dim baseSize As Single = 12.0F
        Dim lineColor As Color = Color.FromArgb(50, 205, 50) ' Lime green

        ' 12 units converted to world size, so the marker has a constant on-screen size.
        Dim handleSize As Single = ctx.ToWorld(baseSize) ' Convert to world units
        Dim halfHandle As Single = handleSize / 2.0F

        Dim lineWidth As Single = ctx.StandardPenWidth()
        Dim outlinePen As Pen = GdiCache.GetPen(RenderingConstants.WithAlpha(lineColor, 200), lineWidth) ' Use higher alpha for outline
        Dim fillBrush As SolidBrush = GdiCache.GetBrush(RenderingConstants.WithAlpha(lineColor, 100)) ' Low alpha for fill

        ' Draw Handle
        ctx.G.FillEllipse(fillBrush, p.X - halfHandle, p.Y - halfHandle, handleSize, handleSize)
        ctx.G.DrawEllipse(outlinePen, p.X - halfHandle, p.Y - halfHandle, handleSize, handleSize)
    End Sub
End Module
