' Changes a segment's length or angle through the segment's own SetLength or SetAngle and undoes
' it by writing back vertex positions captured in the constructor. Both Execute and UnExecute
' finish with a model-wide bend reconciliation.
Imports System.Collections.Generic
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Drawing
Imports System.Linq

''' <summary>
''' Command for changing a segment's property (length or angle).
''' This command is undoable by capturing the initial positions of the downstream vertices.
''' </summary>
Public Class SetSegmentPropertyCommand
    Implements ICommand

    Private ReadOnly _segment As Segment
    Private ReadOnly _propertyName As String
    Private ReadOnly _oldValue As Single
    Private ReadOnly _newValue As Single
    Private ReadOnly _isRigid As Boolean
    Private ReadOnly _drawingModel As DrawingModel
    ''' <summary>
    ''' Positions of the segment's end vertex and every later vertex of the parent shape, in shape
    ''' order; empty when there is no parent or the end vertex is not in it.
    ''' </summary>
    Private ReadOnly _downstreamVertexInitialPositions As New List(Of PointF)

    Public Sub New(ByVal segment As Segment, ByVal propertyName As String, ByVal oldValue As Single, ByVal newValue As Single, ByVal isRigid As Boolean, ByVal drawingModel As DrawingModel)
        _segment = segment
        _propertyName = propertyName
        _oldValue = oldValue
        _newValue = newValue
        _drawingModel = drawingModel

        ' A closed shape of exactly two vertices is always edited non-rigidly, whatever the caller
        ' passes.
        If _segment.ParentShape IsNot Nothing AndAlso _segment.ParentShape.IsClosed AndAlso _segment.ParentShape.VertexCount = 2 Then
            _isRigid = False
        Else
            _isRigid = isRigid
        End If

        ' Store initial positions of all downstream vertices
        Dim parentShape = _segment.ParentShape
        ' For example, with five vertices and the end vertex at index 2, the positions of indices
        ' 2, 3 and 4 are saved.
        Dim startIndex = If(parentShape Is Nothing, -1, parentShape.Vertices.IndexOf(_segment.EndVertex))
        If startIndex >= 0 Then
            For i As Integer = startIndex To parentShape.Vertices.Count - 1
                _downstreamVertexInitialPositions.Add(parentShape.Vertices(i).Position)
            Next
        End If
    End Sub

    Public Sub Execute() Implements ICommand.Execute
        ' The property is matched against the enum member names; any other name changes nothing
        ' but still reconciles.
        If _propertyName = SegmentPropertyToEdit.Length.ToString() Then
            _segment.SetLength(_newValue, _isRigid)
        ElseIf _propertyName = SegmentPropertyToEdit.Angle.ToString() Then
            _segment.SetAngle(_newValue, _isRigid)
        End If

        ' --- PERFORM FINAL VERIFICATION ---
        ReconcileTopology()
    End Sub

    Public Sub UnExecute() Implements ICommand.UnExecute
        ' Re-apply the initial positions to all downstream vertices
        Dim parentShape = _segment.ParentShape
        Dim startIndex = If(parentShape Is Nothing, -1, parentShape.Vertices.IndexOf(_segment.EndVertex))
        If startIndex >= 0 Then
            For i As Integer = 0 To _downstreamVertexInitialPositions.Count - 1
                ' Saved positions are mapped back by index from the end vertex's current index,
                ' and entries past the shape's current end are skipped.
                If startIndex + i < parentShape.Vertices.Count Then
                    parentShape.Vertices(startIndex + i).Position = _downstreamVertexInitialPositions(i)
                End If
            Next
        End If

        ' --- PERFORM FINAL VERIFICATION ---
        ReconcileTopology()
    End Sub

    Private Sub ReconcileTopology()
        ' Without a model, no reconciliation runs.
        If _drawingModel IsNot Nothing Then
            TopologyManager.ReconcileAllBendVertices(_drawingModel)
        End If
    End Sub
End Class
