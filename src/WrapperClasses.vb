''' <summary>
''' Wraps a Vertex object to implement the IInspectable interface.
''' This allows it to be displayed and managed in the Inspector.
''' </summary>
Public Class VertexWrapper
    Implements IInspectable

    Private ReadOnly wrappedVertex As Vertex
    Private ReadOnly geometryCache As GeometryCalculator.ShapeGeometryCache?

    ''' <summary>
    ''' The geometry cache is optional. Without it, or without an entry for this vertex, length and
    ''' angle show not available and coordinates fall back to the vertex position.
    ''' </summary>
    Public Sub New(vertex As Vertex, Optional geometryCache As GeometryCalculator.ShapeGeometryCache? = Nothing)
        Me.wrappedVertex = vertex
        Me.geometryCache = geometryCache
    End Sub

    ' --- Properties ---
    Public ReadOnly Property DisplayName As String Implements IInspectable.DisplayName
        Get
            ' A vertex has no own name, so the display name and the type name are the same text.
            Return CPS.entity_config_Vertex
        End Get
    End Property

    Public ReadOnly Property TypeName As String Implements IInspectable.TypeName
        Get
            Return CPS.entity_config_Vertex
        End Get
    End Property

    Public ReadOnly Property UnderlyingObject As Object Implements IInspectable.UnderlyingObject
        Get
            Return wrappedVertex
        End Get
    End Property

    ' --- Interface Method Implementations ---
    Public Function GetLength() As String Implements IInspectable.GetLength
        Dim lengthStr As String

        If geometryCache.HasValue AndAlso geometryCache.Value.BendGeometries.ContainsKey(wrappedVertex) Then
            Dim bendGeo = geometryCache.Value.BendGeometries(wrappedVertex)
            If bendGeo.IsValid Then
                If bendGeo.BendType = BendType.Circular Then


                    Dim radius As Single = Math.Abs(wrappedVertex.BendRadius)
                    ' SweepAngle is in degrees. Example: radius 10 and a 90° sweep give 10 × π/2 =
                    ' 15.71. Abs keeps a negative radius or sweep from giving a negative length.
                    Dim angleRad As Double = Math.Abs(bendGeo.SweepAngle) * Math.PI / 180.0
                    Dim arcLength As Double = radius * angleRad
                    lengthStr = String.Format(CPS.fmt_single_2dp, arcLength)
                Else
                    Dim bendLength As Single = BendMeasurementUtilities.CalculateBezierArcLength(
                                                   bendGeo.TangentPoint1,
                                                   bendGeo.ControlPoint1,
                                                   bendGeo.ControlPoint2,
                                                   bendGeo.TangentPoint2
                                                )

                    lengthStr = String.Format(CPS.fmt_single_2dp, bendLength)
                End If
            Else
                lengthStr = CPS.not_available_str
            End If
        Else
            lengthStr = CPS.not_available_str
        End If
        Return lengthStr
    End Function

    Public Function GetAngle() As String Implements IInspectable.GetAngle
        Dim angleStr As String

        If geometryCache.HasValue AndAlso geometryCache.Value.BendGeometries.ContainsKey(wrappedVertex) Then
            Dim bendGeo = geometryCache.Value.BendGeometries(wrappedVertex)
            If bendGeo.IsValid Then
                If bendGeo.BendType = BendType.Circular Then

                    angleStr = String.Format(CPS.fmt_single_2dp, bendGeo.SweepAngle)
                    Return angleStr
                Else
                    ' For a cubic Bezier the bend angle is the turn between the start tangent
                    ' (TangentPoint1 to ControlPoint1) and the end tangent (ControlPoint2 to
                    ' TangentPoint2).
                    Dim cp1 = bendGeo.ControlPoint1
                    Dim tp1 = bendGeo.TangentPoint1
                    Dim cp2 = bendGeo.ControlPoint2
                    Dim tp2 = bendGeo.TangentPoint2

                    Dim dx1 As Single = cp1.X - tp1.X
                    Dim dy1 As Single = cp1.Y - tp1.Y
                    Dim dx2 As Single = tp2.X - cp2.X
                    Dim dy2 As Single = tp2.Y - cp2.Y

                    Dim angle1_rad As Double = Math.Atan2(dy1, dx1)
                    Dim angle2_rad As Double = Math.Atan2(dy2, dx2)

                    ' Atan2 gives each direction in [-180°, 180°], so their difference lies in
                    ' [-360°, 360°] and one correction brings it into [-180°, 180°]. Example:
                    ' directions of 170° and -170° give -340°, shown as 20.00.
                    Dim angleDiff_deg As Double = (angle2_rad - angle1_rad) * 180.0 / Math.PI
                    If angleDiff_deg > 180.0 Then angleDiff_deg -= 360.0
                    If angleDiff_deg < -180.0 Then angleDiff_deg += 360.0

                    angleStr = String.Format(CPS.fmt_single_2dp, angleDiff_deg)
                    Return angleStr
                End If
            End If
        End If
        Return CPS.not_available_str
    End Function

    Public Function GetRadius() As String Implements IInspectable.GetRadius
        ' A radius is shown only when the tangent distance is at most 0.01; any larger tangent
        ' distance shows not available.
        If wrappedVertex.TangentDistance > 0.01F Then
            Return CPS.not_available_str
        Else
            Return String.Format(CPS.fmt_single_2dp, Math.Abs(wrappedVertex.BendRadius))
        End If
    End Function

    Public Function GetCoordinates() As (String, String, String, String) Implements IInspectable.GetCoordinates
        ' With a valid cached bend the two coordinate pairs are its tangent points; otherwise the
        ' vertex position fills the first pair and the second pair is not available.
        If geometryCache.HasValue AndAlso geometryCache.Value.BendGeometries.ContainsKey(wrappedVertex) Then
            Dim bendGeo = geometryCache.Value.BendGeometries(wrappedVertex)
            If bendGeo.IsValid Then
                Return (
                    String.Format(CPS.fmt_single_2dp, bendGeo.TangentPoint1.X),
                    String.Format(CPS.fmt_single_2dp, bendGeo.TangentPoint1.Y),
                    String.Format(CPS.fmt_single_2dp, bendGeo.TangentPoint2.X),
                    String.Format(CPS.fmt_single_2dp, bendGeo.TangentPoint2.Y)
                )
            End If
        End If
        Return (
            String.Format(CPS.fmt_single_2dp, wrappedVertex.Position.X),
            String.Format(CPS.fmt_single_2dp, wrappedVertex.Position.Y),
            CPS.not_available_str,
            CPS.not_available_str
        )
    End Function

    Public Function GetCreationTime() As String Implements IInspectable.GetCreationTime
        Return wrappedVertex.CreationTimestamp.ToString(CPS.fmt_datetime_full)
    End Function

    Public Function GetUpdateTime() As String Implements IInspectable.GetUpdateTime
        Return wrappedVertex.LastUpdatedTimestamp.ToString(CPS.fmt_datetime_full)
    End Function

End Class

''' <summary>
''' Wraps a Segment object to implement the IInspectable interface.
''' </summary>
Public Class SegmentWrapper
    Implements IInspectable

    Private ReadOnly wrappedSegment As Segment
    Private ReadOnly geometryCache As GeometryCalculator.ShapeGeometryCache?


    Public Sub New(segment As Segment, Optional geometryCache As GeometryCalculator.ShapeGeometryCache? = Nothing)
        Me.wrappedSegment = segment
        Me.geometryCache = geometryCache
    End Sub

    Public ReadOnly Property DisplayName As String Implements IInspectable.DisplayName
        Get
            Return wrappedSegment.Name
        End Get
    End Property

    Public ReadOnly Property TypeName As String Implements IInspectable.TypeName
        Get
            Return CPS.entity_config_Segment
        End Get
    End Property

    Public ReadOnly Property UnderlyingObject As Object Implements IInspectable.UnderlyingObject
        Get
            Return wrappedSegment
        End Get
    End Property


    Public Function GetLength() As String Implements IInspectable.GetLength
        ' Cached segment points take precedence; without a cache entry the length comes from the
        ' raw vertex positions.
        If geometryCache.HasValue AndAlso geometryCache.Value.SegmentPoints.ContainsKey(wrappedSegment) Then

            Dim pts = geometryCache.Value.SegmentPoints(wrappedSegment)
            Dim len = GeometryUtils_Core.Distance(pts.Item1, pts.Item2)
            Return String.Format(CPS.fmt_single_2dp, len)
        Else
            Dim len = GeometryUtils_Core.Distance(wrappedSegment.StartVertex.Position, wrappedSegment.EndVertex.Position)
            Return String.Format(CPS.fmt_single_2dp, len)
        End If
    End Function

    Public Function GetAngle() As String Implements IInspectable.GetAngle

        Dim p1, p2 As PointF
        If geometryCache.HasValue AndAlso geometryCache.Value.SegmentPoints.ContainsKey(wrappedSegment) Then

            Dim pts = geometryCache.Value.SegmentPoints(wrappedSegment)
            p1 = pts.Item1
            p2 = pts.Item2
        Else
            p1 = wrappedSegment.StartVertex.Position
            p2 = wrappedSegment.EndVertex.Position
        End If

        Dim deltaX As Single = p2.X - p1.X
        Dim deltaY As Single = p2.Y - p1.Y
        ' Atan2 gives the segment direction in degrees in [-180, 180]. Example: from (0,0) to
        ' (1,1) gives 45.00.
        Dim angleRad As Double = Math.Atan2(deltaY, deltaX)
        Dim angleDeg As Double = angleRad * 180.0 / Math.PI
        Return String.Format(CPS.fmt_single_2dp, angleDeg)
    End Function

    Public Function GetRadius() As String Implements IInspectable.GetRadius
        Return CPS.not_available_str
    End Function

    Public Function GetCoordinates() As (String, String, String, String) Implements IInspectable.GetCoordinates

        Dim p1, p2 As PointF
        If geometryCache.HasValue AndAlso geometryCache.Value.SegmentPoints.ContainsKey(wrappedSegment) Then
            Dim pts = geometryCache.Value.SegmentPoints(wrappedSegment)
            p1 = pts.Item1
            p2 = pts.Item2
        Else
            p1 = wrappedSegment.StartVertex.Position
            p2 = wrappedSegment.EndVertex.Position

        End If
        Return (
            String.Format(CPS.fmt_single_2dp, p1.X),
            String.Format(CPS.fmt_single_2dp, p1.Y),
            String.Format(CPS.fmt_single_2dp, p2.X),
            String.Format(CPS.fmt_single_2dp, p2.Y)
        )
    End Function

    Public Function GetCreationTime() As String Implements IInspectable.GetCreationTime
        Return wrappedSegment.CreationTimestamp.ToString(CPS.fmt_datetime_full)
    End Function

    Public Function GetUpdateTime() As String Implements IInspectable.GetUpdateTime
        Return wrappedSegment.LastUpdatedTimestamp.ToString(CPS.fmt_datetime_full)
    End Function


End Class

''' <summary>
''' Wraps a Shape object to implement the IInspectable interface.
''' </summary>
Public Class ShapeWrapper
    Implements IInspectable

    Private ReadOnly shape As PolylineShape

    Public Sub New(shape As PolylineShape)
        Me.shape = shape
    End Sub

    Public ReadOnly Property DisplayName As String Implements IInspectable.DisplayName
        Get
            Return String.Format(CPS.entity_config_ShapeID, shape.GetHashCode() Mod 1000)
        End Get
    End Property

    Public ReadOnly Property TypeName As String Implements IInspectable.TypeName
        Get
            Return CPS.entity_config_Shape
        End Get
    End Property

    Public ReadOnly Property UnderlyingObject As Object Implements IInspectable.UnderlyingObject
        Get
            Return shape
        End Get
    End Property

    Public Function GetLength() As String Implements IInspectable.GetLength

        Return String.Format(CPS.fmt_single_2dp, shape.ActualDrawnLength)
    End Function

    Public Function GetAngle() As String Implements IInspectable.GetAngle

        Return CPS.not_available_str
    End Function

    Public Function GetRadius() As String Implements IInspectable.GetRadius

        Return CPS.not_available_str
    End Function

    Public Function GetCoordinates() As (String, String, String, String) Implements IInspectable.GetCoordinates

        ' Coordinates are the first and last vertex positions; a shape with no vertices shows four
        ' not-available values.
        If shape.Vertices.Count > 0 Then
            Dim startPos = shape.Vertices(0).Position
            Dim endPos = shape.Vertices(shape.VertexCount - 1).Position
            Return (
                String.Format(CPS.fmt_single_2dp, startPos.X),
                String.Format(CPS.fmt_single_2dp, startPos.Y),
                String.Format(CPS.fmt_single_2dp, endPos.X),
                String.Format(CPS.fmt_single_2dp, endPos.Y)
            )
        End If
        Return (CPS.not_available_str, CPS.not_available_str, CPS.not_available_str, CPS.not_available_str)
    End Function

    Public Function GetCreationTime() As String Implements IInspectable.GetCreationTime
        Return CPS.not_available_str
    End Function

    Public Function GetUpdateTime() As String Implements IInspectable.GetUpdateTime
        Return CPS.not_available_str
    End Function

End Class

''' <summary>
''' Wraps a SuperGroup object to implement the IInspectable interface.
''' </summary>
Public Class GroupWrapper
    Implements IInspectable

    Private ReadOnly group As SuperGroup

    Public Sub New(group As SuperGroup)
        Me.group = group
    End Sub

    Public ReadOnly Property DisplayName As String Implements IInspectable.DisplayName
        Get
            Return group.Name
        End Get
    End Property

    Public ReadOnly Property TypeName As String Implements IInspectable.TypeName
        Get
            Return CPS.entity_config_Group
        End Get
    End Property

    Public ReadOnly Property UnderlyingObject As Object Implements IInspectable.UnderlyingObject
        Get
            Return group
        End Get
    End Property

    Public Function GetLength() As String Implements IInspectable.GetLength

        ' The length shown for a group is the diagonal of its bounds. Example: bounds 3 wide and 4
        ' high give 5.00.
        Dim b = group.Bounds
        Dim len = CSng(Math.Sqrt(b.Width * b.Width + b.Height * b.Height))
        Return String.Format(CPS.fmt_single_2dp, len)
    End Function

    Public Function GetAngle() As String Implements IInspectable.GetAngle

        Return CPS.not_available_str
    End Function

    Public Function GetRadius() As String Implements IInspectable.GetRadius

        Return CPS.not_available_str
    End Function

    Public Function GetCoordinates() As (String, String, String, String) Implements IInspectable.GetCoordinates

        ' The coordinate pairs are the top-left and bottom-right corners of the group bounds.
        Dim bounds = group.Bounds
        Return (
            String.Format(CPS.fmt_single_2dp, bounds.Left),
            String.Format(CPS.fmt_single_2dp, bounds.Top),
            String.Format(CPS.fmt_single_2dp, bounds.Right),
            String.Format(CPS.fmt_single_2dp, bounds.Bottom)
        )
    End Function

    Public Function GetCreationTime() As String Implements IInspectable.GetCreationTime
        Return CPS.not_available_str
    End Function

    Public Function GetUpdateTime() As String Implements IInspectable.GetUpdateTime
        Return CPS.not_available_str
    End Function


End Class


Public Module InspectorManager

    ''' <summary>
    ''' Performs a lightweight refresh on the InspectorControl's existing DataGridView.
    ''' This is optimized for high-frequency updates during mouse move events.
    ''' It refreshes dynamic rows but assumes structure and scroll position are maintained.
    ''' </summary>
    ''' <param name="inspector">The InspectorControl instance to update.</param>
    Public Sub LightweightRefresh(inspector As InspectorControl)
        If inspector Is Nothing OrElse inspector.Grid Is Nothing Then Return
        ' FindForm returns Nothing when the control is not on a form, and TryCast returns Nothing
        ' when the host form is not Form1; either way nothing is refreshed.
        Dim mainForm = TryCast(inspector.FindForm(), Form1)
        If mainForm Is Nothing Then Return


        ' BeginRefresh and EndRefresh wrap the grid rebuild and must stay paired.
        inspector.BeginRefresh()

        ' No expanded-state map is passed here, unlike in RefreshInspector.
        InspectorGridManager.RefreshGrid(inspector.Grid, mainForm.DrawingModel, Nothing, InteractionState.CurrentMouseWorldPosition)

        inspector.EndRefresh()
    End Sub

    ''' <summary>
    ''' Performs a full refresh of the Inspector related to the newly selected Shapes/Groups.
    ''' This includes finding the inspector data and selecting corresponding objects in inspector.
    ''' Preserves the expansion state of nodes.
    ''' Preserves the currently selected cell in the grid during the refresh.
    ''' Attempts to select any previously selected object after the refresh.
    ''' </summary>
    ''' <param name="inspector">The InspectorControl instance to update.</param>
    Public Sub RefreshInspector(inspector As InspectorControl)
        If inspector Is Nothing OrElse inspector.Grid Is Nothing Then Return
        Dim mainForm = TryCast(inspector.FindForm(), Form1)
        If mainForm Is Nothing Then Return

        inspector.BeginRefresh()

        ' --- Preserve Current Cell Position (the object that user clicked on) ---
        Dim selectedRowIndex As Integer = -1
        Dim selectedColIndex As Integer = -1
        ' The cell position is captured before RefreshGrid rebuilds the rows. It is restored by
        ' index, not by object, so it may land on a different object if the rows change.
        If inspector.Grid.CurrentCell IsNot Nothing Then
            selectedRowIndex = inspector.Grid.CurrentCell.RowIndex
            selectedColIndex = inspector.Grid.CurrentCell.ColumnIndex
        End If

        ' --- Auto-Expand Logic when we click on something ---
        Dim expandedState = InspectorGridManager.GetCurrentExpandedState()

        Dim objectToExpand As Object = Nothing
        If SelectionManager.InspectorFocusComponent IsNot Nothing Then
            objectToExpand = SelectionManager.InspectorFocusComponent
        End If

        ' Only a focused Vertex or Segment expands its parent shape and that shape's super group;
        ' a focused shape or group is not expanded here.
        If objectToExpand IsNot Nothing Then
            ' The object that user clicked on's exact parent Shape or Supergroup expand state should set to true
            Dim parentShape As PolylineShape = Nothing
            If TypeOf objectToExpand Is Vertex Then
                parentShape = DirectCast(objectToExpand, Vertex).FindParentShape()
            ElseIf TypeOf objectToExpand Is Segment Then
                parentShape = DirectCast(objectToExpand, Segment).ParentShape
            End If

            ' If exist parent shape, expand and set they are highlighted
            If parentShape IsNot Nothing Then
                ' Setting a key adds or overwrites it, so marking the same shape or group more
                ' than once is harmless.
                expandedState(parentShape) = True

                ' Find its parent SuperGroup, then expand and select it
                Dim parentSG = mainForm.DrawingModel.FindSuperGroupContainingShape(parentShape)
                If parentSG IsNot Nothing Then
                    expandedState(parentSG) = True
                End If
            End If
        End If

        ' We also need to expand and highlight Shapes and SuperGroups that are currently selected
        Dim currentlySelectedShapes = SelectionManager.AllSelectedShapes
        If currentlySelectedShapes IsNot Nothing AndAlso currentlySelectedShapes.Count > 0 Then
            For Each shape In currentlySelectedShapes
                ' Expand and select all selected Shapes
                expandedState(shape) = True

                ' Expand and select all Supergroups that contain currently selected shapes
                Dim parentSG = mainForm.DrawingModel.FindSuperGroupContainingShape(shape)
                If parentSG IsNot Nothing Then
                    expandedState(parentSG) = True
                End If
            Next
        End If


        ' Refresh the grid contents
        InspectorGridManager.RefreshGrid(inspector.Grid, mainForm.DrawingModel, expandedState, InteractionState.CurrentMouseWorldPosition)

        ' ---  Clear Previous Selection ---
        inspector.Grid.ClearSelection()

        ' --- Restore Current Cell  ---
        If selectedRowIndex >= 0 AndAlso selectedColIndex >= 0 AndAlso selectedRowIndex < inspector.Grid.RowCount Then
            Try
                inspector.Grid.CurrentCell = inspector.Grid(selectedColIndex, selectedRowIndex)
            Catch ex As Exception
                ' Ignore potential errors if cell index becomes invalid 
            End Try
        End If

        ' --- Find And Select New Selected Objects again ---
        Dim rowToSelect As DataGridViewRow = Nothing
        ' Selected super groups take precedence over individual shapes, and only the first match
        ' gets its row selected.
        If SelectionManager.HasSelection Then
            Dim targetData As Object = Nothing
            If SelectionManager.AllSelectedSuperGroups.Any() Then
                targetData = SelectionManager.AllSelectedSuperGroups.First()
            ElseIf SelectionManager.SelectedIndividualShapes.Any() Then
                targetData = SelectionManager.SelectedIndividualShapes.First()
            End If

            For Each row As DataGridViewRow In inspector.Grid.Rows
                Dim rowData As InspectorGridManager.InspectorRow = TryCast(row.DataBoundItem, InspectorGridManager.InspectorRow)
                ' Rows are matched by reference, so only the same instance selects its row, not an
                ' equal copy.
                If rowData IsNot Nothing AndAlso rowData.TargetObject Is targetData Then
                    rowToSelect = row
                    Exit For
                End If
            Next
        End If

        If rowToSelect IsNot Nothing Then
            rowToSelect.Selected = True
        End If


        inspector.EndRefresh()

    End Sub

    ''' <summary>
    ''' Handles a cell edit event from the Inspector's DataGridView.
    ''' Orchestrates the parsing of input, creation of the appropriate command,
    ''' execution via UndoManager, and subsequent refresh of the Inspector.
    ''' </summary>
    ''' <param name="grid">The DataGridView raising the event.</param>
    ''' <param name="rowIndex">The index of the row being edited.</param>
    ''' <param name="colIndex">The index of the column being edited.</param>
    ''' <param name="form">The main form instance for context (model, refresh actions).</param>
    Public Sub HandleGridEdit(grid As DataGridView, rowIndex As Integer, colIndex As Integer, form As Form1)
        If rowIndex < 0 OrElse colIndex < 0 Then Return

        ' The cell already holds the committed value, which is read as a string and passed to the
        ' overload below.
        Dim newValueString As String = CStr(grid.Rows(rowIndex).Cells(colIndex).Value)
        HandleGridEdit(grid, rowIndex, colIndex, newValueString, form)
    End Sub

    ''' <summary>
    ''' Handles an edit where the new value is provided directly as a string.
    ''' Orchestrates parsing, command creation, execution via UndoManager, and refresh.
    ''' </summary>
    ''' <param name="grid">The DataGridView raising the event.</param>
    ''' <param name="rowIndex">The index of the row being edited.</param>
    ''' <param name="colIndex">The index of the column being edited.</param>
    ''' <param name="newValueString">The desired new value as a string.</param>
    ''' <param name="form">The main form instance for context.</param>
    Public Sub HandleGridEdit(grid As DataGridView, rowIndex As Integer, colIndex As Integer, newValueString As String, form As Form1)
        If rowIndex < 0 OrElse colIndex < 0 Then Return

        ' A row with no InspectorRow behind it, or with no target object, ends the edit without a
        ' command or refresh.
        Dim rowData As InspectorGridManager.InspectorRow = TryCast(grid.Rows(rowIndex).DataBoundItem, InspectorGridManager.InspectorRow)
        Dim targetObject As Object = rowData?.TargetObject
        If targetObject Is Nothing Then Return

        Dim propertyName As String = grid.Columns(colIndex).DataPropertyName
        Dim command As ICommand = Nothing

        ' --- Determine Command Type based on TargetObject ---

        If TypeOf targetObject Is Vertex Then
            ' Edit commands are chosen by the runtime type of the row's target object; any other
            ' type produces no command.
            command = CreateCommandForVertex(DirectCast(targetObject, Vertex), propertyName, newValueString, form.DrawingModel)

        ElseIf TypeOf targetObject Is Segment Then
            command = CreateCommandForSegment(DirectCast(targetObject, Segment), propertyName, newValueString, form.DrawingModel)

        ElseIf TypeOf targetObject Is PolylineShape OrElse TypeOf targetObject Is SuperGroup Then
            command = CreateCommandForGeometricBody(targetObject, propertyName, newValueString, form.DrawingModel)
        End If

        ' --- Execute Command and Refresh ---
        If command IsNot Nothing Then
            UndoManager.RegisterAndExecute(command)
            RefreshInspector(form.InspectorControl)
        Else
            ' If command creation failed (e.g., invalid input), refresh to revert display.
            RefreshInspector(form.InspectorControl)
        End If
    End Sub


    ''' <summary>
    ''' Creates the appropriate edit command for a Vertex based on the edited property.
    ''' </summary>
    ''' <param name="editedVertex">The target Vertex.</param>
    ''' <param name="propertyName">The name of the property being edited.</param>
    ''' <param name="newValueString">The new value as a string.</param>
    ''' <param name="model">The drawing model.</param>
    ''' <returns>An ICommand instance or Nothing.</returns>
    Private Function CreateCommandForVertex(editedVertex As Vertex, propertyName As String, newValueString As String, model As DrawingModel) As ICommand
        Select Case propertyName
            Case CPS.p_Vertex_BendRadius
                Dim newBendRadius As Single

                ' TryParse uses the current culture, so text that does not parse in it yields no
                ' command.
                If Not Single.TryParse(newValueString, newBendRadius) Then Return Nothing
                Return New ChangeBendRadiusCommand(editedVertex, newBendRadius, model)
            Case CPS.p_Vertex_TanDistance
                Dim newValue As Single
                If Not Single.TryParse(newValueString, newValue) Then Return Nothing
                Return New ChangePropertyCommand(editedVertex, CPS.p_Vertex_TanDistance, editedVertex.TangentDistance, newValue, model)

            Case CPS.p_Vertex_BulgeFactor
                Dim newValue As Single
                If Not Single.TryParse(newValueString, newValue) Then Return Nothing
                Return New ChangePropertyCommand(editedVertex, CPS.p_Vertex_BulgeFactor, editedVertex.BulgeFactor, newValue, model)
            Case Else

                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Creates the appropriate edit command for a Segment based on the edited property.
    ''' </summary>
    ''' <param name="editedSegment">The target Segment.</param>
    ''' <param name="propertyName">The name of the property being edited (length, angle or an endpoint coordinate).</param>
    ''' <param name="newValueString">The new value as a string.</param>
    ''' <param name="model">The drawing model.</param>
    ''' <returns>An ICommand instance or Nothing.</returns>
    Private Function CreateCommandForSegment(editedSegment As Segment, propertyName As String, newValueString As String, model As DrawingModel) As ICommand
        ' The Shift state is read when the edit is committed, not when editing began, and is
        ' passed on to the command.
        Dim isShiftDown As Boolean = (Control.ModifierKeys And Keys.Shift) = Keys.Shift

        Select Case propertyName
            Case CPS.p_Segment_Length
                Dim newVal As Single
                If Not Single.TryParse(newValueString, newVal) Then Return Nothing
                Return New SetSegmentPropertyCommand(editedSegment, CPS.p_Segment_Length, editedSegment.Length, newVal, isShiftDown, model)

            Case CPS.p_Segment_Angle
                ' TrimEnd strips every trailing degree sign, so "45°" and "45" parse the same.
                Dim newValStr As String = newValueString.TrimEnd("°"c)
                Dim newVal As Single
                If Not Single.TryParse(newValStr, newVal) Then Return Nothing
                Return New SetSegmentPropertyCommand(editedSegment, CPS.p_Segment_Angle, editedSegment.Angle, newVal, isShiftDown, model)

            Case CPS.p_Segment_StartX, CPS.p_Segment_StartY
                Dim startVertex As Vertex = editedSegment.StartVertex
                Dim newX As Single
                Dim newY As Single

                ' Only the edited coordinate takes the entered value; the other keeps the vertex's current one.
                Dim xText As String
                ' Only the edited coordinate takes the entered text. The other is formatted and
                ' parsed back with the same current culture, so the decimal separator matches, and
                ' the current shortest round-trip formatting of Single keeps its value.
                If propertyName <> CPS.p_Segment_StartX Then
                    xText = startVertex.Position.X.ToString()
                Else
                    xText = newValueString
                End If
                If Not Single.TryParse(xText, newX) Then Return Nothing

                Dim yText As String
                If propertyName <> CPS.p_Segment_StartY Then
                    yText = startVertex.Position.Y.ToString()
                Else
                    yText = newValueString
                End If
                If Not Single.TryParse(yText, newY) Then Return Nothing

                Return New SetEndpointPositionCommand(editedSegment, startVertex, New PointF(newX, newY), isShiftDown, model)

            Case CPS.p_Segment_EndX, CPS.p_Segment_EndY
                Dim endVertex As Vertex = editedSegment.EndVertex

                Dim xText As String
                If propertyName <> CPS.p_Segment_EndX Then
                    xText = endVertex.Position.X.ToString()
                Else
                    xText = newValueString
                End If
                Dim newX As Single
                If Not Single.TryParse(xText, newX) Then Return Nothing

                Dim yText As String
                If propertyName <> CPS.p_Segment_EndY Then
                    yText = endVertex.Position.Y.ToString()
                Else
                    yText = newValueString
                End If
                Dim newY As Single
                If Not Single.TryParse(yText, newY) Then Return Nothing

                Return New SetEndpointPositionCommand(editedSegment, endVertex, New PointF(newX, newY), isShiftDown, model)

            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Creates the appropriate edit command for a PolylineShape or SuperGroup.
    ''' </summary>
    ''' <param name="targetObject">The target PolylineShape or SuperGroup.</param>
    ''' <param name="propertyName">The name of the property being edited.</param>
    ''' <param name="newValueString">The new value as a string.</param>
    ''' <param name="model">The drawing model.</param>
    ''' <returns>An ICommand instance or Nothing.</returns>
    Private Function CreateCommandForGeometricBody(targetObject As Object, propertyName As String, newValueString As String, model As DrawingModel) As ICommand
        Dim verticesInBody As List(Of Vertex) = GetAllVerticesFromObject(targetObject)
        ' An empty body, or an object that is neither shape nor group, produces no command.
        If verticesInBody.Count = 0 Then Return Nothing


        ' The original positions and radii are captured before any case runs, so the command holds
        ' the state from before the edit.
        Dim originalShapeStates = verticesInBody.ToDictionary(Function(v) v, Function(v) New Tuple(Of PointF, Single)(v.Position, v.BendRadius))
        Dim newRigidBodyShapeStates = New Dictionary(Of Vertex, Tuple(Of PointF, Single))()


        Select Case propertyName
            Case CPS.p_Segment_Angle
                Dim deltaTheta_deg As Single
                ' For a shape or group the entered angle is a rotation applied to the whole body,
                ' not an absolute direction; trailing degree signs are stripped before parsing.
                Dim newValStr As String = newValueString.TrimEnd("°"c)
                If Not Single.TryParse(newValStr, deltaTheta_deg) Then Return Nothing

                ' Calculate the geometric center of the entire body to use as the pivot point.
                Dim pivot As PointF = New PointF(verticesInBody.Average(Function(v) v.Position.X),
                                              verticesInBody.Average(Function(v) v.Position.Y))
                Dim rad_angle As Double = deltaTheta_deg * Math.PI / 180.0
                Dim cosVal As Double = Math.Cos(rad_angle)
                Dim sinVal As Double = Math.Sin(rad_angle)


                ' Standard 2D rotation about the pivot. Example: 90° about pivot (0,0) takes (1,0)
                ' to (0,1). Bend radii are carried over unchanged because rotation does not change
                ' size.
                For Each v As Vertex In verticesInBody
                    Dim tempX As Single = v.Position.X - pivot.X
                    Dim tempY As Single = v.Position.Y - pivot.Y
                    Dim newPos As New PointF(pivot.X + CSng(tempX * cosVal - tempY * sinVal),
                                         pivot.Y + CSng(tempX * sinVal + tempY * cosVal))
                    newRigidBodyShapeStates(v) = New Tuple(Of PointF, Single)(newPos, v.BendRadius)
                Next

            Case CPS.p_Segment_Length

                Dim newTargetLength As Single
                If Not Single.TryParse(newValueString, newTargetLength) Then Return Nothing


                ' --- Step 1: LOGIC TO FIND TOTAL LENGTH OF SEGMENTS and THEN FIND TOTAL LENGTH OF BENDS ---
                Dim currentBodyLength As Single = StepperManager.GetCurrentPropertyValue(targetObject, CPS.p_Segment_Length)
                ' Lengths under 0.01 return Nothing before the division, so a zero or near-zero
                ' body length never produces a huge or infinite factor.
                If currentBodyLength < 0.01F Then Return Nothing


                ' Example: current length 50 and target 100 give a factor of 2, which doubles
                ' every offset from the pivot and every bend radius.
                Dim scalingFactor As Single = newTargetLength / currentBodyLength
                Dim pivot As PointF = New PointF(verticesInBody.Average(Function(v) v.Position.X),
                                              verticesInBody.Average(Function(v) v.Position.Y))

                ' --- Step 2: loop to SCALE  total length of bodies ---
                For Each v As Vertex In verticesInBody
                    Dim currentPos As PointF = v.Position
                    Dim currentBendRadius As Single = v.BendRadius
                    Dim relativeX As Single = currentPos.X - pivot.X
                    Dim relativeY As Single = currentPos.Y - pivot.Y
                    newRigidBodyShapeStates(v) = New Tuple(Of PointF, Single)(New PointF(pivot.X + (relativeX * scalingFactor), pivot.Y + (relativeY * scalingFactor)), currentBendRadius * scalingFactor)
                Next


        End Select


        ' Only a filled new-state map yields a command; an unrecognised property name leaves it
        ' empty and returns Nothing.
        If newRigidBodyShapeStates.Count > 0 Then
            Return New GeometricRigidBodyMoveCommand(Nothing, originalShapeStates, newRigidBodyShapeStates, model)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Gets a list of all unique Vertices belonging to a given shape or group.
    ''' </summary>
    Private Function GetAllVerticesFromObject(targetObject As Object) As List(Of Vertex)
        ' A shape returns its own vertex list as a copy, so the caller may work on the list
        ' without changing the shape's collection.
        If TypeOf targetObject Is PolylineShape Then
            Return DirectCast(targetObject, PolylineShape).Vertices.ToList()
        ElseIf TypeOf targetObject Is SuperGroup Then
            ' Distinct keeps a vertex shared by several member shapes to one entry, so it counts
            ' once in the pivot average and is rotated only once.
            Return DirectCast(targetObject, SuperGroup).MemberShapes.SelectMany(Function(s) s.Vertices).Distinct().ToList()
        End If
        Return New List(Of Vertex)()
    End Function

End Module
