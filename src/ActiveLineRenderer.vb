Imports System.Drawing.Drawing2D

Public Module ActiveLineRenderer

    ' Constants for dimension text rendering
    Private Const BOLD_OFFSET_STEP As Single = 3.0F
    Private Const SUBSCRIPT_FONT_SIZE As Single = 12.0F
    Private Const SUPERSCRIPT_FONT_SIZE As Single = 20.0F
    Private Const DIM_TEXT_OFFSET_Y As Single = -30.0F

    ''' <summary>
    ''' Draws the current path being built, including the line and bend under preview.
    ''' </summary>
    Public Sub DrawActivePath(ctx As RenderContext, activeVertices As IReadOnlyList(Of Vertex), currentMousePos As PointF?)
        ' activeVertices is read before the Try, so it must not be Nothing.
        If InteractionState.Phase <> InteractionPhase.Drawing OrElse activeVertices.Count = 0 Then Return

        ' Any exception from the path or the overlay is swallowed, leaving whatever was
        ' already drawn in this frame.
        Try

            ' Draw the path
            DrawActivePathOnContext(ctx, activeVertices, currentMousePos)

            ' Draw dimension overlay at the cursor
            If currentMousePos.HasValue Then
                DrawDimensionsOverlayAtCursor(ctx.G, activeVertices, currentMousePos.Value)
            End If


        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Helper for DrawActivePath to draw lines on the RenderContext.
    ''' </summary>
    Private Sub DrawActivePathOnContext(ctx As RenderContext, vertices As IReadOnlyList(Of Vertex), currentMousePos As PointF?)
        If vertices.Count = 0 Then Return

        ' Use cached VISUAL points for drawing, as this function runs concurrently.
        Dim currentVisualPoint As PointF = VertexPositionCache.GetPosition(vertices(0))
        ' Determine final endpoint for drawing (snap point or CURRENT live mouse pos)
        Dim endPointForLine As PointF?

        ' A tangent snap takes precedence over a plain snap, which takes precedence over the
        ' live mouse position.
        If InteractionState.TangentSnapData.HasValue Then
            ' Use the geometric end point (tangentialSnapPos) for bend calculation,
            ' because the line is drawn from the bend's visual end point to this geometric point.
            endPointForLine = InteractionState.TangentSnapData.Value.EndPoint
        ElseIf InteractionState.SnapPoint.HasValue Then
            endPointForLine = InteractionState.SnapPoint.Value
        ElseIf currentMousePos.HasValue Then
            endPointForLine = currentMousePos.Value
        Else
            ' Invariant: cannot draw preview without an end location.
            endPointForLine = Nothing
        End If

        ' Draw segments between subsequent vertices
        If vertices.Count > 1 Then
            ' Segments must be drawn in order. Each call starts from the previous bend's exit
            ' point and returns its own, so the bend at vertex i depends on every bend before
            ' it.
            For i = 1 To vertices.Count - 1
                Dim prevVertex = vertices(i - 1)
                Dim currentVertex = vertices(i)
                ' Intermediate bends aim at the next vertex's geometric Position, while start
                ' points come from VertexPositionCache. The last bend aims at the snap or
                ' mouse end point.
                Dim nextPointForBend As PointF

                ' Check if this is the last segment being actively modified
                If i = vertices.Count - 1 Then
                    ' Last segment's bend considers the global end point (snap/mouse)
                    If endPointForLine.HasValue Then
                        nextPointForBend = endPointForLine.Value
                    Else
                        ' No snap/mouse point, just draw straight line to the last segment's *visual* end
                        DrawSimpleLine(ctx, currentVisualPoint, VertexPositionCache.GetPosition(currentVertex))
                        ' currentVisualPoint is left unchanged here. Since the end point is
                        ' empty, no guide line follows either.
                        Continue For ' Skip bend calculation for this segment
                    End If
                ElseIf i < vertices.Count - 1 Then
                    ' For intermediate segments, the bend considers the position of the *next* vertex
                    nextPointForBend = vertices(i + 1).Position
                Else
                    ' This case should not happen if loop is correct, but as a fallback:
                    ' Draw straight line to the current vertex's *visual* end
                    DrawSimpleLine(ctx, currentVisualPoint, VertexPositionCache.GetPosition(currentVertex))
                    Continue For
                End If
                ' Draw the incoming bend/line for the current vertex, updating currentVisualPoint
                currentVisualPoint = DrawBendSegmentPartial(ctx, currentVisualPoint, prevVertex, currentVertex, nextPointForBend)
            Next
        End If

        ' Draw the guide line to the end point if available
        If endPointForLine.HasValue Then
            ' A snap or mouse point exactly at (0,0) is still a valid end point here and in
            ' the last segment.
            DrawVisualGuides(ctx, currentVisualPoint, endPointForLine.Value) ' Using *visual* start (currentVisualPoint) and end point
        End If
    End Sub

    ''' <summary>
    ''' Draws a bend segment and returns the visual end point (tangent point 2).
    ''' </summary>
    Private Function DrawBendSegmentPartial(ctx As RenderContext,
                                    visualStartPoint As PointF, ' Starting point for this segment's drawing
                                    previousVertex As Vertex,
                                    currentVertex As Vertex,
                                    nextPointGeometric As PointF) As PointF
        ' The bend is computed from the previous bend's exit point, not from the previous
        ' vertex. Changing one bend therefore moves the tangent points of the next.
        Dim prevTP2 As PointF = visualStartPoint ' Visual start point for drawing line AND bend calculation

        Dim geometry = CalculateBend(prevTP2, currentVertex.Position, nextPointGeometric,
                                 currentVertex.BendRadius, currentVertex.TangentDistance, currentVertex.BulgeFactor)

        ' Without a valid bend, the segment ends on the vertex's cached position, and that
        ' point becomes the start of the next segment.
        If Not geometry.IsValid Then
            ' No bend, draw a line from the *visual start point* to the current vertex's *visual* position
            Dim currentVisualPoint As PointF = VertexPositionCache.GetPosition(currentVertex)
            DrawSimpleLine(ctx, visualStartPoint, currentVisualPoint) ' Draw from VISUAL start
            Return currentVisualPoint ' Return the final visual point
        End If

        ' --- Draw the bend and straight parts using VISUAL points ---

        ' 1. Draw straight part *before* the bend
        DrawSimpleLine(ctx, visualStartPoint, geometry.TangentPoint1)

        ' 2. Draw the bend geometry
        DrawBendGeometry(ctx, geometry)

        ' Return the end of the *visual* bend
        Return geometry.TangentPoint2
    End Function

    ''' <summary>
    ''' Draws a simple line.
    ''' </summary>
    Private Sub DrawSimpleLine(ctx As RenderContext, start As PointF, [end] As PointF)
        Dim pen = GdiCache.GetPen(RenderingConstants.PREVIEW_COLOR, ctx.ToWorld(3.0F), DashStyle.Solid, LineJoin.Round)
        pen.StartCap = LineCap.Round
        pen.EndCap = LineCap.Round
        ctx.G.DrawLine(pen, start, [end])
    End Sub

    ''' <summary>
    ''' Draws the geometry elements of a bend.
    ''' </summary>
    Private Sub DrawBendGeometry(ctx As RenderContext, geometry As BendGeometry)
        Dim bendPreviewPen = GdiCache.GetPen(Color.Cyan, ctx.ToWorld(3.0F), DashStyle.Solid, LineJoin.Round)
        bendPreviewPen.StartCap = LineCap.Round
        bendPreviewPen.EndCap = LineCap.Round

        If geometry.BendType = BendType.Circular Then
            ' A zero-size arc rectangle is skipped, so only the straight part before the bend
            ' shows.
            If geometry.ArcRectangle.Width > 0 AndAlso geometry.ArcRectangle.Height > 0 Then
                ctx.G.DrawArc(bendPreviewPen, geometry.ArcRectangle, geometry.StartAngle, geometry.SweepAngle)
            End If
        Else ' Bulge
            ' Every BendType other than Radius is drawn as a cubic Bezier between the two
            ' tangent points.
            ctx.G.DrawBezier(bendPreviewPen, geometry.TangentPoint1, geometry.ControlPoint1, geometry.ControlPoint2, geometry.TangentPoint2)
        End If
    End Sub

    Private Sub DrawVisualGuides(ctx As RenderContext, start As PointF, [end] As PointF)
        Dim pen = GdiCache.GetPen(RenderingConstants.ANCHOR_COLOR, ctx.ToWorld(2.0F), DashStyle.Solid, LineJoin.Round)
        pen.StartCap = LineCap.Round
        pen.EndCap = LineCap.Round
        ctx.G.DrawLine(pen, start, [end])
    End Sub


    Private Sub DrawDimensionsOverlayAtCursor(graphics As Graphics, vertices As IReadOnlyList(Of Vertex), visualMousePos As PointF)
        ' Save graphics state
        Dim originalTransform = graphics.Transform

        ' Finally restores the world transform even if DrawString throws, so later drawing in
        ' the frame keeps world coordinates.
        Try
            ' Reset transform to work in screen coordinates for text rendering
            graphics.ResetTransform()

            ' Convert visual mouse position to screen coordinates for precise positioning
            Dim screenMousePos = ViewManager.WorldToScreen(visualMousePos)

            ' Calculate text position in screen coordinates - offset from cursor
            Dim textX As Single = screenMousePos.X + 20.0F  ' 20 pixels offset right
            ' Under the identity transform these offsets are pixels, and the negative Y places
            ' the label above the cursor. WorldToScreen must match the transform just reset,
            ' or the label drifts away from the cursor.
            Dim textY As Single = screenMousePos.Y + -30.0F  ' 30 pixels offset up

            ' Get font with proper size for screen coordinates
            Dim boldFont = GdiCache.GetFont(Loc.DefaultFontFamily, 12.0F, FontStyle.Bold)

            ' --- Build the dimension text ---

            ' Vertex count
            Dim vertexCountText As String = GetVertexCountStatusText(vertices, visualMousePos)


            ' Angle of the line
            Dim angleText As String = GetAngleStatusText(vertices, visualMousePos)


            ' The parts are joined with no separator, so the localized strings must carry
            ' their own spacing.
            Dim combinedText As String = vertexCountText & angleText

            ' --- Draw Bold Text Effect ---

            ' Create bold effect by drawing text at multiple offsets
            Dim boldBrush = GdiCache.GetBrush(RenderingConstants.COMPLETED_COLOR)
            ' Eight copies shifted one pixel in each direction form an outline in
            ' COMPLETED_COLOR. The white text drawn afterwards sits on top, so this loop must
            ' run first.
            For offsetX As Integer = -1 To 1
                For offsetY As Integer = -1 To 1
                    ' Skip the center position to avoid redrawing the main text
                    If offsetX = 0 AndAlso offsetY = 0 Then Continue For

                    ' Draw the combined text with offset for bold effect
                    graphics.DrawString(combinedText, boldFont, boldBrush,
                                        textX + offsetX,
                                        textY + offsetY)
                Next
            Next

            ' Draw the main text (in reverse color for contrast)
            Dim textBrush = GdiCache.GetBrush(Color.White)
            graphics.DrawString(combinedText, boldFont, textBrush, textX, textY)

        Finally
            ' Restore original transform
            graphics.Transform = originalTransform
            originalTransform.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Calculates the vertex count status text.
    ''' </summary>
    Private Function GetVertexCountStatusText(vertices As IReadOnlyList(Of Vertex), mousePos As PointF) As String
        Dim totalVertexCount As Integer = vertices.Count

        If totalVertexCount = 0 Then
            Return Loc.DimSubStart ' "first click to begin"
        Else
            ' Use the new phase to determine the pluralization form and text.
            Select Case InteractionState.CurrentDrawingPhase
                ' Every phase passes the same count as {0}; only the localized template
                ' differs.
                Case DrawingPhase.PlacingLineEnd
                    Return String.Format(Loc.DimLengthSingular, totalVertexCount) ' "Vertexcount {0}"
                Case DrawingPhase.PlacingBendEnd
                    Return String.Format(Loc.Dim2ndBendTangentPlural, totalVertexCount) ' "Vertexcount {0}"
                Case Else ' PlacingNode or other
                    Return String.Format(Loc.DimBendPlural, totalVertexCount) ' "Vertexcount {0}"
            End Select
        End If
    End Function

    ''' <summary>
    ''' Calculates the angle-to-next-target status text.
    ''' </summary>
    Private Function GetAngleStatusText(vertices As IReadOnlyList(Of Vertex), visualMousePos As PointF) As String
        If vertices.Count = 0 Then
            Return Loc.DimTargetFirst ' "then to select target"
        Else
            ' Determine the start point for the angle calculation using PathBuilder logic
            Dim lastVisualStartPoint As PointF
            ' With fewer than two vertices there is no earlier bend, so the angle is measured
            ' from the vertex's geometric position.
            If vertices.Count < 2 Then
                ' If only one vertex exists, its *geometric* position is the only defined start point
                ' for angle preview purposes.
                lastVisualStartPoint = vertices.Last().Position
            Else
                ' For 2+ vertices (including virtual target), use the helper to get the *rendered* start point.
                ' Pass UNSNAPPED mouse position to match typical preview behavior.
                lastVisualStartPoint = GetVisualLineStartPoint_TangentAware(vertices, visualMousePos)
            End If

            ' Use visualMousePos directly as it represents the current end point for preview
            Dim lineDeltaX As Single = visualMousePos.X - lastVisualStartPoint.X
            ' Y is negated so that a line toward smaller Y reads 90°. A delta of (0,-10) reads
            ' 90°, and (10,10) gives -45°, shifted to 315°. A cursor exactly on the start
            ' point reads 0°.
            Dim lineDeltaY As Single = visualMousePos.Y - lastVisualStartPoint.Y

            ' Calculate angle with corrected Y-axis, ensuring [0, 360) range
            Dim angleDeg As Double = Math.Atan2(-lineDeltaY, lineDeltaX) * 180.0 / Math.PI
            If angleDeg < 0 Then
                angleDeg += 360
            End If



            ' Format angle as integer
            Dim angleInt As Integer = CInt(angleDeg)
            ' CInt rounds to the nearest integer with ties to even. So 359.6 becomes 360 and
            ' is folded to 0, and 22.5 shows 22.
            If angleInt = 360 Then angleInt = 0 ' Ensure 0 instead of 360

            Return String.Format(Loc.DimAngleDegree, angleInt)
        End If
    End Function
End Module
