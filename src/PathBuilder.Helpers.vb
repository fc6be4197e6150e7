' ===================================================================
' PathBuilder.Helpers.vb - Bend Geometry Utilities
'
' Contains low-level helper functions for calculating bend geometry and drawing
' tangent-aware path segments. These are used by all completed shape drawing logic.
'
' Construction is handled by:
'   - PathBuilder.OpenShapes.vb (polylines, wires, signals)
'   - PathBuilder.ClosedShapes.vb (rectangles and other closed shapes)
' ===================================================================

Option Strict On
Option Explicit On
Option Infer On

Imports System.Drawing.Drawing2D

Public Module PathBuilder_Helpers

    ' =================================================================
    ' BEND GEOMETRY HELPERS
    ' =================================================================

    ''' <summary>
    ''' Try to create BendGeometry from stored vertex fields (fast path).
    ''' Returns Nothing if stored geometry is unavailable/invalid - caller must fall back to CalculateBend().
    ''' </summary>
    ''' <remarks>
    ''' Uses the stored tangent points, center and angles of the vertex.
    ''' If tangent points are not stored, returns Nothing to trigger fallback calculation.
    ''' </remarks>
    Private Function TryStoredBendGeometry(ByVal v As Vertex) As BendGeometry?
        ' Returning Nothing here makes the caller fall back to a full bend calculation, so a
        ' vertex without stored data still draws.
        If v Is Nothing OrElse Not v.HasStoredBendGeometry Then Return Nothing

        ' Ensure we have valid tangent points
        If v.StoredBendTangent1.IsEmpty OrElse v.StoredBendTangent2.IsEmpty Then Return Nothing

        ' Check the calculated TangentDistance, not BendRadius:
        ' the stored fast path is only used when the tangent distance is effectively zero
        If v.TangentDistance > 0.01F Then Return Nothing

        ' Abs keeps the arc rectangle positive-sized even when BendRadius is negative.
        Dim radius As Single = CSng(Math.Abs(v.BendRadius))

        ' If radius is effectively zero, this is not a valid arc bend - fall back to CalculateBend
        If radius < 0.01F Then Return Nothing

        ' The rectangle bounds the whole circle, which is what AddArc expects; e.g. center
        ' (100,50), radius 20 gives (80,30,40,40).
        Dim arcRect As New RectangleF(v.StoredBendCenter.X - radius, v.StoredBendCenter.Y - radius, radius * 2, radius * 2)

        Return New BendGeometry With {
            .IsValid = True,
            .BendType = BendType.Circular,
            .ArcCenter = v.StoredBendCenter,
            .ArcRectangle = arcRect,
            .TangentPoint1 = v.StoredBendTangent1,
            .TangentPoint2 = v.StoredBendTangent2,
            .StartAngle = v.StoredBendStartAngle,
            .SweepAngle = v.StoredBendSweepAngle
        }
    End Function

    ''' <summary>
    ''' Calculate bend geometry with minimal allocations - centralized logic to replace 8+ CalculateBend() call sites
    ''' uses stored axis geometry and tangent data when available, falls back to CalculateBend() for legacy compatibility
    ''' </summary>
    Friend Function CalculateVertexBendGeometry(ByVal prevPoint As PointF, ByVal v As Vertex, ByVal nextPoint As PointF) As BendGeometry
        ' replace repeated 8+ CalculateBend() call sites with centralized logic
        ' uses stored axis geometry and tangent data when available
        If v.HasStoredAxisGeometry AndAlso v.HasAsymmetricTangents Then
            ' FAST PATH: Use stored axis geometry + tangent data
            Return GeometryUtils_Bends.CalculateBendWithAxisGeometry(v)
        Else
            ' Lookup order: stored axis geometry first, then stored bend geometry, then a full
            ' CalculateBend from the three points.
            Dim stored As BendGeometry? = TryStoredBendGeometry(v)
            If stored.HasValue Then
                ' FALLBACK: Use stored bend geometry
                Return stored.Value
            Else
                ' LEGACY FALLBACK: Use full CalculateBend() for older vertices
                Return GeometryUtils_Bends.CalculateBend(prevPoint, v.Position, nextPoint, v.BendRadius,
                                              v.EffectiveTangentDistance1, v.EffectiveTangentDistance2, v.BulgeFactor)
            End If
        End If
    End Function

    ''' <summary>
    ''' OPTIMIZATION: Adds a line endpoint to a path using bend geometry if available, otherwise uses cached vertex position.
    ''' Reduces path segment creation by reusing calculated tangent points and arc geometry.
    ''' Returns the tangent point if a bend is drawn, otherwise returns the vertex position.
    ''' </summary>
    Friend Function AddLineWithBendGeometry(ByVal path As GraphicsPath, ByVal prevPoint As PointF, ByVal prevV As Vertex, ByVal v As Vertex, ByVal nextV As Vertex) As PointF
        ' Only nextV.Position feeds the bend. prevPoint is where the previous segment ended, which
        ' may be a tangent point rather than the previous vertex position.
        Dim bg As BendGeometry = CalculateVertexBendGeometry(prevPoint, v, nextV.Position)

        If bg.IsValid Then
            ' The straight part stops at the first tangent point so the curve starts exactly where
            ' the line ends.
            path.AddLine(prevPoint, bg.TangentPoint1)

            ' Draw bend geometry based on type
            Select Case bg.BendType
                Case BendType.Circular
                    ' Draw circular arc if rectangle is valid
                    If bg.ArcRectangle.Width > 0 AndAlso bg.ArcRectangle.Height > 0 Then
                        ' A zero-size rectangle adds no arc, and the next line then joins straight
                        ' from TangentPoint1.
                        path.AddArc(bg.ArcRectangle, bg.StartAngle, bg.SweepAngle)
                    End If
                Case BendType.Bezier
                    ' Draw Bezier curve
                    path.AddBezier(bg.TangentPoint1, bg.ControlPoint1, bg.ControlPoint2, bg.TangentPoint2)
            End Select

            ' The next segment must start where the curve ends, not at the vertex itself.
            Return bg.TangentPoint2
        Else
            ' No bend - use cached vertex position
            Dim vPos As PointF = VertexPositionCache.GetPosition(v)
            path.AddLine(prevPoint, vPos)
            Return vPos
        End If
    End Function

    ''' <summary>
    ''' Returns the tangent-aware start point for the visual preview line,
    ''' mirroring the logic inside AddCompletedShapesToPath.  Pass the same
    ''' WorkingVertices list (or the preview list) you display – the function
    ''' itself does not change anything, it only calculates the coordinates
    ''' that the very first segment of a path would begin with.
    ''' </summary>
    Public Function GetVisualLineStartPoint_TangentAware(
        ByVal activeVertices As IReadOnlyList(Of Vertex),
        ByVal rawMousePos As PointF) As PointF

        ' --- Not enough vertices to have a “current” line yet  ➜  no bend
        If activeVertices Is Nothing OrElse activeVertices.Count < 2 Then
            ' With no vertices the line starts at the mouse, and with one vertex it starts at that
            ' vertex.
            Return If(activeVertices Is Nothing OrElse activeVertices.Count = 0,
                  rawMousePos,                          ' start at mouse
                  activeVertices.Last.Position)         ' start = last clicked point
        End If

        ' ----------------------------------------------------------------------
        '  Vertex indices:   0 … (Count-1)
        '  We want the bend that joins the vertex at (Count-2)
        '  i.e. pathSoFar(...point[i]) + Bend_Calculate(prev, point[i], next)
        '  With i = Count-2, next is the rawMousePos point.
        ' ----------------------------------------------------------------------
        Using tmpPath As New GraphicsPath()

            Dim runningEndPt As PointF = activeVertices.First.Position       ' start of path

            ' Every vertex from index 1 onward gets a bend, and the last one bends toward the
            ' mouse. For A,B,C the bends are at B (toward C) and at C (toward the mouse), and the
            ' result is C's second tangent point, or C itself when C has no valid bend.
            For i As Integer = 1 To activeVertices.Count - 1
                Dim prev As Vertex = activeVertices(i - 1)
                Dim cur As Vertex = activeVertices(i)

                ' For all segments except the last: normal vertex-to-vertex
                ' For the last segment: vertex to mouse position
                Dim nxtPos As PointF
                If i = activeVertices.Count - 1 Then
                    nxtPos = rawMousePos               ' last line goes to mouse
                Else
                    nxtPos = activeVertices(i + 1).Position
                End If

                ' Create a temp vertex for coordinate calculation
                Dim nextV As New Vertex(nxtPos, 0)

                ' Each call returns the point where the following segment has to begin.
                runningEndPt = AddLineWithBendGeometry(tmpPath, runningEndPt, prev, cur, nextV)
            Next

            ' After processing all updated segments, runningEndPt is exactly the
            ' coordinate the preview line must start from
            Return runningEndPt
        End Using

    End Function


End Module
