''' <summary>
''' Holds the measurement list and the two-click workflow that creates measurements. The first
''' HandleMeasurementClick stores a start point and snap vertex. The second builds a
''' ClickMeasurement with precomputed distance, angle, deltas, orientation, display mode, text and
''' snap flags, and registers it through a CreateMeasurementCommand. Measurements are structures
''' kept by value, so every edit reads an entry, changes the copy and writes it back by matching Id.
''' Visibility is kept apart in a set of hidden Ids that VisibleMeasurements filters against, and
''' the Friend add, remove, update and get members serve the command classes.
''' </summary>
Public Module MeasurementTool_Core
    ''' <summary>Font family of the measurement labels.</summary>
    Friend Const FONT_NAME As String = "Arial"

    Private Enum MeasurementMode
        None
        WaitingForSecondClick
    End Enum

    Public Structure ClickMeasurement
        ''' <summary>
        ''' Key for every lookup, update and removal; creation assigns a new Guid.
        ''' </summary>
        Public Id As Guid

        Public StartPoint As PointF
        Public EndPoint As PointF
        ''' <summary>
        ''' Distance and Angle are derived from the two points; DeltaX and DeltaY are signed (end
        ''' minus start).
        ''' </summary>
        Public Distance As Single
        Public Angle As Single
        Public DeltaX As Single
        Public DeltaY As Single

        Public CreatedTime As DateTime
        ''' <summary>
        ''' Nothing means default label placement. Label drags set it, while ResetLabelPosition and
        ''' CycleMeasurementDisplayMode clear it.
        ''' </summary>
        Public CustomLabelPosition As PointF?

        ' Raw interaction data only
        Public IsDraggable As Boolean
        Public Interaction As MeasurementInteractionState
        ''' <summary>
        ''' Set to Empty at creation; the mouse handler hit-tests labels by rendered text position
        ''' instead.
        ''' </summary>
        Public HitTestBounds As RectangleF

        ' Geometry cache for renderer optimization
        Public Orientation As LineOrientation

        ' Raw data preparation for rendering
        Public DisplayMode As MeasurementDisplayMode
        Public TextAngle As Single
        ''' <summary>
        ''' Must agree with DisplayMode; every place that changes the mode rebuilds this text.
        ''' </summary>
        Public DisplayText As String

        ' Snap model
        Public StartSnapTarget As Vertex
        Public EndSnapTarget As Vertex
        ''' <summary>
        ''' Bit flags; StartBend and EndBend are read and written through the two accessor
        ''' properties below.
        ''' </summary>
        Public Snap As SnapKind

        ' Helper property for external access
        Public Property IsHovered As Boolean
            Get
                ' Setting False always yields Normal, replacing any other interaction state.
                Return Me.Interaction = MeasurementInteractionState.Hovered
            End Get
            Set(value As Boolean)
                Me.Interaction = If(value, MeasurementInteractionState.Hovered, MeasurementInteractionState.Normal)
            End Set
        End Property

        ' Snap flag accessors
        Public Property IsStartSnappedToBend As Boolean
            Get
                Return (Me.Snap And SnapKind.StartBend) <> 0
            End Get
            Set(value As Boolean)
                If value Then
                    Me.Snap = Me.Snap Or SnapKind.StartBend
                Else
                    ' And Not clears only the StartBend bit and leaves other flags intact.
                    Me.Snap = Me.Snap And Not SnapKind.StartBend
                End If
            End Set
        End Property

        Public Property IsEndSnappedToBend As Boolean
            Get
                Return (Me.Snap And SnapKind.EndBend) <> 0
            End Get
            Set(value As Boolean)
                If value Then
                    Me.Snap = Me.Snap Or SnapKind.EndBend
                Else
                    Me.Snap = Me.Snap And Not SnapKind.EndBend
                End If
            End Set
        End Property
    End Structure

    ''' <summary>
    ''' Backing store for all measurements, hidden ones included.
    ''' </summary>
    Private measurementList As New List(Of ClickMeasurement)

    Public ReadOnly Property AllMeasurements As List(Of ClickMeasurement)
        Get
            ' Returns the live list, not a copy, so callers that write through it change stored
            ' data directly.
            Return measurementList
        End Get
    End Property

    ' Made internal for command access
    Friend Sub AddMeasurement(ByVal measurement As ClickMeasurement)
        ' Duplicate Ids are not checked.
        measurementList.Add(measurement)
    End Sub

    ' Made internal for command access
    Friend Sub RemoveMeasurement(ByVal measurement As ClickMeasurement)
        ' Removes every entry with the Id and also drops it from the hidden set, keeping
        ' VisibleMeasurementCount correct.
        measurementList.RemoveAll(Function(m) m.Id = measurement.Id)
        hiddenMeasurementIds.Remove(measurement.Id)
    End Sub

    ' Updates a measurement in the measurement list by ID
    Friend Sub UpdateMeasurement(ByVal measurementId As Guid, ByVal updatedMeasurement As ClickMeasurement)
        ' Replaces the first entry with a matching Id; an unknown Id is silently ignored.
        For i As Integer = 0 To measurementList.Count - 1
            If measurementList(i).Id = measurementId Then
                measurementList(i) = updatedMeasurement
                Exit For
            End If
        Next
    End Sub

    ' Get measurement by ID (helper for command execution)
    Friend Function GetMeasurement(ByVal measurementId As Guid) As ClickMeasurement?
        ' Returns a copy of the stored structure, or Nothing when no Id matches.
        For Each measurement In measurementList
            If measurement.Id = measurementId Then
                Return measurement
            End If
        Next
        Return Nothing
    End Function

    Private currentMode As MeasurementMode = MeasurementMode.None
    ''' <summary>
    ''' First click point; it has a value only while waiting for the second click.
    ''' </summary>
    Private pendingStart As PointF?
    Private pendingSnapTarget As Vertex = Nothing ' Track snap state for first click

    ' Tracks which measurements are hidden (exist but don't render)
    Private hiddenMeasurementIds As New HashSet(Of Guid)

    ' Visible measurements property (excludes hidden)
    Public ReadOnly Property VisibleMeasurements As List(Of ClickMeasurement)
        Get
            ' Builds a new filtered list on each access, which HitTestLabel does on every hit
            ' test.
            Return measurementList.Where(Function(m) Not hiddenMeasurementIds.Contains(m.Id)).ToList()
        End Get
    End Property

    ' Helper counts
    Public ReadOnly Property VisibleMeasurementCount As Integer
        Get
            ' Correct only while every Id in the hidden set still belongs to a measurement in
            ' the list; DeleteMeasurement, RemoveMeasurement and ClearAllMeasurements remove the
            ' Id from both.
            Return measurementList.Count - hiddenMeasurementIds.Count
        End Get
    End Property

    Public ReadOnly Property HiddenMeasurementCount As Integer
        Get
            Return hiddenMeasurementIds.Count
        End Get
    End Property

    Public ReadOnly Property IsWaitingForSecondClick As Boolean
        Get
            Return currentMode = MeasurementMode.WaitingForSecondClick
        End Get
    End Property

    ' Accepts snapped vertices
    Public Function HandleMeasurementClick(ByVal worldPoint As PointF, Optional ByVal snappedVertex As Vertex = Nothing) As Boolean
        ' The first click only records the start point and snap vertex; every path returns True.
        If currentMode = MeasurementMode.None Then
            pendingStart = worldPoint
            pendingSnapTarget = snappedVertex ' Store snap state for first click
            currentMode = MeasurementMode.WaitingForSecondClick
            Return True
        ElseIf pendingStart.HasValue Then
            ' Use current mouse position as end point for undo-capable measurement
            Dim newMeasurement = CreateMeasurementBetweenPoints(pendingStart.Value, worldPoint, pendingSnapTarget, snappedVertex)
            Dim cmd As New CreateMeasurementCommand(newMeasurement)
            UndoManager.RegisterAndExecute(cmd)

            ' Resetting returns the workflow to None, so the next click begins a new measurement.
            pendingStart = Nothing
            pendingSnapTarget = Nothing
            currentMode = MeasurementMode.None
            Return True
        End If

        Return True
    End Function

    ''' <summary>
    ''' Item1 says whether a preview exists, Item2 is the start point, Item3 the distance and Item4
    ''' the angle; with no pending start it returns False and zeros.
    ''' </summary>
    Public Function GetCurrentPreview(ByVal currentMousePos As PointF) As Tuple(Of Boolean, PointF, Single, Single)
        If currentMode = MeasurementMode.WaitingForSecondClick AndAlso pendingStart.HasValue Then
            Dim distance As Single = GeometryUtils_Core.Distance(pendingStart.Value, currentMousePos)
            Dim angle As Single = CalculateAngle(pendingStart.Value, currentMousePos)
            Return New Tuple(Of Boolean, PointF, Single, Single)(True, pendingStart.Value, distance, angle)
        End If
        Return Tuple.Create(False, PointF.Empty, 0.0F, 0.0F)
    End Function

    ' Accepts snapped vertices
    Private Function CreateMeasurementBetweenPoints(ByVal start As PointF, ByVal [end] As PointF, Optional ByVal startSnapTarget As Vertex = Nothing, Optional ByVal endSnapTarget As Vertex = Nothing) As ClickMeasurement
        Dim measurement As New ClickMeasurement()

        measurement.Id = Guid.NewGuid()

        measurement.StartPoint = start
        measurement.EndPoint = [end]
        ' For a start of (0,0) and an end of (30,-40), this gives Distance 50, DeltaX 30 and
        ' DeltaY -40.
        measurement.Distance = GeometryUtils_Core.Distance(start, [end])
        measurement.Angle = CalculateAngle(start, [end])
        measurement.DeltaX = [end].X - start.X
        measurement.DeltaY = [end].Y - start.Y
        measurement.CreatedTime = DateTime.Now

        measurement.CustomLabelPosition = Nothing

        measurement.IsDraggable = True
        measurement.Interaction = MeasurementInteractionState.Normal
        measurement.HitTestBounds = RectangleF.Empty

        ' Calculate orientation once during creation
        measurement.Orientation = MeasurementTypes.DetectLineOrientation(start, [end])

        ' Calculate display mode once during creation
        measurement.DisplayMode = MeasurementTypes.SelectDisplayMode(MeasurementKind.Length, measurement.Orientation)

        ' Calculate text angle once during creation
        measurement.TextAngle = MeasurementTypes.GetTextAlignmentAngle(start, [end], measurement.Orientation)

        ' Pre-calculate display text
        Select Case measurement.DisplayMode
            ' Horizontal and vertical modes show |DeltaX| or |DeltaY|, and other modes show the
            ' full distance with a unit format; with the example above, horizontal shows 30 and
            ' vertical shows 40.
            Case MeasurementDisplayMode.HorizontalDimension
                measurement.DisplayText = String.Format(My.Resources.Strings.format_0_0, Math.Abs(measurement.DeltaX))
            Case MeasurementDisplayMode.VerticalDimension
                measurement.DisplayText = String.Format(My.Resources.Strings.format_0_0, Math.Abs(measurement.DeltaY))
            Case Else
                measurement.DisplayText = String.Format(My.Resources.Strings.format_0_00_unit, measurement.Distance)
        End Select

        ' Use explicit vertex snap data
        measurement.StartSnapTarget = startSnapTarget
        measurement.EndSnapTarget = endSnapTarget
        ' Flags start cleared and are set only for snap vertices that report IsBendConnection.
        measurement.Snap = SnapKind.None ' Start with no snap flags

        ' Set snap flags based on vertex data
        If startSnapTarget IsNot Nothing AndAlso startSnapTarget.IsBendConnection Then
            measurement.Snap = measurement.Snap Or SnapKind.StartBend
        End If

        If endSnapTarget IsNot Nothing AndAlso endSnapTarget.IsBendConnection Then
            measurement.Snap = measurement.Snap Or SnapKind.EndBend
        End If

        Return measurement
    End Function

    ''' <summary>
    ''' Returns degrees in the range [0,360). For example, (0,0) to (0,-10) gives Atan2 of -90,
    ''' which becomes 270; identical points give 0.
    ''' </summary>
    Public Function CalculateAngle(ByVal startPoint As PointF, ByVal endPoint As PointF) As Single
        Dim deltaX As Single = endPoint.X - startPoint.X
        Dim deltaY As Single = endPoint.Y - startPoint.Y
        Dim angle As Double = Math.Atan2(deltaY, deltaX) * 180.0 / Math.PI

        If angle < 0 Then angle += 360

        Return CSng(angle)
    End Function

    ''' <summary>
    ''' Cycles Aligned to Horizontal to Vertical and back to Aligned, and any other mode falls back
    ''' to Aligned. It edits the list directly without an undo command, and an unknown Id does
    ''' nothing.
    ''' </summary>
    Public Sub CycleMeasurementDisplayMode(ByVal measurementId As Guid)
        For i As Integer = 0 To measurementList.Count - 1
            If measurementList(i).Id = measurementId Then

                Dim measurement = measurementList(i)

                Select Case measurement.DisplayMode
                    Case MeasurementDisplayMode.AlignedDimension
                        measurement.DisplayMode = MeasurementDisplayMode.HorizontalDimension
                        measurement.DisplayText = String.Format(My.Resources.Strings.format_0_0, Math.Abs(measurement.DeltaX))
                    Case MeasurementDisplayMode.HorizontalDimension
                        measurement.DisplayMode = MeasurementDisplayMode.VerticalDimension
                        measurement.DisplayText = String.Format(My.Resources.Strings.format_0_0, Math.Abs(measurement.DeltaY))
                    Case MeasurementDisplayMode.VerticalDimension
                        measurement.DisplayMode = MeasurementDisplayMode.AlignedDimension
                        measurement.DisplayText = String.Format(My.Resources.Strings.format_0_00_unit, measurement.Distance)
                    Case Else
                        ' Fallback to aligned
                        measurement.DisplayMode = MeasurementDisplayMode.AlignedDimension
                        measurement.DisplayText = String.Format(My.Resources.Strings.format_0_00_unit, measurement.Distance)
                End Select

                ' Clear custom label position when display mode changes to ensure label moves with line
                measurement.CustomLabelPosition = Nothing

                ' Writes the modified copy back; without this the structure edits would be lost.
                measurementList(i) = measurement

                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Also cancels a pending first click by clearing the start point and mode.
    ''' </summary>
    Public Sub ClearAllMeasurements()
        measurementList.Clear()
        hiddenMeasurementIds.Clear()

        pendingStart = Nothing
        currentMode = MeasurementMode.None
    End Sub

    ''' <summary>
    ''' Removes the entry directly without going through UndoManager, and also drops the Id from the
    ''' hidden set.
    ''' </summary>
    Public Sub DeleteMeasurement(ByVal measurementId As Guid)
        measurementList.RemoveAll(Function(m) m.Id = measurementId)
        hiddenMeasurementIds.Remove(measurementId)
    End Sub

    ' Visibility methods; these manage the hiddenMeasurementIds set

    Public Sub HideMeasurement(ByVal measurementId As Guid)
        ' HashSet ignores repeats, but the Id is not checked against the list.
        hiddenMeasurementIds.Add(measurementId)
    End Sub

    Public Sub ShowMeasurement(ByVal measurementId As Guid)
        hiddenMeasurementIds.Remove(measurementId)
    End Sub

    ''' <summary>
    ''' Hides only the measurements present now; ones added later stay visible.
    ''' </summary>
    Public Sub HideAllMeasurements()
        ' Add all measurement IDs to hidden set
        For Each measurement In measurementList
            hiddenMeasurementIds.Add(measurement.Id)
        Next
    End Sub

    Public Sub ShowAllMeasurements()
        hiddenMeasurementIds.Clear()
    End Sub

    ''' <summary>
    ''' Cancels a pending first click without creating a measurement.
    ''' </summary>
    Public Sub ExitMeasurementMode()
        pendingStart = Nothing
        pendingSnapTarget = Nothing ' Clear snap state
        currentMode = MeasurementMode.None
    End Sub

End Module
