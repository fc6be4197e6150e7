Module MeasurementBuilder
    ''' <summary>
    ''' Creates measurements for current drawing state considering visibility flags
    ''' </summary>
    Public Sub CreateMeasurements(ByVal measurements As List(Of MeasurementTypes.MeasurementInfo),
                   ByVal model As DrawingModel,
                   ByVal previewEndPoint As PointF?,
                   ByVal visibility As MeasurementVisibility)

        ' Determine what measurement types to show
        Dim showLengths As Boolean = MeasurementVisibilityHelper.ShowLengths(visibility)
        Dim showAngles As Boolean = MeasurementVisibilityHelper.ShowAngles(visibility)
        Dim showBendRadius As Boolean = MeasurementVisibilityHelper.ShowBendRadius(visibility)
        Dim showLineAngles As Boolean = MeasurementVisibilityHelper.ShowLineAngles(visibility)

        ' Split into two independent groups
        ' Group 1: Lengths OR Line Angles (whichever is enabled)
        Dim showLengthsOrLineAngles As Boolean = showLengths OrElse showLineAngles
        ' Group 2: Bend Radius OR Bend Angle (whichever is enabled)
        Dim showBendRadiusOrBendAngle As Boolean = showBendRadius OrElse showAngles

        ' Placement mode or polyline mode with preview
        If previewEndPoint.HasValue Then
            ' Preview labels are added before and independently of selection or hover labels, so
            ' both sets can appear together.
            Dim activeVertices = model.ActiveVertices
            ' Lengths and line angles share one pass, and bend radius and bend angle share
            ' another. Each pass receives both flags so one label can carry both values.
            If showLengthsOrLineAngles Then
                CreatePreviewLineMeasurements(measurements, activeVertices,
                                 previewEndPoint.Value, showLengths, showLineAngles)
            End If
            If showBendRadiusOrBendAngle Then
                CreatePreviewBendMeasurements(measurements, activeVertices,
                                     previewEndPoint.Value, showBendRadius, showAngles)
            End If
        End If

        ' Selection mode
        If SelectionManager.HasSelection Then
            If showLengthsOrLineAngles Then
                CreateSelectionLineMeasurements(measurements, model, showLengths, showLineAngles)
            End If
            If showBendRadiusOrBendAngle Then
                CreateSelectionBendMeasurements(measurements, model,
                                            showBendRadius, showAngles)
            End If
        Else
            ' Hover mode
            Dim hoveredShape As PolylineShape = InteractionState.HoveredShape
            ' Hover labels appear only when nothing is selected.
            If hoveredShape IsNot Nothing Then
                If showLengthsOrLineAngles Then
                    CreateHoverLineMeasurements(measurements, hoveredShape, showLengths, showLineAngles)
                End If
                If showBendRadiusOrBendAngle Then
                    CreateHoverBendMeasurements(measurements, hoveredShape,
                                          showBendRadius, showAngles)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Calculates the angle between two points relative to horizontal axis (0 = East, clockwise positive)
    ''' </summary>
    Private Function CalculateLineAngle(ByVal p1 As PointF, ByVal p2 As PointF) As Single
        Dim dx As Single = p2.X - p1.X
        Dim dy As Single = p2.Y - p1.Y
        ' Screen Y grows downward, so positive angles turn clockwise. From (0, 0), the point (0,
        ' 10) gives 90 and (-10, 0) gives 180. Results lie between -180 and 180.
        Return CSng(Math.Atan2(dy, dx) * 180.0 / Math.PI)
    End Function

    ''' <summary>
    ''' Creates measurement text for a line segment
    ''' </summary>
    Private Function FormatLineText(ByVal length As Single,
                                    ByVal p1 As PointF,
                                    ByVal p2 As PointF,
                                    ByVal showLength As Boolean,
                                    ByVal showAngle As Boolean) As String
        Dim text As String

        ' When both flags are off, the fallback text is returned. Callers add a label only when
        ' the text is neither null nor empty.
        If showLength AndAlso showAngle Then
            Dim angle As Single = CalculateLineAngle(p1, p2)
            text = String.Format(c.fl.chj(), length, angle)
        ElseIf showLength Then
            text = String.Format(c.fl.chk(), length)
        ElseIf showAngle Then
            Dim angle As Single = CalculateLineAngle(p1, p2)
            text = String.Format(c.fl.chl(), angle)
        Else
            text = c.fl.cao()
        End If

        Return text
    End Function

    ' ========================================================================
    ' LINE MEASUREMENT METHODS
    ' ========================================================================

    ''' <summary>
    ''' Creates lengths for placement mode or polyline preview
    ''' </summary>
    Private Sub CreatePreviewLineMeasurements(ByVal measurements As List(Of MeasurementTypes.MeasurementInfo),
                                  ByVal vertices As IReadOnlyList(Of Vertex),
                                  ByVal dropPreviewEndPoint As PointF,
                                  ByVal showLength As Boolean,
                                  ByVal showAngle As Boolean)
        ' Validate inputs - need at least 1 existing vertex to draw to the preview point
        If vertices Is Nothing OrElse vertices.Count = 0 Then
            Return
        End If

        ' Use tangent snap data endpoint if available, otherwise snap point, otherwise raw mouse position
        Dim cursorPosition As PointF
        ' Snap precedence: a tangent snap endpoint wins over a vertex or line snap, which wins
        ' over the raw cursor.
        If InteractionState.TangentSnapData.HasValue Then
            ' Tangent snapping is active: use the snap point
            cursorPosition = InteractionState.TangentSnapData.Value.EndPoint
        ElseIf InteractionState.SnapPoint.HasValue Then
            ' Vertex/line snapping is active: use the snap point
            cursorPosition = InteractionState.SnapPoint.Value
        Else
            ' No snapping: use raw mouse position
            cursorPosition = dropPreviewEndPoint
        End If

        ' Create existing line measurements (vertices to vertices)
        ' Use tangent-aware points for vertex-to-vertex measurements
        If vertices.Count >= 2 Then
            For i As Integer = 0 To vertices.Count - 2
                ' For the last existing segment, use cursor position as the end point
                Dim endPoint As PointF
                If i = vertices.Count - 2 Then
                    endPoint = cursorPosition
                Else
                    ' GetTangentAwareSegmentPoints reads its end point only when it reaches the
                    ' last vertex. That happens only for i = Count - 2, so the value passed for
                    ' earlier segments is never read.
                    endPoint = dropPreviewEndPoint
                End If

                ' Use tangent-aware start and end points
                Dim tangentAwarePoints = GetTangentAwareSegmentPoints(vertices, i, endPoint)
                Dim segStart As PointF = tangentAwarePoints.Item1
                Dim segEnd As PointF = tangentAwarePoints.Item2
                Dim segmentText As String = FormatLineText(GeometryUtils_Core.Distance(segStart, segEnd), segStart, segEnd, showLength, showAngle)

                If Not String.IsNullOrEmpty(segmentText) Then
                    ' Committed segments are dark orange and the live segment to the cursor is
                    ' red. Both use priority 0, unlike the priority 1 given to selected and
                    ' hovered shapes.
                    measurements.Add(New MeasurementTypes.MeasurementInfo() With {
                        .SegmentStart = segStart,
                        .SegmentEnd = segEnd,
                        .Text = segmentText,
                        .Color = Color.DarkOrange,
                        .Priority = 0,
                        .MeasurementType = MeasurementKind.Length
                    })
                End If
            Next
        End If

        ' This is the measurement from the last vertex to the cursor position
        ' Uses a tangent-aware starting point if the vertex has a bend
        Dim finalStartPoint As PointF

        ' With a single vertex there is no earlier bend, so the live segment starts at the raw
        ' vertex position.
        If vertices.Count = 1 Then
            finalStartPoint = vertices.Last().Position
        Else
            finalStartPoint = PathBuilder_Helpers.GetVisualLineStartPoint_TangentAware(vertices, cursorPosition)
        End If

        ' This label is added for any vertex count of one or more, so the segment to the cursor is
        ' measured from the first click.
        Dim lineText As String = FormatLineText(GeometryUtils_Core.Distance(finalStartPoint, cursorPosition), finalStartPoint, cursorPosition, showLength, showAngle)
        If Not String.IsNullOrEmpty(lineText) Then
            measurements.Add(New MeasurementTypes.MeasurementInfo() With {
                .SegmentStart = finalStartPoint,
                .SegmentEnd = cursorPosition,
                .Text = lineText,
                .Color = Color.Red,
                .Priority = 0,
                .MeasurementType = MeasurementKind.Length
            })
        End If
    End Sub

    ''' <summary>
    ''' Creates measurements for selected shapes in selection mode
    ''' </summary>
    Private Sub CreateSelectionLineMeasurements(ByVal measurements As List(Of MeasurementTypes.MeasurementInfo),
                                 ByVal model As DrawingModel,
                                 ByVal showLength As Boolean,
                                 ByVal showAngle As Boolean)
        Dim allSelectedShapes As List(Of PolylineShape) = SelectionManager.AllSelectedShapes

        For i As Integer = 0 To allSelectedShapes.Count - 1
            Dim shape As PolylineShape = allSelectedShapes(i)

            ' Shapes with fewer than two vertices have no segments and are skipped. They still
            ' consume their index i, so the colours of later shapes do not shift.
            If shape.VertexCount < 2 Then Continue For

            Dim shapeColor As Color = MeasurementTypes.GetShapeColor(i)
            Dim geometry As GeometryCalculator.ShapeGeometryCache = GeometryCalculator.CalculateShapeGeometry(shape)

            For Each seg As Segment In shape.Segments
                Dim segmentStart As PointF
                Dim segmentEnd As PointF
                Dim dist As Single

                ' Without cached tangent points the segment falls back to its straight-line
                ' points. Its length then comes from seg.ActualLength rather than from those two
                ' points.
                If geometry.SegmentPoints.ContainsKey(seg) Then
                    Dim tangentPts = geometry.SegmentPoints(seg)
                    segmentStart = tangentPts.Item1
                    segmentEnd = tangentPts.Item2
                    dist = GeometryUtils_Core.Distance(segmentStart, segmentEnd)
                Else
                    segmentStart = seg.StraightLineStartPoint
                    segmentEnd = seg.StraightLineEndPoint
                    dist = seg.ActualLength
                End If

                Dim segText As String = FormatLineText(dist, segmentStart, segmentEnd, showLength, showAngle)
                If Not String.IsNullOrEmpty(segText) Then
                    measurements.Add(New MeasurementTypes.MeasurementInfo() With {
                        .SegmentStart = segmentStart,
                        .SegmentEnd = segmentEnd,
                        .Text = segText,
                        .Color = shapeColor,
                        .Priority = 1,
                        .MeasurementType = MeasurementKind.Length
                    })
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Creates measurements for a hovered shape
    ''' </summary>
    Private Sub CreateHoverLineMeasurements(ByVal measurements As List(Of MeasurementTypes.MeasurementInfo),
                              ByVal shape As PolylineShape,
                              ByVal showLength As Boolean,
                              ByVal showAngle As Boolean)
        If shape Is Nothing OrElse shape.VertexCount < 2 Then Return

        Dim geometry As GeometryCalculator.ShapeGeometryCache = GeometryCalculator.CalculateShapeGeometry(shape)

        For Each seg As Segment In shape.Segments
            Dim segmentStart As PointF
            Dim segmentEnd As PointF
            Dim dist As Single

            ' This is the same fallback as the selection path, so keep both paths in step.
            If geometry.SegmentPoints.ContainsKey(seg) Then
                Dim tangentPts = geometry.SegmentPoints(seg)
                segmentStart = tangentPts.Item1
                segmentEnd = tangentPts.Item2
                dist = GeometryUtils_Core.Distance(segmentStart, segmentEnd)
            Else
                segmentStart = seg.StraightLineStartPoint
                segmentEnd = seg.StraightLineEndPoint
                dist = seg.ActualLength
            End If

            Dim segText As String = FormatLineText(dist, segmentStart, segmentEnd, showLength, showAngle)
            If Not String.IsNullOrEmpty(segText) Then
                measurements.Add(New MeasurementTypes.MeasurementInfo() With {
                    .SegmentStart = segmentStart,
                    .SegmentEnd = segmentEnd,
                    .Text = segText,
                    .Color = Color.DarkBlue,
                    .Priority = 1,
                    .MeasurementType = MeasurementKind.Length
                })
            End If
        Next
    End Sub

    ' ========================================================================
    ' BEND MEASUREMENT METHODS
    ' ========================================================================

    ''' <summary>
    ''' Calculates a normalized unit vector
    ''' </summary>
    Private Function Normalize(ByVal vec As PointF) As PointF
        Dim length As Single = CSng(Math.Sqrt(vec.X * vec.X + vec.Y * vec.Y))
        ' Vectors shorter than 0.001 return (0, 0) instead of dividing by a near-zero length, so
        ' any dot product with the result is 0.
        If length < 0.001F Then
            Return New PointF(0, 0)
        End If
        Return New PointF(vec.X / length, vec.Y / length)
    End Function

    ''' <summary>
    ''' Gets the midpoint of a bend arc for angle measurement placement
    ''' </summary>
    Private Function GetBendMidpoint(ByVal geom As GeometryUtils_Bends.BendGeometry) As PointF
        ' Invalid geometry returns PointF.Empty, the origin.
        If Not geom.IsValid Then
            Return PointF.Empty
        End If

        ' Return midpoint of bend arc
        If geom.BendType = BendType.Circular Then
            ' For arcs, return the point at the middle of the sweep angle
            Dim centerX As Single = geom.ArcCenter.X
            Dim centerY As Single = geom.ArcCenter.Y
            Dim radius As Single = CSng(Math.Sqrt((geom.TangentPoint1.X - centerX) * (geom.TangentPoint1.X - centerX) +
                                                    (geom.TangentPoint1.Y - centerY) * (geom.TangentPoint1.Y - centerY)))
            ' Start and sweep are in degrees: a start of 30 and a sweep of 60 place the label at
            ' 60 degrees on the circle. The radius is the centre-to-tangent-point distance of the
            ' computed geometry, not the vertex's radius.
            Dim midAngle As Double = (geom.StartAngle + geom.SweepAngle / 2.0F) * Math.PI / 180.0
            Return New PointF(
                CSng(centerX + radius * Math.Cos(midAngle)),
                CSng(centerY + radius * Math.Sin(midAngle))
            )
        Else ' Curve
            ' For curves, return point at t=0.5 of the cubic Bezier
            Return EvaluateCubicBezier(geom.TangentPoint1, geom.ControlPoint1, geom.ControlPoint2, geom.TangentPoint2, 0.5F)
        End If
    End Function

    ''' <summary>
    ''' Evaluates a cubic Bezier curve at parameter t
    ''' </summary>
    Private Function EvaluateCubicBezier(ByVal p0 As PointF, ByVal p1 As PointF, ByVal p2 As PointF, ByVal p3 As PointF, ByVal t As Single) As PointF
        ' This is the Bernstein form of a cubic Bezier. At t = 0.5 the weights are 1/8, 3/8, 3/8
        ' and 1/8, so x-coordinates 0, 0, 10, 10 give 5. t is the curve parameter, so 0.5 is not
        ' necessarily half the curve length.
        Dim oneMinusT As Single = 1 - t
        Dim t2 As Single = t * t
        Dim oneMinusT2 As Single = oneMinusT * oneMinusT
        Dim oneMinusT3 As Single = oneMinusT2 * oneMinusT
        Dim t3 As Single = t2 * t

        Dim x As Single = oneMinusT3 * p0.X + 3 * oneMinusT2 * t * p1.X + 3 * oneMinusT * t2 * p2.X + t3 * p3.X
        Dim y As Single = oneMinusT3 * p0.Y + 3 * oneMinusT2 * t * p1.Y + 3 * oneMinusT * t2 * p2.Y + t3 * p3.Y

        Return New PointF(x, y)
    End Function

    ''' <summary>
    ''' Arc bends report the vertex radius, while curve bends report a value computed from the four
    ''' Bezier points. Keep the branches of both overloads in step; they differ only in where the
    ''' radius comes from.
    ''' </summary>
    Private Function FormatBendText(ByVal bendGeom As GeometryUtils_Bends.BendGeometry,
                            ByVal bendVertex As Vertex,
                            ByVal angle As Single, ByVal showBendRadius As Boolean, ByVal showAngle As Boolean) As String
        Dim bendText As String

        If showBendRadius AndAlso showAngle Then
            If bendGeom.BendType = BendType.Circular Then
                ' For arcs, use the bend radius from the vertex
                bendText = String.Format(c.fl.chm(), BendMeasurementUtilities.FormatBendRadius(bendVertex.BendRadius), angle)
            Else
                ' For curves, use the curve length
                Dim curveLength As Single = BendMeasurementUtilities.CalculateBezierArcLength(bendGeom.TangentPoint1, bendGeom.ControlPoint1, bendGeom.ControlPoint2, bendGeom.TangentPoint2)
                bendText = String.Format(c.fl.chn(), curveLength, angle)
            End If
        ElseIf showBendRadius Then
            If bendGeom.BendType = BendType.Circular Then
                ' For arcs, use the bend radius from the vertex
                bendText = BendMeasurementUtilities.FormatBendRadius(bendVertex.BendRadius)
            Else
                ' For curves, use the curve length
                Dim curveLength As Single = BendMeasurementUtilities.CalculateBezierArcLength(bendGeom.TangentPoint1, bendGeom.ControlPoint1, bendGeom.ControlPoint2, bendGeom.TangentPoint2)
                bendText = String.Format(c.fl.cho(), curveLength)
            End If
        ElseIf showAngle Then
            bendText = String.Format(c.fl.chp(), angle)
        Else
            bendText = c.fl.cao()
        End If

        Return bendText
    End Function

    ''' <summary>
    ''' Formats bend text with overloaded radius parameter
    ''' </summary>
    Private Function FormatBendText(ByVal bendGeom As GeometryUtils_Bends.BendGeometry,
                            ByVal radius As Single,
                            ByVal angle As Single, ByVal showBendRadius As Boolean, ByVal showAngle As Boolean) As String
        Dim bendText As String

        If showBendRadius AndAlso showAngle Then
            If bendGeom.BendType = BendType.Circular Then
                ' For arcs, use the bend radius
                bendText = String.Format(c.fl.chm(), BendMeasurementUtilities.FormatBendRadius(radius), angle)
            Else
                ' For curves, use the curve length
                Dim curveLength As Single = BendMeasurementUtilities.CalculateBezierArcLength(bendGeom.TangentPoint1, bendGeom.ControlPoint1, bendGeom.ControlPoint2, bendGeom.TangentPoint2)
                bendText = String.Format(c.fl.chn(), curveLength, angle)
            End If
        ElseIf showBendRadius Then
            If bendGeom.BendType = BendType.Circular Then
                ' For arcs, use the bend radius
                bendText = BendMeasurementUtilities.FormatBendRadius(radius)
            Else
                ' For curves, use the curve length
                Dim curveLength As Single = BendMeasurementUtilities.CalculateBezierArcLength(bendGeom.TangentPoint1, bendGeom.ControlPoint1, bendGeom.ControlPoint2, bendGeom.TangentPoint2)
                bendText = String.Format(c.fl.cho(), curveLength)
            End If
        ElseIf showAngle Then
            bendText = String.Format(c.fl.chp(), angle)
        Else
            bendText = c.fl.cao()
        End If

        Return bendText
    End Function

    ''' <summary>
    ''' Creates bend measurements for placement mode or polyline preview
    ''' Shows bends at existing vertices and anticipated bend for dragging vertex
    ''' </summary>
    Private Sub CreatePreviewBendMeasurements(ByVal measurements As List(Of MeasurementTypes.MeasurementInfo),
                                 ByVal vertices As IReadOnlyList(Of Vertex),
                                 ByVal mouseCursorPosition As PointF, ByVal showBendRadius As Boolean, ByVal showAngle As Boolean)
        ' Need at least 2 vertices to calculate bends
        If vertices Is Nothing OrElse vertices.Count < 2 Then
            Return
        End If

        ' Use tangent snap data endpoint if available, otherwise snap point, otherwise raw mouse position
        Dim cursorPosition As PointF
        ' Keep this precedence identical to CreatePreviewLineMeasurements, or bend labels and
        ' length labels will be computed against different end points.
        If InteractionState.TangentSnapData.HasValue Then
            ' Tangent snapping is active: use the snap point
            cursorPosition = InteractionState.TangentSnapData.Value.EndPoint
        ElseIf InteractionState.SnapPoint.HasValue Then
            ' Vertex/line snapping is active: use the snap point
            cursorPosition = InteractionState.SnapPoint.Value
        Else
            ' No snapping: use raw mouse position
            cursorPosition = mouseCursorPosition
        End If

        ' Iterate through vertices to calculate bends
        ' Use tangent-aware points, not raw vertex positions
        Dim lastTangentPoint As PointF = VertexPositionCache.GetPosition(vertices(0))

        ' Vertex 0 is never measured as a bend because it has no incoming side. lastTangentPoint
        ' carries each bend's exit point forward to the next vertex.
        For i As Integer = 1 To vertices.Count - 1
            Dim currentVertex As Vertex = vertices(i)
            Dim nextBezierEndPosition As PointF

            ' Determine what P1 point to use for this vertex
            If i < vertices.Count - 1 Then
                ' Not the last vertex: use next vertex's position as P1
                nextBezierEndPosition = VertexPositionCache.GetPosition(vertices(i + 1))
            Else
                ' Last vertex is the preview vertex: use cursor position as P1
                nextBezierEndPosition = cursorPosition
            End If

            ' Try to calculate bend geometry
            Dim bendGeom As GeometryUtils_Bends.BendGeometry

            ' CalculateBend is called only when the vertex has a significant radius or tangent.
            ' Otherwise the geometry is marked invalid and the vertex gets no bend label.
            If GeometryConstants.HasSignificantBend(currentVertex.BendRadius) OrElse
               GeometryConstants.HasSignificantTangent(currentVertex.TangentDistance) OrElse
               GeometryConstants.HasSignificantTangent(currentVertex.TangentDistance1) OrElse
               GeometryConstants.HasSignificantTangent(currentVertex.TangentDistance2) Then
                ' Calculate bend geometry with proper parameters
                bendGeom = GeometryUtils_Bends.CalculateBend(lastTangentPoint, VertexPositionCache.GetPosition(currentVertex), nextBezierEndPosition, currentVertex.BendRadius, currentVertex.EffectiveTangentDistance1, currentVertex.EffectiveTangentDistance2, currentVertex.BulgeFactor)
            Else
                bendGeom = New GeometryUtils_Bends.BendGeometry() With {.IsValid = False}
            End If

            If bendGeom.IsValid Then
                ' The incoming direction starts at the previous bend's exit point, not at the
                ' previous vertex, so the angle follows the line as drawn. If the two points
                ' coincide, Normalize returns (0, 0), the dot product is 0 and the angle comes out
                ' as 90 degrees.
                Dim vecIn = Normalize(New PointF(VertexPositionCache.GetPosition(currentVertex).X - lastTangentPoint.X,
                                                             VertexPositionCache.GetPosition(currentVertex).Y - lastTangentPoint.Y))
                Dim vecOut = Normalize(New PointF(nextBezierEndPosition.X - VertexPositionCache.GetPosition(currentVertex).X,
                                                              nextBezierEndPosition.Y - VertexPositionCache.GetPosition(currentVertex).Y))
                Dim dotProduct As Single = vecIn.X * vecOut.X + vecIn.Y * vecOut.Y
                ' Clamping keeps single-precision rounding from pushing the dot product just
                ' outside [-1, 1], where Math.Acos returns NaN. The result is the turn between the
                ' incoming and outgoing directions in degrees: 0 for straight through, 90 for a
                ' square corner, 180 for a full reversal.
                Dim angle As Single = CSng(Math.Acos(Math.Max(-1.0F, Math.Min(1.0F, dotProduct))) * 180.0 / Math.PI)

                ' The preview passes the vertex radius explicitly through the Single overload.
                Dim bendText As String = FormatBendText(bendGeom, currentVertex.BendRadius, angle, showBendRadius, showAngle)

                If Not String.IsNullOrEmpty(bendText) Then
                    ' Place the bend label at the middle of the bend
                    Dim angleVertex As PointF = GetBendMidpoint(bendGeom)

                    measurements.Add(New MeasurementTypes.MeasurementInfo With {
                        .SegmentStart = PointF.Empty,
                        .SegmentEnd = PointF.Empty,
                        .AngleVertex = angleVertex,
                        .Text = bendText,
                        .Color = Color.DarkGreen,
                        .Priority = 0,
                        .MeasurementType = MeasurementKind.Bend
                    })
                End If

                ' Update lastTangentPoint to the TangentPoint2 of the bend geometry
                lastTangentPoint = bendGeom.TangentPoint2
            Else
                ' Vertex doesn't bend - update lastTangentPoint to the vertex position
                lastTangentPoint = VertexPositionCache.GetPosition(currentVertex)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Creates bend measurements for selected shapes in selection mode
    ''' </summary>
    Private Sub CreateSelectionBendMeasurements(ByVal measurements As List(Of MeasurementTypes.MeasurementInfo),
                                 ByVal model As DrawingModel,
                                 ByVal showBendRadius As Boolean, ByVal showAngle As Boolean)
        Dim allSelectedShapes As List(Of PolylineShape) = SelectionManager.AllSelectedShapes

        For shapeIndex As Integer = 0 To allSelectedShapes.Count - 1
            Dim shape As PolylineShape = allSelectedShapes(shapeIndex)
            ' The bend colour is derived from the same per-shape colour as the length labels, so a
            ' shape's bends and segments match by index.
            Dim shapeColor As Color = MeasurementTypes.GetBendRadiusColor(MeasurementTypes.GetShapeColor(shapeIndex))
            Dim geometry As GeometryCalculator.ShapeGeometryCache = GeometryCalculator.CalculateShapeGeometry(shape)

            For vertexIndex As Integer = 0 To shape.VertexCount - 1
                Dim currentVertex As Vertex = shape.GetVertexAt(vertexIndex)

                ' Only vertices with an entry in BendGeometries get a bend label.
                If geometry.BendGeometries.ContainsKey(currentVertex) Then
                    Dim bendGeom As GeometryUtils_Bends.BendGeometry = geometry.BendGeometries(currentVertex)
                    Dim angle As Single = CalculateVertexAngle(shape, vertexIndex, geometry)
                    Dim bendText As String = FormatBendText(bendGeom, currentVertex, angle, showBendRadius, showAngle)

                    If Not String.IsNullOrEmpty(bendText) Then
                        Dim angleVertex As PointF = GetBendMidpoint(bendGeom)
                        measurements.Add(New MeasurementTypes.MeasurementInfo() With {
                            .SegmentStart = PointF.Empty,
                            .SegmentEnd = PointF.Empty,
                            .AngleVertex = angleVertex,
                            .Text = bendText,
                            .Color = shapeColor,
                            .Priority = 1,
                            .MeasurementType = MeasurementKind.Bend
                        })
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Creates bend measurements for a hovered shape
    ''' </summary>
    Private Sub CreateHoverBendMeasurements(ByVal measurements As List(Of MeasurementTypes.MeasurementInfo),
                              ByVal shape As PolylineShape,
                              ByVal showBendRadius As Boolean, ByVal showAngle As Boolean)
        ' Hover labels use fixed colours (DarkBlue for lengths, DarkOliveGreen for bends) rather
        ' than per-shape colours, since there is a single hovered shape.
        If shape Is Nothing Then Return

        Dim geometry As GeometryCalculator.ShapeGeometryCache = GeometryCalculator.CalculateShapeGeometry(shape)

        For vertexIndex As Integer = 0 To shape.VertexCount - 1
            Dim currentVertex As Vertex = shape.GetVertexAt(vertexIndex)

            If geometry.BendGeometries.ContainsKey(currentVertex) Then
                Dim bendGeom As GeometryUtils_Bends.BendGeometry = geometry.BendGeometries(currentVertex)
                Dim angle As Single = CalculateVertexAngle(shape, vertexIndex, geometry)
                Dim bendText As String = FormatBendText(bendGeom, currentVertex, angle, showBendRadius, showAngle)

                If Not String.IsNullOrEmpty(bendText) Then
                    Dim angleVertex As PointF = GetBendMidpoint(bendGeom)
                    measurements.Add(New MeasurementTypes.MeasurementInfo() With {
                        .SegmentStart = PointF.Empty,
                        .SegmentEnd = PointF.Empty,
                        .AngleVertex = angleVertex,
                        .Text = bendText,
                        .Color = Color.DarkOliveGreen,
                        .Priority = 1,
                        .MeasurementType = MeasurementKind.Bend
                    })
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Get midpoint between two points (used for length measurement placement)
    ''' </summary>
    Public Function GetMidpoint(ByVal p1 As PointF, ByVal p2 As PointF) As PointF
        ' For example, (0, 0) and (10, 4) give (5, 2).
        Return New PointF((p1.X + p2.X) / 2, (p1.Y + p2.Y) / 2)
    End Function

    ''' <summary>
    ''' Get measurement font size based on current zoom level
    ''' </summary>
    Public Function GetMeasurementFontSize() As Single
        ' Get zoom factor from ViewManager
        Dim zoom As Single = ViewManager.GetZoomFactor()
        ' Scale the font down at high zoom to prevent text overlap
        If zoom >= 3.0F Then
            ' Font size falls as zoom rises: zoom 1.5 gives 8, 0.3 gives 10 and 0.1 gives 12.
            ' Thresholds are checked from the top, so a boundary value belongs to the band above
            ' it; zoom 2.0 gives 7.
            Return 6.0F   ' Very small at max zoom (3x)
        ElseIf zoom >= 2.0F Then
            Return 7.0F   ' Small at 2x zoom
        ElseIf zoom >= 1.0F Then
            Return 8.0F   ' Medium-small at 1x zoom
        ElseIf zoom >= 0.5F Then
            Return 9.0F   ' Medium at 0.5x zoom
        ElseIf zoom >= 0.25F Then
            Return 10.0F  ' Normal at 0.25x zoom
        Else
            Return 12.0F  ' Larger when zoomed out
        End If
    End Function

    ''' <summary>
    ''' Gets the tangent-aware points for a segment at given vertex indices
    ''' For vertices with bends, returns TangentPoint2 of the incoming bend and appropriate point of the outgoing bend
    ''' </summary>
    Private Function GetTangentAwareSegmentPoints(ByVal vertices As IReadOnlyList(Of Vertex), ByVal segmentEndVertexIndex As Integer, ByVal finalEndPoint As PointF) As Tuple(Of PointF, PointF)
        Dim vertexCount As Integer = vertices.Count

        ' For out-of-range cases, just return raw positions
        If vertexCount < 2 OrElse segmentEndVertexIndex < 0 OrElse segmentEndVertexIndex >= vertexCount - 1 Then
            If segmentEndVertexIndex >= 0 AndAlso segmentEndVertexIndex < vertexCount - 1 Then
                Return Tuple.Create(vertices(segmentEndVertexIndex).Position, vertices(segmentEndVertexIndex + 1).Position)
            End If
            ' Out-of-range indices yield a zero-length pair at PointF.Empty.
            Return Tuple.Create(PointF.Empty, PointF.Empty)
        End If

        ' Build up the path point by point, tracking tangent-away points
        Dim pathPoint As PointF = VertexPositionCache.GetPosition(vertices(0))
        Dim lastTangentPoint As PointF = pathPoint

        ' Iterate to find the segment we care about (from vertex[segmentEndVertexIndex] to vertex[segmentEndVertexIndex+1])
        For i As Integer = 1 To vertexCount - 1
            ' Bends are replayed from vertex 0 because each bend's incoming point is the previous
            ' bend's exit point, so a bend cannot be computed on its own. Each call is linear in
            ' the vertex count, which makes the preview loop that calls it once per segment
            ' quadratic.
            Dim currentVertex As Vertex = vertices(i)
            Dim nextPoint As PointF

            ' Determine what P1 point to use
            If i < vertexCount - 1 Then
                ' Not the last vertex: use next vertex's position
                nextPoint = VertexPositionCache.GetPosition(vertices(i + 1))
            Else
                ' Last vertex: use final end point (which may be tangent-snapped)
                nextPoint = finalEndPoint
            End If

            ' Calculate bend geometry with proper parameters
            Dim bendGeometry As GeometryUtils_Bends.BendGeometry
            If GeometryConstants.HasSignificantBend(currentVertex.BendRadius) OrElse
               GeometryConstants.HasSignificantTangent(currentVertex.TangentDistance) OrElse
               GeometryConstants.HasSignificantTangent(currentVertex.TangentDistance1) OrElse
               GeometryConstants.HasSignificantTangent(currentVertex.TangentDistance2) Then
                bendGeometry = GeometryUtils_Bends.CalculateBend(pathPoint, VertexPositionCache.GetPosition(currentVertex), nextPoint, currentVertex.BendRadius, currentVertex.EffectiveTangentDistance1, currentVertex.EffectiveTangentDistance2, currentVertex.BulgeFactor)
            Else
                bendGeometry = New GeometryUtils_Bends.BendGeometry() With {.IsValid = False}
            End If

            ' Check if this vertex is the end vertex of our target segment
            If i - 1 = segmentEndVertexIndex Then
                ' This is where we stop - determine the end point
                Dim segmentEnd As PointF
                ' The segment stops where this vertex's bend begins, so its length excludes the
                ' arc.
                If bendGeometry.IsValid Then
                    ' This vertex has a bend - use TangentPoint1 (where the bend starts)
                    segmentEnd = bendGeometry.TangentPoint1
                Else
                    ' No bend - use the vertex position
                    segmentEnd = VertexPositionCache.GetPosition(currentVertex)
                End If

                ' The segment runs from where the previous bend ends (its TangentPoint2, or the
                ' previous vertex if it has no bend) to where this vertex's bend begins
                ' (TangentPoint1). The measured length is therefore only the straight part between
                ' two arcs.
                Return Tuple.Create(lastTangentPoint, segmentEnd)
            End If

            ' Update tracking variables
            If bendGeometry.IsValid Then
                ' Both trackers move to the bend exit, and the next bend is computed from here.
                ' Without this update the next segment would be measured from an outdated point.
                lastTangentPoint = bendGeometry.TangentPoint2
                pathPoint = bendGeometry.TangentPoint2
            Else
                lastTangentPoint = VertexPositionCache.GetPosition(currentVertex)
                pathPoint = lastTangentPoint
            End If
        Next

        ' Fallback: should not reach here, but return the vertex positions
        Return Tuple.Create(VertexPositionCache.GetPosition(vertices(segmentEndVertexIndex)), VertexPositionCache.GetPosition(vertices(segmentEndVertexIndex + 1)))
    End Function

    ''' <summary>
    ''' Calculate angle between two shape vertexes (not bend control points)
    ''' Finds segments adjacent to the shape vertexes and calculates angle based on those segments
    ''' </summary>
    Private Function CalculateVertexAngle(ByVal shape As PolylineShape, ByVal vertexIndex As Integer, ByVal geometry As GeometryCalculator.ShapeGeometryCache) As Single
        ' Fewer than three vertices, an open end or a missing adjoining segment all return 0, and
        ' that 0 is passed on as the label angle.
        Dim vertexCount As Integer = shape.VertexCount

        ' Need at least 3 vertexes to have an angle
        If vertexCount < 3 Then Return 0

        Dim vertices As List(Of Vertex) = shape.Vertices
        Dim segments As List(Of Segment) = shape.Segments

        ' Get the vertex we're calculating the angle for
        Dim currentVertex As Vertex = vertices(vertexIndex)
        Dim vertexPosition As PointF = currentVertex.Position

        ' Find the segments that connect to this vertex
        Dim prevIndex As Integer = If(shape.IsClosed, (vertexIndex - 1 + vertexCount) Mod vertexCount, vertexIndex - 1)
        ' prevIndex wraps on closed shapes: with 5 vertices, vertex 0 pairs with vertex 4. On open
        ' shapes the first vertex gets -1 and the angle is 0.
        If prevIndex < 0 Then Return 0

        ' Segments may be stored in either direction, so both orientations are matched. The search
        ' is linear in the segment count and runs for every labelled vertex.
        Dim segmentIn As Segment = segments.FirstOrDefault(Function(s) (s.StartVertex Is vertices(prevIndex) AndAlso s.EndVertex Is currentVertex) OrElse (s.StartVertex Is currentVertex AndAlso s.EndVertex Is vertices(prevIndex)))

        Dim nextIndex As Integer = If(shape.IsClosed, (vertexIndex + 1) Mod vertexCount, vertexIndex + 1)
        ' Likewise, vertex 4 of 5 wraps to vertex 0 when the shape is closed and returns 0 when it
        ' is open.
        If nextIndex >= vertexCount Then Return 0

        Dim segmentOut As Segment = segments.FirstOrDefault(Function(s) (s.StartVertex Is currentVertex AndAlso s.EndVertex Is vertices(nextIndex)) OrElse (s.StartVertex Is vertices(nextIndex) AndAlso s.EndVertex Is currentVertex))

        If segmentIn Is Nothing OrElse segmentOut Is Nothing Then Return 0

        ' Get the bend-aware points for incoming segment
        Dim inSegStart As PointF, inSegEnd As PointF
        ' Points are reoriented so the incoming segment ends at the vertex and the outgoing one
        ' starts there. Without this, a segment stored the other way round would flip its
        ' direction and turn an angle a into 180 - a.
        If geometry.SegmentPoints.ContainsKey(segmentIn) Then
            Dim points = geometry.SegmentPoints(segmentIn)
            ' Orient the points so the segment ends at the vertex
            If segmentIn.EndVertex Is currentVertex Then
                inSegStart = points.Item1
                inSegEnd = points.Item2
            Else
                inSegStart = points.Item2
                inSegEnd = points.Item1
            End If
        Else
            inSegStart = If(segmentIn.EndVertex Is currentVertex, segmentIn.StraightLineStartPoint, segmentIn.StraightLineEndPoint)
            inSegEnd = If(segmentIn.EndVertex Is currentVertex, segmentIn.StraightLineEndPoint, segmentIn.StraightLineStartPoint)
        End If

        ' Get the bend-aware points for outgoing segment
        Dim outSegStart As PointF, outSegEnd As PointF
        If geometry.SegmentPoints.ContainsKey(segmentOut) Then
            Dim points = geometry.SegmentPoints(segmentOut)
            ' Orient the points so the segment starts at the vertex
            If segmentOut.StartVertex Is currentVertex Then
                outSegStart = points.Item1
                outSegEnd = points.Item2
            Else
                outSegStart = points.Item2
                outSegEnd = points.Item1
            End If
        Else
            outSegStart = If(segmentOut.StartVertex Is currentVertex, segmentOut.StraightLineStartPoint, segmentOut.StraightLineEndPoint)
            outSegEnd = If(segmentOut.StartVertex Is currentVertex, segmentOut.StraightLineEndPoint, segmentOut.StraightLineStartPoint)
        End If

        ' Calculate direction vectors and angle between them
        Dim vecIn = Normalize(New PointF(inSegEnd.X - inSegStart.X, inSegEnd.Y - inSegStart.Y))
        Dim vecOut = Normalize(New PointF(outSegEnd.X - outSegStart.X, outSegEnd.Y - outSegStart.Y))
        Dim dotProduct As Single = vecIn.X * vecOut.X + vecIn.Y * vecOut.Y
        Return CSng(Math.Acos(Math.Max(-1.0F, Math.Min(1.0F, dotProduct))) * 180.0 / Math.PI)
    End Function

End Module
