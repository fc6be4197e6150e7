Imports System.Collections.Generic
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Drawing
Imports System.Linq
''' <summary>
''' A command to scale a group of polyline shapes.
''' It uses a "before state" for undo and an "after state" for redo to restore
''' the position and bend radius of every vertex involved.
''' After either action, the bend connections of every vertex involved in the scale
''' operation are updated so the model re-evaluates its state.
''' </summary>
Public Class ScaleGroupFromStateCommand
    Implements ICommand

    ' The state of the vertices BEFORE the scale operation, captured during the drag.
    Private ReadOnly _originalVertexStates As Dictionary(Of Vertex, Tuple(Of PointF, Single))
    ' The state of the vertices AFTER the scale operation.
    Private ReadOnly _finalVertexStates As Dictionary(Of Vertex, Tuple(Of PointF, Single))
    Private ReadOnly _drawingModel As DrawingModel

    ''' <summary>
    ''' Must be constructed after the scale is applied, because the after state is read from the
    ''' shapes' current vertices. originalState is kept by reference, not copied.
    ''' </summary>
    Public Sub New(ByVal originalState As Dictionary(Of Vertex, Tuple(Of PointF, Single)),
                   ByVal shapes As List(Of PolylineShape),
                   ByVal drawingModel As DrawingModel)
        Me._originalVertexStates = originalState
        Me._drawingModel = drawingModel

        ' Record the state of vertices after the scale operation
        Me._finalVertexStates = New Dictionary(Of Vertex, Tuple(Of PointF, Single))()
        ' Distinct keeps a vertex shared by several shapes to one entry.
        For Each vtx In shapes.SelectMany(Function(s) s.Vertices).Distinct()
            Me._finalVertexStates(vtx) = New Tuple(Of PointF, Single)(vtx.Position, vtx.BendRadius)
        Next
    End Sub

    Public Sub Execute() Implements ICommand.Execute
        For Each kvp In _finalVertexStates
            kvp.Key.Position = kvp.Value.Item1
            kvp.Key.BendRadius = kvp.Value.Item2
        Next

        ReconcileTopology()
    End Sub

    ''' <summary>
    ''' Only vertices present in the before state are restored; others keep their current values.
    ''' </summary>
    Public Sub UnExecute() Implements ICommand.UnExecute
        For Each kvp In _originalVertexStates
            kvp.Key.Position = kvp.Value.Item1
            kvp.Key.BendRadius = kvp.Value.Item2
        Next

        ReconcileTopology()
    End Sub

    ''' <summary>
    ''' Performs the final "housekeeping" on all vertices involved in the operation
    ''' to ensure the topology model is consistent after the scale.
    ''' </summary>
    Private Sub ReconcileTopology()
        ' The union covers vertices present in only one of the two states.
        For Each vtx In _finalVertexStates.Keys.Union(_originalVertexStates.Keys).Distinct()
            _drawingModel.UpdateBendConnections(vtx)
        Next

    End Sub

End Class
