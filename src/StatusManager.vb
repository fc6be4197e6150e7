''' <summary>
''' Manager responsible for status bar and status label updates
''' Handles all status text generation and display in the UI
''' </summary>
Public Module StatusManager

    Private Enum StatusLabelMode As Integer
        None = 0
        Panning = 1
        GroupSelection = 2
        SelectionDrag = 3
    End Enum

#Region "Status Label Updates"

    ''' <summary>
    ''' Update status label with current drag operation or selection info
    ''' </summary>
    Public Sub UpdateStatusLabel(form As Form1)
        If form Is Nothing Then Return

        ' Determine what message to show in status label
        Select Case GetStatusLabelMode()
            Case StatusLabelMode.Panning
                SetStatusLabelText(form, CoordinateInfo.Current.StatusPanning)

            Case StatusLabelMode.GroupSelection
                SetStatusLabelText(form, String.Format(CoordinateInfo.Current.StatusSelectedCount, SelectionManager.SelectionCount))

            Case StatusLabelMode.SelectionDrag
                SetStatusLabelText(form, CoordinateInfo.Current.StatusDraggingSelection)

        End Select
    End Sub

    ''' <summary>
    ''' Determines which mode should display in the status label
    ''' </summary>
    Private Function GetStatusLabelMode() As StatusLabelMode
        ' Priority order: Panning > SelectionDrag > GroupSelection
        If InteractionState.MouseButtonsDown = MouseButtonState.Middle Then
            Return StatusLabelMode.Panning
        End If
        Select Case InteractionState.DragMode
            Case DragModeType.Vertex_Standard, DragModeType.Vertex_GeometricRigid
                Return StatusLabelMode.SelectionDrag
            Case DragModeType.Group
                Return StatusLabelMode.GroupSelection
            Case Else
                Return StatusLabelMode.None
        End Select
    End Function

    ''' <summary>
    ''' Helper method to set the status label text
    ''' </summary>
    Private Sub SetStatusLabelText(form As Form1, labelMessage As String)
        If form Is Nothing OrElse form.ToolbarControl1 Is Nothing Then Return

        form.ToolbarControl1.UpdateDrawingStatus(labelMessage)
    End Sub

#End Region

#Region "Status Bar Updates"

    ''' <summary>
    ''' Update complete status bar with zoom, coordinates and selection info
    ''' </summary>
    Public Sub UpdateStatusBar(form As Form1)
        If form Is Nothing OrElse form.ToolbarControl1 Is Nothing Then Return

        ' Build the basic status text (left part of status bar)
        Dim zoomPercent = CInt(ViewManager.GetZoomFactor() * 100)
        Dim panOffset = ViewManager.GetPanOffset()
        Dim statusText = String.Format(CoordinateInfo.Current.StatusBarZoomPan, zoomPercent, panOffset.X, panOffset.Y)

        ' Get selection info text (right part of status bar)  
        Dim selectionInfoText = GetSelectionInfoText()

        ' Set the status bar text with both parts
        Dim finalText As String
        If String.IsNullOrEmpty(selectionInfoText) Then
            finalText = statusText
        Else
            finalText = String.Format(CoordinateInfo.Current.StatusBarWithSelection, statusText, selectionInfoText)
        End If

        form.ToolbarControl1.UpdateZoomPanInfo(finalText)
    End Sub

    ''' <summary>
    ''' Get selection info text for status bar right part
    ''' Returns the info text without managing styles/endcap - that's the label's job
    ''' </summary>
    Private Function GetSelectionInfoText() As String
        ' Priority: selected shapes, then hovered shape, then hovered segment, then the
        ' default text. Selected vertices or segments alone add nothing here.
        Dim selectedShapes = SelectionManager.AllSelectedShapes

        ' Check if we have selected shapes first (priority)
        If selectedShapes.Count > 0 Then
            Return BuildSelectedShapesInfoText(selectedShapes)
        End If

        ' Check individually selected shape (hover state)
        If InteractionState.HoveredShape IsNot Nothing Then
            Return BuildSingleShapeInfoText(InteractionState.HoveredShape, True)
        End If

        ' Check individually selected segment 
        If InteractionState.HoveredSegment IsNot Nothing Then
            Return BuildSegmentInfoText(InteractionState.HoveredSegment)
        End If

        ' No selection info - return the default text
        Return CoordinateInfo.Current.WoShape_Meter
    End Function

    ''' <summary>
    ''' Build measurement text for multiple selected shapes
    ''' </summary>
    Private Function BuildSelectedShapesInfoText(shapes As List(Of PolylineShape)) As String
        If shapes.Count = 1 Then
            Return BuildSingleShapeInfoText(shapes.First, False)
        End If

        ' Multiple shapes - sum the lengths
        Dim totalLength = shapes.Sum(Function(s) s.ActualDrawnLength)
        Dim totalVertices = shapes.Sum(Function(s) s.VertexCount)
        Dim totalBendLength = shapes.Sum(Function(s) s.TotalBendLength)
        ' Derived the same way as in MeasurementDisplayManager: 120 drawn minus 30 bend gives
        ' 90 straight.
        Dim totalStraightLength As Single = totalLength - totalBendLength

        Return String.Format(CoordinateInfo.Current.StatusMultipleShapesSelected,
                            shapes.Count, totalLength, totalStraightLength, totalBendLength, totalVertices)
    End Function

    ''' <summary>
    ''' Build measurement text for a single shape
    ''' </summary>
    Private Function BuildSingleShapeInfoText(shape As PolylineShape, isHovering As Boolean) As String
        Dim shapeText As String = If(isHovering, CoordinateInfo.Current.StatusHoverShape, CoordinateInfo.Current.StatusHoverSegment)
        Dim closedText As String = If(shape.IsClosed, CoordinateInfo.Current.WoClosed, CoordinateInfo.Current.WoOpen)

        ' Format arguments: {0} label, {1} closed/open, {2} drawn length, {3} vertex count.
        Return String.Format(CoordinateInfo.Current.StatusSingleShapeInfo,
                            shapeText, closedText, shape.ActualDrawnLength, shape.VertexCount)
    End Function

    ''' <summary>
    ''' Build measurement text for a directly hovered segment
    ''' </summary>
    Private Function BuildSegmentInfoText(segment As Segment) As String
        Return String.Format(CoordinateInfo.Current.StatusSegmentLength, segment.ActualLength)
    End Function

    ''' <summary>
    ''' Get status text for a connection
    ''' </summary>
    Public Function GetStatusText(form As Form1, connection As HitDetection.ConnectionInfo) As String
        ' Both overloads ignore their arguments and return WoShape_Meter.
        Dim statusText As String = CoordinateInfo.Current.WoShape_Meter
        Return statusText
    End Function

    ''' <summary>
    ''' Get status text for a vertex under mouse
    ''' </summary>
    Public Function GetStatusText(form As Form1, vertexUnderMouse As Vertex) As String
        Dim statusText As String = CoordinateInfo.Current.WoShape_Meter
        Return statusText
    End Function

#End Region

#Region "Message Display"

    ''' <summary>
    ''' Show a notification message - delegates to Form1's simplified system
    ''' </summary>
    Public Sub ShowMessage(form As Form1, message As String, type As NotificationType)
        ' A Nothing form or any failure in ShowNotification is caught, and the message is
        ' dropped without notice.
        Try
            ' Use Form1's simplified notification system
            form.ShowNotification(message, type)
        Catch ex As Exception
            ' Silent fallback
        End Try
    End Sub

#End Region

End Module
