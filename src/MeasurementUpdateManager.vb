Option Strict On
Option Explicit On
Option Infer Off

''' <summary>
''' Helper that keeps existing world-space measurement geometry aligned
''' with the current vertex positions after shared vertices move.
'''
''' It does NOT recreate measurements from geometry. It only updates cached
''' endpoints, text positions, and display strings for already existing
''' measurements whose vertices changed.
''' </summary>
Public Module MeasurementUpdateManager

    ''' <summary>
    ''' Update existing measurements so their cached endpoints follow moved vertices.
    ''' This is a cache update path and must not rebuild measurement
    ''' identity from shapes.
    ''' </summary>
    ''' <param name="positionMap">Current world positions keyed by Vertex reference</param>
    ''' <param name="drawingModel">Drawing model used to resolve bend connection points.</param>
    Public Sub UpdateFromVertexPositions(
        positionMap As IReadOnlyDictionary(Of Vertex, PointF),
        drawingModel As DrawingModel
    )
        ' Non-preview callers go through the same path, with isPreviewMode set to False.
        UpdateFromVertexPositions(positionMap, drawingModel, False)
    End Sub

    ''' <summary>
    ''' Preview-aware measurement cache update.
    ''' Preview mode currently follows the same existing cache update path.
    ''' </summary>
    Public Sub UpdateFromVertexPositions(
        positionMap As IReadOnlyDictionary(Of Vertex, PointF),
        drawingModel As DrawingModel,
        isPreviewMode As Boolean
    )
        ' A null or empty map means nothing moved, so every measurement is left untouched.
        If positionMap Is Nothing OrElse positionMap.Count = 0 Then Return

        ' The shared list is modified in place. Entries are replaced by index below, which is why
        ' the loop uses an index rather than For Each.
        Dim measurements As List(Of MeasurementTool_Core.ClickMeasurement) = MeasurementTool_Core.AllMeasurements
        If measurements.Count = 0 Then Return

        For index As Integer = 0 To measurements.Count - 1
            Dim oldMeasurement As MeasurementTool_Core.ClickMeasurement = measurements(index)
            Dim hasChanges As Boolean = False

            Dim newStartPoint As PointF = oldMeasurement.StartPoint
            Dim newEndPoint As PointF = oldMeasurement.EndPoint

            ' Save current endpoints BEFORE updating them.
            ' They are needed to compute the delta for the custom label position.
            Dim oldStartPoint As PointF = oldMeasurement.StartPoint
            Dim oldEndPoint As PointF = oldMeasurement.EndPoint

            ' Each endpoint is resolved on its own. An endpoint with no snap target, or whose
            ' target cannot be resolved, keeps its old position.
            If oldMeasurement.StartSnapTarget IsNot Nothing Then
                Dim updatedStartPoint? As PointF = GetSnapTargetPosition(
                    oldMeasurement.StartSnapTarget,
                    positionMap,
                    drawingModel
                )

                If updatedStartPoint.HasValue Then
                    newStartPoint = updatedStartPoint.Value
                    ' This is set whenever a target resolves, even if the position is unchanged,
                    ' so the derived values are still recomputed.
                    hasChanges = True
                End If
            End If

            If oldMeasurement.EndSnapTarget IsNot Nothing Then
                Dim updatedEndPoint? As PointF = GetSnapTargetPosition(
                    oldMeasurement.EndSnapTarget,
                    positionMap,
                    drawingModel
                )

                If updatedEndPoint.HasValue Then
                    newEndPoint = updatedEndPoint.Value
                    hasChanges = True
                End If
            End If

            If hasChanges Then
                ' Shift custom label position by the same delta that the midpoint moved.
                ' This keeps user-dragged labels relative to the measurement geometry
                ' when vertices move.
                If oldMeasurement.CustomLabelPosition.HasValue Then
                    Dim oldMidpoint As PointF = New PointF(
                        (oldStartPoint.X + oldEndPoint.X) / 2,
                        (oldStartPoint.Y + oldEndPoint.Y) / 2
                    )
                    Dim newMidpoint As PointF = New PointF(
                        (newStartPoint.X + newEndPoint.X) / 2,
                        (newStartPoint.Y + newEndPoint.Y) / 2
                    )

                    ' Example: endpoints (0,0)-(10,0) moving to (0,0)-(20,0) shift the midpoint
                    ' from (5,0) to (10,0), so a label at (5,-8) moves to (10,-8).
                    Dim deltaX As Single = newMidpoint.X - oldMidpoint.X
                    Dim deltaY As Single = newMidpoint.Y - oldMidpoint.Y

                    Dim oldLabelPosition As PointF = oldMeasurement.CustomLabelPosition.Value
                    oldMeasurement.CustomLabelPosition = New PointF(
                        oldLabelPosition.X + deltaX,
                        oldLabelPosition.Y + deltaY
                    )
                End If

                ' The endpoints must be assigned before UpdateMeasurementProperties, which reads
                ' them to recompute distance, angle and text.
                oldMeasurement.StartPoint = newStartPoint
                oldMeasurement.EndPoint = newEndPoint
                ' Writing back through the index stores the result even when ClickMeasurement is a
                ' value type.
                measurements(index) = UpdateMeasurementProperties(oldMeasurement)
            End If
        Next
    End Sub

    Private Function GetSnapTargetPosition(
        snapVertex As Vertex,
        positionMap As IReadOnlyDictionary(Of Vertex, PointF),
        drawingModel As DrawingModel
    ) As PointF?
        If snapVertex Is Nothing Then
            Return Nothing
        End If

        ' A direct entry in the map wins over bend-connection resolution.
        If positionMap.ContainsKey(snapVertex) Then
            Return positionMap(snapVertex)
        End If

        ' A bend connection vertex without its own entry is rebuilt from its parent's new
        ' position. Nothing is returned when the parent is missing from the map, the parent has no
        ' bend, or the connection type is none of the three below.
        If snapVertex.IsBendConnection Then
            Dim parent As Vertex = snapVertex.BendConnectionParent
            If parent IsNot Nothing AndAlso positionMap.ContainsKey(parent) Then
                Dim bendConnections As GeometryUtils_Connections.BendConnectionPoints = GeometryUtils_Connections.GetBendConnectionPoints_Preview(drawingModel, parent, positionMap)
                If bendConnections.HasBend Then
                    Select Case snapVertex.BendConnectionType
                        Case BendConnectionType.TangentStart
                            Return bendConnections.StartTangent
                        Case BendConnectionType.MidHandle
                            Return bendConnections.MidPoint
                        Case BendConnectionType.TangentEnd
                            Return bendConnections.EndTangent
                    End Select
                End If
            End If
        End If

        Return Nothing
    End Function

    Private Function UpdateMeasurementProperties(measurement As MeasurementTool_Core.ClickMeasurement) As MeasurementTool_Core.ClickMeasurement
        Dim updatedMeasurement As MeasurementTool_Core.ClickMeasurement = measurement

        updatedMeasurement.Distance = GeometryUtils_Core.Distance(measurement.StartPoint, measurement.EndPoint)
        updatedMeasurement.Angle = MeasurementTool_Core.CalculateAngle(measurement.StartPoint, measurement.EndPoint)
        updatedMeasurement.DeltaX = measurement.EndPoint.X - measurement.StartPoint.X
        updatedMeasurement.DeltaY = measurement.EndPoint.Y - measurement.StartPoint.Y

        updatedMeasurement.Orientation = MeasurementTypes.DetectLineOrientation(measurement.StartPoint, measurement.EndPoint)
        updatedMeasurement.TextAngle = MeasurementTypes.GetTextAlignmentAngle(
            measurement.StartPoint,
            measurement.EndPoint,
            updatedMeasurement.Orientation
        )

        ' DisplayMode is not recomputed here, so the text keeps the mode chosen earlier even
        ' though Orientation has just been updated. Example: DeltaX -12.34 on a horizontal
        ' dimension shows ": 12.3", formatted with the current culture.
        Select Case updatedMeasurement.DisplayMode
            Case MeasurementDisplayMode.HorizontalDimension
                updatedMeasurement.DisplayText = $": {Math.Abs(updatedMeasurement.DeltaX):F1}"
            Case MeasurementDisplayMode.VerticalDimension
                updatedMeasurement.DisplayText = $": {Math.Abs(updatedMeasurement.DeltaY):F1}"
            Case Else
                updatedMeasurement.DisplayText = $": {updatedMeasurement.Distance:F1}"
        End Select

        Return updatedMeasurement
    End Function

End Module
