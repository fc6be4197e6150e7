' Rotates the selected shapes, and every shape reachable through FindChildrenOf, about the centre
' of the overall selection bounds, following the mouse's angle around that centre. The constructor
' snapshots vertex positions and stored geometry and fixes the centre and the starting angle. Each
' move restores the snapshot, rotates by the angle swept since the start, and updates bend
' connections; measurements are updated at most about once every 30 ms. FinalizeDrag applies the
' end position, restores the snapshot and returns a RotateGroupCommand with the angle in degrees.
' RenderPreview draws the original bounds rectangle turned by the current angle.
Imports System.Drawing.Drawing2D

Public Class RotationDragHandler
    Implements IDragHandler

    ''' <summary>
    ''' Shapes as passed in. Only the command receives this list, while the vertex work uses the
    ''' wider set that includes children.
    ''' </summary>
    Private ReadOnly _slightToLongsToDrag As List(Of PolylineShape)
    Private ReadOnly _model As DrawingModel
    Private ReadOnly _groupRotationCenter As PointF
    Private ReadOnly _originalVertexPositions As Dictionary(Of Vertex, PointF)
    Private ReadOnly _originalGeometry As Dictionary(Of Vertex, Vertex.StoredGeometryData)
    Private ReadOnly _dragStartAngle As Single
    ''' <summary>
    ''' Radians swept since the drag start. The preview and GetCurrentRotationAngle read this value.
    ''' </summary>
    Private _currentRotationAngle As Single = 0.0F
    Private ReadOnly _originalBounds As RectangleF
    Private ReadOnly _affectedVertices As List(Of Vertex)
    ''' <summary>
    ''' Starts at MinValue so the first move always passes the 30 ms throttle.
    ''' </summary>
    Private _lastUpdateTime As DateTime = DateTime.MinValue  ' 🆕 Throttle

    Public Function GetCurrentRotationAngle() As Single
        Return _currentRotationAngle
    End Function

    Public ReadOnly Property OriginalBounds As RectangleF
        Get
            Return _originalBounds
        End Get
    End Property

    Public Sub New(shapes As List(Of PolylineShape), dragStartWorldPos As PointF, drawingModel As DrawingModel)
        _slightToLongsToDrag = shapes
        _model = drawingModel
        _originalVertexPositions = New Dictionary(Of Vertex, PointF)()
        _originalGeometry = New Dictionary(Of Vertex, Vertex.StoredGeometryData)()

        Dim allShapesToConsider As New HashSet(Of PolylineShape)()
        Dim shapesQueue As New Queue(Of PolylineShape)(_slightToLongsToDrag)

        While shapesQueue.Count > 0
            Dim currentShape As PolylineShape = shapesQueue.Dequeue()
            If allShapesToConsider.Add(currentShape) Then
                For Each child As PolylineShape In drawingModel.FindChildrenOf(currentShape)
                    shapesQueue.Enqueue(child)
                Next
            End If
        End While
        ' Uses the same breadth-first collection of shapes and their children as the group drag.
        ' Distinct ensures a shared vertex is rotated only once.
        _affectedVertices = allShapesToConsider.SelectMany(Function(s) s.Vertices).Distinct().ToList()

        For Each v In _affectedVertices
            _originalVertexPositions(v) = v.Position
            Dim geometry = v.GetStoredGeometry()
            If geometry IsNot Nothing Then
                _originalGeometry(v) = geometry
            End If
        Next

        ' --- חישוב מידות חדש ופשוט ---
        _originalBounds = SelectionManager.GetOverallSelectionBounds()

        ' Bounds come from the selection manager, not from the collected vertices. With empty
        ' bounds the centre stays PointF.Empty, which makes HandleDragMove and FinalizeDrag do
        ' nothing. Because IsEmpty is True for (0, 0), a real centre at the origin has the same
        ' effect.
        If _originalBounds.IsEmpty Then
            _groupRotationCenter = PointF.Empty
            Return
        End If

        ' Example: bounds at (0, 0) with size 100 by 50 give a centre of (50, 25).
        _groupRotationCenter = New PointF(_originalBounds.Left + _originalBounds.Width / 2, _originalBounds.Top + _originalBounds.Height / 2)

        ' A drag that starts at (150, 25) against that centre gives Atan2(0, 100) = 0 radians.
        Dim startAngleRad As Double = Math.Atan2(dragStartWorldPos.Y - _groupRotationCenter.Y, dragStartWorldPos.X - _groupRotationCenter.X)

        _dragStartAngle = CSng(startAngleRad)
    End Sub
    Public Sub HandleDragMove(form As Form1, currentMousePos As PointF) Implements IDragHandler.HandleDragMove
        If _groupRotationCenter.IsEmpty Then Exit Sub

        MarkAffectedRegionsDirty()

        ' Hides the selection toolbar while rotating; nothing in this handler shows it again.
        If form.SelectionToolbar1.Visible Then
            form.SelectionToolbar1.Visible = False
        End If


        Dim currentAngleRad As Double = Math.Atan2(currentMousePos.Y - _groupRotationCenter.Y, currentMousePos.X - _groupRotationCenter.X)
        ' The angle is relative to the start. With the centre at (50, 25), a start angle of 0 and
        ' the mouse at (50, 125), Atan2(100, 0) gives about 1.5708. Both angles lie between -π and
        ' π, so the difference ranges from -2π to 2π.
        _currentRotationAngle = CSng(currentAngleRad - _dragStartAngle)

        ' ✅ Geometry and position are rotated; Z/translation kept intact. Measurements update via UpdateFromVertexPositions.
        For Each v In _affectedVertices
            ' Restoring the snapshot before each Rotate keeps the rotation absolute, so successive
            ' frames do not compound.
            v.Position = _originalVertexPositions(v)
            If _originalGeometry.ContainsKey(v) Then
                v.RestoreStoredGeometry(_originalGeometry(v))
            End If
            v.Rotate(_groupRotationCenter, _currentRotationAngle)
        Next

        For Each v In _affectedVertices
            ' ⚡ Unified API: UpdateBendConnections handles all update logic and auto-connect features.
            _model.UpdateBendConnections(v)
        Next

        MarkAffectedRegionsDirty()

        ' Throttle
        If (DateTime.Now - _lastUpdateTime).TotalMilliseconds > 30 Then
            ' Sends the current positions, widened by ExpandWithConnectedHandles. Moves that fall
            ' inside the 30 ms window change the geometry but leave the measurements until a later
            ' move passes the throttle.
            MeasurementUpdateManager.UpdateFromVertexPositions(DragHandlerUtils.ExpandWithConnectedHandles(_affectedVertices.ToDictionary(Function(v) v, Function(v) v.Position), _model), _model, True)
            _lastUpdateTime = DateTime.Now
        End If

    End Sub
    Public Function FinalizeDrag(form As Form1, endMousePos As PointF) As ICommand Implements IDragHandler.FinalizeDrag
        ' There is nothing to commit when the constructor found empty bounds or collected no
        ' vertices.
        If _groupRotationCenter.IsEmpty OrElse Not _affectedVertices.Any() Then Return Nothing

        MarkAffectedRegionsDirty()
        ' Runs one more move at the release point so that _currentRotationAngle reflects where the
        ' mouse was let go.
        HandleDragMove(form, endMousePos)
        ' Converts radians to degrees for the command, so 1.5708 becomes about 90. Unlike the
        ' group drag, a zero angle still produces a command.
        Dim finalDelta As Single = CSng(_currentRotationAngle * (180.0 / Math.PI))
        For Each v In _affectedVertices
            v.Position = _originalVertexPositions(v)
            If _originalGeometry.ContainsKey(v) Then
                v.RestoreStoredGeometry(_originalGeometry(v))
            End If
        Next
        For Each v In _affectedVertices
            ' ⚡ Unified API: UpdateBendConnections handles all update logic and auto-connect features.
            _model.UpdateBendConnections(v)
        Next

        MarkAffectedRegionsDirty()

        ' The command gets the snapshot positions, the angle in degrees and the centre turned about.
        Return New RotateGroupCommand(_slightToLongsToDrag, finalDelta, _model, _originalVertexPositions, _groupRotationCenter)
    End Function

    Public Sub RenderPreview(ctx As RenderContext, form As Form1) Implements IDragHandler.RenderPreview
        ' שימוש במרכז של הגבולות המקוריים
        Dim bounds = _originalBounds
        ' Rotates the four corners of the bounds captured at drag start about the fixed centre.
        ' The polygon is filled first and outlined second, so the dashed edge is drawn over the
        ' fill.
        If Not bounds.IsEmpty Then
            '4 פינות של המלבן הכולל
            Dim originalCorners(3) As PointF
            originalCorners(0) = New PointF(bounds.Left, bounds.Top)
            originalCorners(1) = New PointF(bounds.Right, bounds.Top)
            originalCorners(2) = New PointF(bounds.Right, bounds.Bottom)
            originalCorners(3) = New PointF(bounds.Left, bounds.Bottom)


            '4 פינות ברוטציה
            Dim rotatedCorners(3) As PointF
            For i = 0 To 3
                rotatedCorners(i) = RotatePoint(originalCorners(i), _groupRotationCenter, _currentRotationAngle)
            Next

            'יצירת מלבן אדום דינמי שמסתובב עם הזווית
            Dim pen = GdiCache.GetPen(RenderingConstants.SELECTION_COLOR,
                                      ctx.ToWorld(3.0F), DashStyle.Dash)

            Dim brush = GdiCache.GetBrush(RenderingConstants.SELECTION_FILL)

            ctx.G.FillPolygon(brush, rotatedCorners)

            ctx.G.DrawPolygon(pen, rotatedCorners)
        End If
    End Sub

    Public Function RotatePoint(pointToRotate As PointF, centerPoint As PointF, angleRad As Single) As PointF
        Return GeometryUtils_Core.RotatePoint(pointToRotate, centerPoint, angleRad)
    End Function

    Private Sub MarkAffectedRegionsDirty()
        If _affectedVertices.Count = 0 OrElse
           DragHandlerUtils.ForceFullInvalidateIfMeasurementsVisible() Then Exit Sub

        ' Marks a square whose side is the bounds' diagonal plus 100, centred on the rotation
        ' centre. Any rotation of the bounds stays within a circle of that diagonal, so one box
        ' covers every angle. Example: 100 by 50 bounds give a diagonal of about 111.8 and a
        ' square about 211.8 wide.
        If Not _originalBounds.IsEmpty Then
            ' ✅ Unified bounds calculation: patch of the bounds diagonal plus a 50 margin on each side
            Dim patchRadius = CSng(Math.Sqrt(_originalBounds.Width * _originalBounds.Width + _originalBounds.Height * _originalBounds.Height))
            DirtyRegionTracker.MarkDirty(New RectangleF(_groupRotationCenter.X - patchRadius / 2 - 50,
                                        _groupRotationCenter.Y - patchRadius / 2 - 50,
                                        patchRadius + 100, patchRadius + 100))
        Else
            ' Without bounds, falls back to marking each vertex with a 50 margin.
            DirtyRegionTracker.MarkVerticesDirty(_affectedVertices, 50.0F)
        End If
    End Sub

End Class
