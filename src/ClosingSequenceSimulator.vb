Imports System.Drawing
Imports System.Windows.Forms
Imports System.Threading.Thread

''' <summary>
''' Module-level fields keep the last closing coordinates between calls. ShowPostClickMessage stores
''' them and then replays the closing on the open shape that ends at P5.
''' </summary>
Public Module ClosingSequenceSimulator
    ' Storage for last person's closing coordinates
    Private closingP5 As PointF = PointF.Empty
    Private closingP1 As PointF = PointF.Empty
    ''' <summary>
    ''' Nothing in this module sets this back to False, so after the first stored pair
    ''' CaptureNewVertexCreation always passes its first check.
    ''' </summary>
    Private hasClosingCoordinates As Boolean = False

    ' Storage for new vertex verification
    Private newShapeVertex As Vertex = Nothing

    ' Storage for closing arc info (for bent closing lines)
    Private storedClosingCenter As PointF = PointF.Empty
    Private storedClosingTurnCross As Single = 0.0F
    ''' <summary>
    ''' This flag gates storedClosingCenter and storedClosingTurnCross. The first
    ''' ShowPostClickMessage overload only resets the flag, so the old center and turn value stay in
    ''' place but are ignored.
    ''' </summary>
    Private hasClosingArcInfo As Boolean = False

    Public Sub SimulateClosingSequence(ByVal form As Form1)
        ' Only reports state and changes nothing. Stored closing geometry takes priority, and the
        ' ready text needs both tangent snap data and an actionable vertex.
        Dim hasClosingGeometry = SimpleShapeCloser.HasValidClosingGeometry
        Dim hasTangentSnapData = InteractionState.TangentSnapData.HasValue
        Dim hasActionableVertex = InteractionState.ActionableVertex IsNot Nothing

        MessageBox.Show(SimulatorStrings.LabelHasClosingGeometry & $"{hasClosingGeometry}" & SimulatorStrings.LineBreakSeparator &
                       SimulatorStrings.LabelHasTangentSnapData & $"{hasTangentSnapData}" & SimulatorStrings.LineBreakSeparator &
                       SimulatorStrings.LabelHasActionableVertex & $"{hasActionableVertex}" & SimulatorStrings.LineBreak &
                       If(hasClosingGeometry,
                          SimulatorStrings.InfoLastClickSnappedClose & String.Format(SimulatorStrings.FormatP5Coord, SimpleShapeCloser.ClosingSnapPoint.X, SimpleShapeCloser.ClosingSnapPoint.Y) & SimulatorStrings.LineBreakSeparator & String.Format(SimulatorStrings.FormatP1Coord, SimpleShapeCloser.ClosingTargetPoint.X, SimpleShapeCloser.ClosingTargetPoint.Y),
                          If(hasTangentSnapData AndAlso hasActionableVertex, SimulatorStrings.InfoNextShapeReadyForCompletion, SimulatorStrings.InfoNoActiveClosingGeometry)),
                       SimulatorStrings.DialogTitleSimulatorInfo, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Shows a message box indicating the next person needs to click twice=end of current person polyline
    ''' and the first of the next person in order to draw the arc between them 
    ''' then or stores their closing coordinates for later verification.
    ''' </summary>
    Public Sub ShowPostClickMessage(ByVal p5 As PointF, ByVal p1 As PointF)
        ' Store the coordinates for later verification
        closingP5 = p5
        closingP1 = p1
        hasClosingCoordinates = True

        ' Clear old closing arc info - it will be retrieved from the new vertex creation later
        hasClosingArcInfo = False

        ' MessageBox.Show is modal, so the replay below starts only after the user dismisses the
        ' box.
        MessageBox.Show(CreateInstructionText(p5, p1), SimulatorStrings.DialogTitleNextShape, MessageBoxButtons.OK, MessageBoxIcon.Information)

        ' Add debugging phase before reinitializing for new sequence
        CaptureNewVertexCreation()
    End Sub

    ''' <summary>
    ''' Overload that also stores closing arc information for bent closing lines
    ''' </summary>
    Public Sub ShowPostClickMessage(ByVal p5 As PointF, ByVal p1 As PointF, ByVal closingCenter As PointF, ByVal closingTurnCross As Single)
        ' Store the coordinates for later verification
        closingP5 = p5
        closingP1 = p1
        hasClosingCoordinates = True

        ' Store the closing arc information for the subsequent vertex creation
        storedClosingCenter = closingCenter
        storedClosingTurnCross = closingTurnCross
        hasClosingArcInfo = True

        MessageBox.Show(CreateInstructionText(p5, p1), SimulatorStrings.DialogTitleNextShape, MessageBoxButtons.OK, MessageBoxIcon.Information)

        ' Add debugging phase before reinitializing for new sequence
        CaptureNewVertexCreation()
    End Sub

    ''' <summary>
    ''' Property to check if we have stored coordinates waiting for verification
    ''' </summary>
    Public ReadOnly Property HasStoredCoordinates As Boolean
        Get
            Return hasClosingCoordinates
        End Get
    End Property

    ''' <summary>
    ''' Property to get stored P5 coordinates
    ''' </summary>
    Public ReadOnly Property StoredP5 As PointF
        Get
            Return closingP5
        End Get
    End Property

    ''' <summary>
    ''' Property to get stored P1 coordinates
    ''' </summary>
    Public ReadOnly Property StoredP1 As PointF
        Get
            Return closingP1
        End Get
    End Property

    ''' <summary>
    ''' Creates the instruction text message for the next person's closing sequence
    ''' </summary>
    Private Function CreateInstructionText(ByVal p5 As PointF, ByVal p1 As PointF) As String
        Return SimulatorStrings.InfoNextShapePreparingStep1 &
               String.Format(SimulatorStrings.FormatFirstClickPoint, p5.X, p5.Y) & SimulatorStrings.LineBreakSeparator &
               String.Format(SimulatorStrings.FormatSecondClickPoint, p1.X, p1.Y) &
               SimulatorStrings.InfoThenDrawNextLine
    End Function

    ''' <summary>
    ''' Verifies that the shape completion reflects the closing element coordinates 
    ''' from the closed shape generator. Called during initial setup for new shape workflow.
    ''' This is the new simplified verification that relies on pre-stored coordinates.
    ''' </summary>
    Private Sub VerifyNewShapeInitialSetup()
        ' Get stored closing data if available
        Dim expectedP5 As PointF = PointF.Empty
        ' Points not found stay PointF.Empty and show as (0, 0). Closing geometry wins; otherwise
        ' the tangent snap end point comes before the plain snap point.
        Dim expectedP1 As PointF = PointF.Empty

        If SimpleShapeCloser.HasValidClosingGeometry Then
            expectedP5 = SimpleShapeCloser.ClosingSnapPoint
            expectedP1 = SimpleShapeCloser.ClosingTargetPoint
        Else
            If InteractionState.TangentSnapData.HasValue Then
                expectedP5 = InteractionState.TangentSnapData.Value.EndPoint
            ElseIf InteractionState.SnapPoint.HasValue Then
                expectedP5 = InteractionState.SnapPoint.Value
            End If

            If InteractionState.ActionableVertex IsNot Nothing Then
                expectedP1 = InteractionState.ActionableVertex.Position
            End If
        End If

        MessageBox.Show(SimulatorStrings.ShapeCompletionSetupStatus &
                       String.Format(SimulatorStrings.FormatFirstClickPoint, expectedP5.X, expectedP5.Y) & SimulatorStrings.LineBreakSeparator &
                       String.Format(SimulatorStrings.FormatSecondClickPoint, expectedP1.X, expectedP1.Y) &
                       SimulatorStrings.ShapeCompletionActionInstruction,
                       SimulatorStrings.DialogTitleNextShape, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Shows the tangent snap end point and the actionable vertex prepared for the next shape
    ''' </summary>
    Private Sub VerifyTangentSnapSetup()
        ' TangentSnapData.Value is read without a check, so callers must ensure HasValue first.
        Dim snapInfo As InteractionState.TangentSnapInfo = InteractionState.TangentSnapData.Value
        Dim actionable As Vertex = InteractionState.ActionableVertex
        Dim snapEndPoint As PointF = snapInfo.EndPoint
        Dim actionablePosition As PointF = If(actionable IsNot Nothing, actionable.Position, PointF.Empty)

        MessageBox.Show(SimulatorStrings.TangentSnapSetupStatus &
                       String.Format(SimulatorStrings.FormatTangentSnapEndPoint, snapEndPoint.X, snapEndPoint.Y) & SimulatorStrings.LineBreakSeparator &
                       String.Format(SimulatorStrings.FormatActionableVertexPoint, actionablePosition.X, actionablePosition.Y) &
                       SimulatorStrings.TangentSnapActionInstruction,
                       SimulatorStrings.DialogTitleNextShape, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Shows detailed geometry information for the last closing element
    ''' </summary>
    Private Sub VerifyNewShapeGeometry()
        ' Analyze the most recently created vertex (should be the P2 from closing sequence)
        Dim lastVertex As Vertex = newShapeVertex

        ' newShapeVertex is set only when a replay reached the drawing phase with two or more
        ' active vertices. It is cleared at the start of each replay's bend setup.
        If lastVertex IsNot Nothing Then
            ' Get the actual geometry values
            Dim geom As Vertex = lastVertex

            ' Calculate distance from stored P1 target coordinate for comparison
            Dim distanceToStoredP1 As Single = 0.0F
            Dim details As New System.Text.StringBuilder()
            details.AppendLine(SimulatorStrings.NewVertexDetailsHeader)
            details.AppendLine(SimulatorStrings.AnalysisHeader)
            details.AppendLine(SimulatorStrings.StandardSeparatorLine)
            details.AppendLine(SimulatorStrings.NewVertexDetailsHeader)
            details.AppendLine()
            details.AppendLine(String.Format(SimulatorStrings.NewVertexPositionDetail, geom.Position.X, geom.Position.Y))
            details.AppendLine(String.Format(SimulatorStrings.NewVertexRadiusDetail, geom.BendRadius))
            details.AppendLine(String.Format(SimulatorStrings.NewVertexHasStoredBendDetail, geom.HasStoredBendGeometry))
            details.AppendLine(String.Format(SimulatorStrings.NewVertexIsTrustedDetail, geom.IsGeometryTrusted))

            If geom.HasStoredBendGeometry Then
                details.AppendLine()
                details.AppendLine(String.Format(SimulatorStrings.NewVertexStoredCenter, geom.StoredBendCenter.X, geom.StoredBendCenter.Y))
                details.AppendLine(String.Format(SimulatorStrings.NewVertexStoredTangent1, geom.StoredBendTangent1.X, geom.StoredBendTangent1.Y))
                details.AppendLine(String.Format(SimulatorStrings.NewVertexStoredTangent2, geom.StoredBendTangent2.X, geom.StoredBendTangent2.Y))

                ' Calculate the real distance from stored P1 coordinate
                distanceToStoredP1 = GeometryUtils_Core.Distance(geom.StoredBendTangent2, closingP1)
                details.AppendLine()
                details.AppendLine(String.Format(SimulatorStrings.NewVertexDistanceToStoredP1, distanceToStoredP1))
                details.AppendLine(If(distanceToStoredP1 < 0.01F, SimulatorStrings.VertexMatchesP1Result, SimulatorStrings.VertexDiffersFromP1Result))
            End If

            ' Display the analysis
            MessageBox.Show(details.ToString(), SimulatorStrings.DialogTitleNewVertexDetails, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub
    ''' <summary>
    ''' Starts the new shape creation workflow and immediately verifies it reflects closing element coordinates
    ''' </summary>
    Private Sub CaptureNewVertexCreation()
        ' Without stored P5 and P1 there is no shape to resume.
        If Not hasClosingCoordinates Then Return

        ' TryCast gives Nothing when the form is not open, and the whole replay is then skipped.
        Dim form1Instance = TryCast(Application.OpenForms(FormNames.Form1Name), Form1)

        If form1Instance IsNot Nothing Then
            ' Any exception ends the replay silently. Commands already registered with UndoManager
            ' are not rolled back here.
            Try
                ' Find the open shape whose last vertex sits on the stored P5 point
                Dim targetShape As PolylineShape = Nothing
                Dim lastStoredVertex As Vertex = Nothing
                For Each candidateShape As PolylineShape In form1Instance.drawingModel.Shapes.OfType(Of PolylineShape)()
                    If Not candidateShape.IsClosed AndAlso candidateShape.VertexCount > 0 Then
                        Dim endVertex As Vertex = candidateShape.GetVertexAt(candidateShape.VertexCount - 1)
                        ' The first open shape whose last vertex lies within 1.0 of P5 is resumed.
                        ' Closed shapes and shapes without vertices are skipped.
                        If GeometryUtils_Core.Distance(endVertex.Position, closingP5) < 1.0F Then
                            targetShape = candidateShape
                            lastStoredVertex = endVertex
                            Exit For
                        End If
                    End If
                Next

                If targetShape Is Nothing OrElse lastStoredVertex Is Nothing Then
                    Return
                End If

                ' --- EMULATE THE FIRST CLICK ---
                UndoManager.RegisterAndExecute(New ResumeDrawingCommand(form1Instance.drawingModel,
                                                                        targetShape,
                                                                        lastStoredVertex))
                ' --- END EMULATION ---

                ' Prime the mouse world position for the simulation.
                ' Critical to allow "P2_SecondVertex" to know what it has to snape on .
                InteractionState.CurrentMouseWorldPosition = closingP1
                newShapeVertex = Nothing

                ' Bend setup needs the resume to have entered drawing with at least two active
                ' vertices. Otherwise it is skipped, but the shape command below still runs.
                If InteractionState.Phase = InteractionPhase.Drawing AndAlso form1Instance.drawingModel.ActiveVertices.Count >= 2 Then
                    Dim lastVertex = form1Instance.drawingModel.ActiveVertices(form1Instance.drawingModel.ActiveVertices.Count - 1)
                    ' Recorded for VerifyNewShapeGeometry, which reports this vertex after the
                    ' shape command.
                    newShapeVertex = lastVertex

                    ' Try rebuilding closing arc first before other bend logic
                    Dim arcRebuilt As Boolean = False
                    If hasClosingArcInfo Then
                        ' Calculate the start angle from the stored center to P5 (last clicked vertex position)
                        Dim startRadians As Double = Math.Atan2(CDbl(closingP5.Y) - CDbl(storedClosingCenter.Y), CDbl(closingP5.X) - CDbl(storedClosingCenter.X))

                        ' Calculate the end angle from the stored center to P1 (target vertex)
                        Dim endRadians As Double = Math.Atan2(CDbl(closingP1.Y) - CDbl(storedClosingCenter.Y), CDbl(closingP1.X) - CDbl(storedClosingCenter.X))

                        ' Atan2 returns radians in (-π, π]. For example, center (0, 0), P5 (10, 0)
                        ' and P1 (0, 10) give a start of 0°, an end of 90° and a sweep of 90°.
                        Dim startAngle As Single = CSng(startRadians * 180.0 / Math.PI)

                        ' Calculate the shortest angular distance
                        Dim sweepAngle As Double = (endRadians - startRadians) * 180.0 / Math.PI
                        ' NaN would pass through Mod and both comparisons unchanged, so it is
                        ' replaced before normalising.
                        If Double.IsNaN(sweepAngle) OrElse Double.IsInfinity(sweepAngle) Then
                            sweepAngle = 0.0
                        End If

                        ' Normalize to [-180, +180] range
                        sweepAngle = sweepAngle Mod 360 ' First normalize to [-360, +360]
                        ' VB Mod keeps the sign of the dividend, so the value stays within (-360,
                        ' 360) before folding. For example, start 170° and end -170° give -340°,
                        ' which folds to +20°. After folding, a positive turn cross forces a sweep
                        ' of at least 0 and a negative one at most 0 by adding or subtracting 360,
                        ' so -90° with a positive turn cross becomes 270°. A zero turn cross keeps
                        ' the shortest sweep.
                        If sweepAngle > 180 Then sweepAngle -= 360
                        If sweepAngle < -180 Then sweepAngle += 360 ' Now properly maps to [-180, +180]

                        ' Apply turn direction correction
                        If storedClosingTurnCross > 0 AndAlso sweepAngle < 0 Then
                            ' User wants counterclockwise but we calculated clockwise
                            sweepAngle += 360
                        ElseIf storedClosingTurnCross < 0 AndAlso sweepAngle > 0 Then
                            ' User wants clockwise but we calculated counterclockwise
                            sweepAngle -= 360
                        End If

                        ' Store the closing arc bend geometry
                        lastVertex.StoreBendGeometry(storedClosingCenter, closingP5, closingP1, startAngle, CSng(sweepAngle), True)
                        ' P1 is registered as the bend end point because the rebuilt arc ends
                        ' exactly there.
                        form1Instance.drawingModel.AddBendEndPoint(closingP1)
                        arcRebuilt = True
                    End If

                    ' Skip all other bend logic if we successfully rebuilt the closing arc
                    If Not arcRebuilt Then
                        Dim bendReferencePoint As PointF
                        ' With only two vertices, the first one gives the incoming direction.
                        ' Otherwise the visible start of the last segment is taken from every
                        ' vertex before lastVertex.
                        If form1Instance.drawingModel.ActiveVertices.Count = 2 Then
                            bendReferencePoint = form1Instance.drawingModel.ActiveVertices(0).Position
                        Else
                            bendReferencePoint = PathBuilder_Helpers.GetVisualLineStartPoint_TangentAware(
    form1Instance.drawingModel.ActiveVertices.Take(form1Instance.drawingModel.ActiveVertices.Count - 1).ToArray(),
    lastVertex.Position)
                        End If

                        Dim bendGeom = GeometryUtils_Bends.CalculateBend(bendReferencePoint, lastVertex.Position, closingP1, lastVertex.BendRadius, lastVertex.TangentDistance, lastVertex.BulgeFactor)

                        ' Geometry is stored only for a valid bend of type Line. Any other result
                        ' leaves lastVertex without new stored geometry.
                        If bendGeom.IsValid AndAlso bendGeom.BendType = BendType.Circular Then
                            lastVertex.StoreBendGeometry(bendGeom.ArcCenter, bendGeom.TangentPoint1, bendGeom.TangentPoint2, bendGeom.StartAngle, bendGeom.SweepAngle, True)
                            form1Instance.drawingModel.AddBendEndPoint(bendGeom.TangentPoint2)
                        End If
                    End If
                End If


                ' --- EMULATE THE MOUSE CLICK TO SNAP OR CLOSE ---
                UndoManager.RegisterAndExecute(New CreateShapeFromActiveLineCommand(
    form1Instance.drawingModel,
    Nothing, ' We don't need the startVertex, the command already knows it
    False))
                ' --- END EMULATION ---

                ' Finally, reset the state machine to wait for the next command
                InteractionState.Phase = InteractionPhase.Idle
                ' Reset after the shape command regardless of which bend path ran, so the next
                ' line starts from its first point.
                InteractionState.CurrentDrawingPhase = DrawingPhase.WaitingForFirstPoint
                InteractionState.ClearHoverState()
                InspectorManager.RefreshInspector(form1Instance.InspectorControl)

                ' Control.Update paints pending invalid regions now, before the modal boxes below
                ' hold the UI thread.
                form1Instance.CanvasControl1.Panel.Update()


                ' This is the message you will see.
                Dim message As String =
    SimulatorStrings.ProcessingNextShape &
    String.Format(SimulatorStrings.ProcessingAddingClosingElement, closingP5.X, closingP5.Y) & SimulatorStrings.LineBreakSeparator &
    String.Format(SimulatorStrings.ProcessingClosingTarget, closingP1.X, closingP1.Y) & SimulatorStrings.LineBreakSeparator &
    String.Format(SimulatorStrings.UsingClosingArc, hasClosingArcInfo) & SimulatorStrings.LineBreakSeparator &
    If(hasClosingArcInfo,
       String.Format(SimulatorStrings.UsingCenter, storedClosingCenter.X, storedClosingCenter.Y) & SimulatorStrings.LineBreakSeparator &
       String.Format(SimulatorStrings.UsingTurnCross, storedClosingTurnCross) & SimulatorStrings.LineBreakSeparator,
       SimulatorStrings.UsingDirectLineNoArc) &
    SimulatorStrings.NewVertexCreatedNoAutoDraw &
    If(newShapeVertex IsNot Nothing AndAlso newShapeVertex.HasStoredBendGeometry,
       SimulatorStrings.VertexGeometrySetup & String.Format(SimulatorStrings.VertexP2TargetHit, newShapeVertex.Position.X, newShapeVertex.Position.Y) & SimulatorStrings.LineBreakSeparator & String.Format(SimulatorStrings.VertexLinkedAndTrusted, newShapeVertex.IsGeometryTrusted),
       SimulatorStrings.ErrorVertexNoGeometry) &
    SimulatorStrings.VerificationReadyToCheck
                ' Don't clear coordinate storage - let verification handle the workflow


                Application.DoEvents()
                ' Pumping messages on both sides of the 100 ms pause lets the repaint finish
                ' before the message box appears. The UI thread is blocked during the pause.
                Sleep(100)
                Application.DoEvents()


                ' Show different messages based on whether arc info is available
                MessageBox.Show(message, SimulatorStrings.SimulationCompleteReady, MessageBoxButtons.OK, MessageBoxIcon.Information)


                ' Verify the new shape completion immediately after reinitialization
                VerifyNewShapeGeometry()

            Catch ex As Exception

            End Try
        End If
    End Sub
End Module
