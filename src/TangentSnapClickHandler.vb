Imports System.Drawing

Public Class TangentSnapClickHandler
    Implements IClickHandler


    ''' <summary>
    ''' Does nothing unless tangent snap data or closing geometry exists.
    ''' </summary>
    Public Sub HandleLeftClick(form As Form1) Implements IClickHandler.HandleLeftClick
        Dim hasTangentData = InteractionState.TangentSnapData.HasValue
        Dim hasClosingData = SimpleShapeCloser.HasValidClosingGeometry

        If hasTangentData OrElse hasClosingData Then
            ' --- PRIORITY 0: Check if this is the final action on the start vertex ---

            ' Check if this click is on the starting vertex, which triggers closing
            Dim isCloseAction = False
            Dim activeVertices = form.DrawingModel.ActiveVertices
            Dim count = activeVertices.Count

            ' A close is detected by identity: the hovered vertex must be the first active vertex,
            ' with at least two vertices placed.
            If count > 1 AndAlso InteractionState.ActionableVertex IsNot Nothing Then
                Dim startVertex = activeVertices.FirstOrDefault()
                If startVertex IsNot Nothing AndAlso InteractionState.ActionableVertex Is startVertex Then
                    isCloseAction = True
                End If
            End If

            ' Also check via SimpleShapeCloser's closing distance if not already detected
            If Not isCloseAction AndAlso hasClosingData AndAlso count > 1 Then
                Dim startVertex = activeVertices.FirstOrDefault()
                If startVertex IsNot Nothing Then
                    Dim closeDistance = GeometryUtils_Core.Distance(SimpleShapeCloser.ClosingTargetPoint, startVertex.Position)
                    ' This is the fallback: a closing target within 1 world unit of the start
                    ' vertex also counts as closing.
                    If closeDistance < 1.0F Then ' Small threshold for "on" the start vertex
                        isCloseAction = True
                    End If
                End If
            End If

            ' --- A 2-vertex shape needs a much simpler, more direct treatment. ---
            If isCloseAction AndAlso count = 2 Then
                Dim radius As Single = Convert.ToSingle(Math.Abs(form.ToolbarControl1.RadiusValue))
                Dim ovalResult = TangentSnapLogic.Calculate2VertexOvalClosing(form.DrawingModel, radius)
                ' An invalid oval falls through to the general add-and-create steps below.
                If ovalResult.IsValid Then
                    UndoManager.RegisterAndExecute(New CloseOvalCommand(form.DrawingModel, form, ovalResult, radius))
                    InspectorManager.RefreshInspector(form.InspectorControl)
                    form.CanvasControl1.Panel.Update()
                    Return ' EXIT EARLY
                End If
            End If

            ' --- Handle closing shapes with bends ---
            If isCloseAction AndAlso count >= 3 AndAlso ClosingTopologyMap.IsValid AndAlso ClosingTopologyMap.HasCalculatedGeometry Then
                ' Use topology-based closing command (handles all bend exits/entries)
                UndoManager.RegisterAndExecute(New CloseShapeCommand(form.DrawingModel, form))
                InspectorManager.RefreshInspector(form.InspectorControl)
                form.CanvasControl1.Panel.Update()
                Return ' EXIT EARLY
            End If

            ' Determine snap point: the start vertex topology point, the closing point, a pending cross, or the tangent/mouse position.
            Dim snapPoint As PointF = GetSnapPointForShapeCloserOrDefault()

            ' The vertex addition and the shape creation form one composite, so a single undo
            ' reverts both.
            Dim compositeCmd As New CompositeCommand(TextResources.CreateAndCloseLine())

            Dim newSegmentVertex = form.DrawingModel.CreateVertex(snapPoint, Convert.ToSingle(form.ToolbarControl1.RadiusValue))
            Dim addNewSegmentCmd As New AddVertexToActiveLineCommand(form.DrawingModel, newSegmentVertex)
            compositeCmd.AddCommand(addNewSegmentCmd)
            Dim createShapeCmd As New CreateShapeFromActiveLineCommand(form.DrawingModel, Nothing, False)
            compositeCmd.AddCommand(createShapeCmd)

            UndoManager.RegisterAndExecute(compositeCmd)

            ' All snap and drawing state is reset so the next click starts a fresh line. These
            ' assignments are outside the undo command.
            InteractionState.Phase = InteractionPhase.Idle
            InteractionState.CurrentDrawingPhase = DrawingPhase.WaitingForFirstPoint
            InteractionState.IndependentBendStartPoint = Nothing
            InteractionState.ClearHoverState()
            InteractionState.CurrentSnapPhase = SnapPhase.Inactive
            InteractionState.TangentSnapData = Nothing
            InteractionState.SnapPoint = Nothing

            InspectorManager.RefreshInspector(form.InspectorControl)
            form.CanvasControl1.Panel.Update()
        End If
    End Sub

    ''' <summary>
    ''' Gets the snap point for shape closing, first consulting the ClosingTopologyMap for the true start vertex position.
    ''' This handles the case where tangent extensions create a virtual snap position that differs from the actual endpoint.
    ''' </summary>
    Private Function GetSnapPointForShapeCloserOrDefault() As PointF
        ' FIRST: Check if ClosingTopologyMap has an entry for the start vertex.
        ' We need to close to the recorded start vertex position, not a virtual snap point.
        If ClosingTopologyMap.IsValid Then
            ' Priority order: topology start entry, then closing snap point, then pending cross
            ' location, then tangent end, then mouse position.
            Dim startEntry = ClosingTopologyMap.GetEntry(TextResources.StartVertexKey())
            If startEntry IsNot Nothing Then
                Return startEntry.Position
            End If
        End If

        ' SECOND: Use the closing snap point from SimpleShapeCloser (for cases where closure is pending)
        If SimpleShapeCloser.HasValidClosingGeometry Then
            Return SimpleShapeCloser.ClosingSnapPoint
        End If

        ' THIRD: Check if we're starting a sequence from a cross click
        If CanvasUI_Core.PendingCrossClickHandler.HasPendingCross Then
            Dim pendingLocation = CanvasUI_Core.PendingCrossClickHandler.PendingCross.SnapTargetLocation
            ' An empty location is treated as no target and falls through.
            If Not pendingLocation.IsEmpty Then
                Return pendingLocation
            End If
        End If

        If InteractionState.TangentSnapData.HasValue Then
            Return InteractionState.TangentSnapData.Value.EndPoint
        Else
            Return InteractionState.CurrentMouseWorldPosition
        End If
    End Function

    ''' <summary>
    ''' Only the snap is cancelled; the active line and drawing phase stay as they are.
    ''' </summary>
    Public Sub HandleRightClick(form As Form1) Implements IClickHandler.HandleRightClick
        ' Clear tangent snap data on right-click (cancel tangent snapping)
        InteractionState.TangentSnapData = Nothing
        InteractionState.SnapPoint = Nothing
        InteractionState.CurrentSnapPhase = SnapPhase.Inactive

        ' Refresh the canvas to remove visual indicators
        form.CanvasControl1.Panel.Invalidate()

    End Sub

End Class
