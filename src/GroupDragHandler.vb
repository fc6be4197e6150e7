' Drags a set of polyline shapes, together with every shape reachable through the model's
' FindChildrenOf, by moving all their distinct vertices by the offset from the drag start. The
' constructor takes one snapshot of each vertex's position and stored geometry. Each mouse move
' rebuilds from that snapshot rather than from the last frame, then asks the model to update bend
' connections and refreshes measurements. FinalizeDrag puts every vertex back to its snapshot and
' returns the net offset in a MoveGroupCommand. RenderPreview draws dotted guide lines from the
' group's vertex mean to each loose shape and to each selected super group.
Imports System.Drawing.Drawing2D

''' <summary>
''' אחראי על גרירה של יישויות מרובות (chains, shapes בודדים).
''' </summary>
Public Class GroupDragHandler
    Implements IDragHandler

    ''' <summary>
    ''' Shapes as passed in by the caller. The command and the preview use this list, while the
    ''' vertex work uses the wider set that includes children.
    ''' </summary>
    Private ReadOnly _chainsToDrag As List(Of PolylineShape)
    Private ReadOnly _dragStartWorldPos As PointF
    Private ReadOnly _model As DrawingModel
    Private ReadOnly _affectedShapes As List(Of PolylineShape)
    Private ReadOnly _affectedVertices As List(Of Vertex)
    ''' <summary>
    ''' Snapshot taken once in the constructor. Every move and the finalize start from these
    ''' positions, not from the previous frame.
    ''' </summary>
    Private ReadOnly _originalPositions As Dictionary(Of Vertex, PointF)
    ''' <summary>
    ''' Holds only the vertices whose GetStoredGeometry returned something, so every lookup checks
    ''' ContainsKey first.
    ''' </summary>
    Private ReadOnly _originalGeometry As Dictionary(Of Vertex, Vertex.StoredGeometryData)
    ''' <summary>
    ''' Offset from the drag start to the latest mouse position, not the step since the last move.
    ''' </summary>
    Private _totalDelta As PointF = PointF.Empty

    Public Sub New(shapes As List(Of PolylineShape), dragStartWorldPos As PointF, drawingModel As DrawingModel)
        _chainsToDrag = shapes
        _dragStartWorldPos = dragStartWorldPos
        _model = drawingModel

        ' איסוף צורות ה-vertices
        Dim allShapesToConsider As New HashSet(Of PolylineShape)()
        ' Breadth-first walk seeded with the dragged shapes. HashSet.Add returns False for a shape
        ' already seen, so that shape's children are not queued again, and a child reached along
        ' two paths or through a cycle cannot loop.
        Dim shapesQueue As New Queue(Of PolylineShape)(_chainsToDrag)

        While shapesQueue.Count > 0
            Dim currentShape As PolylineShape = shapesQueue.Dequeue()
            If allShapesToConsider.Add(currentShape) Then
                For Each child As PolylineShape In drawingModel.FindChildrenOf(currentShape)
                    shapesQueue.Enqueue(child)
                Next
            End If
        End While

        _affectedShapes = allShapesToConsider.ToList()

        ' Distinct drops vertices shared by two shapes, so a shared vertex is translated once per
        ' move rather than once per owning shape.
        _affectedVertices = _affectedShapes.SelectMany(Function(s) s.Vertices).Distinct().ToList()
        _originalPositions = New Dictionary(Of Vertex, PointF)()
        _originalGeometry = New Dictionary(Of Vertex, Vertex.StoredGeometryData)()

        For Each v In _affectedVertices
            _originalPositions(v) = v.Position
            Dim geometry = v.GetStoredGeometry()
            If geometry IsNot Nothing Then
                _originalGeometry(v) = geometry
            End If
        Next
    End Sub

    ''' <summary>
    ''' מטפל בתזוזת העכבר בזמן גרירה.
    ''' </summary>
    Public Sub HandleDragMove(form As Form1, currentMousePos As PointF) Implements IDragHandler.HandleDragMove

        'הגדרת bounds של כל מה שנגעו בו
        MarkAffectedRegionsDirty()

        ' Example: a drag that started at (10, 10) with the mouse now at (15, 7) gives a delta of
        ' (5, -3), which is applied to the snapshot positions.
        _totalDelta = New PointF(currentMousePos.X - _dragStartWorldPos.X,
                                 currentMousePos.Y - _dragStartWorldPos.Y)

        For Each v In _affectedVertices
            ' Resetting to the snapshot before translating keeps the move absolute, so repeated
            ' moves do not add up rounding drift.
            v.Position = _originalPositions(v)

            If _originalGeometry.ContainsKey(v) Then
                v.RestoreStoredGeometry(_originalGeometry(v))
            End If

            v.Translate(_totalDelta.X, _totalDelta.Y)
        Next

        ' Runs only after every vertex has moved, so no UpdateBendConnections call sees a mix of
        ' moved and unmoved vertices.
        For Each v In _affectedVertices
            ' ⚡ Unified API: UpdateBendConnections handles all update logic and auto-connect features.
            _model.UpdateBendConnections(v)
        Next

        'הגדרת bounds אחרי זווית חדשה
        MarkAffectedRegionsDirty()

        ' עדכון מדידות מגיאומטריה מצטברת
        MeasurementUpdateManager.UpdateFromVertexPositions(
                _affectedVertices.ToDictionary(Function(v) v, Function(v) v.Position),
                _model, True)

    End Sub

    ''' <summary>
    ''' מסיים גרירה יוצר Command.
    ''' </summary>
    Public Function FinalizeDrag(form As Form1, endMousePos As PointF) As ICommand Implements IDragHandler.FinalizeDrag
        ' Marks the previewed area dirty before the vertices snap back, and again afterwards, so
        ' both the old preview and the restored shapes get repainted.
        MarkAffectedRegionsDirty()

        Dim finalDelta As PointF = New PointF(endMousePos.X - _dragStartWorldPos.X,
                                              endMousePos.Y - _dragStartWorldPos.Y)

        ' Vertices return to their snapshot here, so when this method returns the model is as it
        ' was at drag start and the offset exists only in the returned command.
        For Each v In _affectedVertices
            v.Position = _originalPositions(v)
            If _originalGeometry.ContainsKey(v) Then
                v.RestoreStoredGeometry(_originalGeometry(v))
            End If
        Next

        For Each v In _affectedVertices
            ' ⚡ Unified API: UpdateBendConnections handles all update logic and auto-connect features.
            _model.UpdateBendConnections(v)
        Next

        MarkAffectedRegionsDirty()

        Dim command As ICommand = Nothing
        ' A net offset of 0.01 or less on both axes counts as a click, not a move. For example,
        ' (0.005, -0.008) returns Nothing.
        If Math.Abs(finalDelta.X) > 0.01F OrElse Math.Abs(finalDelta.Y) > 0.01F Then
            command = New MoveGroupCommand(_chainsToDrag, finalDelta.X, finalDelta.Y, _model)
        End If
        Return command
    End Function

    Public Sub RenderPreview(ctx As RenderContext, form As Form1) Implements IDragHandler.RenderPreview
        ' With exactly one selected super group and no individually selected shapes, no guide
        ' lines are drawn.
        If SelectionManager.AllSelectedSuperGroups.Count = 1 AndAlso SelectionManager.SelectedIndividualShapes.Count = 0 Then
            Exit Sub
        End If
        ' יצירת תצוגה מקדימה של קווים מהמרכז הממוצע של כל הצורות הנבחרות
        If _chainsToDrag.Count > 1 Then

            ' שימוש במטמון לקבלת עט
            Dim pen = GdiCache.GetPen(Color.FromArgb(150, Color.Gray),
                              ctx.ThinPenWidth(), DashStyle.Dot)

            ' Mean of all affected vertices, child shapes included. Each vertex counts once
            ' because the list is distinct.
            Dim totalX As Single = 0
            Dim totalY As Single = 0
            Dim totalVertices As Integer = 0
            For Each v In _affectedVertices
                totalX += v.Position.X
                totalY += v.Position.Y
                totalVertices += 1
            Next
            ' Guards the division below when none of the shapes has any vertices.
            If totalVertices = 0 Then Return
            Dim averageCenter As New PointF(totalX / totalVertices, totalY / totalVertices)

            ' כעת מחפש או עם כל הצורות או עם כל הסופר גרופים
            Dim uniqueShapes As List(Of PolylineShape) = _chainsToDrag.Where(Function(a) _model.FindSuperGroupContainingShape(a) Is Nothing).ToList()
            Dim uniqueObjects As New List(Of Object)
            uniqueObjects.AddRange(uniqueShapes)
            uniqueObjects.AddRange(SelectionManager.AllSelectedSuperGroups)

            For Each obj In uniqueObjects
                If TypeOf obj Is PolylineShape Then
                    Dim shape = DirectCast(obj, PolylineShape)
                    Dim centroid = ConnectionRenderer.GetShapeCenter(shape)
                    ' A shape with no vertices gets no line, even though its centre was already
                    ' requested.
                    If shape.Vertices.Count > 0 Then
                        ctx.G.DrawLine(pen, averageCenter, centroid)
                    End If
                ElseIf TypeOf obj Is SuperGroup Then
                    Dim sg = DirectCast(obj, SuperGroup)
                    ' מחשב את המרכז הממוצע של העברת הצורות
                    Dim totalX_sg As Single = 0
                    Dim totalY_sg As Single = 0
                    Dim totalVertices_sg As Integer = 0

                    ' The super group's centre is the plain mean of its member shapes' current
                    ' vertex positions, so it follows the drag.
                    For Each shape_sg In sg.MemberShapes
                        For Each vertex_sg In shape_sg.Vertices
                            totalX_sg += vertex_sg.Position.X
                            totalY_sg += vertex_sg.Position.Y
                            totalVertices_sg += 1
                        Next
                    Next

                    If totalVertices_sg > 0 Then
                        Dim centroid = New PointF(totalX_sg / totalVertices_sg, totalY_sg / totalVertices_sg)
                        ctx.G.DrawLine(pen, averageCenter, centroid)
                    End If
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Marks repaint areas for the current vertex positions. Nothing is marked here when there are
    ''' no vertices or when ForceFullInvalidateIfMeasurementsVisible returns True.
    ''' </summary>
    Private Sub MarkAffectedRegionsDirty()
        If _affectedVertices.Count = 0 OrElse
           DragHandlerUtils.ForceFullInvalidateIfMeasurementsVisible() Then Exit Sub

        ' Up to five vertices are marked one by one with a 50 margin. Larger sets use a single box
        ' around all of them grown by 100, and that box is skipped if it is empty.
        If _affectedVertices.Count <= 5 Then
            DirtyRegionTracker.MarkVerticesDirty(_affectedVertices, 50.0F)
        Else
            Dim bounds As RectangleF = GeometryUtils_Core.CalculateVertexBounds(_affectedVertices)
            If Not bounds.IsEmpty Then
                bounds = GeometryUtils_Core.ExpandBounds(bounds, 100.0F)
                DirtyRegionTracker.MarkDirty(bounds)
            End If
        End If
    End Sub
End Class
