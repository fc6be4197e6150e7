''' <summary>
''' אחראי על שינוי גודל של קבוצות או צורות נבחרות.
''' </summary>
Public Class ScaleDragHandler
    Implements IDragHandler

    ''' <summary>
    ''' Shapes as passed in. Unlike the move and rotation handlers, no child shapes are collected,
    ''' so only these shapes' vertices are snapshotted and scaled.
    ''' </summary>
    Private ReadOnly _chainsToDrag As List(Of PolylineShape)
    Private ReadOnly _model As DrawingModel
    Private ReadOnly _groupScaleCenter As PointF
    Private ReadOnly _originalPositions As Dictionary(Of Vertex, PointF)
    Private ReadOnly _originalRadii As Dictionary(Of Vertex, Single)
    ''' <summary>
    ''' Bend radius and tangent distance are snapshotted alongside position, so each move can reset
    ''' them before scaling from the original values.
    ''' </summary>
    Private ReadOnly _originalTangentDistances As Dictionary(Of Vertex, Single)
    Private ReadOnly _originalGeometry As Dictionary(Of Vertex, Vertex.StoredGeometryData)
    ''' <summary>
    ''' Distance from the group centre to where the drag began; the scale factor is measured against
    ''' this distance.
    ''' </summary>
    Private ReadOnly _initialDistance As Single
    Private _scaleFactor As Single = 1.0F
    Private ReadOnly _originalBounds As RectangleF

    Public Sub New(shapes As List(Of PolylineShape), dragStartWorldPos As PointF, drawingModel As DrawingModel)
        _chainsToDrag = shapes
        _model = drawingModel
        _originalPositions = New Dictionary(Of Vertex, PointF)()
        _originalRadii = New Dictionary(Of Vertex, Single)()
        _originalTangentDistances = New Dictionary(Of Vertex, Single)()
        _originalGeometry = New Dictionary(Of Vertex, Vertex.StoredGeometryData)()

        _originalBounds = SelectionManager.GetOverallSelectionBounds()
        ' The centre is the midpoint of the overall selection bounds, taken without checking
        ' whether those bounds are empty.
        _groupScaleCenter = New PointF(_originalBounds.Left + _originalBounds.Width / 2,
                                       _originalBounds.Top + _originalBounds.Height / 2)

        For Each v In _chainsToDrag.SelectMany(Function(s) s.Vertices).Distinct()
            _originalPositions(v) = v.Position
            _originalRadii(v) = v.BendRadius
            _originalTangentDistances(v) = v.TangentDistance
            Dim geometry = v.GetStoredGeometry()
            If geometry IsNot Nothing Then
                _originalGeometry(v) = geometry
            End If
        Next

        Dim initialVector As New PointF(dragStartWorldPos.X - _groupScaleCenter.X,
                                    dragStartWorldPos.Y - _groupScaleCenter.Y)
        _initialDistance = CSng(Math.Sqrt(initialVector.X * initialVector.X + initialVector.Y * initialVector.Y))
    End Sub

    Public Sub HandleDragMove(form As Form1, currentMousePos As PointF) Implements IDragHandler.HandleDragMove
        ' A drag starting within 1 unit of the centre would make the ratio unstable. Such a drag
        ' leaves the factor at 1 and changes nothing.
        If _initialDistance < 1.0F Then Exit Sub

        MarkAffectedRegionsDirty()

        ' The center of the scale is the pre-calculated group center.
        Dim currentVector As New PointF(currentMousePos.X - _groupScaleCenter.X,
                                    currentMousePos.Y - _groupScaleCenter.Y)
        Dim currentDistance As Single = CSng(Math.Sqrt(currentVector.X * currentVector.X + currentVector.Y * currentVector.Y))

        ' Example: a drag that started 50 units from the centre and is now 75 away gives a factor
        ' of 1.5. Putting the mouse on the centre gives 0.
        _scaleFactor = currentDistance / _initialDistance

        ' ✅ Geometry and position are scaled; Z/translation kept intact.
        For Each v In _originalPositions.Keys
            ' Each vertex, including its radius and tangent distance, goes back to its snapshot
            ' before Scale, so factors never multiply across moves.
            v.Position = _originalPositions(v)
            v.BendRadius = _originalRadii(v)
            v.TangentDistance = _originalTangentDistances(v)
            If _originalGeometry.ContainsKey(v) Then
                v.RestoreStoredGeometry(_originalGeometry(v))
            End If
            v.Scale(_groupScaleCenter, _scaleFactor)
        Next

        For Each v In _originalPositions.Keys
            ' ⚡ Unified API: UpdateBendConnections handles all update logic and auto-connect features.
            _model.UpdateBendConnections(v)
        Next

        MarkAffectedRegionsDirty()
    End Sub

    Public Function FinalizeDrag(form As Form1, endMousePos As PointF) As ICommand Implements IDragHandler.FinalizeDrag
        MarkAffectedRegionsDirty()
        ' Recomputes the factor at the release point. The snapshot is then restored, leaving the
        ' scaling to the returned command.
        HandleDragMove(form, endMousePos)
        For Each v In _originalPositions.Keys
            v.Position = _originalPositions(v)
            v.BendRadius = _originalRadii(v)
            v.TangentDistance = _originalTangentDistances(v)
            If _originalGeometry.ContainsKey(v) Then
                v.RestoreStoredGeometry(_originalGeometry(v))
            End If
        Next
        For Each v In _originalPositions.Keys
            ' ⚡ Unified API: UpdateBendConnections handles all update logic and auto-connect features.
            _model.UpdateBendConnections(v)
        Next

        MarkAffectedRegionsDirty()

        ' A command is returned even when the factor is exactly 1.
        Return New ScaleGroupCommand(_chainsToDrag, _scaleFactor, _model, _groupScaleCenter)
    End Function

    ''' <summary>
    ''' Draws nothing extra; the live scaled shapes serve as the preview.
    ''' </summary>
    Public Sub RenderPreview(ctx As RenderContext, form As Form1) Implements IDragHandler.RenderPreview
        ' אין אפקט ויזואלי נוסף
    End Sub

    Private Sub MarkAffectedRegionsDirty()
        If _originalPositions.Count = 0 OrElse
           DragHandlerUtils.ForceFullInvalidateIfMeasurementsVisible() Then Exit Sub

        ' סימון רק הפתיחה/השינוי בגודל
        If Not _originalBounds.IsEmpty Then
            ' ✅ Unified bounds: scaled bounds expanded
            Dim scaleFactor As Single = Math.Max(_scaleFactor, 1.0F)
            ' The factor is floored at 1 so that shrinking still repaints the original area.
            ' Example: 100 by 40 bounds at factor 2 mark a 300 by 180 box centred on the scale
            ' centre.
            Dim scaledWidth = _originalBounds.Width * scaleFactor
            Dim scaledHeight = _originalBounds.Height * scaleFactor
            DirtyRegionTracker.MarkDirty(New RectangleF(_groupScaleCenter.X - scaledWidth / 2 - 50,
                                            _groupScaleCenter.Y - scaledHeight / 2 - 50,
                                            scaledWidth + 100, scaledHeight + 100))
        Else
            ' Fallback ל-individual vertices
            DirtyRegionTracker.MarkVerticesDirty(_originalPositions.Keys, 50.0F)
        End If
    End Sub
End Class
