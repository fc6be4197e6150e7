''' <summary>
''' Manages the continuous "stepping" edit feature, where a timer applies a transform
''' to the target object or property incrementally.
''' </summary>
Public Module StepperManager

    ' --- Private State for Stepping Operation ---
    Private _currentOperationType As StepperOperationType = StepperOperationType.None
    ''' <summary>
    ''' The cell being stepped; each tick writes the displayed value into it, and EndStepping clears
    ''' it.
    ''' </summary>
    Private _stepGridCell As DataGridViewCell = Nothing
    Private _stepMainForm As Form1 = Nothing
    ''' <summary>
    ''' This holds the running accumulator, not a fixed start value. It is the absolute value for
    ''' Standard operations (the unsigned magnitude for BendRadius), a scale factor starting at 1
    ''' for Scaling, and a change amount starting at 0 for Delta.
    ''' </summary>
    Private _stepInitialValue As Single = 0.0F
    ''' <summary>
    ''' The property value read when stepping begins, with its sign kept. It is the base that Delta
    ''' and Scaling results are built on, and the original value handed to the undo commands.
    ''' </summary>
    Private _stepInitialValueFromGetter As Single = 0.0F
    Private _stepIncrement As Single = 1.0F
    ''' <summary>
    ''' Once the tick count passes 10, each step is multiplied by this rate raised to (ticks − 10).
    ''' The exponent is capped at 50, so the multiplier peaks at about 1.05^50 ≈ 11.47.
    ''' </summary>
    Private _rampRate As Single = 1.05F
    Private _currentTickCount As Integer = 0
    Private _stepTargetObject As Object = Nothing
    Private _stepTargetPropertyName As String = String.Empty
    ''' <summary>
    ''' Position and bend radius of every affected vertex at the start. Each tick transforms from
    ''' this snapshot rather than from current positions, so steps do not compound. The command
    ''' builders also restore the model from it.
    ''' </summary>
    Private _initialPropertiesForScaling As Dictionary(Of Vertex, Tuple(Of PointF, Single)) = Nothing
    ''' <summary>
    ''' Radius sign at the start (−1 or 1). The accumulator holds only the magnitude, so this sign
    ''' is multiplied back in whenever BendRadius is written.
    ''' </summary>
    Private _originalRadiusSign As Single = 1.0F

    ''' <summary>
    ''' Resolves the target object and property from the cell's row and column, then picks the
    ''' operation type. It snapshots the start state and applies one step at once. The form's
    ''' stepperTimer then drives ProcessTick until EndStepping is called. Returns without doing
    ''' anything for a null cell.
    ''' </summary>
    Public Sub BeginStepping(grid As DataGridView, form As Form1, increment As Single, targetCell As DataGridViewCell)
        If targetCell Is Nothing Then Return

        _stepGridCell = targetCell
        _stepMainForm = form
        _stepIncrement = increment
        ' Resetting the count restarts both the 500 ms first delay and the acceleration ramp for
        ' each new press.
        _currentTickCount = 0

        ' 1. Get the target object from the grid's data source.
        Dim inspectorRow = TryCast(_stepGridCell.OwningRow.DataBoundItem, InspectorGridManager.InspectorRow)
        _stepTargetObject = inspectorRow?.TargetObject
        ' Compared against NameOf(CoreStringIdentifiers...) members; the radius column's data property
        ' name is mapped onto BendRadius, the others match those names exactly.
        _stepTargetPropertyName = _stepGridCell.OwningColumn.DataPropertyName
        If _stepTargetPropertyName = CPS.p_Vertex_BendRadius Then _stepTargetPropertyName = NameOf(CoreStringIdentifiers.BendRadius)

        ' With no target object, the operation stays None and the timer is never started.
        If _stepTargetObject Is Nothing Then
            _currentOperationType = StepperOperationType.None
            Return
        End If

        ' 2. Determine the correct operation type based on modifiers.
        Dim isRigidOperation As Boolean = (Control.ModifierKeys And Keys.Shift) = Keys.Shift
        _currentOperationType = DetermineStepperAction(_stepTargetObject, _stepTargetPropertyName, isRigidOperation)

        If Not _currentOperationType = StepperOperationType.None Then
            ' 3. Capture initial state for the operation.
            _stepInitialValueFromGetter = GetCurrentPropertyValue(_stepTargetObject, _stepTargetPropertyName)

            If _stepTargetPropertyName = NameOf(CoreStringIdentifiers.Angle) Then
                ' For Angle the sign of the increment is reversed, so a positive increment lowers
                ' the accumulated angle on each tick.
                _stepIncrement = -increment
            End If

            ' 4. Handle continuity for radius/angle toggle.
            If _stepTargetPropertyName = NameOf(CoreStringIdentifiers.BendRadius) Then
                ' Example: a start radius of −5 gives sign −1 and accumulator 5. Stepping by 1
                ' makes it 6, and ApplyVertexOperation writes −6.
                _originalRadiusSign = If(_stepInitialValueFromGetter < 0.0F, -1.0F, 1.0F)
                _stepInitialValue = Math.Abs(_stepInitialValueFromGetter)
            Else
                _originalRadiusSign = 1.0F
                _stepInitialValue = _stepInitialValueFromGetter
            End If

            ' 5. Initialize accumulation value based on operation type.
            If StepperOperationTypeHelper.IsScaling(_currentOperationType) Then
                _stepInitialValue = 1.0F
            ElseIf StepperOperationTypeHelper.IsDelta(_currentOperationType) Then
                _stepInitialValue = 0.0F
            End If

            ' 6. Capture initial state for group scaling.
            _initialPropertiesForScaling = New Dictionary(Of Vertex, Tuple(Of PointF, Single))()
            For Each v As Vertex In GetVerticesFromTarget(_stepTargetObject)
                _initialPropertiesForScaling(v) = New Tuple(Of PointF, Single)(v.Position, v.BendRadius)
            Next

            ' 7. Start the timer.
            _stepMainForm.stepperTimer.Interval = 500
            ' The immediate call makes the first step appear on press. The timer then fires after
            ' 500 ms, and ProcessTick shortens later intervals to 100 ms.
            ProcessTick()
            _stepMainForm.stepperTimer.Start()
        End If
    End Sub

    ''' <summary>
    ''' Stops the timer and builds one undo command for the net change. Each Create* builder first
    ''' puts the model back to its start state, so registering and executing the command applies the
    ''' change once, with undo data. The inspector and canvas are then refreshed and the session
    ''' state is cleared.
    ''' </summary>
    Public Sub EndStepping()
        If StepperOperationTypeHelper.IsActive(_currentOperationType) Then
            _stepMainForm.stepperTimer.Stop()

            Dim command As ICommand = Nothing
            If TypeOf _stepTargetObject Is Vertex Then
                command = CreateVertexCommand()
            ElseIf TypeOf _stepTargetObject Is Segment Then
                command = CreateSegmentCommand()
            Else
                command = CreateGroupCommand()
            End If

            ' Builders return Nothing for properties that none of their branches handle; nothing
            ' is registered then.
            If command IsNot Nothing Then
                UndoManager.RegisterAndExecute(command)
            End If

            InspectorManager.RefreshInspector(_stepMainForm.InspectorControl)
            _stepMainForm.CanvasControl1.Panel.Invalidate()

            _currentOperationType = StepperOperationType.None
            _stepGridCell = Nothing
            _stepMainForm = Nothing
            _stepTargetObject = Nothing
            _initialPropertiesForScaling = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Adds one step to the accumulator, applies it to the model from the snapshot, and updates the
    ''' cell and canvas. Example with increment 1 in Delta mode: ticks 1–10 add 1 each, tick 12 adds
    ''' 1.05² ≈ 1.1025. In Scaling mode the same increment adds 0.01 (1%) to the factor per tick.
    ''' </summary>
    Public Sub ProcessTick()
        If StepperOperationTypeHelper.IsActive(_currentOperationType) Then
            ' The count is checked before it is incremented, so the immediate call from
            ' BeginStepping (count 0) keeps the 500 ms interval. The first timer tick then
            ' switches to 100 ms.
            If _currentTickCount >= 1 Then
                _stepMainForm.stepperTimer.Interval = 100
            End If
            _currentTickCount += 1

            ' Calculate increment based on current rate.
            Dim stepIncrementWithinTick As Single = _stepIncrement
            If StepperOperationTypeHelper.IsScaling(_currentOperationType) Then
                stepIncrementWithinTick = stepIncrementWithinTick / 100
            End If

            If _currentTickCount > 10 Then
                ' The Min caps the exponent at 50, so from tick 60 onward the multiplier stays at
                ' about 11.47.
                stepIncrementWithinTick *= CSng(Math.Pow(_rampRate, Math.Min(_currentTickCount - 10, 50)))
            End If

            ' The accumulator is a running total. Because the Apply methods work from the
            ' snapshot, each tick sets the full result rather than adding to the last one.
            _stepInitialValue += stepIncrementWithinTick

            If StepperOperationTypeHelper.IsScaling(_currentOperationType) Then
                ' The factor is clamped at 0.01 so a scale can never reach zero or flip negative
                ' while stepping down.
                _stepInitialValue = Math.Max(_stepInitialValue, 0.01F)
            End If

            ' Apply the transformation.
            ApplyGroupTransformation()

            ' Update the UI and canvas.
            StepperManager.EcitGridCell()
            _stepMainForm.CanvasControl1.Panel.Invalidate()
        End If
    End Sub


    ''' <summary>
    ''' Converts the accumulator into the value shown in the cell. Example: a Delta angle starting
    ''' at 30 with accumulator −3 shows 27. A Scaling length of 50 with factor 1.1 shows 55. For
    ''' Standard the accumulator itself is shown.
    ''' </summary>
    Private Sub EcitGridCell()
        If _stepGridCell IsNot Nothing Then
            Dim effectiveValue As Single = _stepInitialValue

            If StepperOperationTypeHelper.IsDelta(_currentOperationType) Then
                ' In Delta mode, _stepInitialValue is the accumulated change amount.
                effectiveValue = _stepInitialValueFromGetter + _stepInitialValue
            ElseIf StepperOperationTypeHelper.IsScaling(_currentOperationType) Then
                ' In Scaling mode, _stepInitialValue is the accumulated percentage.
                effectiveValue = _stepInitialValueFromGetter * _stepInitialValue
            End If

            ' The number is formatted with the shared NumberFormat string before being written
            ' into the cell.
            _stepGridCell.Value = effectiveValue.ToString(CoreStringIdentifiers.NumberFormat)
        End If
    End Sub

    ''' <summary>
    ''' Maps target type and property to a base mode: Angle becomes Delta and Length becomes Scaling
    ''' for shapes, groups and segments. Segment endpoint coordinates become Delta. Every vertex
    ''' property, and any other type or property, stays Standard. With Shift each base mode is
    ''' swapped for its Rigid counterpart.
    ''' </summary>
    Private Function DetermineStepperAction(target As Object, propName As String, isRigidOperation As Boolean) As StepperOperationType
        Dim baseAction As StepperOperationType = StepperOperationType.Standard

        If TypeOf target Is PolylineShape OrElse TypeOf target Is SuperGroup Then
            Select Case propName
                Case NameOf(CoreStringIdentifiers.Angle)
                    baseAction = StepperOperationType.Delta
                Case NameOf(CoreStringIdentifiers.Length)
                    baseAction = StepperOperationType.Scaling
                Case Else
                    baseAction = StepperOperationType.Standard
            End Select
        ElseIf TypeOf target Is Segment Then
            Select Case propName
                Case NameOf(CoreStringIdentifiers.Length)
                    baseAction = StepperOperationType.Scaling
                Case NameOf(CoreStringIdentifiers.Angle)
                    baseAction = StepperOperationType.Delta
                Case NameOf(CoreStringIdentifiers.StartX), NameOf(CoreStringIdentifiers.StartY),
                     NameOf(CoreStringIdentifiers.EndX), NameOf(CoreStringIdentifiers.EndY)
                    baseAction = StepperOperationType.Delta
                Case Else
                    baseAction = StepperOperationType.Standard
            End Select
        ElseIf TypeOf target Is Vertex Then
            Select Case propName
                Case NameOf(CoreStringIdentifiers.BendRadius),
                     NameOf(CoreStringIdentifiers.TangentDistance),
                     NameOf(CoreStringIdentifiers.BulgeFactor)
                    baseAction = StepperOperationType.Standard
                Case Else
                    baseAction = StepperOperationType.Standard
            End Select
        End If

        If isRigidOperation Then
            Select Case baseAction
                Case StepperOperationType.Standard : Return StepperOperationType.Rigid
                Case StepperOperationType.Scaling : Return StepperOperationType.RigidScaling
                Case StepperOperationType.Delta : Return StepperOperationType.RigidDelta
                Case Else : Return baseAction
            End Select
        Else
            Return baseAction
        End If
    End Function

    ''' <summary>
    ''' Vertex and Segment have their own handlers. Every other type goes to the group handler,
    ''' which does nothing for types that are neither PolylineShape nor SuperGroup.
    ''' </summary>
    Private Sub ApplyGroupTransformation()
        If TypeOf _stepTargetObject Is Vertex Then
            ApplyVertexOperation()
        ElseIf TypeOf _stepTargetObject Is Segment Then
            ApplySegmentOperation()
        Else
            ApplyPolylineGroupOperation()
        End If
    End Sub

    ''' <summary>
    ''' The accumulator is written straight into the chosen property as an absolute value, then bend
    ''' vertices across the whole drawing are reconciled. Properties other than the three listed are
    ''' left unchanged.
    ''' </summary>
    Private Sub ApplyVertexOperation()
        Dim v As Vertex = CType(_stepTargetObject, Vertex)

        Select Case _stepTargetPropertyName
            Case NameOf(CoreStringIdentifiers.BendRadius)
                ' The accumulator holds the magnitude, so the sign captured in BeginStepping is
                ' put back here.
                v.BendRadius = _stepInitialValue * _originalRadiusSign
            Case NameOf(CoreStringIdentifiers.TangentDistance)
                v.TangentDistance = _stepInitialValue
            Case NameOf(CoreStringIdentifiers.BulgeFactor)
                v.BulgeFactor = _stepInitialValue
        End Select
        TopologyManager.ReconcileAllBendVertices(_stepMainForm.DrawingModel)
    End Sub

    Private Sub ApplySegmentOperation()
        Dim s As Segment = CType(_stepTargetObject, Segment)

        Select Case _stepTargetPropertyName
            Case NameOf(CoreStringIdentifiers.Angle), NameOf(CoreStringIdentifiers.Length)
                ' The same edit as SetSegmentPropertyCommand makes on release: the start stays put,
                ' and with Shift the corners after the end move with it.
                Dim rigid As Boolean = StepperOperationTypeHelper.IsRigid(_currentOperationType)
                If _stepTargetPropertyName = NameOf(CoreStringIdentifiers.Angle) Then
                    ' Angle gets the start angle plus the accumulated delta, and Length gets the
                    ' start length times the factor. Both are absolute targets, recomputed from
                    ' the start value every tick.
                    s.SetAngle(_stepInitialValueFromGetter + _stepInitialValue, rigid)
                Else
                    s.SetLength(_stepInitialValueFromGetter * _stepInitialValue, rigid)
                End If
                ' Only the end vertex's bend connections are updated here, before the drawing-wide
                ' reconcile.
                _stepMainForm.DrawingModel.UpdateBendConnections(s.EndVertex)
                TopologyManager.ReconcileAllBendVertices(_stepMainForm.DrawingModel)
            Case NameOf(CoreStringIdentifiers.StartX)
                ApplyEndpointDelta(s.StartVertex, True)
            Case NameOf(CoreStringIdentifiers.StartY)
                ApplyEndpointDelta(s.StartVertex, False)
            Case NameOf(CoreStringIdentifiers.EndX)
                ApplyEndpointDelta(s.EndVertex, True)
            Case NameOf(CoreStringIdentifiers.EndY)
                ApplyEndpointDelta(s.EndVertex, False)
        End Select
    End Sub

    ''' <summary>
    ''' Collects the vertices to move and rotates them for Angle or scales them for Length. Any
    ''' other property leaves the shape untouched.
    ''' </summary>
    Private Sub ApplyPolylineGroupOperation()
        Dim verticesToMove As IEnumerable(Of Vertex)

        If TypeOf _stepTargetObject Is PolylineShape Then
            verticesToMove = CType(_stepTargetObject, PolylineShape).Vertices
        ElseIf TypeOf _stepTargetObject Is SuperGroup Then
            ' Distinct keeps a vertex shared by several member shapes from being transformed more
            ' than once per tick.
            verticesToMove = CType(_stepTargetObject, SuperGroup).MemberShapes.SelectMany(
                                Function(shape) shape.Vertices).Distinct()
        Else
            Return
        End If

        Select Case _stepTargetPropertyName
            Case NameOf(CoreStringIdentifiers.Angle)
                ApplyRotationIncremental(verticesToMove)
            Case NameOf(CoreStringIdentifiers.Length)
                ApplyScalingIncremental(verticesToMove)
        End Select
    End Sub


    ''' <summary>
    ''' Sets one axis to the snapshot coordinate plus the accumulated delta. Example: snapshot (10,
    ''' 20) with accumulator 3 on X gives (13, 20). The other axis keeps its snapshot value.
    ''' </summary>
    Private Sub ApplyEndpointDelta(v As Vertex, isXProperty As Boolean)
        ' With Shift the vertices after the endpoint move with it, as SetEndpointPositionCommand's
        ' rigid move does on release.
        Dim shapeVertices = CType(_stepTargetObject, Segment).ParentShape.Vertices
        ' In rigid mode Skip keeps the endpoint itself and every vertex after it in the shape's
        ' list. Otherwise only the endpoint moves.
        Dim moved = If(StepperOperationTypeHelper.IsRigid(_currentOperationType), shapeVertices.Skip(shapeVertices.IndexOf(v)), {v})
        ' The Where filter limits the move to vertices that have a snapshot entry, so the
        ' dictionary lookup below cannot miss.
        For Each m In moved.Where(Function(x) _initialPropertiesForScaling.ContainsKey(x))
            Dim originalProps As Tuple(Of PointF, Single) = _initialPropertiesForScaling(m)
            If isXProperty Then
                m.Position = New PointF(originalProps.Item1.X + _stepInitialValue, originalProps.Item1.Y)
            Else
                m.Position = New PointF(originalProps.Item1.X, originalProps.Item1.Y + _stepInitialValue)
            End If
            _stepMainForm.DrawingModel.UpdateBendConnections(m)
        Next
        TopologyManager.ReconcileAllBendVertices(_stepMainForm.DrawingModel)
    End Sub

    ''' <summary>
    ''' Each snapshot position is rotated by the accumulated degrees about a fixed pivot. Because
    ''' the angle is the running total, tick n sets the full rotation rather than adding to the last
    ''' one.
    ''' </summary>
    Private Sub ApplyRotationIncremental(verticesToMove As IEnumerable(Of Vertex))
        ' Centroid of the snapshot positions, so the pivot stays fixed while vertices move.
        Dim rotationCenter = CalculateCentroid(_initialPropertiesForScaling.Keys.ToList())

        For Each v As Vertex In verticesToMove
            If _initialPropertiesForScaling.ContainsKey(v) Then
                Dim originalProps As Tuple(Of PointF, Single) = _initialPropertiesForScaling(v)
                v.Position = GeometryUtils_Core.RotatePointDegrees(originalProps.Item1, rotationCenter, _stepInitialValue)
                _stepMainForm.DrawingModel.UpdateBendConnections(v)
            End If
        Next
        TopologyManager.ReconcileAllBendVertices(_stepMainForm.DrawingModel)
    End Sub

    Private Sub ApplyScalingIncremental(verticesToMove As IEnumerable(Of Vertex))
        ' The scale centre is the snapshot centroid, so it does not drift as the shape grows or
        ' shrinks.
        Dim scaleCenter = CalculateCentroid(_initialPropertiesForScaling.Keys.ToList())

        For Each v As Vertex In verticesToMove
            If _initialPropertiesForScaling.ContainsKey(v) Then
                Dim originalProps As Tuple(Of PointF, Single) = _initialPropertiesForScaling(v)
                v.Position = GeometryUtils_Core.ScalePoint(originalProps.Item1, scaleCenter, _stepInitialValue)
                If StepperOperationTypeHelper.IsRigid(_currentOperationType) Then
                    ' Only rigid scaling also scales bend radii, from their snapshot values.
                    ' Example: a radius of 2 at factor 1.5 becomes 3.
                    v.BendRadius = originalProps.Item2 * _stepInitialValue
                End If
                _stepMainForm.DrawingModel.UpdateBendConnections(v)
            End If
        Next
        TopologyManager.ReconcileAllBendVertices(_stepMainForm.DrawingModel)
    End Sub


    ''' <summary>
    ''' Puts the vertex property back to its start value, then returns a command carrying the final
    ''' value. BendRadius gets the final magnitude with its original sign.
    ''' </summary>
    Private Function CreateVertexCommand() As ICommand
        Dim v As Vertex = CType(_stepTargetObject, Vertex)
        Dim finalValue As Single = _stepInitialValue
        Dim originalValue As Single = _stepInitialValueFromGetter

        Select Case _stepTargetPropertyName
            Case NameOf(CoreStringIdentifiers.BendRadius)
                ' Restoring first means the command executes against the pre-stepping state. Undo
                ' then returns to that state rather than to the last stepped value.
                v.BendRadius = originalValue
            Case NameOf(CoreStringIdentifiers.TangentDistance)
                v.TangentDistance = originalValue
            Case NameOf(CoreStringIdentifiers.BulgeFactor)
                v.BulgeFactor = originalValue
        End Select
        TopologyManager.ReconcileAllBendVertices(_stepMainForm.DrawingModel)

        ' This copies the property name for the three handled properties and stays empty for any
        ' other, which makes the function return Nothing.
        Dim propName As String = String.Empty
        Select Case _stepTargetPropertyName
            Case NameOf(CoreStringIdentifiers.BendRadius)
                propName = NameOf(CoreStringIdentifiers.BendRadius)
            Case NameOf(CoreStringIdentifiers.TangentDistance)
                propName = NameOf(CoreStringIdentifiers.TangentDistance)
            Case NameOf(CoreStringIdentifiers.BulgeFactor)
                propName = NameOf(CoreStringIdentifiers.BulgeFactor)
        End Select

        If Not String.IsNullOrEmpty(propName) Then
            If propName = NameOf(CoreStringIdentifiers.BendRadius) Then
                Return New ChangeBendRadiusCommand(v, finalValue * _originalRadiusSign, _stepMainForm.DrawingModel)
            Else
                Return New ChangePropertyCommand(v, propName, originalValue, finalValue, _stepMainForm.DrawingModel)
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Restores every snapshot position, then builds the command for the net change. Endpoint
    ''' properties produce an endpoint move. Angle and Length produce a property change from the
    ''' start value to the final absolute value.
    ''' </summary>
    Private Function CreateSegmentCommand() As ICommand
        Dim s As Segment = CType(_stepTargetObject, Segment)

        Dim endpointToMove As Vertex = Nothing
        Select Case _stepTargetPropertyName
            Case NameOf(CoreStringIdentifiers.StartX), NameOf(CoreStringIdentifiers.StartY)
                endpointToMove = s.StartVertex
            Case NameOf(CoreStringIdentifiers.EndX), NameOf(CoreStringIdentifiers.EndY)
                endpointToMove = s.EndVertex
        End Select

        If endpointToMove IsNot Nothing Then
            ' This is read before the restore below, so it holds the endpoint's final stepped
            ' position, not its starting one.
            Dim originalEndpointPos = endpointToMove.Position
            ' All snapshot vertices are restored, which covers corners moved by a rigid step as
            ' well as the endpoint.
            For Each item In _initialPropertiesForScaling
                item.Key.Position = item.Value.Item1
            Next
            TopologyManager.ReconcileAllBendVertices(_stepMainForm.DrawingModel)
            Return New SetEndpointPositionCommand(s, endpointToMove, originalEndpointPos, StepperOperationTypeHelper.IsRigid(_currentOperationType), _stepMainForm.DrawingModel)
        Else
            Dim rigid As Boolean = StepperOperationTypeHelper.IsRigid(_currentOperationType)
            For Each item In _initialPropertiesForScaling
                item.Key.Position = item.Value.Item1
            Next
            TopologyManager.ReconcileAllBendVertices(_stepMainForm.DrawingModel)
            If _stepTargetPropertyName = NameOf(CoreStringIdentifiers.Angle) Then
                ' The accumulator is a degree delta for Angle and a scale factor for Length; the
                ' command takes the absolute value, as the cell shows it.
                Return New SetSegmentPropertyCommand(s, NameOf(CoreStringIdentifiers.Angle), _stepInitialValueFromGetter, _stepInitialValueFromGetter + _stepInitialValue, rigid, _stepMainForm.DrawingModel)
            ElseIf _stepTargetPropertyName = NameOf(CoreStringIdentifiers.Length) Then
                Return New SetSegmentPropertyCommand(s, NameOf(CoreStringIdentifiers.Length), _stepInitialValueFromGetter, _stepInitialValueFromGetter * _stepInitialValue, rigid, _stepMainForm.DrawingModel)
            End If
        End If
        ' Reached only for segment properties other than the endpoints, Angle and Length.
        Return Nothing
    End Function

    ''' <summary>
    ''' Group targets always get the rigid group command, whatever the operation type.
    ''' </summary>
    Private Function CreateGroupCommand() As ICommand
        Return CreateRigidGroupCommand()
    End Function

    ''' <summary>
    ''' The states read first are the final stepped positions and radii, despite the variable name.
    ''' The model is then restored to the snapshot, and the command receives both the snapshot and
    ''' the final states.
    ''' </summary>
    Private Function CreateRigidGroupCommand() As ICommand
        Dim oldStates As New Dictionary(Of Vertex, Tuple(Of PointF, Single))()

        For Each v As Vertex In _initialPropertiesForScaling.Keys
            Dim originalPos As PointF = v.Position
            Dim originalRadius As Single = v.BendRadius
            oldStates(v) = New Tuple(Of PointF, Single)(originalPos, originalRadius)
        Next

        ' Both position and bend radius are restored, since rigid scaling changes radii as well.
        For Each item In _initialPropertiesForScaling
            item.Key.Position = item.Value.Item1
            item.Key.BendRadius = item.Value.Item2
        Next

        TopologyManager.ReconcileAllBendVertices(_stepMainForm.DrawingModel)

        Dim undoCommand As New GeometricRigidBodyMoveCommand(Nothing, _initialPropertiesForScaling, oldStates, _stepMainForm.DrawingModel)
        Return undoCommand
    End Function


    ''' <summary>
    ''' Reads the property's current value for a vertex or segment. It returns 0 for any other
    ''' target type, including polyline and group targets, and for any property not listed.
    ''' </summary>
    Public Function GetCurrentPropertyValue(target As Object, propName As String) As Single
        If TypeOf target Is Vertex Then
            Dim v As Vertex = CType(target, Vertex)
            Select Case propName
                Case NameOf(CoreStringIdentifiers.BendRadius) : Return v.BendRadius
                Case NameOf(CoreStringIdentifiers.TangentDistance) : Return v.TangentDistance
                Case NameOf(CoreStringIdentifiers.BulgeFactor) : Return v.BulgeFactor
            End Select
        ElseIf TypeOf target Is Segment Then
            Dim s As Segment = CType(target, Segment)
            Select Case propName
                Case NameOf(CoreStringIdentifiers.Length) : Return s.Length
                Case NameOf(CoreStringIdentifiers.Angle) : Return s.Angle
                Case NameOf(CoreStringIdentifiers.StartX) : Return s.StartPoint.X
                Case NameOf(CoreStringIdentifiers.StartY) : Return s.StartPoint.Y
                Case NameOf(CoreStringIdentifiers.EndX) : Return s.EndPoint.X
                Case NameOf(CoreStringIdentifiers.EndY) : Return s.EndPoint.Y
            End Select
        End If
        Return 0.0F
    End Function

    ''' <summary>
    ''' Averages the snapshot positions, not the current ones. It returns PointF.Empty for an empty
    ''' list. Example: (0,0), (4,0) and (4,2) give (8/3, 2/3). The divisor is the full list count,
    ''' so every vertex passed in should have a snapshot entry.
    ''' </summary>
    Private Function CalculateCentroid(vertices As List(Of Vertex)) As PointF
        If vertices.Count = 0 Then Return PointF.Empty

        Dim avgX As Single = 0.0F
        Dim avgY As Single = 0.0F

        For Each v In vertices
            If _initialPropertiesForScaling.ContainsKey(v) Then
                avgX += _initialPropertiesForScaling(v).Item1.X
                avgY += _initialPropertiesForScaling(v).Item1.Y
            End If
        Next

        Return New PointF(avgX / vertices.Count, avgY / vertices.Count)
    End Function

    ''' <summary>
    ''' Lists the vertices to snapshot for each target type. Unknown types yield an empty sequence,
    ''' which leaves the snapshot empty.
    ''' </summary>
    Private Function GetVerticesFromTarget(target As Object) As IEnumerable(Of Vertex)
        If TypeOf target Is Vertex Then
            Return New Vertex() {CType(target, Vertex)}
        ElseIf TypeOf target Is Segment Then
            ' The whole shape, since a rigid Length or Angle step also moves the corners after the end.
            Return CType(target, Segment).ParentShape.Vertices.ToList()
        ElseIf TypeOf target Is PolylineShape Then
            Return CType(target, PolylineShape).Vertices
        ElseIf TypeOf target Is SuperGroup Then
            ' Distinct keeps a vertex shared by several member shapes to a single snapshot entry.
            Return CType(target, SuperGroup).MemberShapes.SelectMany(Function(shape) shape.Vertices).Distinct().ToList()
        Else
            Return Enumerable.Empty(Of Vertex)()
        End If
    End Function
End Module
