Imports System.Collections.Generic
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Drawing
Imports System.Linq

''' <summary>
''' A command to rotate a group of polyline shapes, including their child shapes, to preserve enclosed bends.
''' This is the twin to the scaling command, designed for absolute state-based execution for symmetrical undo.
''' On UnExecute the original positions are restored and the bend connections of the group are updated.
''' </summary>
Public Class RotateGroupCommand
    Inherits GroupTransformCommand

    Private ReadOnly _angleDegrees As Single
    Private ReadOnly _center As PointF?

    ''' <summary>
    ''' originalPositions must hold a pre-rotation position for every vertex of the shapes and all
    ''' their descendants; the centroid lookup throws KeyNotFoundException for any vertex missing
    ''' from it. A given center (the rotation handle's) is turned about instead of that centroid.
    ''' </summary>
    Public Sub New(ByVal shapes As List(Of PolylineShape),
                                ByVal angleDegrees As Single,
                                ByVal drawingModel As DrawingModel,
                                ByVal originalPositions As Dictionary(Of Vertex, PointF),
                                Optional ByVal center As PointF? = Nothing)
        MyBase.New(shapes, drawingModel)
        Me._angleDegrees = angleDegrees
        Me._center = center
        Me._originalPositions = originalPositions
        For Each kvp In originalPositions
            Dim vtx = kvp.Key
            Dim storedGeo = vtx.GetStoredGeometry()
            If storedGeo IsNot Nothing Then
                _originalGeometries(vtx) = storedGeo
            End If
        Next
    End Sub

    Public Overrides Sub Execute()
        ' The main execute action rotates the entire group.
        ApplyRotation(_shapes, _angleDegrees)
    End Sub

    Public Overrides Sub UnExecute()
        RestoreOriginalPositions()
        For Each shape In _drawingModel.Shapes.Where(Function(s) s.Vertices.All(AddressOf _originalPositions.ContainsKey))
            ClosedShapeGeometryManager.RotateClosingDirection(shape, -_angleDegrees)
        Next

        ' Reconcile the bend connections of the group after restoring.
        UpdateAllBendConnectionsInGroup()
    End Sub

    Private Sub ApplyRotation(ByVal shapes As List(Of PolylineShape), ByVal angleDegrees As Single)
        Dim verticesToRotate As New HashSet(Of Vertex)()
        ' Breadth-first walk over the shapes and their descendants; processedShapes stops a shared
        ' or repeated child from being visited twice.
        Dim shapesQueue As New Queue(Of PolylineShape)(shapes)
        Dim processedShapes As New HashSet(Of PolylineShape)()

        Do While shapesQueue.Count > 0
            Dim currentShape = shapesQueue.Dequeue()
            If Not processedShapes.Contains(currentShape) Then
                processedShapes.Add(currentShape)
                Dim children = _drawingModel.FindChildrenOf(currentShape)
                For Each child In children
                    If Not processedShapes.Contains(child) Then shapesQueue.Enqueue(child)
                Next
            End If
        Loop
        ' A HashSet, so a vertex shared by several shapes is rotated only once.
        For Each shape In processedShapes
            For Each vtx In shape.Vertices
                verticesToRotate.Add(vtx)
            Next
        Next
        ' The centroid comes from the original positions, so it does not drift between runs. With
        ' no vertices, Average throws InvalidOperationException.
        Dim groupCentroid As PointF = If(_center, New PointF(verticesToRotate.Average(Function(v) _originalPositions(v).X), verticesToRotate.Average(Function(v) _originalPositions(v).Y)))
        ' Degrees to radians, e.g. 90 becomes about 1.5708.
        Dim angleRadians As Double = angleDegrees * Math.PI / 180.0

        For Each vtx In verticesToRotate
            vtx.Rotate(groupCentroid, angleRadians)
        Next
        ' A closed shape's stored closing direction turns with it, so the reconcile below does
        ' not bend the first vertex from the old direction.
        For Each shape In processedShapes
            ClosedShapeGeometryManager.RotateClosingDirection(shape, angleDegrees)
        Next

        ApplyFinalNudge(verticesToRotate.ToList())
    End Sub

    Private Sub ApplyFinalNudge(verticesToRotate As List(Of Vertex))
        ' Without a model, no connection, topology or measurement update is made.
        If _drawingModel IsNot Nothing Then
            For Each vtx In verticesToRotate
                _drawingModel.UpdateBendConnections(vtx)
            Next
            TopologyManager.ReconcileAllBendVertices(_drawingModel)

            ' Measurements are synced after reconciliation, from the positions as they stand at
            ' that point.
            MeasurementUpdateManager.UpdateFromVertexPositions(
                verticesToRotate.ToDictionary(Function(v) v, Function(v) v.Position),
                _drawingModel)
        End If
    End Sub
End Class
