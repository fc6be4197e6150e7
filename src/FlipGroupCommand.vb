''' <summary>
''' Mirrors a group of polylines across the group's centre, horizontally or vertically, with undo.
''' Execute snapshots positions, flips each vertex in the base class's unique-vertex collection,
''' mirrors every shape's closing direction, reconciles bends and pushes the new positions to the
''' measurement manager. UnExecute restores the snapshot, mirrors the closing directions again and
''' rebuilds bend connections. Both finish by refreshing the inspector when the main form is open.
''' </summary>
Public Class FlipGroupCommand
    Inherits GroupTransformCommand

    Private ReadOnly _direction As FlipDirection

    Public Sub New(shapes As List(Of PolylineShape), direction As FlipDirection, drawingModel As DrawingModel)
        MyBase.New(shapes, drawingModel)
        _direction = direction
    End Sub

    Public Overrides Sub Execute()
        ' The snapshot is taken on every run, so a redo records the positions as they are at that
        ' moment.
        StoreOriginalPositions()
        Dim groupCenter = CalculateGroupCenter()
        Dim uniqueVertices = GetAllUniqueVertices()

        Dim newPositions As New Dictionary(Of Vertex, PointF)()
        Dim isVertical = (_direction = FlipDirection.Vertical)
        For Each v In uniqueVertices
            v.Flip(groupCenter, isVertical)
            newPositions(v) = v.Position
        Next
        ' A closed shape's stored closing direction is mirrored with it, so the reconcile below
        ' bends the first vertex the mirrored way.
        For Each shape In _shapes
            ClosedShapeGeometryManager.MirrorClosingDirection(shape, isVertical)
        Next

        TopologyManager.ReconcileAllBendVertices(_drawingModel)
        ' Report the bulk position change to the measurement manager.
        MeasurementUpdateManager.UpdateFromVertexPositions(newPositions, _drawingModel)
        RefreshUI()
    End Sub

    Public Overrides Sub UnExecute()
        RestoreOriginalPositions()
        For Each shape In _shapes
            ' Mirroring across the same axis a second time returns the closing direction to its
            ' state before Execute.
            ClosedShapeGeometryManager.MirrorClosingDirection(shape, _direction = FlipDirection.Vertical)
        Next
        UpdateAllBendConnectionsInGroup()
        RefreshUI()
    End Sub

    Private Sub RefreshUI()
        Dim mainForm = DirectCast(Application.OpenForms(Constants.Ui.MainFormName), Form1)
        If mainForm IsNot Nothing AndAlso mainForm.InspectorControl IsNot Nothing Then
            InspectorManager.RefreshInspector(mainForm.InspectorControl)
        End If
    End Sub
End Class
