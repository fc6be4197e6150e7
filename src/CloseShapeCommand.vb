''' <summary>
''' A specialized command that handles the unique, complex interaction of closing a general shape
''' using the pre-calculated closing geometry from the ClosingTopologyMap.
''' It creates a closing vertex, a closing segment, and a final shape from existing active vertices.
''' </summary>
Public Class CloseShapeCommand
    Implements ICommand

    Private ReadOnly _drawingModel As DrawingModel
    Private ReadOnly _form As Form1

    ' --- State Capture (for UnExecute) ---
    Private _originalActiveVertices As List(Of Vertex)
    Private _originalPhase As InteractionPhase
    Private _originalDrawingPhase As DrawingPhase
    Private _originalSnapPhase As SnapPhase
    ''' <summary>
    ''' Nullable so that a missing snap value is restored as missing on undo.
    ''' </summary>
    Private _originalSnapData As Nullable(Of InteractionState.TangentSnapInfo)
    ' We now need our own references to the closing geometry data.
    Private _originalP5Geometry As Nullable(Of ClosingTopologyMap.P5GeometryData)
    Private _originalClosingPoint As PointF
    ''' <summary>
    ''' Left at its default when no valid closing geometry existed at construction.
    ''' </summary>
    Private _originalTargetPoint As PointF
    Private _originalClosingRadius As Single

    ' --- Post-Execution State (for Undo/Redo) ---
    Private _closedShape As PolylineShape
    Private _newClosingVertex As Vertex ' The new center vertex (V3)
    ''' <summary>
    ''' Both vertices are created on first execution only. Redo re-adds these same objects to the
    ''' model.
    ''' </summary>
    Private _newTangentVertex As Vertex ' The new tangent vertex (V4)
    Private _hasExecuted As Boolean = False

    Public Sub New(drawingModel As DrawingModel, form As Form1)
        _drawingModel = drawingModel
        _form = form
        ' Everything is read from global state at construction, so the command must be created
        ' while the closing preview is current.
        CaptureRequiredState()
    End Sub

    Private Sub CaptureRequiredState()
        _originalActiveVertices = _drawingModel.ActiveVertices.ToList()
        _originalPhase = InteractionState.Phase
        _originalDrawingPhase = InteractionState.CurrentDrawingPhase
        _originalSnapPhase = InteractionState.CurrentSnapPhase
        _originalSnapData = InteractionState.TangentSnapData
        _originalP5Geometry = ClosingTopologyMap.GetP5Geometry()
        If SimpleShapeCloser.HasValidClosingGeometry Then
            _originalClosingPoint = SimpleShapeCloser.ClosingSnapPoint
            _originalTargetPoint = SimpleShapeCloser.ClosingTargetPoint
        End If
        If _originalP5Geometry.HasValue Then
            _originalClosingRadius = _originalP5Geometry.Value.Radius
        End If
    End Sub

    ''' <summary>
    ''' Executes the command: creates the closing vertices and segments in the model.
    ''' </summary>
    Public Sub Execute() Implements ICommand.Execute
        If _closedShape IsNot Nothing Then
            ' --- This is a REDO operation ---
            If _newClosingVertex IsNot Nothing Then _drawingModel.AddExistingVertex(_newClosingVertex)
            ' Created vertices are re-added to the model before the shape is.
            If _newTangentVertex IsNot Nothing Then _drawingModel.AddExistingVertex(_newTangentVertex)
            _drawingModel.ClearActiveLine()
            _drawingModel.AddShape(_closedShape)
            SelectionManager.ClearSelection(Nothing)
            SelectionManager.ToggleIndividualShape(_closedShape)

            ' Reset interaction state for the next operation.
            SimpleShapeCloser.ClearClosingGeometry()
            InteractionState.TangentSnapData = Nothing
            InteractionState.SnapPoint = Nothing
            InteractionState.CurrentSnapPhase = SnapPhase.Inactive
            InteractionState.Phase = InteractionPhase.Idle
            InteractionState.CurrentDrawingPhase = DrawingPhase.WaitingForFirstPoint
            InteractionState.IndependentBendStartPoint = Nothing
            InteractionState.ClearHoverState()
            _form.OnPotentialClosureEnded()
            _form.CanvasControl1.Panel.Invalidate()

            _hasExecuted = True
            Return
        End If

        ' --- This is the FIRST execution ---
        If _originalP5Geometry.HasValue AndAlso _originalP5Geometry.Value.IsValid Then
            Dim p5Data = _originalP5Geometry.Value
            ' Index 1 is read below, so at least two active vertices are required.
            If _originalActiveVertices Is Nothing OrElse _originalActiveVertices.Count < 2 Then Exit Sub

            Try
                ' Create the new closing vertex (V3)
                _newClosingVertex = _drawingModel.CreateVertex(_originalClosingPoint, p5Data.Radius)
                ' The radius is set both through CreateVertex and directly.
                _newClosingVertex.BendRadius = p5Data.Radius
                ' Added to the active line so that the final vertex list taken below includes it.
                _drawingModel.AddVertexToActiveLine(_newClosingVertex)
                _newClosingVertex.StoreBendGeometry(p5Data.Center, p5Data.Tangent1, p5Data.Tangent2, p5Data.StartAngle, p5Data.SweepAngle, True)

                ' Create the new tangent vertex (V4)
                Dim v1_Pos = _originalActiveVertices(1).Position
                ' Starts at the old second vertex's position with zero radius.
                _newTangentVertex = _drawingModel.CreateVertex(v1_Pos, 0.0F)
                _drawingModel.AddVertexToActiveLine(_newTangentVertex)

                ' Immediately after adding the new vertex, use the global ClosingTopologyMap service
                ' to apply the calculated geometry.
                If ClosingTopologyMap.IsValid AndAlso ClosingTopologyMap.HasCalculatedGeometry Then ClosingTopologyMap.ApplyGeometryToVertices()

                ' Create the final shape, truncating the old V1 by removing it from the list.
                Dim finalVertices = _drawingModel.ActiveVertices.ToList()
                ' Example: the active list [A, B, C, V3, V4] becomes [B, C, V3, V4].
                finalVertices.RemoveAt(0) ' Remove the old V1 vertex reference.

                _closedShape = New PolylineShape()
                _closedShape.SetVertexReferences(finalVertices, True)

                ' Remove a duplicate last vertex that coincides with the first one.
                Dim firstVertex = finalVertices.First()
                Dim lastVertex = finalVertices.Last()
                ' V4 starts on B's position. Unless the applied geometry moved it, it lies within
                ' 0.01 of the new first vertex and is dropped as a duplicate.
                If GeometryUtils_Core.Distance(firstVertex.Position, lastVertex.Position) < 0.01F Then
                    ' Removes it only from the shape. finalVertices and _newTangentVertex are
                    ' unchanged, and undo still removes V4 from the model.
                    _closedShape.RemoveVertexReferenceAt(_closedShape.VertexCount - 1)
                End If
                _closedShape.IsClosed = True
                _closedShape.RebuildSegmentsFromVertices()

                ' Update the drawing model: Clear the active line and add the new shape.
                _drawingModel.ClearActiveLine()
                _drawingModel.AddShape(_closedShape)
                SelectionManager.ClearSelection(Nothing)
                SelectionManager.ToggleIndividualShape(_closedShape)

                ' Clear the bend connections of the shape's first vertex.
                Dim v1 = _closedShape.Vertices.FirstOrDefault()
                If v1 IsNot Nothing Then
                    ' Clears the first vertex's stored connections before the shape is reconciled.
                    _drawingModel.RemoveBendConnections(v1)
                End If

                ' Capture the closing direction BEFORE bend analysis.
                ClosedShapeGeometryManager.CaptureClosingDirection(_closedShape)

                ' Reconcile topology for the final bent shape.
                TopologyManager.ReconcileAllBendVertices(_drawingModel)

                ' --- Reset interaction state for the next operation ---
                SimpleShapeCloser.ClearClosingGeometry()
                InteractionState.TangentSnapData = Nothing
                InteractionState.SnapPoint = Nothing
                InteractionState.CurrentSnapPhase = SnapPhase.Inactive
                InteractionState.Phase = InteractionPhase.Idle
                InteractionState.CurrentDrawingPhase = DrawingPhase.WaitingForFirstPoint
                InteractionState.IndependentBendStartPoint = Nothing
                InteractionState.ClearHoverState()
                _form.OnPotentialClosureEnded()
                _form.CanvasControl1.Panel.Invalidate()

                ' Set before the overlay capture, so an exception there still leaves the command
                ' undoable.
                _hasExecuted = True

                ' Capture the actual stored geometry of the closed shape.
                ClosedShapeDebugOverlay.CaptureActualStoredGeometry(_closedShape, True)
            Catch ex As Exception
                ' The shape is complete at this point; only the overlay capture failed.
                If _hasExecuted Then Return
                ' Roll back the partial changes so the active line matches its state before execution.
                If _closedShape IsNot Nothing Then _drawingModel.RemoveShape(_closedShape)
                _closedShape = Nothing
                If _newClosingVertex IsNot Nothing Then _drawingModel.RemoveVertex(_newClosingVertex)
                If _newTangentVertex IsNot Nothing Then _drawingModel.RemoveVertex(_newTangentVertex)
                _newClosingVertex = Nothing
                _newTangentVertex = Nothing
                _drawingModel.ClearActiveLine()
                For Each v In _originalActiveVertices
                    _drawingModel.AddVertexToActiveLine(v)
                Next
                Throw
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Reverts the execute operation, completely restoring the drawing state.
    ''' </summary>
    Public Sub UnExecute() Implements ICommand.UnExecute
        ' Together these skip undo when the first execution failed or never ran.
        If Not _hasExecuted OrElse _closedShape Is Nothing Then Exit Sub

        Try
            ' Cleared first because the selected shape is about to leave the model.
            SelectionManager.ClearSelection(Nothing)

            ' Remove the newly created shape.
            _drawingModel.RemoveShape(_closedShape)

            ' Remove the vertices this command created.
            If _newClosingVertex IsNot Nothing Then _drawingModel.RemoveVertex(_newClosingVertex)
            If _newTangentVertex IsNot Nothing Then _drawingModel.RemoveVertex(_newTangentVertex)

            ' Restore the original flat state of the active line.
            _drawingModel.ClearActiveLine()
            ' Rebuilds the line from the construction snapshot, which holds neither V3 nor V4.
            For Each v In _originalActiveVertices
                _drawingModel.AddVertexToActiveLine(v)
            Next

            ' Restore the original interaction state.
            InteractionState.Phase = _originalPhase
            InteractionState.CurrentDrawingPhase = _originalDrawingPhase
            InteractionState.CurrentSnapPhase = _originalSnapPhase
            InteractionState.TangentSnapData = _originalSnapData

            ' --- MASTER SYNCHRONIZED REFRESH ---
            InspectorManager.RefreshInspector(_form.InspectorControl)
            _form.CanvasControl1.Panel.Invalidate()

            ' Reset the flag to allow Redo.
            _hasExecuted = False

        Catch ex As Exception
            Throw
        End Try
    End Sub

End Class
