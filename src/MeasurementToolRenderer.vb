' Draws measurement mode for a canvas. It covers the rubber-band preview of the measurement being
' placed, every completed measurement, and the snap indicator, in that order, so later layers
' paint over earlier ones. Completed measurements are turned into MeasurementInfo records and
' positioned by GeometryUtils_Measurement.OptimizeAllTextPositions, then dispatched by display
' mode to the horizontal, vertical, aligned or plain renderers. Line work is drawn in world
' coordinates on ctx.G. Label text is drawn after resetting the Graphics transform and mapping
' through ViewManager.WorldToScreen, so its pixel size does not change with zoom. Drag and hover
' state is read from MeasurementMouseHandler_Core and MeasurementTool_Core on every call.
Option Strict On
Option Explicit On
Imports System.Drawing.Drawing2D


Public Module MeasurementToolRenderer

#Region "Constants"
    ''' <summary>
    ''' Font size in points; the text helpers below pass the same 8 to GdiCache.GetFont after the
    ''' transform has been reset to screen pixels.
    ''' </summary>
    Private Const TEXT_FONT_SIZE As Single = 8.0F
    ''' <summary>
    ''' Marker and centre-dot sizes are screen-sized lengths; DrawSnapMarker passes the same values
    ''' through ctx.ToWorld before adding them to world positions.
    ''' </summary>
    Private Const FINE_MARKER_SIZE As Single = 6.0F
    Private Const STANDARD_MARKER_SIZE As Single = 8.0F
    Private Const FINE_CENTER_SIZE As Single = 1.5F
    Private Const STANDARD_CENTER_SIZE As Single = 2.0F
    ''' <summary>
    ''' Alpha 150 of 255 is the translucency applied by WithAlpha to every dotted dimension,
    ''' extension and leader line and to label borders in this module.
    ''' </summary>
    Private Const DIMENSION_LINE_ALPHA As Integer = 150
#End Region

#Region "Public API"
    ''' <summary>
    ''' プレビュー描画用の位置計算済みMeasurementInfoを取得
    ''' </summary>
    ''' <param name="g">Graphics</param>
    ''' <param name="measurement">プレビュー中の計測オブジェクト</param>
    ''' <returns>位置計算済みのMeasurementInfo</returns>
    Public Function GetPositionedMeasurementInfo(g As Graphics, measurement As MeasurementTool_Core.ClickMeasurement) _
    As MeasurementTypes.MeasurementInfo
        ' The optimizer works on lists, so the single info is wrapped in a one-element list and
        ' read back from index 0 after positioning.
        Dim info = ConvertToMeasurementInfo(measurement)
        Dim infoList As List(Of MeasurementTypes.MeasurementInfo) = New List(Of MeasurementTypes.MeasurementInfo) From {
            info
        }
        ' After this call the info carries the computed text position and line endpoints
        ' (ActualTextPosition, Extension/DimensionLine fields, NeedsLeader) that the draw routines
        ' read.
        GeometryUtils_Measurement.OptimizeAllTextPositions(g, infoList)
        Return infoList(0)
    End Function

    Public Sub DrawMeasurementMode(ctx As RenderContext, form As Form1)
        ' The preview is drawn first so finished measurements, and the snap indicator after them,
        ' appear on top of it.
        DrawCurrentMeasurementPreview(ctx, InteractionState.CurrentMouseWorldPosition)
        DrawAllMeasurements(ctx, InteractionState.CurrentMouseWorldPosition)
        DrawMeasurementSnap(ctx, form.DrawingModel)
    End Sub
#End Region

#Region "Preview"
    Private Sub DrawMeasurementSnap(ctx As RenderContext, model As DrawingModel)
        ' The indicator appears only in MeasureSnapMode and only while a snap point exists, so the
        ' plain measure mode never shows it.
        If DrawingStateManager.CurrentMode = DrawingMode.MeasureSnapMode AndAlso InteractionState.SnapPoint.HasValue Then
            SnapRenderer.DrawSnappingIndicator(ctx, InteractionState.SnapPoint)
        End If
    End Sub

    ''' <summary>
    ''' プレビュー描画
    ''' </summary>
    Private Sub DrawCurrentMeasurementPreview(ctx As RenderContext, currentMousePosition As PointF)
        ' The tuple holds (has preview, start point, distance, angle); when Item1 is False there
        ' is no measurement in progress and nothing is drawn.
        Dim previewResult = MeasurementTool_Core.GetCurrentPreview(currentMousePosition)

        If Not previewResult.Item1 Then
            Return
        End If

        Dim startPoint = previewResult.Item2
        Dim distance = previewResult.Item3
        Dim angle = previewResult.Item4

        ' 方向判定と表示モード決定
        Dim orientation As LineOrientation = MeasurementTypes.DetectLineOrientation(startPoint, currentMousePosition)
        Dim currentDisplayMode As MeasurementDisplayMode = MeasurementTypes.SelectDisplayMode(MeasurementKind.Length, orientation)

        ' メインの測定線描画（既存のスタイルをそのまま使用）
        Dim previewPen = GdiCache.GetPen(RenderingConstants.PREVIEW_COLOR, ctx.StandardPenWidth(), DashStyle.Dash)
        ctx.G.DrawLine(previewPen, startPoint, currentMousePosition)

        ' 開始点・終了点マーカー表示
        DrawSnapMarker(ctx, startPoint, RenderingConstants.ERROR_COLOR, True)
        DrawSnapMarker(ctx, currentMousePosition, RenderingConstants.PREVIEW_COLOR, True)

        DrawMeasurementDimensions(ctx, startPoint, currentMousePosition, distance, angle, currentDisplayMode)

    End Sub

    Private Sub DrawMeasurementDimensions(ctx As RenderContext, startPoint As PointF, endPoint As PointF,
                                        distance As Single, angle As Single,
                                        displayMode As MeasurementDisplayMode)
        Dim displayText As String
        Dim color = RenderingConstants.PREVIEW_COLOR

        ' Example with start (10,20) and end (40,60): horizontal mode labels |40-10| = 30,
        ' vertical mode labels |60-20| = 40, and aligned or length-only modes label the distance
        ' value supplied by the core preview.
        Select Case displayMode
            Case MeasurementDisplayMode.HorizontalDimension
                displayText = String.Format(GeoC.MEASUREMENT_HORIZONTAL_FORMAT, Math.Abs(endPoint.X - startPoint.X))
                DrawHorizontalDimension(ctx, startPoint, endPoint, displayText, color)
            Case MeasurementDisplayMode.VerticalDimension
                displayText = String.Format(GeoC.MEASUREMENT_VERTICAL_FORMAT, Math.Abs(endPoint.Y - startPoint.Y))
                DrawVerticalDimension(ctx, startPoint, endPoint, displayText, color)
            Case MeasurementDisplayMode.AlignedDimension
                displayText = String.Format(GeoC.MEASUREMENT_DISTANCE_FORMAT, distance)
                DrawAlignedDimension(ctx, startPoint, endPoint, displayText, color)
            Case Else ' LengthOnlyの場合
                displayText = String.Format(GeoC.MEASUREMENT_DISTANCE_FORMAT, distance)
                ' Length-only mode has no dimension lines; the bold label sits at the segment
                ' midpoint, for example (25,40) for the points above.
                Dim midPoint = New PointF((startPoint.X + endPoint.X) / 2, (startPoint.Y + endPoint.Y) / 2)
                DrawMeasurementText(ctx.G, displayText, midPoint, color, True)
        End Select
    End Sub

    ''' <summary>
    ''' 水平寸法線描画
    ''' </summary>
    Private Sub DrawHorizontalDimension(ctx As RenderContext, startPoint As PointF, endPoint As PointF, displayText As String,
                                            color As Color)
        Dim lineOffset = ctx.DimensionOffset()
        ' The dimension line is placed lineOffset beyond the smaller Y of the two points. For
        ' example, with Y values 50 and 80, offset 10 and gap 2, dimY is 40 and both extension
        ' lines end at 38.
        Dim dimY = Math.Min(startPoint.Y, endPoint.Y) - lineOffset
        Dim extGap = ctx.ExtensionGap()
        Dim dashPen = GdiCache.GetPen(RenderingConstants.WithAlpha(color, 150), ctx.ThinPenWidth(), DashStyle.Dot)

        ' 延長線
        ctx.G.DrawLine(dashPen, startPoint.X, startPoint.Y, startPoint.X, dimY - extGap)
        ' Each extension line runs from its own point, so when the endpoints differ in Y the two
        ' extension lines have different lengths but both stop extGap past the shared dimension
        ' line.
        ctx.G.DrawLine(dashPen, endPoint.X, endPoint.Y, endPoint.X, dimY - extGap)

        ' 寸法線
        ctx.G.DrawLine(dashPen, startPoint.X, dimY, endPoint.X, dimY)

        ' テキスト配置
        Dim textPos = New PointF((startPoint.X + endPoint.X) / 2, dimY - ctx.TextOffset())
        ' The label is pushed a further TextOffset past the dimension line, centred on the
        ' midpoint X.
        DrawMeasurementText(ctx.G, displayText, textPos, color, True)
    End Sub

    ''' <summary>
    ''' 垂直寸法線描画
    ''' </summary>
    Private Sub DrawVerticalDimension(ctx As RenderContext, startPoint As PointF, endPoint As PointF, displayText As String,
                                          color As Color)
        Dim lineOffset = ctx.DimensionOffset()
        ' This mirrors the horizontal case on the other axis. The line sits lineOffset to the
        ' right of the larger X, and the extension lines stop extGap past it.
        Dim dimX = Math.Max(startPoint.X, endPoint.X) + lineOffset
        Dim extGap = ctx.ExtensionGap()
        Dim dashPen = GdiCache.GetPen(RenderingConstants.WithAlpha(color, 150), ctx.ThinPenWidth(), DashStyle.Dot)

        ' 延長線
        ctx.G.DrawLine(dashPen, startPoint.X, startPoint.Y, dimX + extGap, startPoint.Y)
        ctx.G.DrawLine(dashPen, endPoint.X, endPoint.Y, dimX + extGap, endPoint.Y)

        ' 寸法線
        ctx.G.DrawLine(dashPen, dimX, startPoint.Y, dimX, endPoint.Y)

        ' テキスト配置
        Dim textPos = New PointF(dimX + ctx.TextOffset(), (startPoint.Y + endPoint.Y) / 2)
        ' The label sits TextOffset to the right of the vertical dimension line, at the midpoint
        ' Y.
        DrawMeasurementText(ctx.G, displayText, textPos, color, True)
    End Sub

    ''' <summary>
    ''' 平行寸法線描画
    ''' </summary>
    Private Sub DrawAlignedDimension(ctx As RenderContext, startPoint As PointF, endPoint As PointF, displayText As String,
                                         color As Color)
        Dim dx = endPoint.X - startPoint.X
        Dim dy = endPoint.Y - startPoint.Y
        ' The length is needed to normalise the direction before scaling the perpendicular offset.
        Dim length = CSng(Math.Sqrt(dx * dx + dy * dy))

        ' Near-coincident points would divide by about zero, so nothing is drawn, not even the
        ' label, until the points separate.
        If length < 0.001F Then Return

        Dim lineOffset = ctx.DimensionOffset()

        ' 法線ベクトル
        Dim normalX = -dy / length * lineOffset
        Dim normalY = dx / length * lineOffset

        Dim dashPen = GdiCache.GetPen(RenderingConstants.WithAlpha(color, 150), ctx.ThinPenWidth(), DashStyle.Dot)

        ' 延長線
        ctx.G.DrawLine(dashPen, startPoint.X, startPoint.Y, startPoint.X + normalX, startPoint.Y + normalY)
        ctx.G.DrawLine(dashPen, endPoint.X, endPoint.Y, endPoint.X + normalX, endPoint.Y + normalY)

        ' 寸法線
        ctx.G.DrawLine(dashPen, startPoint.X + normalX, startPoint.Y + normalY, endPoint.X + normalX, endPoint.Y + normalY)

        ' テキスト配置
        Dim textPos = New PointF((startPoint.X + endPoint.X) / 2 + normalX, (startPoint.Y + endPoint.Y) / 2 + normalY)
        ' The label is the segment midpoint shifted by the same normal, placing it on the offset
        ' dimension line rather than beyond it.
        DrawMeasurementText(ctx.G, displayText, textPos, color, True)
    End Sub

#End Region

#Region "Measurements"

    ''' <summary>
    ''' 既存の全計測描画
    ''' </summary>
    Private Sub DrawAllMeasurements(ctx As RenderContext, currentMousePosition As PointF)
        ' A nullable holds the single measurement that must be painted last; it stays Nothing when
        ' none is hovered or dragged.
        Dim draggedMeasurement As MeasurementTool_Core.ClickMeasurement? = Nothing

        ' 第1パス: 通常の計測を描画し、ドラッグ中の計測を記録
        For Each measurement In MeasurementTool_Core.VisibleMeasurements
            ' A hovered measurement, or the one whose Id matches the active drag, is held back
            ' from the first pass. If several match, the last one seen is kept.
            If measurement.IsHovered OrElse (MeasurementMouseHandler_Core.IsDragging AndAlso MeasurementMouseHandler_Core.DraggedMeasurementId.HasValue AndAlso measurement.Id = MeasurementMouseHandler_Core.DraggedMeasurementId.Value) Then
                draggedMeasurement = measurement
            Else
                DrawNormalMeasurement(ctx, measurement, currentMousePosition)
            End If
        Next

        ' 第2パス: ドラッグ中の計測を最前面に描画
        If draggedMeasurement.HasValue Then
            ' Drawing the held measurement after the loop makes it overlap all the others.
            DrawNormalMeasurement(ctx, draggedMeasurement.Value, currentMousePosition)
        End If
    End Sub
    ''' <summary>
    ''' This call positions the label and picks the renderer for one completed measurement. The
    ''' measurement being dragged also gets its leader decision recomputed.
    ''' </summary>
    Private Sub DrawNormalMeasurement(ctx As RenderContext, measurement As MeasurementTool_Core.ClickMeasurement, currentMousePosition As PointF)
        Dim measurementInfo As MeasurementTypes.MeasurementInfo

        ' ドラッグ中の計測の場合、カスタム位置を考慮する必要がある
        If MeasurementMouseHandler_Core.IsDragging AndAlso MeasurementMouseHandler_Core.DraggedMeasurementId.HasValue AndAlso
           measurement.Id = MeasurementMouseHandler_Core.DraggedMeasurementId.Value Then

            ' まずラベル端点のカスタム位置を考慮して計算
            measurementInfo = GetPositionedMeasurementInfo(ctx.G, measurement)
            Dim midPoint = New PointF((measurement.StartPoint.X + measurement.EndPoint.X) / 2, (measurement.StartPoint.Y + measurement.EndPoint.Y) / 2)

            ' 指示線の必要性を判定
            ' 寸法型の場合は常に指示線不要と設定
            If GeometryUtils_Core.Distance(midPoint, measurementInfo.ActualTextPosition) > ctx.ToWorld(30.000002F) AndAlso
               measurement.DisplayMode <> MeasurementDisplayMode.HorizontalDimension AndAlso
               measurement.DisplayMode <> MeasurementDisplayMode.VerticalDimension AndAlso
               measurement.DisplayMode <> MeasurementDisplayMode.AlignedDimension Then
                ' 長さ型などの場合は指示線必要
                measurementInfo.NeedsLeader = True
                ' The leader reuses the ExtensionLine1 fields, running from the midpoint to the
                ' label, which is what DrawLeaderLine reads.
                measurementInfo.ExtensionLine1Start = midPoint
                measurementInfo.ExtensionLine1End = measurementInfo.ActualTextPosition
            Else
                ' 寸法型または十分近い場合は指示線不要
                measurementInfo.NeedsLeader = False
            End If
        Else
            ' When the measurement is not being dragged, the NeedsLeader value and line endpoints
            ' set by the optimizer are used as they are.
            measurementInfo = GetPositionedMeasurementInfo(ctx.G, measurement)
        End If

        ' 描画
        Select Case measurementInfo.DisplayMode
            Case MeasurementDisplayMode.HorizontalDimension
                DrawHorizontalMeasurement(ctx, measurementInfo, measurement)
            Case MeasurementDisplayMode.VerticalDimension
                DrawVerticalMeasurement(ctx, measurementInfo, measurement)
            Case MeasurementDisplayMode.AlignedDimension
                DrawAlignedMeasurement(ctx, measurementInfo, measurement)
            Case Else
                DrawDefaultMeasurement(ctx, measurementInfo, measurement)
        End Select
    End Sub

#End Region

#Region "Measurements_Hor/Ver"

    '====================================
    Private Sub DrawHorizontalMeasurement(ctx As RenderContext, measurementInfo As MeasurementTypes.MeasurementInfo, measurement As MeasurementTool_Core.ClickMeasurement)
        Dim color = GetMeasurementColor(measurement)
        ' Completed dimensions use the fine width in solid lines, unlike the dotted translucent
        ' lines of the preview.
        Dim pen = GdiCache.GetPen(color, ctx.FinePenWidth())
        ' When ShowExtensionLines is False only the label, and a leader if needed, is drawn.
        If measurementInfo.ShowExtensionLines Then
            ' 延長線と寸法線
            ctx.G.DrawLine(pen, measurementInfo.ExtensionLine1Start, measurementInfo.ExtensionLine1End)
            ctx.G.DrawLine(pen, measurementInfo.ExtensionLine2Start, measurementInfo.ExtensionLine2End)
            ctx.G.DrawLine(pen, measurementInfo.DimensionLineStart, measurementInfo.DimensionLineEnd)

            ' 矢印（横寸法用）
            DrawCustomArrows(ctx, measurementInfo.DimensionLineStart, measurementInfo.DimensionLineEnd, color, ctx.FinePenWidth(), True)
        End If
        ' The label uses regular weight at the optimizer's position; the preview uses bold.
        DrawMeasurementText(ctx.G, measurementInfo.Text, measurementInfo.ActualTextPosition, color)

        ' 指示線描画
        If measurementInfo.NeedsLeader Then
            DrawLeaderLine(ctx, measurementInfo, color)
        End If
    End Sub
    Private Sub DrawVerticalMeasurement(ctx As RenderContext, measurementInfo As MeasurementTypes.MeasurementInfo, measurement As MeasurementTool_Core.ClickMeasurement)
        Dim color = GetMeasurementColor(measurement)
        Dim pen = GdiCache.GetPen(color, ctx.FinePenWidth())
        If measurementInfo.ShowExtensionLines Then
            ' 垂直寸法線
            ctx.G.DrawLine(pen, measurementInfo.ExtensionLine1Start, measurementInfo.ExtensionLine1End)
            ctx.G.DrawLine(pen, measurementInfo.ExtensionLine2Start, measurementInfo.ExtensionLine2End)
            ctx.G.DrawLine(pen, measurementInfo.DimensionLineStart, measurementInfo.DimensionLineEnd)

            ' 矢印（縦寸法用）
            DrawCustomArrows(ctx, measurementInfo.DimensionLineStart, measurementInfo.DimensionLineEnd, color, ctx.FinePenWidth(), False)
        End If
        DrawMeasurementText(ctx.G, measurementInfo.Text, measurementInfo.ActualTextPosition, color)

        ' 指示線描画
        If measurementInfo.NeedsLeader Then
            DrawLeaderLine(ctx, measurementInfo, color)
        End If
    End Sub


    Private Sub DrawAlignedMeasurement(ctx As RenderContext, measurementInfo As MeasurementTypes.MeasurementInfo, measurement As MeasurementTool_Core.ClickMeasurement)
        Dim color = GetMeasurementColor(measurement)
        Dim pen = GdiCache.GetPen(color, ctx.FinePenWidth())
        If measurementInfo.ShowExtensionLines Then
            ' 平行寸法線
            ctx.G.DrawLine(pen, measurementInfo.ExtensionLine1Start, measurementInfo.ExtensionLine1End)
            ctx.G.DrawLine(pen, measurementInfo.ExtensionLine2Start, measurementInfo.ExtensionLine2End)
            ctx.G.DrawLine(pen, measurementInfo.DimensionLineStart, measurementInfo.DimensionLineEnd)

            ' 矢印（平行寸法用）
            DrawCustomArrows(ctx, measurementInfo.DimensionLineStart, measurementInfo.DimensionLineEnd, color, ctx.FinePenWidth())
        End If
        ' テキスト描画（寸法線の角度で回転）
        DrawMeasurementTextAtPosition(ctx.G, measurementInfo.Text, measurementInfo.ActualTextPosition, measurementInfo.OrientationAngle,
                            color)

        ' 指示線描画
        If measurementInfo.NeedsLeader Then
            DrawLeaderLine(ctx, measurementInfo, color)
        End If
    End Sub


#End Region

#Region "Measurements_Default"
    Private Sub DrawDefaultMeasurement(ctx As RenderContext, measurementInfo As MeasurementTypes.MeasurementInfo, measurement As MeasurementTool_Core.ClickMeasurement)
        Dim color = GetMeasurementColor(measurement)

        '端点（クロスマーク）表示
        DrawSnapMarker(ctx, measurement.StartPoint, color)
        DrawSnapMarker(ctx, measurement.EndPoint, color)

        ' 測定線本体
        Dim pen = GdiCache.GetPen(color, ctx.StandardPenWidth())
        ctx.G.DrawLine(pen, measurement.StartPoint, measurement.EndPoint)

        ' テキスト描画
        Dim displayText = String.Format(GeoC.MEASUREMENT_DISTANCE_FORMAT, measurement.Distance) & Environment.NewLine &
                          String.Format(GeoC.MEASUREMENT_DELTA_FORMAT, Math.Abs(measurement.DeltaX), Math.Abs(measurement.DeltaY))
        ' Only the position comes from the optimizer; the two-line text is measured and boxed as a
        ' whole by DrawMeasurementText.
        DrawMeasurementText(ctx.G, displayText, measurementInfo.ActualTextPosition, color)

        ' 指示線描画
        If measurementInfo.NeedsLeader Then
            DrawLeaderLine(ctx, measurementInfo, color)
        End If
    End Sub

#End Region

#Region "Draw_Common"

    ''' <summary>
    ''' カスタム矢印描画（横寸法・縦寸法用）
    ''' </summary>
    Private Sub DrawCustomArrows(ctx As RenderContext, startPoint As PointF, endPoint As PointF, color As Color,
                                 penWidth As Single, isHorizontal As Boolean)
        ' Each arrowhead is a filled triangle with its tip on the line end, length arrowSize and
        ' base width arrowSize.
        Dim arrowSize = ctx.ArrowSize()
        Dim brush = GdiCache.GetBrush(color)

        If isHorizontal Then
            ' 左右向きの矢印
            Dim startArrow = New PointF() {startPoint,
                                           New PointF(startPoint.X + arrowSize, startPoint.Y - arrowSize / 2),
                                           New PointF(startPoint.X + arrowSize, startPoint.Y + arrowSize / 2)}
            ctx.G.FillPolygon(brush, startArrow)
            Dim endArrow = New PointF() {endPoint,
                                         New PointF(endPoint.X - arrowSize, endPoint.Y - arrowSize / 2),
                                         New PointF(endPoint.X - arrowSize, endPoint.Y + arrowSize / 2)}
            ctx.G.FillPolygon(brush, endArrow)
        Else
            ' 上下向きの矢印
            Dim startArrow = New PointF() {startPoint,
                                           New PointF(startPoint.X - arrowSize / 2, startPoint.Y + arrowSize),
                                           New PointF(startPoint.X + arrowSize / 2, startPoint.Y + arrowSize)}
            ctx.G.FillPolygon(brush, startArrow)
            Dim endArrow = New PointF() {endPoint,
                                         New PointF(endPoint.X - arrowSize / 2, endPoint.Y - arrowSize),
                                         New PointF(endPoint.X + arrowSize / 2, endPoint.Y - arrowSize)}
            ctx.G.FillPolygon(brush, endArrow)
        End If
    End Sub

    ''' <summary>
    ''' カスタム矢印描画（平行寸法用）
    ''' </summary>
    Private Sub DrawCustomArrows(ctx As RenderContext, startPoint As PointF, endPoint As PointF, color As Color,
                                 penWidth As Single)
        Dim arrowSize = ctx.ArrowSize()
        Dim dx = endPoint.X - startPoint.X
        Dim dy = endPoint.Y - startPoint.Y
        ' Math.Sqrt returns Double, so the direction math runs in Double and each vertex is
        ' converted back with CSng.
        Dim length = Math.Sqrt(dx * dx + dy * dy)

        ' A zero-length line has no direction; without this guard the division below would give
        ' NaN vertices.
        If length < 0.001F Then Return

        ' 単位方向ベクトル
        Dim dirX = dx / length
        Dim dirY = dy / length
        Dim brush = GdiCache.GetBrush(color)

        ' 矢印の幅方向のオフセット
        Dim perpX = -dirY * arrowSize / 2
        Dim perpY = dirX * arrowSize / 2

        Dim startArrow = New PointF() {startPoint,
                                       New PointF(CSng(startPoint.X + dirX * arrowSize + perpX), CSng(startPoint.Y + dirY * arrowSize + perpY)),
                                       New PointF(CSng(startPoint.X + dirX * arrowSize - perpX), CSng(startPoint.Y + dirY * arrowSize - perpY))}
        ctx.G.FillPolygon(brush, startArrow)

        ' The end head steps back against the direction, so both heads point outward along the
        ' line whatever its angle.
        Dim endArrow = New PointF() {endPoint,
                                     New PointF(CSng(endPoint.X - dirX * arrowSize + perpX), CSng(endPoint.Y - dirY * arrowSize + perpY)),
                                     New PointF(CSng(endPoint.X - dirX * arrowSize - perpX), CSng(endPoint.Y - dirY * arrowSize - perpY))}
        ctx.G.FillPolygon(brush, endArrow)
    End Sub

    ''' <summary>
    ''' 指示線描画
    ''' </summary>
    Private Sub DrawLeaderLine(ctx As RenderContext, measurementInfo As MeasurementTypes.MeasurementInfo, color As Color)
        Dim pen = GdiCache.GetPen(RenderingConstants.WithAlpha(color, 150), ctx.ThinPenWidth(), DashStyle.Dot)

        ' 指示線1本のみを描画
        If Not measurementInfo.ExtensionLine1Start.IsEmpty AndAlso Not measurementInfo.ExtensionLine1End.IsEmpty Then
            ctx.G.DrawLine(pen, measurementInfo.ExtensionLine1Start, measurementInfo.ExtensionLine1End)
        End If
    End Sub

    Private Sub DrawMeasurementText(g As Graphics, text As String, worldPosition As PointF, color As Color, Optional bold As Boolean = False)
        Dim textStyle As FontStyle = If(bold, FontStyle.Bold, FontStyle.Regular)

        ' Graphics.Transform returns a copy of the matrix, so it is saved here, restored in
        ' Finally even if drawing throws, and then disposed.
        Dim originalTransform = g.Transform
        Try
            ' With the identity transform, the font size and box are in screen pixels and do not
            ' scale with zoom; world positions must therefore be mapped with WorldToScreen first.
            g.ResetTransform()
            Dim screenPos = ViewManager.WorldToScreen(worldPosition)

            ' 英数字専用フォントを使用
            Dim font = GdiCache.GetFont(MeasurementTool_Core.FONT_NAME, 8.0F, textStyle)

            Dim textBrush = GdiCache.GetBrush(color)
            Dim backgroundBrush = GdiCache.GetBrush(RenderingConstants.TEXT_BACKGROUND)

            ' 背景描画
            Dim textSize = g.MeasureString(text, font)
            Dim backgroundRect = New RectangleF(screenPos.X - textSize.Width / 2, screenPos.Y - textSize.Height / 2,
                                              textSize.Width, textSize.Height)
            g.FillRectangle(backgroundBrush, backgroundRect)
            ' The border is a 1-pixel translucent outline in the label colour, drawn over the
            ' fill.
            Dim borderPen = GdiCache.GetPen(RenderingConstants.WithAlpha(color, 150), 1.0F)
            g.DrawRectangle(borderPen, backgroundRect.X, backgroundRect.Y, backgroundRect.Width, backgroundRect.Height)

            ' テキスト描画
            Using format = New StringFormat()
                format.Alignment = StringAlignment.Center
                format.LineAlignment = StringAlignment.Center
                ' Center/Center alignment makes screenPos the centre of the text block, including
                ' multi-line labels.
                g.DrawString(text, font, textBrush, screenPos.X, screenPos.Y, format)
            End Using
        Finally
            g.Transform = originalTransform
            originalTransform.Dispose()
        End Try
    End Sub

    Private Sub DrawMeasurementTextAtPosition(g As Graphics, text As String, worldPosition As PointF, angle As Single,
                                              color As Color)
        ' As in DrawMeasurementText, the world transform is saved, replaced by identity for
        ' screen-space text, and restored in Finally.
        Dim originalTransform = g.Transform
        Try
            g.ResetTransform()
            Dim screenPos = ViewManager.WorldToScreen(worldPosition)

            Dim font = GdiCache.GetFont(MeasurementTool_Core.FONT_NAME, 8.0F, FontStyle.Regular)
            Dim textBrush = GdiCache.GetBrush(color)

            ' 変換状態を保存
            Dim savedState = g.Save()

            ' 指定位置に原点を設定
            g.TranslateTransform(screenPos.X, screenPos.Y)

            ' 必要な角度で回転
            g.RotateTransform(angle)

            ' 回転した座標系の原点にテキストを描画
            Using format = New StringFormat()
                format.Alignment = StringAlignment.Center
                format.LineAlignment = StringAlignment.Center
                ' Drawing at PointF.Empty with centred alignment places the text centre at the
                ' translated origin.
                g.DrawString(text, font, textBrush, PointF.Empty, format)
            End Using

            ' 変換状態を復元
            g.Restore(savedState)
        Finally
            g.Transform = originalTransform
            originalTransform.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' クロスマーク描画
    ''' </summary>
    Private Sub DrawSnapMarker(ctx As RenderContext, worldPosition As PointF, color As Color, Optional isFineMarker As Boolean = False)
        ' ctx.ToWorld turns the screen marker size into world units, and halving gives the arm
        ' length, so the whole cross spans 6 (fine) or 8 (standard) before conversion.
        Dim size = ctx.ToWorld(If(isFineMarker, 6.0F, 8.0F)) / 2
        Dim penWidth = If(isFineMarker, ctx.FinePenWidth(), ctx.StandardPenWidth())
        Dim pen = GdiCache.GetPen(color, penWidth)

        ' クロス部分
        ctx.G.DrawLine(pen, New PointF(worldPosition.X - size, worldPosition.Y),
                       New PointF(worldPosition.X + size, worldPosition.Y))
        ctx.G.DrawLine(pen, New PointF(worldPosition.X, worldPosition.Y - size),
                       New PointF(worldPosition.X, worldPosition.Y + size))

        ' 中心点
        Dim centerBrush = GdiCache.GetBrush(color)
        ' The centre dot is a filled circle of diameter ToWorld(1.5) or ToWorld(2), offset by half
        ' its size so it is centred on the point.
        Dim centerSize = ctx.ToWorld(If(isFineMarker, 1.5F, 2.0F))
        ctx.G.FillEllipse(centerBrush, worldPosition.X - centerSize / 2, worldPosition.Y - centerSize / 2,
                          centerSize,
                          centerSize)
    End Sub
#End Region

#Region "Support"

    ''' <summary>
    ''' Get display color
    ''' </summary>
    Private Function GetMeasurementColor(measurement As MeasurementTool_Core.ClickMeasurement) As Color
        ' Priority is drag first, then hover, then palette, so a dragged measurement that is also
        ' hovered shows PREVIEW_COLOR.
        If MeasurementMouseHandler_Core.IsDragging AndAlso MeasurementMouseHandler_Core.DraggedMeasurementId.HasValue AndAlso
           measurement.Id = MeasurementMouseHandler_Core.DraggedMeasurementId.Value Then
            Return RenderingConstants.PREVIEW_COLOR
        ElseIf measurement.IsHovered Then
            Return RenderingConstants.MOVABLE_COLOR
        Else
            ' フォールバック：作成時刻をハッシュして色を割り当て（静的カウンタを避ける）
            Dim idx = CInt((measurement.CreatedTime.Ticks Mod RenderingConstants.MEASUREMENT_PALETTE.Length))
            Return RenderingConstants.GetMeasurementColor(idx)
        End If
    End Function

    '====ConvertToMeasurementInfo
    Private Function ConvertToMeasurementInfo(measurement As MeasurementTool_Core.ClickMeasurement) _
    As MeasurementTypes.MeasurementInfo

        ' Every measurement is created as MeasurementKind.Length with the measurement's stored
        ' DisplayText.
        Dim info = MeasurementTypes.CreateMeasurementInfo(
        measurement.StartPoint,
        measurement.EndPoint,
        MeasurementKind.Length, ' 計測は長さのみ
        measurement.DisplayText,
        0)

        ' 計測固有の設定を明示的に設定
        info.DisplayMode = measurement.DisplayMode
        info.CustomPosition = measurement.CustomLabelPosition
        Return info
    End Function

    ''' <summary>
    ''' 1つのMeasurementInfoの位置を計算
    ''' </summary>
    ''' <param name="g">Graphics</param>
    ''' <param name="info">位置計算対象</param>
    Private Function CalculateSingleMeasurementPosition(g As Graphics, info As MeasurementTypes.MeasurementInfo) _
    As MeasurementTypes.MeasurementInfo
        ' This uses the same wrap-optimize-unwrap sequence as GetPositionedMeasurementInfo, but
        ' starts from an existing info instead of a measurement.
        Dim infoList As List(Of MeasurementTypes.MeasurementInfo) = New List(Of MeasurementTypes.MeasurementInfo) From {
            info
        }
        GeometryUtils_Measurement.OptimizeAllTextPositions(g, infoList)
        Return infoList(0)
    End Function

#End Region

End Module
