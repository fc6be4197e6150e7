Public Module MeasurementDisplayManager

    ''' <summary>
    ''' Public method to update the measurement display
    ''' </summary>
    Public Sub UpdateMeasurementStatus(form As Form1)
        ' The measurement display is the status bar itself; all text is built in
        ' StatusManager.
        StatusManager.UpdateStatusBar(form)
    End Sub

    ''' <summary>
    ''' Updates the hovered segment for direct measurement display
    ''' </summary>
    Public Sub UpdateSegmentHoverStatus(segment As Segment)
        ' Set the hovered segment in InteractionState
        InteractionState.HoveredSegment = segment


    End Sub

    ''' <summary>
    ''' Returns true if current tool/action is not in drawing or interacting mode
    ''' </summary>
    Public Function ShouldUpdateMeasurements() As Boolean
        ' Don't update measurements while drawing
        If InteractionState.Phase = InteractionPhase.Drawing Then
            ' Measurements stop while drawing, while the middle button is down for panning,
            ' and during any drag mode.
            Return False
        End If

        ' Don't update for Middle mouse, Don't update measurements when dragging
        Return InteractionState.MouseButtonsDown <> MouseButtonState.Middle AndAlso
               InteractionState.DragMode = DragModeType.None

    End Function

    ''' <summary>
    ''' Builds the measurement text for a single shape
    ''' </summary>
    Private Function BuildShapeMeasurementText(shape As PolylineShape, Optional isHovering As Boolean = False) As String
        Dim shapeText As String = If(isHovering, CoordinateInfo.Current.MeasureHoverShape, CoordinateInfo.Current.StatusHoverSegment)
        Dim closedText As String = If(shape.IsClosed, CoordinateInfo.Current.WoClosed, CoordinateInfo.Current.WoOpen)

        ' Format arguments: {0} label, {1} closed/open, {2} drawn length, {3} straight length,
        ' {4} bend length, {5} vertex count.
        Return String.Format(CoordinateInfo.Current.MeasureSingleShapeInfo,
                            shapeText, closedText, shape.ActualDrawnLength, shape.StraightLineLength, shape.TotalBendLength, shape.VertexCount)
    End Function

    ''' <summary>
    ''' Builds the measurement text for the current selection
    ''' </summary>
    Private Function BuildSelectionMeasurementText() As String
        Dim measurementText As String
        Dim selectedShapes As List(Of PolylineShape) = SelectionManager.AllSelectedShapes

        ' Only shapes are counted. A selection of vertices or segments alone shows
        ' MeasureNoSelection.
        If selectedShapes.Count = 0 Then
            measurementText = CoordinateInfo.Current.MeasureNoSelection
        ElseIf selectedShapes.Count = 1 Then
            measurementText = BuildShapeMeasurementText(selectedShapes.First, False)
        Else
            ' Multiple shapes - sum the lengths
            Dim totalLength = selectedShapes.Sum(Function(s) s.ActualDrawnLength)
            Dim totalBendLength = selectedShapes.Sum(Function(s) s.TotalBendLength)
            Dim totalVertices = selectedShapes.Sum(Function(s) s.VertexCount)
            ' Straight length is derived, not summed. Example: 120 drawn and 30 bend give 90
            ' straight.
            Dim totalStraightLength As Single = totalLength - totalBendLength

            measurementText = String.Format(CoordinateInfo.Current.MeasureMultipleShapes,
                            selectedShapes.Count, totalLength, totalStraightLength, totalBendLength, totalVertices)
        End If

        Return measurementText
    End Function
End Module
