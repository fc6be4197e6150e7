' Sets a named property on any object through reflection and restores the old value on undo. When
' a drawing model is given, every bend vertex is reconciled after each change. For a vertex's
' BendRadius, the constructor first caps the requested radius at the largest value its two
' neighbours allow and warns the user through the main form.
Imports System.Reflection

Public Class ChangePropertyCommand
    Implements ICommand

    Private ReadOnly _targetObject As Object
    Private ReadOnly _propertyName As String
    Private ReadOnly _oldValue As Object
    Private ReadOnly _newValue As Object
    Private ReadOnly _property As PropertyInfo

    Private ReadOnly _drawingModel As DrawingModel

    Public Sub New(targetObject As Object, propertyName As String, oldValue As Object, newValue As Object, Optional drawingModel As DrawingModel = Nothing)
        _targetObject = targetObject
        _propertyName = propertyName
        _oldValue = oldValue
        _newValue = newValue
        ' Looked up once by name on the target's runtime type and reused by both Execute and
        ' UnExecute.
        _property = _targetObject.GetType().GetProperty(_propertyName)
        _drawingModel = drawingModel

        ' Validate the new radius value.
        If _drawingModel IsNot Nothing AndAlso TypeOf _targetObject Is Vertex AndAlso _propertyName = NameOf(Vertex.BendRadius) Then
            Dim v = DirectCast(_targetObject, Vertex)
            Dim newRadius = CSng(_newValue)

            Dim neighbors = TopologyManager.GetVertexNeighbors(_drawingModel, v)
            ' Only a vertex with both neighbours is checked; an end vertex keeps the requested
            ' radius.
            If neighbors IsNot Nothing AndAlso neighbors.Item1 IsNot Nothing AndAlso neighbors.Item2 IsNot Nothing Then
                Dim maxRadius = GeometryUtils_Bends.CalculateMaxBendRadius(neighbors.Item1.Position, v.Position, neighbors.Item2.Position)
                ' The cap keeps the sign: a request of -12 against a maximum of 8 becomes -8.
                If Math.Abs(newRadius) > maxRadius Then
                    Dim clampedRadius = Math.Sign(newRadius) * maxRadius
                    _newValue = clampedRadius ' Modify the command's new value to the clamped one.
                    Dim mainForm = DirectCast(Application.OpenForms(Constants.Ui.MainFormName), Form1)
                    mainForm?.ShowNotification(String.Format("Bend radius value clamped to {0:F2}.", clampedRadius), NotificationType.Warning)
                End If
            End If
        End If
    End Sub

    Public Sub Execute() Implements ICommand.Execute
        _property.SetValue(_targetObject, _newValue)

        If _drawingModel IsNot Nothing Then
            TopologyManager.ReconcileAllBendVertices(_drawingModel)
        End If
    End Sub

    Public Sub UnExecute() Implements ICommand.UnExecute
        _property.SetValue(_targetObject, _oldValue)

        If _drawingModel IsNot Nothing Then
            TopologyManager.ReconcileAllBendVertices(_drawingModel)
        End If
    End Sub
End Class
