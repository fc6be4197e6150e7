Imports System.Drawing.Drawing2D

''' <summary>
''' Handles measurement label creation and custom text display.
''' </summary>
Friend Module MeasurementLabelHelper

    ' Label constants
    Private Const ARROW_LENGTH As Single = 8.0F
    ''' <summary>
    ''' Alpha runs from 0 to 255; 160 keeps extension and dimension lines partly see-through behind
    ''' the geometry.
    ''' </summary>
    Private Const EXTENSION_ALPHA As Integer = 160
    Private Const LEADER_ALPHA As Integer = 150

    ''' <summary>
    ''' Draws measurement extension lines, dimension lines, arrows, and leader lines.
    ''' </summary>
    Public Sub DrawMeasurementGeometry(ctx As RenderContext, measurements As List(Of MeasurementTypes.MeasurementInfo))

        ' When level of detail rules out measurements, nothing is drawn at all: no lines, leaders
        ' or labels.
        If Not LevelOfDetail.ShouldRenderMeasurements() Then Return

        For Each m In measurements
            If ShouldRenderExtensions(m) Then
                DrawExtensionLines(ctx, m)
            End If

            If ShouldRenderLeader(m) Then
                DrawLeader(ctx, m)
            End If

            ' Draw text
            If LevelOfDetail.ShouldRenderText(8.0F) Then
                ' Text is drawn last for each measurement, so its filled box covers the leader end
                ' that meets the label centre.
                DrawMeasurementText(ctx.G, m.Text, m.ActualTextPosition, m.Color)
            End If
        Next

    End Sub

    Private Function ShouldRenderExtensions(measurementType As MeasurementDisplayMode) As Boolean
        Return measurementType = MeasurementDisplayMode.HorizontalDimension OrElse
           measurementType = MeasurementDisplayMode.VerticalDimension OrElse
           measurementType = MeasurementDisplayMode.AlignedDimension
    End Function

    Private Function ShouldRenderExtensions(m As MeasurementTypes.MeasurementInfo) As Boolean
        Select Case m.ExtensionLines
            Case ExtensionLinesMode.Show : Return True
            Case ExtensionLinesMode.Hide : Return False
            Case Else ' SmartAuto
                ' In automatic mode, horizontal, vertical and aligned dimensions always get
                ' extension lines; other modes follow the measurement's own ShowExtensionLines
                ' flag.
                If ShouldRenderExtensions(m.DisplayMode) Then Return True
                Return m.ShowExtensionLines
        End Select
    End Function

    Private Function ShouldRenderLeader(m As MeasurementTypes.MeasurementInfo) As Boolean
        Select Case m.Leader
            Case LeaderMode.Always : Return True
            Case LeaderMode.Never : Return False
            Case Else ' Auto
                ' Auto mode leaves the decision to the measurement's NeedsLeader flag.
                Return m.NeedsLeader
        End Select
    End Function

    ''' <summary>
    ''' Draws extension lines (both lines + dimension line for horizontal/vertical).
    ''' </summary>
    Private Sub DrawExtensionLines(ctx As RenderContext, m As MeasurementTypes.MeasurementInfo)
        ' Extension pen - semi-transparent
        Dim extPen = GdiCache.GetPen(RenderingConstants.WithAlpha(m.Color, EXTENSION_ALPHA), ctx.FinePenWidth())

        ' Draw both extension lines
        If Not m.ExtensionLine1Start.IsEmpty AndAlso Not m.ExtensionLine1End.IsEmpty Then
            ctx.G.DrawLine(extPen, m.ExtensionLine1Start, m.ExtensionLine1End)
        End If

        ' PointF.IsEmpty is true only at exactly (0,0), so an endpoint lying on the origin counts
        ' as unset and its line is skipped.
        If Not m.ExtensionLine2Start.IsEmpty AndAlso Not m.ExtensionLine2End.IsEmpty Then
            ctx.G.DrawLine(extPen, m.ExtensionLine2Start, m.ExtensionLine2End)
        End If

        ' For dimension lines (horizontal/vertical), draw dimension line with arrows
        If Not m.DimensionLineStart.IsEmpty AndAlso Not m.DimensionLineEnd.IsEmpty Then
            ' Arrows are drawn only together with a dimension line, never for extension lines
            ' alone.
            ctx.G.DrawLine(extPen, m.DimensionLineStart, m.DimensionLineEnd)
            ' Draw arrows at dimension line ends
            DrawDimensionArrows(ctx, m.DimensionLineStart, m.DimensionLineEnd, m.Color)
        End If
    End Sub

    ''' <summary>
    ''' Draws arrows at the ends of a dimension line.
    ''' </summary>
    Private Sub DrawDimensionArrows(ctx As RenderContext, pt1 As PointF, pt2 As PointF, color As Color)
        Dim arrowLength As Single = ctx.ArrowSize()

        ' Calculate arrow direction
        Dim dx = pt2.X - pt1.X
        Dim dy = pt2.Y - pt1.Y
        Dim length = Math.Sqrt(dx * dx + dy * dy)

        ' This guard stops a zero-length line from dividing by zero below, which would put NaN
        ' coordinates into the arrow polygons.
        If length < 0.001F Then Return

        Dim ux = dx / length
        Dim uy = dy / length

        ' Draw arrowhead at pt1 (pointing toward pt2)
        Dim perpX = -uy * arrowLength / 2
        ' The half-width is perpendicular to the line. For pt1 (0,0), pt2 (10,0) and an arrow size
        ' of 8: ux=1, uy=0, perp=(0,4), so the first head is (0,0),(8,4),(8,-4).
        Dim perpY = ux * arrowLength / 2

        Dim color2 = GdiCache.GetBrush(color)
        Dim arrowHead1() As PointF = {
            pt1,
            New PointF(CSng(pt1.X + ux * arrowLength + perpX), CSng(pt1.Y + uy * arrowLength + perpY)),
            New PointF(CSng(pt1.X + ux * arrowLength - perpX), CSng(pt1.Y + uy * arrowLength - perpY))
        }
        ctx.G.FillPolygon(color2, arrowHead1)

        ' Arrowhead at pt2 (pointing back toward pt1)
        Dim arrowHead2() As PointF = {
            pt2,
            New PointF(CSng(pt2.X - ux * arrowLength + perpX), CSng(pt2.Y - uy * arrowLength + perpY)),
            New PointF(CSng(pt2.X - ux * arrowLength - perpX), CSng(pt2.Y - uy * arrowLength - perpY))
        }
        ' The second head mirrors the first. Its tip is on pt2 and its base lies arrowLength back
        ' toward pt1.
        ctx.G.FillPolygon(color2, arrowHead2)

    End Sub

    ''' <summary>
    ''' Draws leader line from geometry point to text.
    ''' </summary>
    Private Sub DrawLeader(ctx As RenderContext, m As MeasurementTypes.MeasurementInfo)
        ' Use existing point-based calculation for all measurement types.
        ' Edge offsets are now applied in the model (AngleCalculator), so no adjustment needed.
        Dim leaderFrom As PointF
        If MeasurementKindHelper.IsCornerMeasurement(m.MeasurementType) Then
            ' Corner measurements anchor the leader at the angle vertex, and all others anchor it
            ' at the segment midpoint. For a segment (0,0)-(10,4) that midpoint is (5,2).
            leaderFrom = m.AngleVertex
        Else
            leaderFrom = New PointF(
                (m.SegmentStart.X + m.SegmentEnd.X) / 2,
                (m.SegmentStart.Y + m.SegmentEnd.Y) / 2
            )
        End If
        ' Calculate line weights
        Dim LeadWeight = ctx.ToWorld(0.8F)
        ' Leader pen (dotted, semi-transparent)
        Dim leaderPen = GdiCache.GetPen(RenderingConstants.WithAlpha(m.Color, LEADER_ALPHA), LeadWeight, DashStyle.Dot)
        ctx.G.DrawLine(leaderPen, leaderFrom, m.ActualTextPosition)

        ' Draw dot at start (from start, not vertex, for edge measurements)
        Dim dotSize = ctx.DotSize()
        Dim color2 = GdiCache.GetBrush(m.Color)
        ' The dot is filled after the line so it covers the leader's start, and it is offset by
        ' half its size so it is centred on leaderFrom.
        ctx.G.FillEllipse(color2, leaderFrom.X - dotSize / 2, leaderFrom.Y - dotSize / 2,
                      dotSize, dotSize)
    End Sub

    ''' <summary>
    ''' DUMB PRIMITIVE: Draws text with background and outline at an already-decided position.
    ''' NO LOGIC - Just draws what it's told.
    ''' </summary>
    ''' <param name="g">Graphics context (will be reset to screen space)</param>
    ''' <param name="text">Text to display</param>
    ''' <param name="worldPos">World position of the text center (already decided)</param>
    ''' <param name="color">Text color</param>
    ''' <remarks>
    ''' Temporarily removes world transform for accurate text positioning.
    ''' </remarks>
    Private Sub DrawMeasurementText(g As Graphics, text As String, worldPos As PointF, color As Color)

        ' Save current transform and reset to screen space
        Dim savedTransform = g.Transform

        ' The identity transform lets the 8pt font and the box be measured and drawn in screen
        ' pixels, so labels keep one size at any zoom. Finally puts back the world transform even
        ' if drawing throws.
        Try
            ' Reset to identity matrix (screen space)
            g.ResetTransform()
            ' Convert world position to screen coordinates
            Dim screenPos As Point = ViewManager.WorldToScreen(worldPos)
            ' Use clean, normal font style (no bold/italic)
            Dim font As Font = GdiCache.GetFont("Segoe UI", 8.0F, FontStyle.Regular)
            Dim blackBrush2 = GdiCache.GetBrush(color)
            Dim BackBrush = GdiCache.GetBrush(RenderingConstants.TEXT_BACKGROUND)

            Dim OutlinePen = GdiCache.GetPen(RenderingConstants.TEXT_OUTLINE, 0.5F)
            ' Measure text and create background
            Dim textSize = g.MeasureString(text, font)
            ' The box is centred on screenPos. With text 40x14 at (100,50) it spans (80,43) to
            ' (120,57).
            Dim bgRect = New RectangleF(
                screenPos.X - textSize.Width / 2,
                screenPos.Y - textSize.Height / 2,
                textSize.Width,
                textSize.Height
            )


            g.FillRectangle(BackBrush, bgRect)

            g.DrawRectangle(OutlinePen, bgRect.X, bgRect.Y, bgRect.Width, bgRect.Height)


            ' Draw text centered at screen position
            Using sf As New StringFormat()
                sf.Alignment = StringAlignment.Center
                sf.LineAlignment = StringAlignment.Center
                ' Centre alignment puts the text middle on screenPos, matching the box above.
                g.DrawString(text, font, blackBrush2, screenPos.X, screenPos.Y, sf)
            End Using

        Finally
            ' **CRITICAL: Restore transform so next measurement draws correctly**
            g.Transform = savedTransform
            savedTransform.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Draws measurement text at a world position with rotation and background.
    ''' Temporarily resets to screen space and restores the transform afterwards.
    ''' </summary>
    Friend Sub DrawMeasurementText(g As Graphics, text As String, worldPos As PointF,
                                   rotation As Single, color As Color)

        ' Save current transform and reset to screen space
        Dim savedTransform = g.Transform

        Try
            g.ResetTransform()
            ' Convert world position to screen coordinates
            Dim screenPos As Point = ViewManager.WorldToScreen(worldPos)
            Dim font As Font = GdiCache.GetFont("Segoe UI", 8.0F, FontStyle.Regular)
            Dim blackBrush2 = GdiCache.GetBrush(color)
            Dim BackBrush = GdiCache.GetBrush(RenderingConstants.TEXT_BACKGROUND)
            Dim OutlinePen = GdiCache.GetPen(RenderingConstants.TEXT_OUTLINE, 0.5F)
            Dim textSize = g.MeasureString(text, font)

            ' Translate to text center, apply rotation
            g.TranslateTransform(screenPos.X, screenPos.Y)
            ' Translating first and then rotating turns the label about its own centre.
            ' RotateTransform takes degrees.
            g.RotateTransform(rotation)

            ' Draw background and outline centered at translated origin
            Dim bgRect = New RectangleF(
                -textSize.Width / 2,
                -textSize.Height / 2,
                textSize.Width,
                textSize.Height
            )
            ' The box is built around the origin, so after the translate and rotate it turns
            ' together with the text.
            g.FillRectangle(BackBrush, bgRect)
            g.DrawRectangle(OutlinePen, bgRect.X, bgRect.Y, bgRect.Width, bgRect.Height)

            ' Draw text at origin
            Using sf As New StringFormat()
                sf.Alignment = StringAlignment.Center
                sf.LineAlignment = StringAlignment.Center
                g.DrawString(text, font, blackBrush2, 0, 0, sf)
            End Using

        Finally
            ' Restore transform so next measurement draws correctly
            g.Transform = savedTransform
            savedTransform.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Legacy overload - the flag is ignored.
    ''' </summary>
    Friend Sub DrawMeasurementText(g As Graphics, text As String, worldPos As PointF, color As Color, isDragging As Boolean)
        ' isDragging is not passed on, so dragged labels draw exactly like others.
        DrawMeasurementText(g, text, worldPos, color)
    End Sub

End Module
