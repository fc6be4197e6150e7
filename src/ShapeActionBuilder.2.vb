Public Module ShapeActionBuilder
    ''' <summary>
    ''' Add to the context menu the items related to general actions on the shape (state, drawing, etc.), parameterized by the decision tree.
    ''' <param name="menu">Il menu dei contesti.</param>
    ''' <param name="form">Il form principale.</param>
    ''' <param name="vertex">Il vertice cliccato.</param>
    ''' <param name="targetShape">The polyline to which the selection applies.</param>
    ''' <param name="authoritativeSegment">The EXACT segment that will be used for actions (it must not be recalculated).</param>
    ''' </summary>
    Public Sub AddShapeActionMenuItems(menu As ContextMenuStrip, form As Form1, vertex As Vertex, targetShape As PolylineShape, authoritativeSegment As Segment)

        ' --- Change status of selected polyline ---
        Dim stateActionText As String
        Dim newStateToSet As ShapeState ' we will declare it

        ' Both Completed and Hidden shapes get the Edit action and return to Editable.
        If targetShape.State = ShapeState.Editable Then
            stateActionText = Localizer.CtxMenu_Action_Complete()
            newStateToSet = ShapeState.Completed
        Else ' Se è Completata o Nascosta
            stateActionText = Localizer.CtxMenu_Action_Edit()
            newStateToSet = ShapeState.Editable
        End If

        ContextMenuItemBuilder.AddMenuItem(menu, stateActionText,
        Sub()
            ' The target state is fixed when the menu is built.
            UndoManager.RegisterAndExecute(New SetShapeStateCommand(targetShape, newStateToSet))
            form.CanvasControl1.Panel.Invalidate()
        End Sub, True)

        menu.Items.Add(New ToolStripSeparator())

        ' The analysis receives the given segment unchanged so the menu and the action refer to
        ' the same segment.
        Dim detachKind As DetachActionKind =
        DetachLogic.AnalyzeDetachOptions(form.DrawingModel, vertex, authoritativeSegment).PreferredAction


        Select Case detachKind
        ' --- CASE 1: SegmentManager ---
            Case DetachActionKind.DetachEndpoint

        ' --- CASE 2: Shape-Attached (Stub o Coda) ---
            Case DetachActionKind.ResumeDrawing, DetachActionKind.ResetBend, DetachActionKind.ConvertEndpointBend
                ' You don't want to split a single segment into two.
                ' You give only the option to DETACH/RESUME
                ContextMenuItemBuilder.AddMenuItem(menu, Localizer.CtxMenu_Action_DetachEndpoint(),
                Sub()
                    ' Shapes not yet using stored segments are migrated first, so the detach
                    ' always works on stored segments.
                    If Not targetShape.IsUsingStoredSegments Then
                        SegmentManager.MigrateShapeToStoredSegments(targetShape)
                    End If

                    Dim endpointToDetach As SegmentEndpoint
                    ' Vertices are compared by reference, not by position.
                    If authoritativeSegment.StartVertex Is vertex Then
                        endpointToDetach = SegmentEndpoint.StartPoint
                    ElseIf authoritativeSegment.EndVertex Is vertex Then
                        endpointToDetach = SegmentEndpoint.EndPoint
                    Else
                        ' A vertex on neither end of the segment falls back to detaching the start
                        ' point.
                        endpointToDetach = SegmentEndpoint.StartPoint
                    End If

                    DetachLogic.ExecuteDetachSegmentEndpoint(form, authoritativeSegment, endpointToDetach)
                End Sub, True)

        ' --- CASE: Fallback (polyline open and extreme, not in stub/queue)---
            Case DetachActionKind.None ' Typical case: polyline state "being drawn"
                ' Drawing can only continue from an end of an open polyline.
                If targetShape.IsEndpoint(vertex) AndAlso Not targetShape.IsClosed Then
                    ContextMenuItemBuilder.AddMenuItem(menu, Localizer.CtxMenu_Action_ContinueDrawing(),
                    Sub()
                        UndoManager.RegisterAndExecute(New ResumeDrawingCommand(form.DrawingModel, targetShape, vertex))
                        ' The phase is switched after the command runs, so the next canvas input
                        ' extends the shape.
                        InteractionState.Phase = InteractionPhase.Drawing
                    End Sub, True)
                End If
        End Select


        ' --- Rule to reset bend ---

        ' You can always reset the bend from here.
        If vertex.TangentDistance > 0.01F Then ' Tangent distance is greater than 0
            ContextMenuItemBuilder.AddMenuItem(menu, Localizer.CtxMenu_Action_ResetBend(),
            Sub()
                UndoManager.RegisterAndExecute(New ResetBendCommand(vertex, form.DrawingModel))
                form.CanvasControl1.Panel.Invalidate()
                InspectorManager.RefreshInspector(form.InspectorControl)
            End Sub, True)
        End If


    End Sub
End Module
