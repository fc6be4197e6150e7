''' <summary>
''' Tests on MeasurementVisibility flags.
''' </summary>
Public Module MeasurementVisibilityHelper

    ''' <summary>
    ''' Builds the flags from the four toolbar check boxes.
    ''' </summary>
    Public Function FromBooleans(lengths As Boolean, angles As Boolean, bendRadius As Boolean, lineAngles As Boolean) As MeasurementVisibility
        Dim v = MeasurementVisibility.None
        If lengths Then v = v Or MeasurementVisibility.Lengths
        If angles Then v = v Or MeasurementVisibility.Angles
        If bendRadius Then v = v Or MeasurementVisibility.BendRadius
        If lineAngles Then v = v Or MeasurementVisibility.LineAngles
        Return v
    End Function

    Public Function ShowLengths(v As MeasurementVisibility) As Boolean
        Return v.HasFlag(MeasurementVisibility.Lengths)
    End Function

    Public Function ShowAngles(v As MeasurementVisibility) As Boolean
        Return v.HasFlag(MeasurementVisibility.Angles)
    End Function

    Public Function ShowBendRadius(v As MeasurementVisibility) As Boolean
        Return v.HasFlag(MeasurementVisibility.BendRadius)
    End Function

    Public Function ShowLineAngles(v As MeasurementVisibility) As Boolean
        Return v.HasFlag(MeasurementVisibility.LineAngles)
    End Function

    Public Function HasAnyVisible(v As MeasurementVisibility) As Boolean
        Return v <> MeasurementVisibility.None
    End Function

End Module

''' <summary>
''' Groups the StepperOperationType members by what the stepper does with them.
''' </summary>
Public Module StepperOperationTypeHelper

    Public Function IsActive(t As StepperOperationType) As Boolean
        Return t <> StepperOperationType.None
    End Function

    Public Function IsScaling(t As StepperOperationType) As Boolean
        Return t = StepperOperationType.Scaling OrElse t = StepperOperationType.RigidScaling
    End Function

    Public Function IsDelta(t As StepperOperationType) As Boolean
        Return t = StepperOperationType.Delta OrElse t = StepperOperationType.RigidDelta
    End Function

    Public Function IsRigid(t As StepperOperationType) As Boolean
        Return t = StepperOperationType.Rigid OrElse t = StepperOperationType.RigidScaling OrElse t = StepperOperationType.RigidDelta
    End Function

End Module

Public Module MeasurementKindHelper

    ''' <summary>
    ''' Angle and bend measurements sit at a corner (their AngleVertex) rather than along a segment.
    ''' </summary>
    Public Function IsCornerMeasurement(k As MeasurementKind) As Boolean
        Return k = MeasurementKind.Angle OrElse k = MeasurementKind.Bend
    End Function

End Module

Public Module DrawingConstraintTypeHelper

    Public Function IsRadiusAdjust(t As DrawingConstraintType) As Boolean
        Return t = DrawingConstraintType.RadiusAdjust
    End Function

End Module

Public Module InspectorInteractionStateHelper

    ''' <summary>
    ''' True while the inspector is refreshing or a stepper button is held.
    ''' </summary>
    Public Function IsBusy(s As InspectorInteractionState) As Boolean
        Return s <> InspectorInteractionState.Idle
    End Function

End Module

Public Module BendConnectionTypeHelper

    Public Function ToDisplayString(t As BendConnectionType) As String
        Return t.ToString()
    End Function

End Module
