' Places measurement labels so they avoid each other, and computes the dimension, extension and
' leader geometry that goes with each placement. OptimizeAllTextPositions is the entry point. It
' resets the module's occupied-rectangle list, reads the zoom factor, and then runs
' OptimizeTextPosition on corner measurements before bridge measurements, so corner labels claim
' space first. OptimizeTextPosition measures the text and sends it to a per-mode placer; if the
' result collides, it searches ring-shaped candidate spots, and it records the padded bounds it
' settles on. UpdateMeasurementForTextPosition stands apart: it picks a horizontal, vertical or
' aligned dimension from where a given text position lies relative to the segment.
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Linq
Imports LineBendDrawer.MeasurementTypes

Friend Module GeometryUtils_Measurement
    ''' <summary>
    ''' Padded bounds of every label placed so far in the current pass. IntersectsOccupiedArea tests
    ''' against this list and OptimizeTextPosition appends to it, so each label avoids only the
    ''' labels placed before it. It is cleared at the start of OptimizeAllTextPositions and
    ''' otherwise kept between calls.
    ''' </summary>
    Private occupiedAreas As New List(Of RectangleF)()

    ''' <summary>
    ''' Zoom factor cached once per pass. Fixed offsets are divided by it, so at zoom 2 the 25
    ''' offset becomes 12.5 and the 4 padding becomes 2. It starts at 1 and is refreshed from
    ''' ViewManager on each pass.
    ''' </summary>
    Private zoomFactor As Single = 1.0F

    ''' <summary>
    ''' Optimizes all measurement text positions to avoid overlap.
    ''' </summary>
    ''' <param name="g">Graphics object for measuring text.</param>
    ''' <param name="measurements">List of measurements to optimize.</param>
    Public Sub OptimizeAllTextPositions(g As Graphics, measurements As List(Of MeasurementInfo))
        ' Clear occupied areas list
        occupiedAreas.Clear()
        ' Read before any placement because the helpers below scale their offsets by this value.
        zoomFactor = ViewManager.GetZoomFactor()

        ' Measurements are split by kind so that all corner labels are placed, and their bounds
        ' recorded, before any bridge label looks for free space.
        Dim cornerMeasurements As New List(Of MeasurementInfo)
        Dim bridgeMeasurements As New List(Of MeasurementInfo)

        For Each info In measurements
            If MeasurementKindHelper.IsCornerMeasurement(info.MeasurementType) Then
                cornerMeasurements.Add(info)
            Else
                bridgeMeasurements.Add(info)
            End If
        Next

        ' Each entry is replaced with its placed copy. Order within each group is kept, so earlier
        ' items win contested space.
        For i As Integer = 0 To cornerMeasurements.Count - 1
            Dim optimizedInfo = OptimizeTextPosition(g, cornerMeasurements(i))
            cornerMeasurements(i) = optimizedInfo
        Next

        For i As Integer = 0 To bridgeMeasurements.Count - 1
            Dim optimizedInfo = OptimizeTextPosition(g, bridgeMeasurements(i))
            bridgeMeasurements(i) = optimizedInfo
        Next

        ' The caller's list is rebuilt in place with corners first and then bridges, so the output
        ' order differs from the input order when the two kinds were interleaved.
        measurements.Clear()
        measurements.AddRange(cornerMeasurements)
        measurements.AddRange(bridgeMeasurements)
    End Sub

    ''' <summary>
    ''' Rebuilds a measurement as a horizontal, vertical or aligned dimension, chosen from where the
    ''' given text position lies around the segment, and regenerates its text and line geometry. It
    ''' neither reads nor updates occupiedAreas.
    ''' </summary>
    Public Function UpdateMeasurementForTextPosition(g As Graphics, info As MeasurementInfo, textPosition As PointF) As MeasurementInfo
        Dim modifiedInfo = info
        Dim startPoint = info.SegmentStart
        Dim endPoint = info.SegmentEnd
        modifiedInfo.ActualTextPosition = textPosition

        modifiedInfo.ExtensionLines = If(IsBridgeDisplayMode(modifiedInfo.DisplayMode), ExtensionLinesMode.Show, ExtensionLinesMode.Hide)

        modifiedInfo.Leader = If(IsBridgeDisplayMode(modifiedInfo.DisplayMode), LeaderMode.Never, LeaderMode.Always)

        ' The segment angle is folded to [0,180) because a segment has no direction, while the
        ' text angle taken from the start point keeps the full [0,360) range. Adding 360 first
        ' keeps Mod from returning a negative result for angles no lower than -360.
        Dim segmentAngle = (MeasurementTool_Core.CalculateAngle(startPoint, endPoint) + 360) Mod 180
        Dim textAngle = (MeasurementTool_Core.CalculateAngle(startPoint, textPosition) + 360) Mod 360
        Dim angleDifference = Math.Abs(textAngle - segmentAngle)

        ' Folds the gap the shorter way round: a segment at 10 and text at 350 give 340, which
        ' becomes 20.
        If angleDifference > 180 Then
            angleDifference = 360 - angleDifference
        End If

        ' Text between 60 and 120 degrees off the segment direction sits beside the segment, so an
        ' aligned dimension parallel to it is used. A segment at 0 with text at 90 gives a gap of
        ' 90 and takes this branch.
        If angleDifference > 60 AndAlso angleDifference < 120 Then
            modifiedInfo.DisplayMode = MeasurementDisplayMode.AlignedDimension

            ' The label shows the true segment length, formatted with the format string from
            ' c.fl.chs().
            modifiedInfo.Text = String.Format(c.fl.chs(), GeometryUtils_Core.Distance(startPoint, endPoint))

            ' Both segment ends are shifted by the vector from the point returned in Item2 to the
            ' text. This gives a dimension line parallel to the segment.
            Dim projection = GeometryUtils_Core.FindDistanceToSegment(textPosition, startPoint, endPoint).Item2
            Dim vector = New PointF(textPosition.X - projection.X, textPosition.Y - projection.Y)

            modifiedInfo.DimensionLineStart = New PointF(startPoint.X + vector.X, startPoint.Y + vector.Y)
            modifiedInfo.DimensionLineEnd = New PointF(endPoint.X + vector.X, endPoint.Y + vector.Y)

            modifiedInfo.ExtensionLine1Start = startPoint
            modifiedInfo.ExtensionLine1End = modifiedInfo.DimensionLineStart
            modifiedInfo.ExtensionLine2Start = endPoint
            modifiedInfo.ExtensionLine2End = modifiedInfo.DimensionLineEnd
            modifiedInfo.ExtensionLines = ExtensionLinesMode.Show
            modifiedInfo.Leader = LeaderMode.Never
        Else
            ' Otherwise the text lies roughly along the segment's own direction, so an
            ' axis-aligned dimension is chosen from the text's offset relative to the segment
            ' midpoint.
            Dim midPoint = New PointF((startPoint.X + endPoint.X) / 2, (startPoint.Y + endPoint.Y) / 2)
            Dim vector = New PointF(textPosition.X - midPoint.X, textPosition.Y - midPoint.Y)

            ' Text mostly above or below the midpoint gives a horizontal dimension (X span); text
            ' mostly left or right gives a vertical one (Y span). Example: segment (0,0)-(100,40)
            ' with text at (50,80) has midpoint (50,20) and vector (0,60), so it is horizontal
            ' with span 100. A tie picks vertical.
            If Math.Abs(vector.Y) > Math.Abs(vector.X) Then
                modifiedInfo.DisplayMode = MeasurementDisplayMode.HorizontalDimension

                ' Only the absolute X extent is reported, so endpoint order does not matter.
                modifiedInfo.Text = String.Format(c.fl.chq(), Math.Abs(endPoint.X - startPoint.X))

                Dim measureY = textPosition.Y
                ' The text keeps the caller's Y but is recentred on the segment's X midpoint.
                modifiedInfo.ActualTextPosition = New PointF((startPoint.X + endPoint.X) / 2, measureY)

                modifiedInfo.DimensionLineStart = New PointF(startPoint.X, measureY)
                modifiedInfo.DimensionLineEnd = New PointF(endPoint.X, measureY)

                modifiedInfo.ExtensionLine1Start = startPoint
                ' Extension lines run straight from each endpoint to the dimension line's Y.
                modifiedInfo.ExtensionLine1End = New PointF(startPoint.X, measureY)
                modifiedInfo.ExtensionLine2Start = endPoint
                modifiedInfo.ExtensionLine2End = New PointF(endPoint.X, measureY)
                modifiedInfo.ExtensionLines = ExtensionLinesMode.Show
                modifiedInfo.Leader = LeaderMode.Never
            Else
                modifiedInfo.DisplayMode = MeasurementDisplayMode.VerticalDimension

                ' Mirrors the horizontal case: only the absolute Y extent is shown, formatted with
                ' c.fl.chr().
                modifiedInfo.Text = String.Format(c.fl.chr(), Math.Abs(endPoint.Y - startPoint.Y))

                Dim measureX = textPosition.X
                ' The text keeps the caller's X and is recentred on the segment's Y midpoint.
                modifiedInfo.ActualTextPosition = New PointF(measureX, (startPoint.Y + endPoint.Y) / 2)

                modifiedInfo.DimensionLineStart = New PointF(measureX, startPoint.Y)
                modifiedInfo.DimensionLineEnd = New PointF(measureX, endPoint.Y)

                modifiedInfo.ExtensionLine1Start = startPoint
                modifiedInfo.ExtensionLine1End = New PointF(measureX, startPoint.Y)
                modifiedInfo.ExtensionLine2Start = endPoint
                modifiedInfo.ExtensionLine2End = New PointF(measureX, endPoint.Y)
                modifiedInfo.ExtensionLines = ExtensionLinesMode.Show
                modifiedInfo.Leader = LeaderMode.Never
            End If
        End If

        Return modifiedInfo
    End Function

    ''' <summary>
    ''' Optimizes a single measurement text position to avoid overlap.
    ''' </summary>
    ''' <param name="g">Graphics object for measuring text.</param>
    ''' <param name="info">Measurement info to optimize.</param>
    ''' <returns>Optimized measurement info.</returns>
    Private Function OptimizeTextPosition(g As Graphics, info As MeasurementInfo) As MeasurementInfo
        ' The font size comes from shared settings, and Using disposes the font when this call
        ' ends. MeasureString with this font gives the box that all later collision tests use.
        Dim textHeight As Single = BendMeasurementUtilities.GetMeasurementFontSize()
        Using font = New Font(c.fl.cht(), textHeight, FontStyle.Regular)

            Dim textSize = g.MeasureString(info.Text, font)

            Dim optimizedInfo = info

            ' With a user-set position, the three bridge modes rebuild their lines from it, and
            ' every other mode keeps it exactly and gets a leader. No collision search runs here,
            ' but the bounds still go into occupiedAreas so later labels avoid them.
            If info.CustomPosition.HasValue Then

                Select Case info.DisplayMode
                    Case MeasurementDisplayMode.HorizontalDimension
                        optimizedInfo = OptimizeHorizontalDimension(optimizedInfo, textSize)
                    Case MeasurementDisplayMode.VerticalDimension
                        optimizedInfo = OptimizeVerticalDimension(optimizedInfo, textSize)
                    Case MeasurementDisplayMode.AlignedDimension
                        optimizedInfo = OptimizeAlignedDimension(optimizedInfo, textSize)
                    Case Else
                        optimizedInfo.ActualTextPosition = info.CustomPosition.Value
                        ApplyLeaderLayout(optimizedInfo)
                End Select
            Else

                ' Without a user position, each mode computes its default spot, and a collision
                ' check then decides whether the candidate search is needed.
                Select Case info.DisplayMode
                    Case MeasurementDisplayMode.HorizontalDimension
                        optimizedInfo = OptimizeHorizontalDimension(optimizedInfo, textSize)
                    Case MeasurementDisplayMode.VerticalDimension
                        optimizedInfo = OptimizeVerticalDimension(optimizedInfo, textSize)
                    Case MeasurementDisplayMode.AlignedDimension
                        optimizedInfo = OptimizeAlignedDimension(optimizedInfo, textSize)
                    Case MeasurementDisplayMode.RadialDimension
                        optimizedInfo = OptimizeRadialDimension(optimizedInfo, textSize)
                    Case MeasurementDisplayMode.AngularDimension
                        optimizedInfo = OptimizeAngularDimension(optimizedInfo, textSize)
                    Case Else
                        optimizedInfo = OptimizeDefaultPosition(optimizedInfo, textSize)
                End Select

                ' Only auto-placed labels are moved off overlaps. If no candidate is free,
                ' AdjustToAvoidOverlap returns the label unchanged.
                If IntersectsOccupiedArea(GetTextBounds(optimizedInfo.ActualTextPosition, textSize)) Then
                    optimizedInfo = AdjustToAvoidOverlap(optimizedInfo, textSize)
                End If
            End If

            ' Recorded for every label, moved or not, so labels placed later in this pass treat
            ' this area as taken.
            occupiedAreas.Add(GetTextBounds(optimizedInfo.ActualTextPosition, textSize))
            Return optimizedInfo
        End Using
    End Function

    ''' <summary>
    ''' Optimizes horizontal dimension text position to avoid overlap.
    ''' </summary>
    ''' <param name="info">Measurement info to optimize.</param>
    ''' <param name="textSize">Size of the text.</param>
    ''' <returns>Optimized measurement info.</returns>
    Private Function OptimizeHorizontalDimension(info As MeasurementInfo, textSize As SizeF) As MeasurementInfo
        Dim optimizedInfo = info
        Dim startPoint = info.SegmentStart
        Dim endPoint = info.SegmentEnd
        ' With a custom position, the offset is its Y minus the segment's mid Y, so the dimension
        ' line lands exactly at the custom Y. Otherwise the offset is 25 scaled by zoom, e.g. 12.5
        ' at zoom 2.
        Dim verticalOffset As Single = If(info.CustomPosition.HasValue, info.CustomPosition.Value.Y - (startPoint.Y + endPoint.Y) / 2, 25.0F / zoomFactor)

        ' Adjust offset direction based on relative positions of line segment endpoints
        If Not info.CustomPosition.HasValue AndAlso startPoint.Y < endPoint.Y Then
            ' The default offset goes to the negative Y side when start.Y is less than end.Y.
            ' Custom offsets are never flipped.
            verticalOffset = -verticalOffset
        End If

        ' Example: endpoints at Y 10 and 30, zoom 1 and no custom position. The offset flips to
        ' -25, so the line sits at Y 20 - 25 = -5.
        Dim measurementY = (startPoint.Y + endPoint.Y) / 2 + verticalOffset

        If info.CustomPosition.HasValue Then
            ' The text sits at the segment's X midpoint, on the dimension line.
            optimizedInfo.ActualTextPosition = New PointF((startPoint.X + endPoint.X) / 2, measurementY)
        Else
            optimizedInfo.ActualTextPosition = New PointF((startPoint.X + endPoint.X) / 2, measurementY)
        End If
        optimizedInfo.ExtensionLines = ExtensionLinesMode.Show
        optimizedInfo.Leader = LeaderMode.Never

        ' The dimension line spans the endpoints' X values at the chosen Y, and the extension
        ' lines join each endpoint vertically to it.
        optimizedInfo.DimensionLineStart = New PointF(startPoint.X, measurementY)
        optimizedInfo.DimensionLineEnd = New PointF(endPoint.X, measurementY)
        optimizedInfo.ExtensionLine1Start = startPoint
        optimizedInfo.ExtensionLine1End = New PointF(startPoint.X, measurementY)
        optimizedInfo.ExtensionLine2Start = endPoint
        optimizedInfo.ExtensionLine2End = New PointF(endPoint.X, measurementY)

        Return optimizedInfo
    End Function

    ''' <summary>
    ''' Optimizes vertical dimension text position to avoid overlap.
    ''' </summary>
    ''' <param name="info">Measurement info to optimize.</param>
    ''' <param name="textSize">Size of the text.</param>
    ''' <returns>Optimized measurement info.</returns>
    Private Function OptimizeVerticalDimension(info As MeasurementInfo, textSize As SizeF) As MeasurementInfo
        Dim optimizedInfo = info
        Dim startPoint = info.SegmentStart
        Dim endPoint = info.SegmentEnd
        ' Same scheme as the horizontal case, on the X axis: a custom X is reproduced exactly,
        ' otherwise 25/zoom is used.
        Dim horizontalOffset As Single = If(info.CustomPosition.HasValue, info.CustomPosition.Value.X - (startPoint.X + endPoint.X) / 2, 25.0F / zoomFactor)

        ' Adjust offset direction based on relative positions of line segment endpoints
        If Not info.CustomPosition.HasValue AndAlso startPoint.X < endPoint.X Then
            ' The default offset goes to the negative X side when start.X is less than end.X. For
            ' X values 0 and 40 at zoom 1, the line ends up at X 20 - 25 = -5.
            horizontalOffset = -horizontalOffset
        End If

        Dim measurementX = (startPoint.X + endPoint.X) / 2 + horizontalOffset

        If info.CustomPosition.HasValue Then
            optimizedInfo.ActualTextPosition = New PointF(measurementX, (startPoint.Y + endPoint.Y) / 2)
        Else
            optimizedInfo.ActualTextPosition = New PointF(measurementX, (startPoint.Y + endPoint.Y) / 2)
        End If
        optimizedInfo.ExtensionLines = ExtensionLinesMode.Show
        optimizedInfo.Leader = LeaderMode.Never

        ' The dimension line is vertical at measurementX, between the endpoints' Y values.
        optimizedInfo.DimensionLineStart = New PointF(measurementX, startPoint.Y)
        optimizedInfo.DimensionLineEnd = New PointF(measurementX, endPoint.Y)
        optimizedInfo.ExtensionLine1Start = startPoint
        optimizedInfo.ExtensionLine1End = New PointF(measurementX, startPoint.Y)
        optimizedInfo.ExtensionLine2Start = endPoint
        optimizedInfo.ExtensionLine2End = New PointF(measurementX, endPoint.Y)

        Return optimizedInfo
    End Function

    ''' <summary>
    ''' Optimizes aligned dimension text position to avoid overlap.
    ''' </summary>
    ''' <param name="info">Measurement info to optimize.</param>
    ''' <param name="textSize">Size of the text.</param>
    ''' <returns>Optimized measurement info.</returns>
    Private Function OptimizeAlignedDimension(info As MeasurementInfo, textSize As SizeF) As MeasurementInfo
        Dim optimizedInfo = info
        Dim startPoint = info.SegmentStart
        Dim endPoint = info.SegmentEnd

        Dim offset As PointF
        If info.CustomPosition.HasValue Then
            ' A custom position becomes the text spot. Its offset from the point returned in Item2
            ' shifts the whole dimension line so that it passes through that spot.
            Dim projection = GeometryUtils_Core.FindDistanceToSegment(info.CustomPosition.Value, startPoint, endPoint).Item2
            offset = New PointF(info.CustomPosition.Value.X - projection.X, info.CustomPosition.Value.Y - projection.Y)
            optimizedInfo.ActualTextPosition = info.CustomPosition.Value
        Else
            ' Default: 25/zoom along the normal from CalculateOffsetVector, applied to the
            ' midpoint. For (0,0)-(10,0) at zoom 1, the offset is (0,25) and the text lands at
            ' (5,25).
            Dim measureOffset As Single = 25.0F / zoomFactor
            offset = CalculateOffsetVector(startPoint, endPoint, measureOffset)

            Dim segmentMidpoint = New PointF((startPoint.X + endPoint.X) / 2, (startPoint.Y + endPoint.Y) / 2)
            optimizedInfo.ActualTextPosition = New PointF(segmentMidpoint.X + offset.X, segmentMidpoint.Y + offset.Y)
        End If
        optimizedInfo.ExtensionLines = ExtensionLinesMode.Show
        optimizedInfo.Leader = LeaderMode.Never

        ' Both ends shift by the same offset, keeping the dimension line parallel to the segment.
        ' The extension lines join each endpoint to its shifted copy.
        optimizedInfo.DimensionLineStart = New PointF(startPoint.X + offset.X, startPoint.Y + offset.Y)
        optimizedInfo.DimensionLineEnd = New PointF(endPoint.X + offset.X, endPoint.Y + offset.Y)
        optimizedInfo.ExtensionLine1Start = startPoint
        optimizedInfo.ExtensionLine1End = optimizedInfo.DimensionLineStart
        optimizedInfo.ExtensionLine2Start = endPoint
        optimizedInfo.ExtensionLine2End = optimizedInfo.DimensionLineEnd

        Return optimizedInfo
    End Function

    ''' <summary>
    ''' Optimizes radial dimension text position to avoid overlap.
    ''' </summary>
    ''' <param name="info">Measurement info to optimize.</param>
    ''' <param name="textSize">Size of the text.</param>
    ''' <returns>Optimized measurement info.</returns>
    Private Function OptimizeRadialDimension(info As MeasurementInfo, textSize As SizeF) As MeasurementInfo
        Dim optimizedInfo = info
        ' The text goes on the bisector of the two legs from the vertex, with the segment end
        ' points serving as the leg ends, and a leader is always drawn.
        optimizedInfo.ActualTextPosition = CalculateAngularPosition(info.SegmentStart, info.AngleVertex, info.SegmentEnd, textSize)
        optimizedInfo.Leader = LeaderMode.Always
        optimizedInfo.ExtensionLines = ExtensionLinesMode.Hide

        Return optimizedInfo
    End Function

    ''' <summary>
    ''' Optimizes angular dimension text position to avoid overlap.
    ''' </summary>
    ''' <param name="info">Measurement info to optimize.</param>
    ''' <param name="textSize">Size of the text.</param>
    ''' <returns>Optimized measurement info.</returns>
    Private Function OptimizeAngularDimension(info As MeasurementInfo, textSize As SizeF) As MeasurementInfo
        Dim optimizedInfo = info
        ' Direction vectors are used when at least one of them is non-empty. Only when both are
        ' empty does placement fall back to the leg end points.
        If Not info.IncomingDirection.IsEmpty OrElse Not info.OutgoingDirection.IsEmpty Then
            optimizedInfo.ActualTextPosition = CalculateAngularTextPosition(info, textSize)
        Else
            optimizedInfo.ActualTextPosition = CalculateAngularPosition(info.SegmentStart, info.AngleVertex, info.SegmentEnd, textSize)
        End If
        optimizedInfo.Leader = LeaderMode.Never
        optimizedInfo.ExtensionLines = ExtensionLinesMode.Hide

        Return optimizedInfo
    End Function

    ''' <summary>
    ''' Calculates optimized position for angular dimension text based on direction vectors.
    ''' </summary>
    ''' <param name="info">Measurement info.</param>
    ''' <param name="textSize">Size of the text.</param>
    ''' <returns>Optimized text position.</returns>
    Private Function CalculateAngularTextPosition(info As MeasurementInfo, textSize As SizeF) As PointF

        Dim cornerPoint = info.AngleVertex
        Dim incomingDirection = info.IncomingDirection
        Dim outgoingDirection = info.OutgoingDirection
        Dim segmentStart = info.SegmentStart
        Dim segmentEnd = info.SegmentEnd

        ' Leg lengths are measured from the vertex to each segment end. The label radius starts at
        ' 90% of the shorter one, so lengths 50 and 40 give 36.
        Dim distToStart = CSng(Math.Sqrt((segmentStart.X - cornerPoint.X) * (segmentStart.X - cornerPoint.X) +
                      (segmentStart.Y - cornerPoint.Y) * (segmentStart.Y - cornerPoint.Y)))
        Dim distToEnd = CSng(Math.Sqrt((segmentEnd.X - cornerPoint.X) * (segmentEnd.X - cornerPoint.X) +
                      (segmentEnd.Y - cornerPoint.Y) * (segmentEnd.Y - cornerPoint.Y)))

        Dim innerRadius As Single = Math.Min(distToStart, distToEnd) * 0.9F

        ' Atan2 turns each direction vector into a heading in radians, which is converted to
        ' degrees below. An all-zero vector yields 0.
        Dim angle1 = Math.Atan2(CDbl(incomingDirection.Y), CDbl(incomingDirection.X))
        Dim angle2 = Math.Atan2(CDbl(outgoingDirection.Y), CDbl(outgoingDirection.X))

        Dim startAngle = CSng(angle1 * 180 / Math.PI)
        Dim endAngle = CSng(angle2 * 180 / Math.PI)

        ' Signed shortest turn from the incoming heading to the outgoing one; the check below
        ' keeps it within plus or minus 180.
        Dim sweepAngle = NormalizeSweepAngle(startAngle, endAngle)
        If Math.Abs(sweepAngle) > 180 Then
            If sweepAngle > 0 Then
                sweepAngle -= 360
            Else
                sweepAngle += 360
            End If
        End If

        ' Adding half the sweep to the start gives the middle heading. Start 0 with sweep 90 gives
        ' 45 degrees, i.e. direction (0.707,0.707).
        Dim midAngle = CDbl(startAngle + sweepAngle / 2) * Math.PI / 180

        Dim unitX = CSng(Math.Cos(midAngle))
        Dim unitY = CSng(Math.Sin(midAngle))

        ' Half the text's larger side is added so the label clears the inner radius. A 30x12 label
        ' on radius 36 is centred 51 from the vertex.
        Dim textHeight = Math.Max(textSize.Width, textSize.Height) * 0.5F
        Dim textRadius = innerRadius + textHeight

        Return New PointF(cornerPoint.X + unitX * textRadius, cornerPoint.Y + unitY * textRadius)
    End Function

    ''' <summary>
    ''' Calculates the shortest sweep from one angle to another, in the range [-180, 180].
    ''' </summary>
    ''' <param name="start">Start angle.</param>
    ''' <param name="end">End angle.</param>
    ''' <returns>Normalized sweep angle.</returns>
    Private Function NormalizeSweepAngle(start As Single, [end] As Single) As Single
        ' Both angles are first wrapped into [0,360); for example, -90 becomes 270.
        While start < 0
            start += 360
        End While
        While start >= 360
            start -= 360
        End While
        While [end] < 0
            [end] += 360
        End While
        While [end] >= 360
            [end] -= 360
        End While

        ' Of the direct difference and its complement, the one with the smaller magnitude wins.
        ' Start 350 and end 10 give -340 and 20, so 20 is returned. At exactly 180 the direct
        ' difference is kept.
        Dim sweepAngle = [end] - start
        Dim sweepAngle2 = If(sweepAngle >= 0, sweepAngle - 360, sweepAngle + 360)

        Return If(Math.Abs(sweepAngle) <= Math.Abs(sweepAngle2), sweepAngle, sweepAngle2)
    End Function

    ''' <summary>
    ''' Optimizes default measurement text position.
    ''' </summary>
    ''' <param name="info">Measurement info to optimize.</param>
    ''' <param name="textSize">Size of the text.</param>
    ''' <returns>Optimized measurement info.</returns>
    Private Function OptimizeDefaultPosition(info As MeasurementInfo, textSize As SizeF) As MeasurementInfo
        Dim optimizedInfo = info

        ' Bridge kinds get two perpendicular spots ahead of the rings. The first free candidate is
        ' taken, and a leader is drawn to it.
        Dim candidatePositions = GenerateCandidatePositions(optimizedInfo, textSize)

        Dim textPosition = SelectBestPosition(candidatePositions, textSize)
        optimizedInfo.ActualTextPosition = textPosition
        optimizedInfo.Leader = LeaderMode.Always
        optimizedInfo.ExtensionLines = ExtensionLinesMode.Hide

        Return optimizedInfo
    End Function

    ''' <summary>
    ''' Adjusts text position to avoid overlap by exploring candidate positions.
    ''' </summary>
    ''' <param name="info">Measurement info to optimize.</param>
    ''' <param name="textSize">Size of the text.</param>
    ''' <returns>Optimized measurement info.</returns>
    Private Function AdjustToAvoidOverlap(info As MeasurementInfo, textSize As SizeF) As MeasurementInfo
        Dim optimizedInfo = info
        ' Candidates are tried in generation order and the first free one wins. For bridge modes
        ' only the text moves and the leader setting chosen earlier stays; other modes switch to a
        ' leader.
        Dim candidatePositions = GenerateCandidatePositions(info, textSize)

        For Each position In candidatePositions
            If Not IntersectsOccupiedArea(GetTextBounds(position, textSize)) Then
                optimizedInfo.ActualTextPosition = position

                If Not IsBridgeDisplayMode(optimizedInfo.DisplayMode) Then
                    optimizedInfo.Leader = LeaderMode.Always
                End If
                optimizedInfo.ExtensionLines = If(IsBridgeDisplayMode(optimizedInfo.DisplayMode), ExtensionLinesMode.Show, ExtensionLinesMode.Hide)
                Exit For
            End If
        Next

        Return optimizedInfo
    End Function

    ''' <summary>
    ''' Generates candidate positions for a measurement text.
    ''' </summary>
    ''' <param name="info">Measurement info.</param>
    ''' <param name="textSize">Size of the text.</param>
    ''' <returns>List of candidate text positions.</returns>
    Private Function GenerateCandidatePositions(info As MeasurementInfo, textSize As SizeF) As List(Of PointF)
        Dim candidates As New List(Of PointF)()

        Dim referencePoint As PointF
        ' Rings start at 37.5/zoom and grow by half that per layer, so at zoom 1 the radii are
        ' 37.5, 56.25, 75 and 93.75.
        Dim baseRadius As Single = 37.5F / zoomFactor
        Dim offsetVectors As PointF

        Dim radiusIncrement = baseRadius * 0.5F

        ' Corner labels circle the angle vertex. Bridge labels circle the segment midpoint, after
        ' first trying the two spots 37.5/zoom out along the normal on each side.
        If MeasurementKindHelper.IsCornerMeasurement(info.MeasurementType) Then
            referencePoint = info.AngleVertex
        Else
            referencePoint = New PointF((info.SegmentStart.X + info.SegmentEnd.X) / 2, (info.SegmentStart.Y + info.SegmentEnd.Y) / 2)

            offsetVectors = CalculateOffsetVector(info.SegmentStart, info.SegmentEnd, baseRadius)
            candidates.Add(New PointF(referencePoint.X + offsetVectors.X, referencePoint.Y + offsetVectors.Y))
            candidates.Add(New PointF(referencePoint.X - offsetVectors.X, referencePoint.Y - offsetVectors.Y))
        End If

        Dim currentRadius = baseRadius
        ' Four layers of eight headings 45 degrees apart add 32 points, so bridges get 34
        ' candidates and corners 32. Heading 0 points to +X, and because Sin feeds Y, heading 90
        ' points to +Y.
        For layer = 0 To 3
            For angle = 0 To 315 Step 45
                Dim radians = angle * Math.PI / 180
                candidates.Add(New PointF(
                    referencePoint.X + CSng(Math.Cos(radians)) * currentRadius,
                    referencePoint.Y + CSng(Math.Sin(radians)) * currentRadius
                ))
            Next
            currentRadius += radiusIncrement
        Next

        Return candidates
    End Function

    ''' <summary>
    ''' Selects the best position from candidate positions.
    ''' </summary>
    ''' <param name="candidates">List of candidate positions.</param>
    ''' <param name="textSize">Size of the text.</param>
    ''' <returns>Best text position.</returns>
    Private Function SelectBestPosition(candidates As List(Of PointF), textSize As SizeF) As PointF
        ' Returns the first candidate whose padded box is free. When every candidate collides, it
        ' falls back to the first one, and it returns PointF.Empty only for an empty list.
        For Each position In candidates
            If Not IntersectsOccupiedArea(GetTextBounds(position, textSize)) Then
                Return position
            End If
        Next

        Return If(candidates.Count > 0, candidates(0), PointF.Empty)
    End Function

    ''' <summary>
    ''' Lays out a leader line from the reference point to the current text position.
    ''' </summary>
    ''' <param name="info">Measurement info to update.</param>
    Private Sub ApplyLeaderLayout(ByRef info As MeasurementInfo)
        Dim referencePoint As PointF
        ' The reference point matches GenerateCandidatePositions: the vertex for corners and the
        ' segment midpoint for bridges.
        If MeasurementKindHelper.IsCornerMeasurement(info.MeasurementType) Then
            referencePoint = info.AngleVertex
        Else

            referencePoint = New PointF((info.SegmentStart.X + info.SegmentEnd.X) / 2, (info.SegmentStart.Y + info.SegmentEnd.Y) / 2)
        End If

        ' The ExtensionLine1 fields carry the leader from the reference point to the text, and the
        ' second pair is cleared to PointF.Empty. ActualTextPosition has to be set before this
        ' runs.
        info.ExtensionLine1Start = referencePoint
        info.ExtensionLine1End = info.ActualTextPosition
        info.ExtensionLine2Start = PointF.Empty
        info.ExtensionLine2End = PointF.Empty
        info.Leader = LeaderMode.Always
        info.ExtensionLines = ExtensionLinesMode.Hide
    End Sub

    ''' <summary>
    ''' Creates a bounding rectangle for text based on its position and size.
    ''' </summary>
    ''' <param name="center">Center point of the text.</param>
    ''' <param name="textSize">Size of the text.</param>
    ''' <returns>Bounding rectangle.</returns>
    Private Function GetTextBounds(center As PointF, textSize As SizeF) As RectangleF
        ' The box is centred on the text spot and padded by 4/zoom on each side. Text 40x12 at
        ' (100,50) with zoom 1 gives x 76, y 40, width 48 and height 20.
        Dim padding As Single = 4.0F / zoomFactor
        Return New RectangleF(
            center.X - textSize.Width / 2 - padding,
            center.Y - textSize.Height / 2 - padding,
            textSize.Width + 2 * padding,
            textSize.Height + 2 * padding
        )
    End Function

    ''' <summary>
    ''' Checks if a rectangle intersects with any occupied area.
    ''' </summary>
    ''' <param name="rect">Rectangle to check.</param>
    ''' <returns>True if intersecting with any occupied area, otherwise false.</returns>
    Private Function IntersectsOccupiedArea(rect As RectangleF) As Boolean
        ' Linear scan over every placed box; an empty list means no overlap.
        Return occupiedAreas.Any(Function(r) rect.IntersectsWith(r))
    End Function

    ''' <summary>
    ''' Calculates extension line offset vector.
    ''' </summary>
    ''' <param name="start">Start point of the segment.</param>
    ''' <param name="ending">End point of the segment.</param>
    ''' <param name="distance">Perpendicular offset distance.</param>
    ''' <returns>Offset vector.</returns>
    Private Function CalculateOffsetVector(start As PointF, [ending] As PointF, distance As Single) As PointF
        Dim dx = [ending].X - start.X
        Dim dy = [ending].Y - start.Y

        ' Returns the segment direction rotated to (-dy, dx) and scaled to the given distance. For
        ' (0,0)-(10,0) with distance 5, the result is (0,5).
        Dim length = Math.Sqrt(dx * dx + dy * dy)

        ' Segments shorter than 0.001 have no usable direction, so a fixed (0,-distance) offset is
        ' used instead of dividing by almost zero.
        If length < 0.001F Then
            Return New PointF(0, -distance)
        End If

        Dim normalizedX = -dy / length
        Dim normalizedY = dx / length
        Return New PointF(CSng(normalizedX * distance), CSng(normalizedY * distance))
    End Function

    ''' <summary>
    ''' Calculates the distance between two points.
    ''' </summary>
    ''' <param name="p1">First point.</param>
    ''' <param name="p2">Second point.</param>
    ''' <returns>Distance between the points.</returns>
    Private Function Distance(p1 As PointF, p2 As PointF) As Single
        Dim dx = p2.X - p1.X
        Dim dy = p2.Y - p1.Y
        ' Euclidean distance computed in Double and then narrowed to Single.
        Dim length = Math.Sqrt(dx * dx + dy * dy)
        Return CSng(length)
    End Function

    ''' <summary>
    ''' Calculates optimal angular dimension text position along the bisector of the two legs.
    ''' </summary>
    ''' <param name="incoming">Incoming direction vector.</param>
    ''' <param name="cornerPoint">Corner point of the angle.</param>
    ''' <param name="outgoing">Outgoing direction vector.</param>
    ''' <param name="textSize">Size of the text.</param>
    ''' <returns>Optimal text position.</returns>
    Private Function CalculateAngularPosition(incoming As PointF, cornerPoint As PointF, outgoing As PointF, textSize As SizeF) As PointF
        Dim defaultPosition As PointF

        ' IsEmpty is true for (0,0), so a leg point at the origin also triggers the fixed diagonal
        ' offset of 25/zoom toward +X and -Y.
        If incoming.IsEmpty OrElse outgoing.IsEmpty Then
            Dim defaultOffset As Single = 25.0F / zoomFactor
            defaultPosition = New PointF(cornerPoint.X + defaultOffset, cornerPoint.Y - defaultOffset)
        Else
            ' Leg vectors from the vertex are normalised unless shorter than 0.001, in which case
            ' the raw short vector is kept.
            Dim v1 As PointF = New PointF(incoming.X - cornerPoint.X, incoming.Y - cornerPoint.Y)
            Dim v2 As PointF = New PointF(outgoing.X - cornerPoint.X, outgoing.Y - cornerPoint.Y)

            Dim length1 As Double = Math.Sqrt(v1.X * v1.X + v1.Y * v1.Y)
            Dim length2 As Double = Math.Sqrt(v2.X * v2.X + v2.Y * v2.Y)

            If length1 > 0.001F Then
                v1 = New PointF(CSng(v1.X / length1), CSng(v1.Y / length1))
            End If

            If length2 > 0.001F Then
                v2 = New PointF(CSng(v2.X / length2), CSng(v2.Y / length2))
            End If

            ' Averaging the unit legs and renormalising gives the bisector. Example: vertex (0,0)
            ' with legs to (10,0) and (0,10) gives bisector (0.707,0.707). At zoom 1 with text
            ' 20x10, the distance is 25 + 14 = 39, placing the text near (27.6,27.6).
            Dim bisector As PointF = New PointF((v1.X + v2.X) / 2, (v1.Y + v2.Y) / 2)

            Dim bisectorLength As Double = Math.Sqrt(bisector.X * bisector.X + bisector.Y * bisector.Y)
            If bisectorLength > 0.001F Then
                bisector = New PointF(CSng(bisector.X / bisectorLength), CSng(bisector.Y / bisectorLength))

                Dim baseDistance As Single = 25.0F / zoomFactor
                Dim textHeight As Single = Math.Max(textSize.Width, textSize.Height) * 0.7F
                Dim totalDistance As Single = baseDistance + textHeight

                defaultPosition = New PointF(cornerPoint.X + bisector.X * totalDistance, cornerPoint.Y + bisector.Y * totalDistance)
            Else
                ' Opposite legs cancel to a near-zero bisector with no direction, so the text
                ' falls back to the vertex itself.
                defaultPosition = cornerPoint
            End If
        End If

        Return defaultPosition
    End Function

    ''' <summary>
    ''' Checks if a measurement display mode is a bridge type.
    ''' </summary>
    ''' <param name="displayMode">The display mode to check.</param>
    ''' <returns>True if the display mode is a bridge type, otherwise false.</returns>
    Private Function IsBridgeDisplayMode(displayMode As MeasurementDisplayMode) As Boolean
        ' Horizontal, vertical and aligned dimensions count as bridge modes; elsewhere in this
        ' module they get extension lines instead of a leader.
        Return displayMode = MeasurementDisplayMode.HorizontalDimension OrElse displayMode = MeasurementDisplayMode.VerticalDimension OrElse displayMode = MeasurementDisplayMode.AlignedDimension
    End Function

End Module
