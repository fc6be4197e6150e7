Imports System.Drawing

''' <summary>
''' Left clicks alternate between placing a line end and a bend end. A right click finishes the line
''' or cancels it.
''' </summary>
Public Class NormalDrawClickHandler
    Implements IClickHandler

    ''' <summary>
    ''' When not drawing, a click with a selection present only clears the selection and places no
    ''' point. While drawing, the selection is left unchanged.
    ''' </summary>
    Public Sub HandleLeftClick(form As Form1) Implements IClickHandler.HandleLeftClick
        ' Only clear selection if NOT currently drawing
        If InteractionState.Phase <> InteractionPhase.Drawing AndAlso SelectionManager.HasSelection Then
            SelectionManager.ClearSelection(Nothing)
            InspectorManager.RefreshInspector(form.InspectorControl)
            form.CanvasControl1.Panel.Update()
            Return ' Exit early, don't start drawing
        End If

        Dim clickPoint As PointF = InteractionState.CurrentMouseWorldPosition

        Select Case InteractionState.CurrentDrawingPhase
            Case DrawingPhase.WaitingForFirstPoint
                ' Place first point
                HandleFirstPointPlacement(form, clickPoint)

            Case DrawingPhase.PlacingLineEnd
                ' Place point and start bend
                HandleLineEndPlacement(form, clickPoint)

            Case DrawingPhase.PlacingBendEnd
                ' Place bend endpoint and continue with new line
                HandleBendEndPlacement(form, clickPoint)
        End Select

        ' Update inspector to show current vertex being edited
        InspectorManager.RefreshInspector(form.InspectorControl)
    End Sub

    Private Sub HandleFirstPointPlacement(form As Form1, clickPoint As PointF)
        ' Create vertex with current toolbar radius
        Dim newVertex As Vertex = form.DrawingModel.CreateVertex(clickPoint, Convert.ToSingle(form.ToolbarControl1.RadiusValue))

        ' Use command for undo/redo
        Dim command As New AddVertexToActiveLineCommand(form.DrawingModel, newVertex)
        ' Only the vertex addition goes through the undo command. The phase assignments below are
        ' set directly, outside it.
        UndoManager.RegisterAndExecute(command)

        ' Transition to next phase
        InteractionState.Phase = InteractionPhase.Drawing
        InteractionState.CurrentDrawingPhase = DrawingPhase.PlacingLineEnd

        ' Visual feedback
        form.CanvasControl1.Panel.Update()
    End Sub

    ''' <summary>
    ''' The bend must be computed before the new vertex is added. After the add, the last active
    ''' vertex would be the click point rather than the corner. Without ShowBendCross or a second
    ''' vertex, the corner is left without a bend.
    ''' </summary>
    Private Sub HandleLineEndPlacement(form As Form1, clickPoint As PointF)
        ' First, create the bend with next line
        ' Compute bend AT the previous vertex (last in active list) BEFORE adding new vertex
        If form.ToolbarControl1.ShowBendCross AndAlso form.DrawingModel.ActiveVertices.Count >= 2 Then
            Dim vertices = form.DrawingModel.ActiveVertices
            Dim n = vertices.Count
            ' The corner is the last active vertex. The incoming line starts from the earlier
            ' vertices, using a previous bend's exit point where there is one.
            Dim activeVertex = vertices(n - 1)

            ' Calculate the bend geometry at the corner
            Dim geometry = GeometryUtils_Bends.CalculateBend(
                PathBuilder_Helpers.GetVisualLineStartPoint_TangentAware(vertices.Take(n - 1).ToArray(), activeVertex.Position),
                activeVertex.Position,
                clickPoint,
                activeVertex.BendRadius,
                activeVertex.TangentDistance,
                activeVertex.BulgeFactor)

            ' An invalid bend adds nothing. Any valid bend adds its end point, but only a Normal
            ' bend stores geometry on the corner.
            If geometry.IsValid Then
                ' Add the bend endpoint as a new active vertex
                form.DrawingModel.AddBendEndPoint(geometry.TangentPoint2)

                ' Store bend geometry for the active vertex (the corner)
                If geometry.BendType = BendType.Circular Then
                    activeVertex.StoreBendGeometry(geometry.ArcCenter, geometry.TangentPoint1, geometry.TangentPoint2, geometry.StartAngle, geometry.SweepAngle, False)
                End If
            End If
        End If

        ' Then create the second vertex for the new line
        Dim newVertex As Vertex = form.DrawingModel.CreateVertex(clickPoint, Convert.ToSingle(form.ToolbarControl1.RadiusValue))

        ' Use command for undo/redo
        Dim command As New AddVertexToActiveLineCommand(form.DrawingModel, newVertex)
        UndoManager.RegisterAndExecute(command)

        ' Transition to bend placement phase
        InteractionState.CurrentDrawingPhase = DrawingPhase.PlacingBendEnd

        ' Visual feedback
        form.CanvasControl1.Panel.Update()
    End Sub

    ''' <summary>
    ''' These are the same bend steps as HandleLineEndPlacement. Only the next phase differs, so
    ''' successive clicks toggle between PlacingBendEnd and PlacingLineEnd.
    ''' </summary>
    Private Sub HandleBendEndPlacement(form As Form1, clickPoint As PointF)
        ' First, create the bend connecting the previous segment to the NEW segment.
        ' The corner to be bent is the one that is currently active.
        If form.ToolbarControl1.ShowBendCross AndAlso form.DrawingModel.ActiveVertices.Count >= 2 Then
            Dim vertices = form.DrawingModel.ActiveVertices
            Dim n = vertices.Count
            Dim activeVertex = vertices(n - 1)

            ' Calculate the bend geometry at the corner
            Dim geometry = GeometryUtils_Bends.CalculateBend(
                PathBuilder_Helpers.GetVisualLineStartPoint_TangentAware(vertices.Take(n - 1).ToArray(), activeVertex.Position),
                activeVertex.Position,
                clickPoint,
                activeVertex.BendRadius,
                activeVertex.TangentDistance,
                activeVertex.BulgeFactor)

            If geometry.IsValid Then
                ' Add the bend endpoint as a new active vertex
                form.DrawingModel.AddBendEndPoint(geometry.TangentPoint2)

                ' Store bend geometry for the active vertex (the corner)
                If geometry.BendType = BendType.Circular Then
                    activeVertex.StoreBendGeometry(geometry.ArcCenter, geometry.TangentPoint1, geometry.TangentPoint2, geometry.StartAngle, geometry.SweepAngle, False)
                End If
            End If
        End If

        ' Then, create the new line's end point.
        Dim newVertex As Vertex = form.DrawingModel.CreateVertex(clickPoint, Convert.ToSingle(form.ToolbarControl1.RadiusValue))

        Dim command As New AddVertexToActiveLineCommand(form.DrawingModel, newVertex)
        UndoManager.RegisterAndExecute(command)

        ' Transition back to line placement for the second point
        InteractionState.CurrentDrawingPhase = DrawingPhase.PlacingLineEnd

        form.CanvasControl1.Panel.Update()
    End Sub


    ''' <summary>
    ''' While drawing, two or more active vertices get a final bend and become a shape. Fewer
    ''' vertices are discarded and the state returns to idle.
    ''' </summary>
    Public Sub HandleRightClick(form As Form1) Implements IClickHandler.HandleRightClick
        If InteractionState.Phase = InteractionPhase.Drawing Then
            ' If we are currently drawing, a right-click ends the line.

            ' Special check: if there are 2 active vertices, add final bend first
            If form.DrawingModel.ActiveVertices.Count >= 2 Then
                ' This is when we complete a 2-vertex shape
                HandleLineEndPlacement(form)
                UndoManager.RegisterAndExecute(New CreateShapeFromActiveLineCommand(form.DrawingModel, Nothing, False))
            Else
                ' Cancel the current drawing by clearing active vertices
                form.DrawingModel.DiscardActiveLine()
                UndoManager.DiscardActiveLine()
                ' Both phases are reset so the next left click is treated as a first point.
                InteractionState.Phase = InteractionPhase.Idle
                InteractionState.CurrentDrawingPhase = DrawingPhase.WaitingForFirstPoint
            End If

            InspectorManager.RefreshInspector(form.InspectorControl)
            form.CanvasControl1.Panel.Update()
        Else
            ' If we are idle and not drawing, a right-click should show the creation menu.
            CanvasMenuBuilder.CreateCanvasContextMenu(form).Show(Cursor.Position)
        End If
    End Sub
    ''' <summary>
    ''' This overload is used on finishing. It takes the end point from the snap state instead of a
    ''' click, and unlike the click paths it adds the bend end point only for Normal bends.
    ''' </summary>
    Private Sub HandleLineEndPlacement(form As Form1)
        Dim vertices = form.DrawingModel.ActiveVertices

        If vertices.Count < 2 Then
            Return ' Need at least 2 vertices
        End If

        Dim activeVertex = vertices(vertices.Count - 1) ' The corner being bent

        ' Skip if no bend radius
        If Math.Abs(activeVertex.BendRadius) <= 0.01F Then
            ' A radius within 0.01 of zero, of either sign, means no bend, so nothing is added.
            Return
        End If

        ' Determine end point: tangent-aware snap takes priority, then regular snap, then raw mouse position
        Dim endPoint As PointF
        If InteractionState.TangentSnapData.HasValue Then
            endPoint = InteractionState.TangentSnapData.Value.EndPoint
        ElseIf InteractionState.SnapPoint.HasValue Then
            endPoint = InteractionState.SnapPoint.Value
        Else
            endPoint = InteractionState.CurrentMouseWorldPosition
        End If

        ' For 2-vertex case, use vertices(0).Position as start point (no tangent awareness needed)
        Dim startPoint As PointF
        ' With only two vertices there is no earlier bend, so the first vertex position is the
        ' start.
        If vertices.Count = 2 Then
            startPoint = vertices(0).Position
        Else
            startPoint = PathBuilder_Helpers.GetVisualLineStartPoint_TangentAware(vertices.Take(vertices.Count - 1).ToArray(), activeVertex.Position)
        End If

        Dim geometry = GeometryUtils_Bends.CalculateBend(
            startPoint,
            activeVertex.Position,
            endPoint,
            activeVertex.BendRadius,
            activeVertex.TangentDistance,
            activeVertex.BulgeFactor)

        ' Store bend geometry if valid and add the bend endpoint
        If geometry.IsValid AndAlso geometry.BendType = BendType.Circular Then
            activeVertex.StoreBendGeometry(geometry.ArcCenter, geometry.TangentPoint1, geometry.TangentPoint2, geometry.StartAngle, geometry.SweepAngle, True)
            form.DrawingModel.AddBendEndPoint(geometry.TangentPoint2)
        End If

    End Sub


End Class
