Imports System.Drawing

''' <summary>
''' Records an asymmetric tangent distance adjustment along an axis
''' Used when Shift is held during bend radius drag to adjust individual tangent distances
''' </summary>
''' <remarks>
''' Asymmetric tangent adjustment changes tangentDistance1 and tangentDistance2 independently,
''' while keeping bendRadius constant. This makes the curve change shape (more/less curved)
''' while staying at the same radius.
''' </remarks>
Public Class AsymmetricTangentAdjustCommand
    Implements ICommand

    ''' <summary>
    ''' Every field is captured once at construction, and Execute and UnExecute only write these
    ''' values back, so the command can be redone and undone any number of times with the same
    ''' result.
    ''' </summary>
    Private ReadOnly targetVertex As Vertex
    Private ReadOnly model As DrawingModel
    ''' <summary>
    ''' Read on undo only when both original asymmetric distances are negative, i.e. the vertex
    ''' had no asymmetric pair before the drag.
    ''' </summary>
    Private ReadOnly originalTangentDistance As Single
    Private ReadOnly originalTangentDist1 As Single
    Private ReadOnly originalTangentDist2 As Single
    Private ReadOnly originalBulgeFactor As Single
    ''' <summary>
    ''' Execute never changes BendRadius, but undo still writes this value back so the vertex
    ''' returns to exactly the captured state.
    ''' </summary>
    Private ReadOnly originalBendRadius As Single
    Private ReadOnly newTangentDist1 As Single
    Private ReadOnly newTangentDist2 As Single
    ''' <summary>
    ''' The axis point and both line directions are stored on the vertex by Execute, so later
    ''' redraws rebuild the bend from this geometry instead of from neighbouring positions.
    ''' </summary>
    Private ReadOnly axisPoint As PointF
    Private ReadOnly line1Direction As PointF
    Private ReadOnly line2Direction As PointF

    ''' <summary>
    ''' Creates a new asymmetric tangent adjustment command
    ''' </summary>
    Public Sub New(vertex As Vertex,
                   originalTangentDist As Single,
                   originalTangentDist1 As Single,
                   originalTangentDist2 As Single,
                   originalBulge As Single,
                   originalBendRadius As Single,
                   newTangentDist1 As Single,
                   newTangentDist2 As Single,
                   axisPoint As PointF,
                   line1Dir As PointF,
                   line2Dir As PointF,
                   drawingModel As DrawingModel)
        Me.targetVertex = vertex
        Me.model = drawingModel
        Me.originalTangentDistance = originalTangentDist
        Me.originalTangentDist1 = originalTangentDist1
        Me.originalTangentDist2 = originalTangentDist2
        Me.originalBulgeFactor = originalBulge
        Me.originalBendRadius = originalBendRadius
        Me.newTangentDist1 = newTangentDist1
        Me.newTangentDist2 = newTangentDist2
        Me.axisPoint = axisPoint
        Me.line1Direction = line1Dir
        Me.line2Direction = line2Dir
    End Sub

    ''' <summary>
    ''' Applies asymmetric tangent adjustment
    ''' </summary>
    Public Sub Execute() Implements ICommand.Execute
        ' Store axis geometry for consistent bend calculation
        targetVertex.SetAxisGeometry(axisPoint, line1Direction, line2Direction)

        ' Set asymmetric tangent distances
        targetVertex.SetAsymmetricTangentDistances(newTangentDist1, newTangentDist2)

        ' Set bulge factor to 1.0
        targetVertex.BulgeFactor = 1.0F

        ' Update dependent elements
        UpdateDependentElements()
    End Sub

    ''' <summary>
    ''' Restores the original tangent state
    ''' </summary>
    ''' <remarks>
    ''' Restores original state including clearing stored axis geometry.
    ''' </remarks>
    Public Sub UnExecute() Implements ICommand.UnExecute
        ' Clear stored axis geometry
        targetVertex.ClearStoredAxisGeometry()

        ' Restore bend radius (important for complete reversal)
        targetVertex.BendRadius = originalBendRadius

        ' Restore asymmetric tangent state
        ' If the original had asymmetric tangents, restore them
        ' Otherwise, restore symmetric tangent to original value
        If originalTangentDist1 >= 0 OrElse originalTangentDist2 >= 0 Then
            ' Original had asymmetric tangents
            targetVertex.SetAsymmetricTangentDistances(originalTangentDist1, originalTangentDist2)
        Else
            ' Original was symmetric - clear asymmetric and restore symmetric length
            targetVertex.ClearAsymmetricTangentDistances()
            ' Reached only when both original distances are negative; a value of zero or more
            ' in either slot is treated as an asymmetric pair and restored as such.
            targetVertex.TangentDistance = originalTangentDistance
        End If

        ' Restore original bulge factor
        targetVertex.BulgeFactor = originalBulgeFactor

        ' Update dependent elements
        UpdateDependentElements()
    End Sub

    ''' <summary>
    ''' Updates bend connections and label positions after asymmetric tangent change
    ''' </summary>
    Private Sub UpdateDependentElements()
        ' Update all bend connections linked to this vertex
        model.UpdateBendConnections(targetVertex)

        ' Update segment label positions using the existing public API
        Dim vertexPositions As New Dictionary(Of Vertex, PointF) From {
            {targetVertex, targetVertex.Position}
        }
        ' The dictionary holds only the target vertex at its current position, because this
        ' command changes tangents and bulge but never moves the vertex.
        MeasurementUpdateManager.UpdateFromVertexPositions(vertexPositions, model)
    End Sub
End Class
