''' <summary>
''' A specialized command that handles the unique, complex interaction of closing an oval shape.
''' This command is driven by the pre-calculated two-vertex oval geometry passed to it, making it
''' deterministic regardless of the start vertex's initial bend direction.
''' It provides a full, non-replacing Undo/Redo experience.
''' </summary>
Public Class CloseOvalCommand
    Implements ICommand

    Private ReadOnly _drawingModel As DrawingModel
    ''' <summary>
    ''' Used for the canvas refresh and to end line drawing on the form.
    ''' </summary>
    Private ReadOnly _form As Form1

    ' --- State Capture (for UnExecute) ---
    Private _startVertex As Vertex
    Private _endVertex As Vertex
    Private _originalPhase As InteractionPhase
    Private _originalDrawingPhase As DrawingPhase
    Private _originalSnapPhase As SnapPhase

    ' V_start state
    Private _originalStartVertexBendDirection As Integer
    ''' <summary>
    ''' Decides on undo whether stored bend geometry is restored or cleared. The geometry fields are
    ''' filled only when this is True.
    ''' </summary>
    Private _originalStartVertexHadStoredGeometry As Boolean
    Private _originalStartVertexCenter As PointF
    Private _originalStartVertexTangent1 As PointF
    Private _originalStartVertexTangent2 As PointF
    Private _originalStartVertexStartAngle As Single
    Private _originalStartVertexSweepAngle As Single
    Private _originalStartVertexIsTrusted As Boolean

    ' V_end state
    Private _originalEndVertexBendDirection As Integer
    Private _originalEndVertexHadStoredGeometry As Boolean
    Private _originalEndVertexCenter As PointF
    Private _originalEndVertexTangent1 As PointF
    Private _originalEndVertexTangent2 As PointF
    Private _originalEndVertexStartAngle As Single
    Private _originalEndVertexSweepAngle As Single
    Private _originalEndVertexIsTrusted As Boolean

    ' --- Parameterized Geometry ---
    Private ReadOnly _geometryResult As TangentSnapLogic.TwoVertexOvalResult
    Private ReadOnly _closingRadius As Single

    ' --- Post-Execution State (for Redo) ---
    Private _createdShape As PolylineShape
    ''' <summary>
    ''' Guards UnExecute, and only a completed Execute sets it.
    ''' </summary>
    Private _hasExecuted As Boolean = False

    ''' <summary>
    ''' Initializes a new instance of the <see cref="CloseOvalCommand"/> class.
    ''' </summary>
    Public Sub New(drawingModel As DrawingModel, form As Form1, ovalResult As TangentSnapLogic.TwoVertexOvalResult, closingRadius As Single)
        _drawingModel = drawingModel
        _form = form
        _geometryResult = ovalResult
        _closingRadius = closingRadius

        ' State is captured at construction, so the command must be created while the active line
        ' holds the two oval vertices.
        CaptureRequiredState()
    End Sub

    Private Sub CaptureRequiredState()
        ' With any other count the vertex fields stay Nothing, Execute does nothing, and UnExecute
        ' returns early.
        If _drawingModel.ActiveVertices.Count = 2 Then
            _startVertex = _drawingModel.ActiveVertices(0)
            _endVertex = _drawingModel.ActiveVertices(1)

            ' Capture interaction state
            _originalPhase = InteractionState.Phase
            _originalDrawingPhase = InteractionState.CurrentDrawingPhase
            _originalSnapPhase = InteractionState.CurrentSnapPhase

            ' Capture V_start original state
            _originalStartVertexBendDirection = _startVertex.OriginalBendDirection
            _originalStartVertexHadStoredGeometry = _startVertex.HasStoredBendGeometry
            If _originalStartVertexHadStoredGeometry Then
                _originalStartVertexCenter = _startVertex.StoredBendCenter
                _originalStartVertexTangent1 = _startVertex.StoredBendTangent1
                _originalStartVertexTangent2 = _startVertex.StoredBendTangent2
                _originalStartVertexStartAngle = _startVertex.StoredBendStartAngle
                _originalStartVertexSweepAngle = _startVertex.StoredBendSweepAngle
                _originalStartVertexIsTrusted = _startVertex.IsGeometryTrusted
            End If

            ' Capture V_end original state
            _originalEndVertexBendDirection = _endVertex.OriginalBendDirection
            _originalEndVertexHadStoredGeometry = _endVertex.HasStoredBendGeometry
            If _originalEndVertexHadStoredGeometry Then
                _originalEndVertexCenter = _endVertex.StoredBendCenter
                _originalEndVertexTangent1 = _endVertex.StoredBendTangent1
                _originalEndVertexTangent2 = _endVertex.StoredBendTangent2
                _originalEndVertexStartAngle = _endVertex.StoredBendStartAngle
                _originalEndVertexSweepAngle = _endVertex.StoredBendSweepAngle
                _originalEndVertexIsTrusted = _endVertex.IsGeometryTrusted
            End If
        End If
    End Sub

    ''' <summary>
    ''' Executes the command: assigns topology and geometry, and creates the new closed shape.
    ''' </summary>
    Public Sub Execute() Implements ICommand.Execute
        ' On redo, the shape and vertices from the first execution are reused and the stored
        ' geometry is written again.
        If _createdShape IsNot Nothing Then
            ' --- This is a REDO operation ---
            _startVertex.OriginalBendDirection = _geometryResult.BendAt2TurnSign
            _endVertex.OriginalBendDirection = _geometryResult.BendAt2TurnSign
            _drawingModel.ClearActiveLine()
            _drawingModel.AddShape(_createdShape)

            ' Re-apply the geometry that was stored in this command instance.
            ApplyGeometryToVertices()
            TopologyManager.ReconcileAllBendVertices(_drawingModel)
            _drawingModel.RebuildSpatialIndex()

            ' Re-select the newly added shape.
            SelectionManager.ClearSelection(Nothing)
            SelectionManager.ToggleIndividualShape(_createdShape)

            ' Reset interaction state for the next operation.
            ResetInteractionState()

            GraphicsPathCache.Invalidate(_createdShape)
            _form.CanvasControl1.Panel.Invalidate()

            _hasExecuted = True
            Return
        End If

        ' --- This is the FIRST execution ---
        If _startVertex IsNot Nothing AndAlso _endVertex IsNot Nothing AndAlso _geometryResult.IsValid Then
            ' An exception leaves _hasExecuted False, so UnExecute then does nothing for this
            ' instance.
            Try
                ' Set both vertices to the oval's bend direction.
                _startVertex.OriginalBendDirection = _geometryResult.BendAt2TurnSign
                ' Both vertices take the same turn sign from the computed oval.
                _endVertex.OriginalBendDirection = _geometryResult.BendAt2TurnSign

                ' Update vertex properties and store calculated geometry
                ApplyGeometryToVertices()

                ' Create formal shape
                Dim vertices As New List(Of Vertex) From {_startVertex, _endVertex}
                _createdShape = New PolylineShape()
                _createdShape.SetVertexReferences(vertices, True)
                _createdShape.IsClosed = True
                _createdShape.RebuildSegmentsFromVertices()

                ' Update drawing model
                _drawingModel.ClearActiveLine()
                _drawingModel.AddShape(_createdShape)
                TopologyManager.ReconcileAllBendVertices(_drawingModel)
                _drawingModel.RebuildSpatialIndex()

                ' Select the new shape
                SelectionManager.ClearSelection(Nothing)
                SelectionManager.ToggleIndividualShape(_createdShape)

                ' Reset interaction state
                ResetInteractionState()

                GraphicsPathCache.Invalidate(_createdShape)
                _form.CanvasControl1.Panel.Invalidate()

                _hasExecuted = True
            Catch ex As Exception
                ' Error handled silently
            End Try
        End If
    End Sub

    Private Sub ApplyGeometryToVertices()
        _startVertex.BendRadius = _geometryResult.V0_Radius
        ' The tangent order is mirrored: outer then inner for the start vertex, inner then outer
        ' for the end vertex. Keep the two calls consistent when changing either one.
        _startVertex.StoreBendGeometry(_geometryResult.V0_ArcCenter, _geometryResult.V0_OuterTangent, _geometryResult.V0_InnerTangent, _geometryResult.V0_StartAngle, _geometryResult.V0_SweepAngle, True)
        _endVertex.BendRadius = _geometryResult.V1_Radius
        _endVertex.StoreBendGeometry(_geometryResult.V1_ArcCenter, _geometryResult.V1_InnerTangent, _geometryResult.V1_OuterTangent, _geometryResult.V1_StartAngle, _geometryResult.V1_SweepAngle, True)
    End Sub

    Private Sub ResetInteractionState()
        ' Shared by the first execution and redo, so both leave the tool idle and waiting for a
        ' first point.
        SimpleShapeCloser.ClearClosingGeometry()
        InteractionState.TangentSnapData = Nothing
        InteractionState.SnapPoint = Nothing
        InteractionState.CurrentSnapPhase = SnapPhase.Inactive
        InteractionState.Phase = InteractionPhase.Idle
        InteractionState.CurrentDrawingPhase = DrawingPhase.WaitingForFirstPoint
        InteractionState.ClearHoverState()
        _form.OnPotentialClosureEnded()
    End Sub

    ''' <summary>
    ''' Reverts the execute operation, completely restoring the drawing state.
    ''' </summary>
    Public Sub UnExecute() Implements ICommand.UnExecute
        ' There is nothing to undo unless Execute finished.
        If Not _hasExecuted Then Exit Sub

        Try
            ' 1. Remove the shape we created.
            If _createdShape IsNot Nothing Then
                _drawingModel.RemoveShape(_createdShape)
            End If

            ' Restore V_start's geometry to its original state
            _startVertex.OriginalBendDirection = _originalStartVertexBendDirection
            If _originalStartVertexHadStoredGeometry Then
                _startVertex.StoreBendGeometry(_originalStartVertexCenter, _originalStartVertexTangent1, _originalStartVertexTangent2, _originalStartVertexStartAngle, _originalStartVertexSweepAngle, _originalStartVertexIsTrusted)
            Else
                _startVertex.ClearStoredBendGeometry()
            End If

            ' Restore V_end's geometry to its original state
            _endVertex.OriginalBendDirection = _originalEndVertexBendDirection
            If _originalEndVertexHadStoredGeometry Then
                _endVertex.StoreBendGeometry(_originalEndVertexCenter, _originalEndVertexTangent1, _originalEndVertexTangent2, _originalEndVertexStartAngle, _originalEndVertexSweepAngle, _originalEndVertexIsTrusted)
            Else
                _endVertex.ClearStoredBendGeometry()
            End If

            ' 2. Restore the active line with both vertices.
            _drawingModel.ClearActiveLine()
            ' Adding start then end restores the order that CaptureRequiredState read from indices
            ' 0 and 1.
            _drawingModel.AddVertexToActiveLine(_startVertex)
            _drawingModel.AddVertexToActiveLine(_endVertex)

            ' 3. Restore the original interaction phase.
            InteractionState.Phase = _originalPhase
            ' Restores the captured phases, including the snap phase that ResetInteractionState
            ' set to Inactive.
            InteractionState.CurrentDrawingPhase = _originalDrawingPhase
            InteractionState.CurrentSnapPhase = _originalSnapPhase

            ' Clear selection since shape no longer exists.
            SelectionManager.ClearSelection(Nothing)

            ' Refresh spatial index and caches.
            _drawingModel.RebuildSpatialIndex()
            _form.CanvasControl1.Panel.Invalidate()

            ' Reset the flag to allow Redo.
            _hasExecuted = False

        Catch ex As Exception
            ' Error handled silently

        End Try
    End Sub

End Class
