Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports LineBendDrawer.MeasurementTypes

''' <summary>
''' The label occupancy state lives in GeometryUtils_Measurement and is rebuilt from scratch on
''' every call, so each frame lays out its labels independently.
''' </summary>
Public Module MeasurementRenderer
    ''' <summary>
    ''' Draws all measurements for the current model according to the specified visibility configuration and mouse position.
    ''' </summary>
    ''' <param name="ctx">The render context containing the model and graphics.</param>
    ''' <param name="visibility">The global measurement visibility configuration.</param>
    ''' <param name="currentMousePos">The current mouse position for 'on mouse' measurements.</param>
    Public Sub DrawMeasurements(ctx As RenderContext, visibility As MeasurementVisibility, Optional currentMousePos As PointF? = Nothing)
        ' Only draw if there is a valid model and at least one measurement is visible
        If Not MeasurementVisibilityHelper.HasAnyVisible(visibility) OrElse ctx.Model Is Nothing Then
            Return
        End If

        Try
            ' Calculate all measurements to be displayed based on global visibility configuration
            Dim measurementsToDraw As New List(Of MeasurementInfo)()
            ' Layout rewrites this list with corner measurements first and bridge measurements
            ' after, so code after it cannot rely on the order built here.
            MeasurementBuilder.CreateMeasurements(measurementsToDraw, ctx.Model, currentMousePos, visibility)

            ' Optimize label positions to avoid overlap for both bridge and corner measurements
            OptimizeAllTextPositions(ctx.G, measurementsToDraw)

            ' Draw measurement extension lines, dimension lines, leader lines and text
            MeasurementLabelHelper.DrawMeasurementGeometry(ctx, measurementsToDraw)
        Catch ex As Exception
            Trace.TraceError("DrawMeasurements failed: " & ex.ToString())
        End Try
    End Sub

End Module
