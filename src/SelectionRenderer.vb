' Draws selection feedback in world coordinates. This covers padded boxes for selected shapes and
' super groups, and a combined box with dotted connectors when several items are selected. It also
' highlights hovered or inspector-focused vertices and segments, and draws vertex-level geometric
' selections with full or partial segment styling. Bend arcs and segment endpoints come from
' GeometryCalculator.CalculateShapeGeometry and are memoized per shape in _highlightCache. Entries
' leave the cache only through ClearHighlightCache, so a shape edited after its first lookup keeps
' its earlier geometry until that is called. Selection state is read from SelectionManager and
' InteractionState on every call.
Imports System.Drawing.Drawing2D

''' <summary>
''' Zeichnet Auswahlrahmen, Gruppenrahmen und Hervorhebungen von Segmenten und Biegungen.
''' </summary>
Public Module SelectionRenderer

    ''' <summary>
    ''' Maps each shape to its computed geometry (bend geometries per vertex and endpoint pairs per
    ''' segment); it is shared by every highlight method in this module.
    ''' </summary>
    Private _highlightCache As New Dictionary(Of PolylineShape, GeometryCalculator.ShapeGeometryCache)()

    Public Sub ClearHighlightCache()
        _highlightCache.Clear()
    End Sub

    ''' <summary>
    ''' Lazy lookup: on a miss the geometry is computed once and stored, and later calls for the
    ''' same shape return the stored object without recomputing.
    ''' </summary>
    Private Function GetCachedGeometry(shape As PolylineShape) As GeometryCalculator.ShapeGeometryCache
        If _highlightCache.ContainsKey(shape) Then
            Return _highlightCache(shape)
        Else
            Dim geometry = GeometryCalculator.CalculateShapeGeometry(shape)
            _highlightCache(shape) = geometry
            Return geometry
        End If
    End Function

    ''' <summary>
    ''' Groups and individual shapes are counted together. With two or more items in total (for
    ''' example one group and one shape), the multi-selection view is drawn. With exactly one item,
    ''' a group wins over a shape. With none, nothing is drawn.
    ''' </summary>
    Public Sub DrawSelectionIndicator(ctx As RenderContext, isInspectorVisible As Boolean)
        Dim groups = SelectionManager.AllSelectedSuperGroups
        Dim shapes = SelectionManager.SelectedIndividualShapes
        Dim totalCount = groups.Count + shapes.Count
        If totalCount > 1 Then
            DrawMultiSelection(ctx)
            Return
        End If
        If totalCount = 1 Then
            If groups.Count = 1 Then
                DrawSuperGroupHighlight(ctx, groups(0))
                Return
            End If
            If shapes.Count = 1 Then
                Dim bounds = GetPaddedShapeBounds(ctx, shapes(0))
                ' A shape without vertices yields an empty rectangle and therefore gets no box.
                If Not bounds.IsEmpty Then
                    DrawSelectionRectangle(ctx, bounds)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Drawing order matters: the overall box goes down first, then each item's own box or group
    ''' highlight on top, and the dotted connectors last. Shapes are added to the list before
    ''' groups.
    ''' </summary>
    Private Sub DrawMultiSelection(ctx As RenderContext)
        Dim overallBounds = SelectionManager.GetOverallSelectionBounds()
        DrawSelectionRectangle(ctx, overallBounds)
        Dim items As New List(Of Object)()
        items.AddRange(SelectionManager.SelectedIndividualShapes)
        items.AddRange(SelectionManager.AllSelectedSuperGroups)

        ' Einzelne Elemente umrahmen
        For Each item In items
            If TypeOf item Is PolylineShape Then
                Dim shapeBounds = GetPaddedShapeBounds(ctx, DirectCast(item, PolylineShape))
                If Not shapeBounds.IsEmpty Then
                    DrawSelectionRectangle(ctx, shapeBounds)
                End If
            ElseIf TypeOf item Is SuperGroup Then
                DrawSuperGroupHighlight(ctx, DirectCast(item, SuperGroup))
            End If
        Next

        ' Verbindungslinien vom Gesamtmittelpunkt zu den Elementen
        Dim center As New PointF(overallBounds.Left + overallBounds.Width / 2, overallBounds.Top + overallBounds.Height / 2)
        ' Connectors run from the centre of the overall bounds to each item's centre. A shape's
        ' centre comes from ConnectionRenderer.GetShapeCenter, and a group's centre is the middle
        ' of its Bounds.
        Dim armaturePen = GdiCache.GetPen(RenderingConstants.ARMATURE_COLOR, ctx.FinePenWidth(), DashStyle.Dot)
        For Each item In items
            Dim itemCenter As PointF
            If TypeOf item Is PolylineShape Then
                itemCenter = ConnectionRenderer.GetShapeCenter(DirectCast(item, PolylineShape))
            ElseIf TypeOf item Is SuperGroup Then
                Dim groupBounds = DirectCast(item, SuperGroup).Bounds
                itemCenter = New PointF(groupBounds.Left + groupBounds.Width / 2, groupBounds.Top + groupBounds.Height / 2)
            Else
                Continue For
            End If
            ' A shape without vertices has no centre and gets no connector line.
            If Not (TypeOf item Is PolylineShape AndAlso DirectCast(item, PolylineShape).Vertices.Count = 0) Then
                ctx.G.DrawLine(armaturePen, center, itemCenter)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Padding is added on every side. For example, bounds (10, 20, 100, 50) with padding 4 become
    ''' (6, 16, 108, 58). Groups with empty bounds are skipped entirely.
    ''' </summary>
    Private Sub DrawSuperGroupHighlight(ctx As RenderContext, group As SuperGroup)
        Dim bounds = group.Bounds
        If Not bounds.IsEmpty Then
            Dim padding = ctx.GroupPadding()
            Dim rect As New RectangleF(bounds.X - padding, bounds.Y - padding, bounds.Width + 2.0F * padding, bounds.Height + 2.0F * padding)
            Dim groupPen = GdiCache.GetPen(RenderingConstants.GROUP_COLOR, ctx.SelectionPenWidth())
            Dim fillBrush = GdiCache.GetBrush(RenderingConstants.GROUP_FILL)
            Dim labelFont = GdiCache.GetFont(c.fl.cht(), ctx.StandardFontSize(), FontStyle.Bold)
            Dim textBrush = GdiCache.GetBrush(RenderingConstants.GROUP_TEXT_COLOR)
            ctx.G.FillRectangle(fillBrush, rect)
            ctx.G.DrawRectangle(groupPen, rect.X, rect.Y, rect.Width, rect.Height)
            ' The group name is drawn at the top-left corner of the padded rectangle, inside the
            ' fill.
            ctx.G.DrawString(group.Name, labelFont, textBrush, rect.Location)
        End If
    End Sub

    ''' <summary>
    ''' The fill is painted before the dashed outline so the outline stays visible on top.
    ''' </summary>
    Private Sub DrawSelectionRectangle(ctx As RenderContext, rect As RectangleF)
        Dim selectionPen = GdiCache.GetPen(RenderingConstants.SELECTION_COLOR, ctx.SelectionPenWidth(), DashStyle.Dash)
        Dim fillBrush = GdiCache.GetBrush(RenderingConstants.SELECTION_FILL)
        ctx.G.FillRectangle(fillBrush, rect)
        ctx.G.DrawRectangle(selectionPen, rect.X, rect.Y, rect.Width, rect.Height)
    End Sub

    ''' <summary>
    ''' Only a shape without vertices gets no box; a perfectly horizontal or vertical shape has
    ''' zero height or width and is still padded into a box.
    ''' </summary>
    Private Function GetPaddedShapeBounds(ctx As RenderContext, shape As PolylineShape) As RectangleF
        Dim bounds = GeometryUtils_Core.CalculateShapeBounds(shape)
        ' The check compares against RectangleF.Empty instead of using IsEmpty, which is true
        ' whenever width or height is zero. This is how a flat shape still gets padded: a
        ' horizontal line with bounds (0, 5, 10, 0) and padding 2 becomes (-2, 3, 14, 4).
        If bounds = RectangleF.Empty Then
            Return RectangleF.Empty
        Else
            Dim padding = ctx.SelectionPadding()
            Return New RectangleF(bounds.X - padding, bounds.Y - padding, bounds.Width + 2.0F * padding, bounds.Height + 2.0F * padding)
        End If
    End Function

    ''' <summary>
    ''' A context-menu reference component takes precedence over the hovered one. It is drawn in any
    ''' context, while a plain hover is drawn always in the Inspector context, only with Ctrl held
    ''' in the Normal context, and never otherwise.
    ''' </summary>
    Public Sub DrawHoveredComponentHighlight(ctx As RenderContext)
        Dim component As Object = If(InteractionState.ContextMenuReferenceComponent IsNot Nothing, InteractionState.ContextMenuReferenceComponent, InteractionState.HoveredComponent)
        If component IsNot Nothing Then
            Dim context = DrawingStateManager.CurrentContext
            Dim isCtrlPressed = (Control.ModifierKeys And Keys.Control) = Keys.Control
            Dim shouldDraw = False
            If context = InteractionContext.Inspector Then
                shouldDraw = True
            ElseIf context = InteractionContext.Normal Then
                If isCtrlPressed Then
                    shouldDraw = True
                End If
            End If
            If InteractionState.ContextMenuReferenceComponent IsNot Nothing Then
                shouldDraw = True
            End If
            If shouldDraw Then
                ' The hover highlight is 4 screen pixels wide, and the inspector focus at 5 pixels
                ' is slightly thicker.
                DrawComponentHighlight(ctx, component, 4.0F)
            End If
        End If
    End Sub

    Public Sub DrawInspectorSelectionHighlight(ctx As RenderContext)
        Dim component As Object = SelectionManager.InspectorFocusComponent
        If component IsNot Nothing Then
            DrawComponentHighlight(ctx, component, 5.0F)
        End If
    End Sub

    ''' <summary>
    ''' screenWidth is converted to world units before use. A vertex gets its bend arc (when cached
    ''' and valid) plus a square marker. A segment gets a line between its cached endpoints. Any
    ''' other component has no owning shape and draws nothing.
    ''' </summary>
    Private Sub DrawComponentHighlight(ctx As RenderContext, component As Object, screenWidth As Single)
        Dim worldWidth = ctx.ToWorld(screenWidth)
        Dim shape = GetOwningShape(component)
        If shape IsNot Nothing Then
            Dim cache = GetCachedGeometry(shape)
            If TypeOf component Is Vertex Then
                Dim selectedVertex = DirectCast(component, Vertex)
                Dim bendPen = GdiCache.GetPen(RenderingConstants.BEND_HIGHLIGHT_COLOR, worldWidth)
                ' A vertex with no bend entry in the cache gets only the square marker.
                If cache.BendGeometries.ContainsKey(selectedVertex) Then
                    Dim bend = cache.BendGeometries(selectedVertex)
                    If bend.IsValid Then
                        DrawBendGeometry(ctx, bend, bendPen)
                    End If
                End If
                Dim markerSize = ctx.VertexHighlightSize()
                Dim halfSize = markerSize / 2
                Dim markerPen = GdiCache.GetPen(RenderingConstants.BEND_HIGHLIGHT_COLOR, ctx.StandardPenWidth())
                ctx.G.DrawRectangle(markerPen, selectedVertex.Position.X - halfSize, selectedVertex.Position.Y - halfSize, markerSize, markerSize)
                ' Returning here keeps the segment branch from being tested for a vertex.
                Return
            End If
            If TypeOf component Is Segment Then
                Dim linePen = GdiCache.GetPen(RenderingConstants.LINE_COLOR, worldWidth)
                Dim selectedSegment = DirectCast(component, Segment)
                ' A segment that is absent from the cached geometry draws nothing.
                If cache.SegmentPoints.ContainsKey(selectedSegment) Then
                    Dim points = cache.SegmentPoints(selectedSegment)
                    ctx.G.DrawLine(linePen, points.Item1, points.Item2)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The layers are drawn in order: segments first, then white boundary squares with a border,
    ''' then filled squares for selected vertices. A vertex that is both a boundary vertex and
    ''' selected ends up showing the filled square.
    ''' </summary>
    Public Sub DrawGeometricSelectionHighlight(ctx As RenderContext)
        If SelectionManager.HasGeometricSelection Then
            Dim selection = SelectionManager.CurrentGeometricSelection
            If selection IsNot Nothing Then
                Dim fullPen = GdiCache.GetPen(RenderingConstants.MOVABLE_COLOR, ctx.MovablePenWidth(), DashStyle.Solid, LineJoin.Round)
                Dim partialPen = GdiCache.GetPen(RenderingConstants.ANCHOR_COLOR, ctx.SelectionPenWidth(), DashStyle.Dot, LineJoin.Round)
                Dim selectedBrush = GdiCache.GetBrush(RenderingConstants.MOVABLE_COLOR)
                Dim boundaryBrush = GdiCache.GetBrush(Color.White)
                Dim boundaryPen = GdiCache.GetPen(RenderingConstants.ANCHOR_BORDER_COLOR, ctx.StandardPenWidth())

                ' Segmente: vollständig ausgewählt oder nur teilweise
                For Each seg In selection.SelectedSegments
                    ' A segment is drawn with the solid movable pen only if both of its end
                    ' vertices are selected. If only one end is selected, it gets the dotted
                    ' anchor pen.
                    Dim segPen = If(selection.IsVertexSelected(seg.StartVertex) AndAlso selection.IsVertexSelected(seg.EndVertex), fullPen, partialPen)
                    ' The same pen is passed for both the bends and the straight part, so a
                    ' segment's arcs match its line style.
                    DrawSegmentWithBends(ctx, seg, segPen, segPen)
                Next

                Dim markerSize = ctx.VertexMarkerSize()
                Dim halfSize = markerSize / 2

                ' Randpunkte der Auswahl
                For Each v In selection.BoundaryVertices
                    Dim markerRect As New RectangleF(v.Position.X - halfSize, v.Position.Y - halfSize, markerSize, markerSize)
                    ctx.G.FillRectangle(boundaryBrush, markerRect)
                    ctx.G.DrawRectangle(boundaryPen, markerRect.X, markerRect.Y, markerRect.Width, markerRect.Height)
                Next

                ' Ausgewählte Punkte
                For Each v In selection.SelectedVertices
                    Dim markerRect As New RectangleF(v.Position.X - halfSize, v.Position.Y - halfSize, markerSize, markerSize)
                    ctx.G.FillRectangle(selectedBrush, markerRect)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only the dashed outline of the selection bounds is drawn here, separately from
    ''' DrawGeometricSelectionHighlight; empty bounds draw nothing.
    ''' </summary>
    Public Sub DrawGeometricSelectionBorder(ctx As RenderContext)
        If SelectionManager.HasGeometricSelection Then
            Dim selection = SelectionManager.CurrentGeometricSelection
            If selection IsNot Nothing Then
                If Not selection.SelectionBounds.IsEmpty Then
                    Dim borderPen = GdiCache.GetPen(RenderingConstants.SELECTION_BORDER, ctx.StandardPenWidth(), DashStyle.Dash)
                    ctx.G.DrawRectangle(borderPen, selection.SelectionBounds.X, selection.SelectionBounds.Y, selection.SelectionBounds.Width, selection.SelectionBounds.Height)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The bends keyed by the start and end vertices are drawn first, then the straight part
    ''' between the cached segment endpoints. Segments without a parent shape draw nothing.
    ''' </summary>
    Private Sub DrawSegmentWithBends(ctx As RenderContext, seg As Segment, bendPen As Pen, linePen As Pen)
        If seg IsNot Nothing Then
            Dim shape = seg.ParentShape
            If shape IsNot Nothing Then
                Dim cache = GetCachedGeometry(shape)
                If cache.BendGeometries.ContainsKey(seg.StartVertex) Then
                    Dim startBend = cache.BendGeometries(seg.StartVertex)
                    If startBend.IsValid Then
                        DrawBendGeometry(ctx, startBend, bendPen)
                    End If
                End If
                If cache.BendGeometries.ContainsKey(seg.EndVertex) Then
                    Dim endBend = cache.BendGeometries(seg.EndVertex)
                    If endBend.IsValid Then
                        DrawBendGeometry(ctx, endBend, bendPen)
                    End If
                End If
                If cache.SegmentPoints.ContainsKey(seg) Then
                    Dim points = cache.SegmentPoints(seg)
                    ctx.G.DrawLine(linePen, points.Item1, points.Item2)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' A circular bend is drawn only when its arc rectangle has positive size and both angles are
    ''' finite; any exception from DrawArc is caught so one bend cannot stop the rest of the frame.
    ''' A Bezier bend runs from tangent point to tangent point through its two control points. Other
    ''' bend types draw nothing.
    ''' </summary>
    Private Sub DrawBendGeometry(ctx As RenderContext, bend As GeometryUtils_Bends.BendGeometry, bendPen As Pen)
        Select Case bend.BendType
            Case BendType.Circular
                If bend.ArcRectangle.Width > 0 AndAlso bend.ArcRectangle.Height > 0 AndAlso
                   Not Single.IsNaN(bend.StartAngle) AndAlso Not Single.IsInfinity(bend.StartAngle) AndAlso
                   Not Single.IsNaN(bend.SweepAngle) AndAlso Not Single.IsInfinity(bend.SweepAngle) Then
                    Try
                        ctx.G.DrawArc(bendPen, bend.ArcRectangle, bend.StartAngle, bend.SweepAngle)
                    Catch ex As Exception
                    End Try
                End If
            Case BendType.Bezier
                ctx.G.DrawBezier(bendPen, bend.TangentPoint1, bend.ControlPoint1, bend.ControlPoint2, bend.TangentPoint2)
        End Select
    End Sub

    ''' <summary>
    ''' A vertex resolves its shape through FindParentShape and a segment through ParentShape; any
    ''' other object yields Nothing, which callers treat as "draw nothing".
    ''' </summary>
    Private Function GetOwningShape(component As Object) As PolylineShape
        If TypeOf component Is Vertex Then
            Return DirectCast(component, Vertex).FindParentShape()
        ElseIf TypeOf component Is Segment Then
            Return DirectCast(component, Segment).ParentShape
        Else
            Return Nothing
        End If
    End Function
End Module
