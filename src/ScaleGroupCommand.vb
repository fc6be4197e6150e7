Imports System.Collections.Generic
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Drawing
Imports System.Linq

''' <summary>
''' Undoable command to scale a group of polyline shapes by moving their component vertices and
''' preserving line-to-line bend geometry.
''' </summary>
Public Class ScaleGroupCommand
    Implements ICommand

    Private ReadOnly _shapes As List(Of PolylineShape)
    Private ReadOnly _scaleFactor As Single
    Private ReadOnly _drawingModel As DrawingModel
    Private ReadOnly _center As PointF?
    '### Vertex States ####################################################

    ''' <summary>
    ''' The original state of all vertices being scaled.
    ''' </summary>
    Private _originalVertexStates As New Dictionary(Of Vertex, PointF)
    Private _originalBendRadii As New Dictionary(Of Vertex, Single)
    Private _originalTangentDistances As New Dictionary(Of Vertex, Single)
    Private _originalGeometries As New Dictionary(Of Vertex, Vertex.StoredGeometryData)

    Public Sub New(ByVal shapes As List(Of PolylineShape),
                   ByVal scaleFactor As Single,
                   ByVal drawingModel As DrawingModel,
                   Optional ByVal center As PointF? = Nothing)
        Me._shapes = shapes
        Me._scaleFactor = scaleFactor
        Me._drawingModel = drawingModel
        Me._center = center
    End Sub

    ''' <summary>
    ''' Each run resets the recorded state before scaling, so redo after undo applies the factor
    ''' once from the original rather than on top of a prior result. For example, factor 2 about
    ''' center (0,0) turns x = 10 into 20 every time, never 40.
    ''' </summary>
    Public Sub Execute() Implements ICommand.Execute
        If _originalVertexStates.Count = 0 Then
            ' Record the initial state of all vertices and their bend geometries
            RecordInitialStates()
        End If

        ' Scale about the given center (the scale handle's), else the group's center
        Dim groupCenter = If(_center, CalculateGroupCenter())

        For Each vtx In _originalVertexStates.Keys
            ' Restore vertex to its original state before scaling
            vtx.Position = _originalVertexStates(vtx)
            vtx.BendRadius = _originalBendRadii(vtx)
            vtx.TangentDistance = _originalTangentDistances(vtx)
            ' Vertices that had no stored geometry at record time keep whatever geometry they
            ' currently hold.
            If _originalGeometries.ContainsKey(vtx) Then
                vtx.RestoreStoredGeometry(_originalGeometries(vtx))
            End If

            vtx.Scale(groupCenter, _scaleFactor)
        Next

        ReconcileTopology()
    End Sub

    ''' <summary>
    ''' Undo sets every recorded value back directly, so it does not depend on the factor or the
    ''' center.
    ''' </summary>
    Public Sub UnExecute() Implements ICommand.UnExecute
        For Each kvp In _originalVertexStates
            kvp.Key.Position = kvp.Value
        Next
        For Each kvp In _originalBendRadii
            kvp.Key.BendRadius = kvp.Value
        Next
        For Each kvp In _originalTangentDistances
            kvp.Key.TangentDistance = kvp.Value
        Next
        ' Restore the stored geometries on UnExecute
        For Each kvp In _originalGeometries
            kvp.Key.RestoreStoredGeometry(kvp.Value)
        Next
        ReconcileTopology()
    End Sub

    ''' <summary>
    ''' Iterates through all vertices in the selected shapes and records their original positions,
    ''' bend radii, tangent distances, and stored bend geometries.
    ''' </summary>
    Private Sub RecordInitialStates()
        _originalVertexStates.Clear()
        _originalBendRadii.Clear()
        _originalTangentDistances.Clear()
        _originalGeometries.Clear()

        ' Get all unique vertices in the selected shapes
        For Each vtx In _shapes.SelectMany(Function(s) s.Vertices).Distinct()
            _originalVertexStates(vtx) = vtx.Position
            _originalBendRadii(vtx) = vtx.BendRadius
            _originalTangentDistances(vtx) = vtx.TangentDistance
            ' Nothing means no stored geometry, and such vertices get no entry in
            ' _originalGeometries.
            Dim geom = vtx.GetStoredGeometry()
            If geom IsNot Nothing Then
                _originalGeometries(vtx) = geom
            End If
        Next

    End Sub

    ''' <summary>
    ''' Calculates the average position of the selected vertices.
    ''' </summary>
    ''' <returns>The geometric center of the group.</returns>
    Private Function CalculateGroupCenter() As PointF
        ' With no vertices the origin is returned, and the scaling loop then has nothing to move.
        If _originalVertexStates.Keys.Count = 0 Then Return PointF.Empty

        ' Simple average of all vertex positions for the "center of mass"
        Dim sumX As Single = _originalVertexStates.Values.Sum(Function(p) p.X)
        Dim sumY As Single = _originalVertexStates.Values.Sum(Function(p) p.Y)

        ' Unweighted mean of the recorded positions, each vertex counted once: (0,0), (4,0) and
        ' (4,2) give (2.67, 0.67). Using recorded rather than current positions keeps the center
        ' the same on every redo.
        Return New PointF(sumX / _originalVertexStates.Count, sumY / _originalVertexStates.Count)
    End Function

    ''' <summary>
    ''' Iterates through all vertices in the group and updates their bend connections
    ''' and topology, followed by a final reconciliation.
    ''' </summary>
    Private Sub ReconcileTopology()
        ' FIRST, update all the connections for the moved vertices, just like a normal move.
        For Each vtx In _originalVertexStates.Keys
            _drawingModel.UpdateBendConnections(vtx)
        Next

        ' SECOND, run the reconciliation to fix any resulting anomalies.
        TopologyManager.ReconcileAllBendVertices(_drawingModel)
    End Sub
End Class
