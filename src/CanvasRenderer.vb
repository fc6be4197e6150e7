Imports System.Drawing.Drawing2D

''' <summary>
''' Main orchestration layer for all canvas drawing operations.
'''
''' Delegates rendering responsibilities to specialized renderer classes:
''' - ShapeRenderer: Completed shapes
''' - SelectionRenderer: Selection indicators and highlights
''' - ConnectionRenderer: Anchors, junctions, and editing handles
''' - DragManager: Drag preview lifecycle management
''' - InteractiveOverlayRenderer: Visual representations of interaction state
''' - SnapRenderer: Snapping indicators
''' - DiagnosticRenderer: Debug overlays
''' </summary>

Public Module CanvasRenderer

    ''' <summary>
    ''' Main entry point for rendering the complete canvas.
    ''' </summary>
    Public Sub DrawCanvas(
        g As Graphics,
        form As Form1,
        isInspectorVisible As Boolean,
        measurementVisibility As MeasurementVisibility
    )
        ' Clear highlight cache at frame start to reflect current mouse position
        SelectionRenderer.ClearHighlightCache()


        ' The highlight cache is cleared before this check, so even a suspended frame drops old
        ' highlights. Returning here skips BeginFrame, so no EndFrame is owed.
        If InteractionState.IsRenderingSuspended Then
            Return
        End If

        ' The phase is corrected before any renderer reads it, so the active path and crosshair
        ' draw with a phase that matches the vertex count.
        EnforceCrosshairInvariant(form)

        ' Configure graphics context
        g.SmoothingMode = SmoothingMode.AntiAlias

        ' Apply view transformation (zoom and pan)
        ViewManager.ApplyTransformation(g)

        ' Create render context
        Dim model = form.DrawingModel
        ' The view transform is applied before the context is built, so every renderer below draws
        ' in world coordinates.
        Dim context = RenderContext.Create(g, model)

        ' Update viewport bounds for accurate culling during rendering
        Dim panel = form.CanvasControl1.Panel
        ' The viewport is in panel pixels.
        ViewportCulling.UpdateViewport(panel.Width, panel.Height)

        ' Get data for rendering
        Dim completedShapes = model.Shapes
        Dim activeVertices = model.ActiveVertices

        ' Get mouse state for conditional rendering
        Dim currentMode = DrawingStateManager.CurrentMode
        Dim isShiftHeldAndSnapping = (currentMode = DrawingMode.ShiftSnap)
        Dim isMeasureMode = (currentMode = DrawingMode.MeasureEditMode)

        ' Get current mouse world position for real-time crosshair positioning
        ' Only set when the cursor is inside the canvas panel
        Dim mouseWorldPos As PointF? = Nothing
        Dim clientRect = form.CanvasControl1.Panel.ClientRectangle
        Dim mouseScreenPos = form.CanvasControl1.Panel.PointToClient(Cursor.Position)
        If clientRect.Contains(mouseScreenPos) Then
            ' Stays Nothing while the cursor is outside the panel, so the active path and
            ' measurements get no cursor point then.
            mouseWorldPos = InteractionState.CurrentMouseWorldPosition
        End If

        ' Build frame cache ONCE at the beginning of the frame
        ' All rendering code should read from this cache instead of iterating shapes
        VertexPositionCache.BeginFrame(model, mouseWorldPos)

        ' === DRAW IN CORRECT ORDER ===

        ' 1. Draw grid (background reference)
        GridRenderer.DrawGrid(context, form.CanvasControl1.Panel)

        ' 2. Draw click position crosses (background indicators)
        If form.ToolbarControl1.ShowClickCross Then
            ClickPointRenderer.DrawClickCrosses(context)
        End If

        If form.ToolbarControl1.ShowBendCross Then
            BendEndPointRenderer.DrawBendEndCrosses(context)
        End If

        ' 3. Draw completed shapes (main content)
        ShapeRenderer.DrawCompletedShapes(context, completedShapes)

        ' 4. Draw anchor indicators for active tool path
        ConnectionRenderer.DrawAnchorIndicators(context)

        ' 5. Draw active path
        ActiveLineRenderer.DrawActivePath(context, activeVertices, mouseWorldPos)

        ' ===== MEASURE EDIT MODE EXCLUSION ZONE =====
        ' If MeasureEditMode is active, skip all interactive overlays below
        If Not isMeasureMode Then

            ' 5.5 Draw temporary geometry (preview elements during tool operations)
            TemporaryGeometryRenderer.DrawSelectionRectangle(
                context,
                InteractionState.SelectionRectangle
            )

            ' Uses the stored world position directly, not mouseWorldPos, so this preview still
            ' follows the last known position when the cursor is outside the panel.
            TemporaryGeometryRenderer.DrawDragDropPreview(
                context,
                form.CanvasControl1.DraggedTemplatePreview,
                InteractionState.CurrentMouseWorldPosition
            )

            TemporaryGeometryRenderer.DrawIndependentBendPreview(context, form)

            ' 6.5 Draw drag/drop preview shapes (dynamic shape previews during drag operations)
            DragManager.RenderDragPreview(context, form)

            ' 7. Draw selection indicator
            ' When IsSpecialPreviewActive, skip - active preview already rendered
            If Not DragManager.IsSpecialPreviewActive Then
                ' Skipped while a special drag preview is active, because that preview already
                ' shows the selection.
                SelectionRenderer.DrawSelectionIndicator(context, isInspectorVisible)
            End If

            ' 7.5 Draw hovered component highlight
            SelectionRenderer.DrawHoveredComponentHighlight(context)

            ' 8. Draw inspector selection highlight (shape selected in Inspector)
            SelectionRenderer.DrawInspectorSelectionHighlight(context)

            ' 8.5 Draw geometric selection indicator (separate system from traditional shape selection)
            SelectionRenderer.DrawGeometricSelectionHighlight(context)

            ' 8.6 Draw geometric selection border (dashed rectangle showing selection bounds)
            SelectionRenderer.DrawGeometricSelectionBorder(context)

            selectionpivot.DrawSelectionPivot(context)

            ' 8.75 Draw persistent measurement overlays and active editing state
            InteractiveOverlayRenderer.DrawEditModeOverlays(context,
                                         isInspectorVisible,
                                         completedShapes,
                                        form)

            ' 9. Draw hovered shape nodes - shown when shift is held
            InteractiveOverlayRenderer.DrawHoveredShapeNodes(context, isShiftHeldAndSnapping)

            ' === MODE-INDEPENDENT INDICATORS (visible in both normal and shift+snap mode) ===

            ' 10. Draw junction indicators
            ConnectionRenderer.DrawJunctionIndicators(context, InteractionState.HoveredShape)

            ' 10.5 Draw resume-from indicators (mode-independent, show in both normal and shift+snap mode)
            ConnectionRenderer.DrawResumeFromIndicators(context, isShiftHeldAndSnapping)

            ' 11. Draw editing vertex and group connection indicators (mode-independent)
            ConnectionRenderer.DrawActiveEditingHandles(context)

            ' 12. Draw snap indicator (only when snap is actively feeding connections to rest of app)
            If IsSnapFeedingApp() Then
                ' Drawn only while IsSnapFeedingApp is true, so a leftover SnapPoint with an
                ' inactive phase shows nothing.
                SnapRenderer.DrawSnappingIndicator(context, InteractionState.SnapPoint, Nothing)
            End If

            ' 13. Draw diagnostic overlays (e.g., tangent snap preview)
            DiagnosticRenderer.DrawTangentSnapPreview(context)

        End If  ' End of "If Not isMeasureMode" exclusion zone

        ' 14. Draw measurements when any measurement type is visible
        If MeasurementVisibilityHelper.HasAnyVisible(measurementVisibility) Then
            ' Outside the measure-mode exclusion, so measurements are drawn in every mode.
            MeasurementRenderer.DrawMeasurements(
                context,
                measurementVisibility,
                mouseWorldPos
            )
        End If

        ' ===== MEASUREMENT TOOL DRAWING: Preview or Active Editing =====

        ' 15. Draw Measurement Mode (MUST BE VERY LAST - on top of everything)
        If DrawingStateManager.CurrentMode >= DrawingMode.MeasureMode OrElse form.ToolbarControl1.chkShowMeasurements.Checked Then
            ' The >= test depends on enum order: every mode declared at or after Measure counts.
            ' Drawn last so it sits on top of everything.
            MeasurementToolRenderer.DrawMeasurementMode(context, form)
        End If

        ' End frame - clear transient cache after all rendering
        VertexPositionCache.EndFrame()
    End Sub

    ''' <summary>
    ''' Determines if the snap indicator is actively feeding the rest of the application
    ''' with connection points. Returns True only when a snap point exists, the snap phase
    ''' is active, and the current interaction phase uses snapping.
    ''' </summary>
    Private Function IsSnapFeedingApp() As Boolean
        ' All three must hold: a snap point exists, the snap phase is active, and the interaction
        ' phase uses snapping.
        If Not InteractionState.SnapPoint.HasValue Then Return False
        If InteractionState.CurrentSnapPhase = SnapPhase.Inactive Then Return False

        Select Case InteractionState.Phase
            Case InteractionPhase.Drawing
                ' Normal drawing mode: snap is feeding the app
                Return True
            Case InteractionPhase.PlacingIndependentBend
                ' Independent bend placement: snap indicator is shown as well
                Return True
            Case InteractionPhase.DraggingVertex, InteractionPhase.DraggingGroup
                ' Dragging: snap modifies the shape's connections
                Return True
            ' When Idle, only ShiftSnap mode counts, for a resume-from snap.
            Case InteractionPhase.Idle
                ' Idle: might have a resume-from snap point (shift+drag in progress)
                If DrawingStateManager.CurrentMode = DrawingMode.ShiftSnap Then
                    Return True
                End If
                Return False
            Case Else
                ' Other phases: no snap feedback
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Enforces the crosshair invariant: 
    ''' If there are active vertices, the phase must be Drawing with the drawing sub-phase
    ''' derived from the number of active vertices.
    ''' Automatically recovers from invalid states.
    ''' </summary>
    Private Sub EnforceCrosshairInvariant(form As Form1)
        ' Nothing is changed when no form or model is available.
        If form Is Nothing OrElse form.DrawingModel Is Nothing Then Return

        ' Get current state
        Dim activeVertexCount As Integer = form.DrawingModel.ActiveVertices.Count
        ' The shape count limits the Idle reset: with no completed shapes and no active vertices,
        ' the Drawing phase is kept.
        Dim completedShapeCount As Integer = form.DrawingModel.Shapes.Count
        Dim currentPhase As InteractionPhase = InteractionState.Phase

        ' GUARD RULE: If path is empty (ActiveVertices.Count=0) but completed shapes exist
        ' while still in Drawing phase, force a phase shift back to Idle.
        If completedShapeCount > 0 AndAlso activeVertexCount = 0 AndAlso currentPhase = InteractionPhase.Drawing Then
            ' Unlike the reset after undo or redo, this one requires at least one completed shape.
            InteractionState.Phase = InteractionPhase.Idle
            InteractionState.CurrentDrawingPhase = DrawingPhase.WaitingForFirstPoint
        End If

        ' If we have active vertices, ensure drawing phase is set correctly
        If activeVertexCount > 0 Then
            ' Ensure we're in Drawing phase AND correct drawing phase based on active state
            If currentPhase <> InteractionPhase.Drawing Then
                ' Same count-to-sub-phase mapping as after undo or redo. It applies only when the
                ' phase was not already Drawing.
                InteractionState.Phase = InteractionPhase.Drawing

                ' Derive correct DrawingPhase based on number of active vertices
                ' Pattern: Waiting (0) → PlacingLineEnd (1) → PlacingBendEnd (2) → PlacingLineEnd (3) → ...
                If activeVertexCount = 1 Then
                    InteractionState.CurrentDrawingPhase = DrawingPhase.PlacingLineEnd
                ElseIf activeVertexCount Mod 2 = 0 Then
                    InteractionState.CurrentDrawingPhase = DrawingPhase.PlacingBendEnd
                Else
                    InteractionState.CurrentDrawingPhase = DrawingPhase.PlacingLineEnd
                End If
            End If
        End If

    End Sub

End Module
