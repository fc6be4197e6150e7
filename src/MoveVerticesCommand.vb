Imports System.Collections.Generic
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Drawing
Imports System.Linq

''' <summary>
''' Represents a command to move a selection of vertices by a delta.
''' This command is designed to be self-contained and robust, directly updating
''' the associated bend segments upon execution.
''' </summary>
Public Class MoveVerticesCommand
    Implements ICommand

    Private ReadOnly _verticesToMove As List(Of Vertex)
    Private ReadOnly _delta As PointF
    Private ReadOnly _drawingModel As DrawingModel

    ''' <summary>
    ''' The incoming list is copied, so later changes to the caller's list do not change which
    ''' vertices Execute and UnExecute move.
    ''' </summary>
    Public Sub New(
        ByVal verticesToMove As List(Of Vertex),
        ByVal delta As PointF,
        ByVal drawingModel As DrawingModel)

        ' Initialize fields.
        Me._verticesToMove = verticesToMove.ToList()
        Me._delta = delta
        Me._drawingModel = drawingModel
    End Sub

    ''' <summary>
    ''' Geometry must be saved before the move: each entry records the circle's start position, and
    ''' the restore step shifts the stored arc by however far that vertex actually moved.
    ''' </summary>
    Public Sub Execute() Implements ICommand.Execute
        ' PRE-ACTION: Save the state of line-to-line bend circles.
        Dim savedGeometries = SaveLineToLineBendGeometries()

        ' ACTION: Move the vertices.
        For Each vtx In _verticesToMove
            ' The list is not deduplicated, so a vertex listed twice is shifted by twice the
            ' delta.
            vtx.Position = New PointF(vtx.Position.X + _delta.X, vtx.Position.Y + _delta.Y)
        Next

        ' POST-ACTION: Restore geometries and update model.
        RestoreLineToLineBendGeometries(savedGeometries)
        For Each vtx In _verticesToMove
            _drawingModel.UpdateBendConnections(vtx)
        Next

        ' RECONCILIATION STEP: Check and fix any vertices that now overlap.
        TopologyManager.ReconcileAllBendVertices(_drawingModel)
    End Sub

    ''' <summary>
    ''' Undo is relative: it subtracts the delta from current positions instead of restoring
    ''' recorded ones, so it lands exactly only if nothing else moved these vertices after Execute.
    ''' </summary>
    Public Sub UnExecute() Implements ICommand.UnExecute
        ' PRE-ACTION: Save the state of line-to-line bend circles.
        Dim savedGeometries = SaveLineToLineBendGeometries()

        ' ACTION: Move the vertices back by the negative of the original delta.
        For Each vtx In _verticesToMove
            vtx.Position = New PointF(vtx.Position.X - _delta.X, vtx.Position.Y - _delta.Y)
        Next

        ' POST-ACTION: Restore geometries and update model.
        RestoreLineToLineBendGeometries(savedGeometries)
        For Each vtx In _verticesToMove
            _drawingModel.UpdateBendConnections(vtx)
        Next

        ' RECONCILIATION STEP: Also reconcile after un-executing.
        TopologyManager.ReconcileAllBendVertices(_drawingModel)
    End Sub

    ''' <summary>
    ''' Only closed shapes of three or more vertices whose every vertex is being moved, and whose
    ''' first vertex holds stored geometry, are saved. Each circle is keyed by its first vertex, so
    ''' selecting several of its vertices still saves it once.
    ''' </summary>
    Private Function SaveLineToLineBendGeometries() As List(Of BendGeometry)
        Dim bendGeometries As New List(Of BendGeometry)()
        Dim processedVertices As New HashSet(Of Vertex)()

        ' Iterate through all moved vertices to find ones that are circle start points.
        For Each movedVertex In _verticesToMove
            Dim shapesContainingVertex = _drawingModel.FindShapesContaining(movedVertex)
            ' This command is only concerned with closed circle shapes (line-to-line bends).
            For Each shape In shapesContainingVertex
                If shape.IsClosed AndAlso shape.VertexCount >= 3 Then
                    Dim startVertex = shape.Vertices(0)
                    If Not processedVertices.Contains(startVertex) Then
                        processedVertices.Add(startVertex)

                        ' If the entire circle is part of the selection being moved...
                        If shape.Vertices.All(Function(v) _verticesToMove.Contains(v)) Then
                            ' ...and it has stored geometry to preserve...
                            If startVertex.HasStoredBendGeometry Then
                                ' ...save its state.
                                Dim geo = startVertex.GetStoredGeometry()
                                bendGeometries.Add(New BendGeometry With {
                                    .Vertex = startVertex,
                                    .HasStoredGeometry = True,
                                    .OriginalPosition = startVertex.Position,
                                    .Center = geo.Center,
                                    .Tangent1 = geo.Tangent1,
                                    .Tangent2 = geo.Tangent2,
                                    .StartAngle = geo.StartAngle,
                                    .SweepAngle = geo.SweepAngle
                                })
                            End If
                        End If
                    End If
                End If
            Next
        Next
        Return bendGeometries
    End Function

    Private Sub RestoreLineToLineBendGeometries(bendGeometries As List(Of BendGeometry))
        For Each bg In bendGeometries
            If bg.HasStoredGeometry Then
                Dim startVertex = bg.Vertex
                ' The shift equals how far the start vertex moved, e.g. from (10,10) to (15,8)
                ' gives (5,-2), taking a stored center at (40,30) to (45,28).
                Dim deltaX = startVertex.Position.X - bg.OriginalPosition.X
                Dim deltaY = startVertex.Position.Y - bg.OriginalPosition.Y

                ' Translate the stored geometry by the same amount the start vertex moved.
                Dim translatedCenter = New PointF(bg.Center.X + deltaX, bg.Center.Y + deltaY)
                Dim translatedTan1 = New PointF(bg.Tangent1.X + deltaX, bg.Tangent1.Y + deltaY)
                Dim translatedTan2 = New PointF(bg.Tangent2.X + deltaX, bg.Tangent2.Y + deltaY)

                ' Angles are kept as saved because a pure translation does not change them.
                startVertex.StoreBendGeometry(translatedCenter, translatedTan1, translatedTan2, bg.StartAngle, bg.SweepAngle, False)
            End If
        Next
    End Sub

    Private Structure BendGeometry
        Public Vertex As Vertex
        Public HasStoredGeometry As Boolean
        Public OriginalPosition As PointF
        Public Center As PointF
        Public Tangent1 As PointF
        Public Tangent2 As PointF
        Public StartAngle As Single
        Public SweepAngle As Single
    End Structure
End Class
