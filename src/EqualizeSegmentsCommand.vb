''' <summary>
''' Undoable command that makes segment lengths of the given shapes equal. Open shapes keep their
''' original segment headings, and closed shapes become a regular polygon around their vertex
''' centroid.
''' </summary>
Public Class EqualizeSegmentsCommand
    Implements ICommand

    Private ReadOnly _shapesToAdjust As List(Of PolylineShape)
    Private ReadOnly _drawingModel As DrawingModel
    ''' <summary>
    ''' Filled once, on the first Execute. A redo then works from the pre-edit geometry instead of
    ''' already-equalized positions, and undo restores exact values.
    ''' </summary>
    Private ReadOnly _originalPositions As New Dictionary(Of Vertex, PointF)
    ''' <summary>
    ''' The closed shapes' stored closing directions before the first Execute, put back on undo.
    ''' </summary>
    Private _originalDirections As Dictionary(Of PolylineShape, PointF)

    Public Sub New(shapes As List(Of PolylineShape), drawingModel As DrawingModel)
        _shapesToAdjust = shapes
        _drawingModel = drawingModel
    End Sub

    Public Sub Execute() Implements ICommand.Execute
        ' STEP 1: On the first execution, store the original positions of all affected vertices.
        If _originalPositions.Count = 0 Then
            ' Distinct keeps a vertex shared by several shapes from being captured more than once.
            For Each vertex In _shapesToAdjust.SelectMany(Function(s) s.Vertices).Distinct()
                _originalPositions(vertex) = vertex.Position
            Next
            _originalDirections = ClosedShapeGeometryManager.SaveClosingDirections()
        End If

        ' STEP 2: Apply the geometric transformation to each selected shape.
        For Each shape In _shapesToAdjust
            ' A shape with fewer than two vertices has no segment to equalize. Its vertices were
            ' still captured and still get their connections updated below.
            If shape.VertexCount < 2 Then Continue For

            If shape.IsClosed Then
                ' This is a closed oval; re-calculate its radius for equal chord lengths.
                EqualizeClosedOvalSegments(shape)
            Else
                ' This is an open polyline; calculate a common chord length and re-build the shape vertex by vertex.
                EqualizeOpenShapeSegments(shape)
            End If
        Next

        ' Update the connections of every vertex that was moved.
        For Each vertex In _originalPositions.Keys
            ' Every captured vertex is updated, including those of skipped shapes.
            _drawingModel.UpdateBendConnections(vertex)
        Next

        TopologyManager.ReconcileAllBendVertices(_drawingModel)
    End Sub

    Public Sub UnExecute() Implements ICommand.UnExecute
        ' Restore every affected vertex to its exact original position by directly setting its position property.
        For Each kvp In _originalPositions
            ' Captured values are written back directly, so undo carries none of the rounding from
            ' the Single casts made during Execute.
            kvp.Key.Position = kvp.Value
        Next
        ClosedShapeGeometryManager.RestoreClosingDirections(_originalDirections)

        ' Update the connections of every vertex that was reverted.
        For Each vertex In _originalPositions.Keys
            _drawingModel.UpdateBendConnections(vertex)
        Next

        TopologyManager.ReconcileAllBendVertices(_drawingModel)
    End Sub

    ''' <summary>
    ''' Equalizes the segments of an open shape by moving each vertex to be the same distance from the previous one.
    ''' </summary>
    ''' <param name="shape">The shape to equalize.</param>
    Private Sub EqualizeOpenShapeSegments(shape As PolylineShape)
        ' This guard also prevents a division by zero in the average below.
        If shape.Segments.Count = 0 Then Return

        ' Calculate the average chord length of all segments to use as the target distance.
        Dim averageChordLength As Single = shape.Segments.Sum(Function(s) s.ChordLength) / shape.Segments.Count
        Dim currentAngle As Double = 0

        ' Loop through each vertex (starting from the second one) and adjust its position.
        For i = 1 To shape.Vertices.Count - 1
            Dim previousVertexCurrentPos = shape.Vertices(i - 1).Position
            ' Headings come from original positions, while each new point is built from its
            ' predecessor's current, already moved position. Vertex 0 never moves. Every lookup
            ' succeeds because all vertices were captured in step 1.
            Dim previousVertexOriginalPos = _originalPositions(shape.Vertices(i - 1))
            Dim currentVertexOriginalPos = _originalPositions(shape.Vertices(i))

            ' For the first segment, use the original angle. For subsequent segments, calculate the turn angle
            ' from the original path and accumulate it so that subsequent angles are relative.
            If i = 1 Then
                currentAngle = Math.Atan2(currentVertexOriginalPos.Y - previousVertexOriginalPos.Y, currentVertexOriginalPos.X - previousVertexOriginalPos.X)
            Else
                ' Calculate the turn from the PREVIOUS incoming segment to the CURRENT outgoing one.
                Dim vertexBeforePrevious = _originalPositions(shape.Vertices(i - 2))
                Dim previousIncomingAngle As Double = Math.Atan2(previousVertexOriginalPos.Y - vertexBeforePrevious.Y, previousVertexOriginalPos.X - vertexBeforePrevious.X)
                Dim currentOutgoingAngle As Double = Math.Atan2(currentVertexOriginalPos.Y - previousVertexOriginalPos.Y, currentVertexOriginalPos.X - previousVertexOriginalPos.X)

                ' Example: an incoming heading of 170° and an outgoing heading of -170° give
                ' -340°, which normalizes to +20°.
                Dim turnAngle As Double = currentOutgoingAngle - previousIncomingAngle
                ' Normalize the angle to the range (-PI, PI]
                While turnAngle <= -Math.PI : turnAngle += 2 * Math.PI : End While
                While turnAngle > Math.PI : turnAngle -= 2 * Math.PI : End While

                ' Summing the normalized turns reproduces each original segment heading up to a
                ' multiple of 2π, so only lengths change. Example: chords of 10 and 20 both become
                ' 15.
                currentAngle += turnAngle
            End If

            ' Calculate the new position based on the previous vertex's CURRENT position and the averaged chord length.
            Dim newX As Double = previousVertexCurrentPos.X + averageChordLength * Math.Cos(currentAngle)
            Dim newY As Double = previousVertexCurrentPos.Y + averageChordLength * Math.Sin(currentAngle)
            shape.Vertices(i).Position = New PointF(CSng(newX), CSng(newY))
        Next
    End Sub

    ''' <summary>
    ''' Equalizes the segments of a closed oval by adjusting its radius.
    ''' </summary>
    ''' <param name="shape">The oval shape to equalize.</param>
    Private Sub EqualizeClosedOvalSegments(shape As PolylineShape)
        Dim vertexCount = shape.VertexCount
        ' Closed shapes with only two vertices are left unchanged.
        If vertexCount < 3 Then Return

        ' STEP 1: Calculate the centroid of the oval from its original vertex positions.
        Dim points = shape.Vertices.Select(Function(v) _originalPositions(v)).ToList()
        ' This is the plain average of vertex positions, not the area centroid.
        Dim centerX As Single = points.Average(Function(p) p.X)
        Dim centerY As Single = points.Average(Function(p) p.Y)
        Dim newCenter As New PointF(centerX, centerY)

        ' STEP 2: Calculate the new radius needed to make all segments have the average length.
        Dim averageChordLength As Double = shape.Segments.Sum(Function(s) s.ChordLength) / vertexCount
        ' A closed shape is taken to have one segment per vertex. Example: 4 vertices with an
        ' average chord of 10 give a radius of 10 / (2·sin 45°) ≈ 7.07.
        Dim numVertices As Double = vertexCount
        ' The formula for the radius of a regular polygon based on its side length (chordLength).
        Dim newRadius As Double = averageChordLength / (2 * Math.Sin(Math.PI / numVertices))

        ' STEP 3: Calculate the starting angle to preserve the oval's original orientation.
        Dim firstVertexPos = _originalPositions(shape.Vertices(0))
        ' Only the first vertex keeps its direction from the centre. The rest follow at increasing
        ' angles whatever the original winding.
        Dim startAngle As Double = Math.Atan2(firstVertexPos.Y - newCenter.Y, firstVertexPos.X - newCenter.X)

        ' STEP 4: Redistribute all vertices evenly around the new center with the new radius.
        Dim angleStep As Double = 2 * Math.PI / vertexCount
        Dim centerXd As Double = newCenter.X
        Dim centerYd As Double = newCenter.Y

        For i = 0 To vertexCount - 1
            Dim currentAngle As Double = startAngle + i * angleStep
            Dim cosology As Double = Math.Cos(currentAngle)
            Dim sinology As Double = Math.Sin(currentAngle)

            Dim newX As Double = centerXd + newRadius * cosology
            Dim newY As Double = centerYd + newRadius * sinology

            shape.Vertices(i).Position = New PointF(CSng(newX), CSng(newY))
        Next
    End Sub

End Class
