Imports System.Drawing.Drawing2D
Imports LineBendDrawer.SelectionManager.ClipboardData

Public Module TemporaryGeometryRenderer

    ''' <summary>
    ''' Draws the selection rectangle with proper theming and clipping.
    ''' </summary>
    Public Sub DrawSelectionRectangle(ctx As RenderContext, rect As RectangleF?)
        If Not rect.HasValue Then Return
        ' RectangleF.IsEmpty is also true for a zero or negative width or height. The caller
        ' must pass a normalised rectangle, or a drag up and to the left draws nothing.
        If rect.Value.IsEmpty Then Return ' Don't draw empty rectangles

        Dim selectionPen = GdiCache.GetPen(RenderingConstants.SELECTION_WINDOWS, ctx.FinePenWidth(), DashStyle.Dot)

        Dim selectionFill = GdiCache.GetBrush(RenderingConstants.SELECTION_WINDOWS_FILL)
        ' The fill goes first so that the dotted outline is drawn on top of it.
        ctx.G.FillRectangle(selectionFill, rect.Value)
        ctx.G.DrawRectangle(selectionPen, rect.Value.X, rect.Value.Y, rect.Value.Width, rect.Value.Height)
    End Sub

    ''' <summary>
    ''' Draws a preview of the shape template being dragged.
    ''' </summary>
    Public Sub DrawDragDropPreview(ctx As RenderContext, template As ShapeTemplate, location As PointF)
        If template Is Nothing Then Return
        Dim clipboard = template.GeometricData
        If clipboard.UniqueVertexData.Count = 0 Then
            Return ' Cannot preview without vertex data
        End If

        ' Calculate the offset needed to position the first vertex at the cursor
        Dim firstVertexX As Single = clipboard.UniqueVertexData.Min(Function(v) v.Position.X)
        ' The minimum X and minimum Y are taken separately, so this is the top-left corner of
        ' the template's bounding box and need not be a vertex. Vertices (10,20) and (30,5)
        ' give (10,5), and a cursor at (100,100) then translates by (90,95).
        Dim firstVertexY As Single = clipboard.UniqueVertexData.Min(Function(v) v.Position.Y)
        Dim translation As New PointF(location.X - firstVertexX, location.Y - firstVertexY)

        ' Apply the translation
        Dim originalTransform = ctx.G.Transform
        Try
        ' The offset goes into the Graphics transform, so the shapes below are built from the
        ' template's own coordinates. The transform is put back at the end of the method.
        ctx.G.TranslateTransform(translation.X, translation.Y)

        ' Setup pen
        Dim previewPen = GdiCache.GetPen(RenderingConstants.LINE_COLOR, ctx.StandardPenWidth(), DashStyle.Dash)

        ' --- Create a temporary model containing ONLY Vertices and Polylines from the clipboard ---
        Dim tempModel As New DrawingModel()
        ' 1. Create Vertex objects first
        Dim tempVertices As New List(Of Vertex)()
        ' Vertices are created in UniqueVertexData order because ShapeVertexIndices index into
        ' this list. A vertex shared by several shapes becomes one object referenced by each
        ' polyline.
        For Each vData In clipboard.UniqueVertexData
            tempVertices.Add(New Vertex(vData.Position, vData.BendRadius)) ' Approximate Vertex with Position and BendRadius
        Next
        ' 2. Create Polylines referencing the temporary Vertex objects
        For i = 0 To clipboard.ShapeVertexIndices.Count - 1
            Dim tempPolyline As New PolylineShape()
            ' ShapeProperties needs an entry for every shape in ShapeVertexIndices. Item1 is
            ' the closed flag.
            tempPolyline.IsClosed = clipboard.ShapeProperties(i).Item1
            For Each vIndex In clipboard.ShapeVertexIndices(i)
                tempPolyline.AddVertexReference(tempVertices(vIndex))
            Next
            ' --- Use PathBuilder to draw the shape ---
            ' PathBuilder for Polylines doesn't rely on connections table
            Using shapePath = PathBuilder.BuildPathFromShape(tempPolyline, tempModel) ' Pass the minimal temp model
                ctx.G.DrawPath(previewPen, shapePath)
            End Using
        Next

        Finally
        ' Restore original transform
        ctx.G.Transform = originalTransform
        originalTransform.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Draws the preview arc for the independent bend being created using drag gesture.
    ''' Considers snap points and center offset logic if a target line is snapped.
    ''' </summary>
    Public Sub DrawIndependentBendPreview(ctx As RenderContext, form As Form1)
        ' Only draw when actively placing an independent bend
        If InteractionState.Phase <> InteractionPhase.PlacingIndependentBend OrElse Not InteractionState.IndependentBendStartPoint.HasValue Then
            Return
        End If

        Dim startPoint As PointF = InteractionState.IndependentBendStartPoint.Value
        ' Use snap point if available, otherwise current mouse pos
        Dim endPoint As PointF = If(InteractionState.SnapPoint.HasValue,
                                    InteractionState.SnapPoint.Value,
                                    InteractionState.CurrentMouseWorldPosition)

        Dim bendRadiusValue As Single = Convert.ToSingle(form.ToolbarControl1.RadiusValue)

        ' Calculate basic geometry
        Dim midPoint As New PointF((startPoint.X + endPoint.X) / 2.0F, (startPoint.Y + endPoint.Y) / 2.0F)
        Dim dist As Single = Distance(startPoint, endPoint)

        ' Check for invalid cases (zero length, zero radius, or pythagorean impossibility)
        If dist < 0.01F OrElse bendRadiusValue < 0.01F OrElse (bendRadiusValue * bendRadiusValue) < ((dist / 2) * (dist / 2)) Then
            ' A circle of radius r through both ends exists only when r is at least half the
            ' chord. A 10-unit chord needs r of 5 or more, so r = 4 ends here with only a
            ' straight line.
            Dim errorPen = GdiCache.GetPen(Color.OrangeRed, ctx.FinePenWidth(), DashStyle.Dash)
            ctx.G.DrawLine(errorPen, startPoint, endPoint)
            Return
        End If

        ' --- LOCAL CENTER OFFSET DETERMINATION LOGIC ---
        Dim chosenCenterPoint As PointF
        Dim calculatedCenter As Boolean = False

        ' Check if the bend is snapping to a specific line's geometry (e.g., parallel snap)
        If InteractionState.IndependentBendTargetVertex IsNot Nothing AndAlso
           Not InteractionState.IndependentBendTargetSegmentDirection.IsEmpty Then
            Dim pVertex As PointF = InteractionState.IndependentBendTargetVertex.Position
            ' lineDirection is used as given, so it must be unit length. Otherwise both
            ' candidate centers lie at the radius times its length from the vertex.
            Dim lineDirection As PointF = InteractionState.IndependentBendTargetSegmentDirection
            Dim pStart As PointF = startPoint
            Dim pEnd As PointF = endPoint

            ' 1. Determine line chirality using cross product of chord vector (pStart to pEnd) and line direction (lineDirection)
            Dim chordVector As PointF = NormalizeVector(SubtractPoints(pEnd, pStart))
            Dim crossProduct As Single = chordVector.X * lineDirection.Y - chordVector.Y * lineDirection.X

            ' 2. Calculate candidate centers
            Dim normal1 As New PointF(-lineDirection.Y, lineDirection.X) ' Left normal
            ' This center is offset from the vertex along the target line's normal. The circle
            ' need not pass through startPoint or endPoint, and the arc below then runs along
            ' the rays toward them rather than ending on them.
            Dim center1 As New PointF(pVertex.X + normal1.X * bendRadiusValue,
                                     pVertex.Y + normal1.Y * bendRadiusValue)

            Dim normal2 As New PointF(lineDirection.Y, -lineDirection.X) ' Right normal
            Dim center2 As New PointF(pVertex.X + normal2.X * bendRadiusValue,
                                     pVertex.Y + normal2.Y * bendRadiusValue)

            ' 3. Determine centerCrossProduct sign for both candidates
            Dim centerVector1 As PointF = SubtractPoints(center1, pVertex)
            Dim centerVector2 As PointF = SubtractPoints(center2, pVertex)

            ' For any positive radius this reduces to radius times the squared length of
            ' lineDirection, so it is always positive. The choice below therefore depends only
            ' on crossProduct: positive picks center1, while negative or zero (chord parallel
            ' to the line) picks center2.
            Dim centerCrossProduct1 As Single = (lineDirection.X * centerVector1.Y) - (lineDirection.Y * centerVector1.X)
            Dim centerCrossProduct2 As Single = (lineDirection.X * centerVector2.Y) - (lineDirection.Y * centerVector2.X)

            ' 4. Choose the first center if it lies on the same side as the chord, otherwise the second
            If Math.Sign(crossProduct) = Math.Sign(centerCrossProduct1) Then
                chosenCenterPoint = center1
            Else
                chosenCenterPoint = center2
            End If

            calculatedCenter = True

        Else
            ' FALLBACK: Force mathematical center ('most meaningful' center) for all standard bends.
            Dim dx_cp As Single = endPoint.X - startPoint.X
            Dim dy_cp As Single = endPoint.Y - startPoint.Y
            ' The discriminant is h squared, the distance from the chord midpoint to the
            ' center. A chord of 6 with radius 5 gives 25 - 9 = 16, so h = 4.
            Dim discriminant = (bendRadiusValue * bendRadiusValue) - ((dist / 2) * (dist / 2))

            If discriminant < 0 Then
                ' Mathematically impossible, draw straight line
                Dim errorPen = GdiCache.GetPen(RenderingConstants.ERROR_COLOR, ctx.FinePenWidth(), DashStyle.Dash)
                ctx.G.DrawLine(errorPen, startPoint, endPoint)
                Return
            End If

            Dim h As Double = Math.Sqrt(discriminant)
            ' This is the unit normal of the chord. Only the +h center is used, so swapping
            ' start and end moves the center to the other side.
            Dim perp As New PointF(-dy_cp / dist, dx_cp / dist)
            chosenCenterPoint = New PointF(midPoint.X + perp.X * CSng(h), midPoint.Y + perp.Y * CSng(h))
            calculatedCenter = True
        End If


        ' --- Draw the visual preview arc ---
        If calculatedCenter Then

            ' Calculate angles relative to the CHOSEN center point.
            Dim startAngle As Single = CSng(Math.Atan2(startPoint.Y - chosenCenterPoint.Y, startPoint.X - chosenCenterPoint.X) * 180 / Math.PI)
            ' Atan2 on Y-down coordinates gives clockwise degrees from the X axis, the same
            ' convention DrawArc uses. The raw difference is folded into [-180, 180] so the
            ' shorter arc is drawn: a start of 170° and an end of -170° give -340, corrected
            ' to +20.
            Dim sweepAngle As Single = CSng(Math.Atan2(endPoint.Y - chosenCenterPoint.Y, endPoint.X - chosenCenterPoint.X) * 180 / Math.PI) - startAngle
            If sweepAngle > 180 Then
                sweepAngle -= 360
            End If
            If sweepAngle < -180 Then
                sweepAngle += 360
            End If

            ' Add check for valid angles and sweep
            If Not Single.IsNaN(startAngle) AndAlso Not Single.IsNaN(sweepAngle) AndAlso Not Single.IsInfinity(startAngle) AndAlso Not Single.IsInfinity(sweepAngle) Then
                ' Draw the arc
                Dim arcPen = GdiCache.GetPen(RenderingConstants.BEND_COLOR, ctx.StandardPenWidth(), DashStyle.Dash)
                ' Bounding box uses the CHOSEN center.
                Dim rectF As New RectangleF(chosenCenterPoint.X - bendRadiusValue, chosenCenterPoint.Y - bendRadiusValue, bendRadiusValue * 2, bendRadiusValue * 2)
                ' Check rect validity before drawing arc
                If rectF.Width > 0 AndAlso rectF.Height > 0 AndAlso Not Single.IsNaN(rectF.X) AndAlso Not Single.IsNaN(rectF.Y) Then
                    ' GDI+ errors here are swallowed, and the frame simply has no arc.
                    Try
                        ctx.G.DrawArc(arcPen, rectF, startAngle, sweepAngle)
                    Catch ex As Exception
                        ' Catch potential GDI+ errors with unusual parameters
                    End Try
                End If
            End If
        End If
    End Sub

End Module
