Imports System.Drawing.Drawing2D

Public Module PathBuilder_ClosedShapes

    Friend Sub BuildPathClosedShape(path As GraphicsPath, shape As PolylineShape, drawingModel As DrawingModel)
        Dim verticesInternal As List(Of Vertex) = shape.Vertices
        If verticesInternal.Count < 2 Then Return

        Dim vtxCount As Integer = verticesInternal.Count
        ' Two vertices have no middle segments for the general loop, so they take a separate
        ' builder.
        If vtxCount = 2 Then
            ' --- Two-vertex closed shape special case ---
            BuildPathClosedTwoVertexShape(path, verticesInternal(0), verticesInternal(1))
            Return
        End If
        ' --- Vertices for boundary logic ---
        Dim firstVertex As Vertex = verticesInternal(0)
        Dim lastVertex = verticesInternal(vtxCount - 1)

        ' --- Calculate func point (start point) ---
        Dim startPoint As PointF = If(firstVertex.HasStoredBendGeometry AndAlso Not firstVertex.StoredBendTangent1.IsEmpty,
                                      firstVertex.StoredBendTangent1,
                                      firstVertex.Position)

        Dim context0 As Vertex = firstVertex
        Dim context1 As Vertex = verticesInternal(1)
        Dim initialBendGeometry As GeometryUtils_Bends.BendGeometry ' Declare here

        ' Try stored bend geometry first, fall back to calculation
        If context0.HasStoredBendGeometry AndAlso
           Not context0.StoredBendTangent1.IsEmpty AndAlso
           Not context0.StoredBendTangent2.IsEmpty AndAlso
           context0.TangentDistance <= 0.01F AndAlso
           Math.Abs(context0.BendRadius) >= 0.01F Then

            Dim cRadius As Single = Math.Abs(context0.BendRadius)
            Dim arcRect As New RectangleF(context0.StoredBendCenter.X - cRadius,
                                           context0.StoredBendCenter.Y - cRadius,
                                           cRadius * 2.0F, cRadius * 2.0F)
            initialBendGeometry = New GeometryUtils_Bends.BendGeometry() With {
                .IsValid = True, .BendType = BendType.Circular,
                .ArcCenter = context0.StoredBendCenter, .ArcRectangle = arcRect,
                .TangentPoint1 = context0.StoredBendTangent1,
                .TangentPoint2 = context0.StoredBendTangent2,
                .StartAngle = context0.StoredBendStartAngle,
                .SweepAngle = context0.StoredBendSweepAngle
            }
        Else
            ' Calculate bend geometry
            initialBendGeometry = PathBuilder_Helpers.CalculateVertexBendGeometry(lastVertex.Position, context0, context1.Position)

            ' Refine the first bend: walk the shape once to find where the closing bend ends,
            ' then recalculate the first bend from that point.
            If initialBendGeometry.IsValid Then
                Dim walkPoint As PointF = initialBendGeometry.TangentPoint2
                For i As Integer = 1 To vtxCount - 2
                    Dim walkVertex = verticesInternal(i)
                    Dim walkNext = verticesInternal(i + 1)
                    Dim walkBend = PathBuilder_Helpers.CalculateVertexBendGeometry(walkPoint, walkVertex, walkNext.Position)
                    If walkBend.IsValid Then
                        walkPoint = walkBend.TangentPoint2
                    Else
                        walkPoint = walkVertex.Position
                    End If
                Next
                ' The closing bend aims at the first bend's start tangent, matching how the final
                ' segment is drawn below.
                Dim closingBend = PathBuilder_Helpers.CalculateVertexBendGeometry(walkPoint, lastVertex, initialBendGeometry.TangentPoint1)
                If closingBend.IsValid Then
                    Dim refinedBend = PathBuilder_Helpers.CalculateVertexBendGeometry(closingBend.TangentPoint2, context0, context1.Position)
                    If refinedBend.IsValid Then
                        initialBendGeometry = refinedBend
                    End If
                End If
                ' Use Tangent1 of the first bend as the start point
                startPoint = initialBendGeometry.TangentPoint1
            End If
        End If

        ' --- Start at the effective END point of the first bend ---
        Dim startDrawingPoint As PointF

        ' Use Tangent2 if the geometry is valid, otherwise use vertex center
        If initialBendGeometry.IsValid Then
            ' Tracing starts after the first bend and draws that bend last, so the figure closes
            ' exactly where it began.
            startDrawingPoint = initialBendGeometry.TangentPoint2 ' Start after first bend
        Else
            ' No valid bend geometry, start at the vertex center
            startDrawingPoint = VertexPositionCache.GetPosition(context0)
        End If

        ' Handle case where the position is empty, fallback to center
        If startDrawingPoint.IsEmpty Then startDrawingPoint = VertexPositionCache.GetPosition(context0)

        ' --- Trace Path ---
        path.StartFigure()
        Dim currentDrawingPoint As PointF = startDrawingPoint

        ' --- Loop through middle shape segments (v1->v2, v2->v3...) ---
        For i As Integer = 1 To vtxCount - 2
            Dim vtxCurr = verticesInternal(i)
            Dim vtxNext = verticesInternal(i + 1)
            ' Each bend is computed from the point where the previous one ended, so the segments
            ' chain without gaps.
            Dim segmentBendGeometry = PathBuilder_Helpers.CalculateVertexBendGeometry(currentDrawingPoint, vtxCurr, vtxNext.Position)

            If segmentBendGeometry.IsValid Then
                path.AddLine(currentDrawingPoint, segmentBendGeometry.TangentPoint1)

                Select Case segmentBendGeometry.BendType
                    Case BendType.Circular
                        ' A zero-size arc is skipped. The line to TangentPoint1 still keeps the
                        ' outline connected.
                        If segmentBendGeometry.ArcRectangle.Width > 0 AndAlso segmentBendGeometry.ArcRectangle.Height > 0 Then
                            path.AddArc(segmentBendGeometry.ArcRectangle, segmentBendGeometry.StartAngle, segmentBendGeometry.SweepAngle)
                        End If
                    Case BendType.Bezier
                        path.AddBezier(segmentBendGeometry.TangentPoint1, segmentBendGeometry.ControlPoint1, segmentBendGeometry.ControlPoint2, segmentBendGeometry.TangentPoint2)
                End Select

                currentDrawingPoint = segmentBendGeometry.TangentPoint2
            Else
                Dim vertexPos As PointF = VertexPositionCache.GetPosition(vtxCurr)
                path.AddLine(currentDrawingPoint, vertexPos)
                currentDrawingPoint = vertexPos
            End If
        Next

        ' --- Final Function: From last middle shape vertex (or current point) into lastVertex and back to the start point ---

        Dim finalBendGeometry = PathBuilder_Helpers.CalculateVertexBendGeometry(currentDrawingPoint, lastVertex, startPoint)

        If finalBendGeometry.IsValid Then

            ' CRITICAL: Add the line to the START of the bend before drawing the bend itself.
            path.AddLine(currentDrawingPoint, finalBendGeometry.TangentPoint1)

            ' Now, add the bend geometry.
            Select Case finalBendGeometry.BendType
                Case BendType.Circular
                    If finalBendGeometry.ArcRectangle.Width > 0 AndAlso finalBendGeometry.ArcRectangle.Height > 0 Then
                        path.AddArc(finalBendGeometry.ArcRectangle, finalBendGeometry.StartAngle, finalBendGeometry.SweepAngle)
                    End If
                Case BendType.Bezier
                    path.AddBezier(finalBendGeometry.TangentPoint1, finalBendGeometry.ControlPoint1, finalBendGeometry.ControlPoint2, finalBendGeometry.TangentPoint2)
            End Select

            ' Update currentDrawingPoint AFTER drawing the bend.
            currentDrawingPoint = finalBendGeometry.TangentPoint2

        Else
            ' If the bend is invalid, draw a straight line from the current point to the last vertex.
            Dim lastVertexPos As PointF = VertexPositionCache.GetPosition(lastVertex)
            path.AddLine(currentDrawingPoint, lastVertexPos)
            currentDrawingPoint = lastVertexPos ' Update the drawing point
        End If

        ' --- Leg the last bend back to the start of the shape path which we still need to add to the figure ---

        If initialBendGeometry.IsValid Then
            ' CRITICAL: Add the line that completes the inner edge of the first bend.
            path.AddLine(currentDrawingPoint, initialBendGeometry.TangentPoint1)

            ' Now, add the first bend's geometry itself.
            Select Case initialBendGeometry.BendType
                Case BendType.Circular
                    If initialBendGeometry.ArcRectangle.Width > 0 Then
                        path.AddArc(initialBendGeometry.ArcRectangle, initialBendGeometry.StartAngle, initialBendGeometry.SweepAngle)
                    End If
                Case BendType.Bezier
                    path.AddBezier(initialBendGeometry.TangentPoint1, initialBendGeometry.ControlPoint1, initialBendGeometry.ControlPoint2, initialBendGeometry.TangentPoint2)
            End Select
        Else
            ' This else handles the rare case where the first bend is not valid.
            path.AddLine(currentDrawingPoint, startDrawingPoint)
        End If

        ' Closes the figure so that fills treat the outline as one region.
        path.CloseFigure()
    End Sub

    ''' <summary>
    ''' Renders a closed two-vertex shape.
    ''' Uses the stored bends when both vertices carry trusted geometry,
    ''' otherwise builds a stub bend at each endpoint and joins them with two lines.
    ''' </summary>
    Private Sub BuildPathClosedTwoVertexShape(path As GraphicsPath, v1 As Vertex, v2 As Vertex)
        Dim p1 As PointF = VertexPositionCache.GetPosition(v1)
        Dim p2 As PointF = VertexPositionCache.GetPosition(v2)
        ' Coincident endpoints produce no figure at all.
        If p1 = p2 Then Return

        ' When both endpoints carry trusted stored bend geometry, trace the stored arcs directly.
        Dim v1Trusted = v1.IsGeometryTrusted AndAlso v1.HasStoredBendGeometry AndAlso
                        Not v1.StoredBendTangent1.IsEmpty AndAlso Not v1.StoredBendTangent2.IsEmpty AndAlso
                        Math.Abs(v1.BendRadius) >= 0.01F
        Dim v2Trusted = v2.IsGeometryTrusted AndAlso v2.HasStoredBendGeometry AndAlso
                        Not v2.StoredBendTangent1.IsEmpty AndAlso Not v2.StoredBendTangent2.IsEmpty AndAlso
                        Math.Abs(v2.BendRadius) >= 0.01F

        If v1Trusted AndAlso v2Trusted Then
            BuildPathClosedStoredBends(path, v1, v2)
            Return
        End If

        Dim dx As Single = p2.X - p1.X
        Dim dy As Single = p2.Y - p1.Y
        Dim dist As Single = CSng(Math.Sqrt(dx * dx + dy * dy))
        If dist < 0.0001F Then Return

        ' Unit direction from v1 to v2, and below it the perpendicular rotated 90 degrees.
        Dim ndx As Single = dx / dist
        Dim ndy As Single = dy / dist
        Dim px As Single = -ndy
        Dim py As Single = ndx

        ' Stub half-width is at least 4, or 2% of the length. A length of 100 gives 4, and a
        ' length of 500 gives 10.
        Dim tangentDist As Single = Math.Max(4.0F, 0.02F * dist)

        ' Stub points on either side of each endpoint
        Dim v1S1 As New PointF(p1.X - px * tangentDist - ndx * (0.1F * tangentDist),
                               p1.Y - py * tangentDist - ndy * (0.1F * tangentDist))
        Dim v1S2 As New PointF(p1.X + px * tangentDist + ndx * (0.1F * tangentDist),
                               p1.Y + py * tangentDist + ndy * (0.1F * tangentDist))
        Dim v2S1 As New PointF(p2.X + px * tangentDist - ndx * (0.1F * tangentDist),
                               p2.Y + py * tangentDist - ndy * (0.1F * tangentDist))
        Dim v2S2 As New PointF(p2.X - px * tangentDist + ndx * (0.1F * tangentDist),
                               p2.Y - py * tangentDist + ndy * (0.1F * tangentDist))

        Dim bend1 = GeometryUtils_Bends.CalculateBend(v1S1, p1, v1S2, v1.BendRadius, v1.TangentDistance, v1.BulgeFactor)
        Dim bend2 = GeometryUtils_Bends.CalculateBend(v2S1, p2, v2S2, v2.BendRadius, v2.TangentDistance, v2.BulgeFactor)

        ' If either bend fails, the shape collapses to a line traced there and back.
        If Not bend1.IsValid OrElse Not bend2.IsValid Then
            ' Fallback: straight line there and back
            path.AddLine(p1, p2)
            path.AddLine(p2, p1)
            path.CloseFigure()
            Return
        End If

        Dim p1t1 = bend1.TangentPoint1  ' line side of V1 stub
        Dim p1t2 = bend1.TangentPoint2  ' inner side of V1 stub
        Dim p2t2 = bend2.TangentPoint2  ' inner side of V2 stub
        Dim p2t1 = bend2.TangentPoint1  ' line side of V2 stub

        ' Only the tangent points of the bends are used. Within the figure, GraphicsPath joins
        ' p2t2 to p2t1, and CloseFigure joins p1t2 back to p1t1, with straight segments.
        path.AddLine(p1t1, p2t2)   ' Line A
        path.AddLine(p2t1, p1t2)   ' Line B closes the shape
        path.CloseFigure()
    End Sub

    ''' <summary>
    ''' Traces a closed two-vertex shape from the stored bend geometry of both vertices.
    ''' </summary>
    Private Sub BuildPathClosedStoredBends(path As GraphicsPath, v1 As Vertex, v2 As Vertex)
        Dim r1 As Single = Math.Abs(v1.BendRadius)
        ' Arc rectangles use the absolute radius around the stored centre, so a negative radius
        ' still gives a positive size.
        Dim arcRect1 As New RectangleF(v1.StoredBendCenter.X - r1, v1.StoredBendCenter.Y - r1, r1 * 2.0F, r1 * 2.0F)
        Dim r2 As Single = Math.Abs(v2.BendRadius)
        Dim arcRect2 As New RectangleF(v2.StoredBendCenter.X - r2, v2.StoredBendCenter.Y - r2, r2 * 2.0F, r2 * 2.0F)

        path.StartFigure()
        ' A zero-radius arc is skipped. The following line still starts from the previous path
        ' point, so the figure stays connected.
        If arcRect1.Width > 0 AndAlso arcRect1.Height > 0 Then
            path.AddArc(arcRect1, v1.StoredBendStartAngle, v1.StoredBendSweepAngle)
        End If
        ' Order is arc 1, then its exit to arc 2's entry, then arc 2, then back to arc 1's entry.
        path.AddLine(v1.StoredBendTangent2, v2.StoredBendTangent1)
        If arcRect2.Width > 0 AndAlso arcRect2.Height > 0 Then
            path.AddArc(arcRect2, v2.StoredBendStartAngle, v2.StoredBendSweepAngle)
        End If
        path.AddLine(v2.StoredBendTangent2, v1.StoredBendTangent1)
        path.CloseFigure()
    End Sub

End Module
