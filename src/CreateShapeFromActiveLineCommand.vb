''' <summary>
''' Creates a shape from the active line and stores the state needed
''' to restore the active line on undo.
''' </summary>
Public Class CreateShapeFromActiveLineCommand
    Implements ICommand

    Private ReadOnly _drawingModel As DrawingModel
    Private _createdShape As PolylineShape
    ''' <summary>
    ''' The active line as it was before Execute, including any pruned vertex; UnExecute rebuilds
    ''' the active line from this list.
    ''' </summary>
    Private _originalVertices As List(Of Vertex)
    ''' <summary>
    ''' A trailing vertex dropped as a near-duplicate click; it is set only when pruning happened,
    ''' is removed from the model on every Execute and is put back on undo.
    ''' </summary>
    Private _prunedVertex As Vertex = Nothing
    ''' <summary>
    ''' Positions captured on the first Execute, one entry per vertex; undo writes them back because
    ''' reconciling bends can move vertices.
    ''' </summary>
    Private _originalPositions As Dictionary(Of Vertex, PointF)
    Private _closingVertex As Vertex
    ''' <summary>
    ''' The closing vertex's position at the first Execute, applied again after reconciliation.
    ''' </summary>
    Private _lastVertexPosition As PointF? = Nothing
    Private ReadOnly _initialPhase As InteractionPhase
    Private ReadOnly _initialDrawingPhase As DrawingPhase
    Private ReadOnly _wasShowingDistances As Boolean
    Private ReadOnly _disableArtifactPruning As Boolean

    Public Sub New(drawingModel As DrawingModel, Optional closingVertex As Vertex = Nothing, Optional disableArtifactPruning As Boolean = False)
        _drawingModel = drawingModel
        _closingVertex = closingVertex
        _disableArtifactPruning = disableArtifactPruning

        ' Capture state for undo
        _initialPhase = InteractionState.Phase
        _initialDrawingPhase = InteractionState.CurrentDrawingPhase
        ' Reading the toolbar checkbox is guarded, and any failure records False.
        Try
            Dim mainForm = GetMainForm()
            If mainForm IsNot Nothing AndAlso mainForm.ToolbarControl1 IsNot Nothing Then
                _wasShowingDistances = mainForm.ToolbarControl1.chkShowMeasurements.Checked
            Else
                _wasShowingDistances = False
            End If
        Catch ex As Exception
            _wasShowingDistances = False
        End Try
    End Sub

    Public Sub Execute() Implements ICommand.Execute
        If _createdShape Is Nothing Then
            Dim initialVertices = _drawingModel.ActiveVertices.ToList()
            ' A second copy, so pruning leaves initialVertices whole for undo.
            Dim verticesForShape = initialVertices.ToList()

            ' Pruning applies only when enabled, when the line is not being closed on a vertex,
            ' and with at least three vertices so two remain.
            If Not _disableArtifactPruning AndAlso _closingVertex Is Nothing AndAlso verticesForShape.Count >= 3 Then
                Dim last = verticesForShape.Last()
                Dim secondToLast = verticesForShape(verticesForShape.Count - 2)
                ' The 15 is divided by the zoom factor: at zoom 2 the limit is 7.5, so a last
                ' vertex 5 units from the previous one is pruned, while at zoom 0.5 the limit is
                ' 30.
                If GeometryUtils_Core.Distance(last.Position, secondToLast.Position) < 15.0F / ViewManager.GetZoomFactor() Then
                    _prunedVertex = last
                    verticesForShape.RemoveAt(verticesForShape.Count - 1)
                End If
            End If

            _originalVertices = initialVertices
            _originalPositions = New Dictionary(Of Vertex, PointF)
            For Each v In _originalVertices
                ' A vertex that appears twice in the line is recorded once.
                If Not _originalPositions.ContainsKey(v) Then
                    _originalPositions.Add(v, v.Position)
                End If
            Next
            If _closingVertex IsNot Nothing Then
                ' Store the position of the closing vertex to re-apply it later.
                _lastVertexPosition = _closingVertex.Position
            End If

            _createdShape = New PolylineShape()
            ' The shape references these same vertex objects, so the vertices move with it.
            _createdShape.SetVertexReferences(verticesForShape, True)
            If _createdShape.Segments.Count > 0 Then
                _createdShape.Segments(0).Name = Get_NEW_LINE_SEGMENT_Message()
            End If

            ' Closed only when the closing vertex is the shape's first vertex and there is more
            ' than one vertex; closing on any other vertex leaves the shape open.
            If _closingVertex IsNot Nothing AndAlso verticesForShape.Count > 1 AndAlso _closingVertex Is verticesForShape.First() Then
                _createdShape.IsClosed = True
            Else
                _createdShape.IsClosed = False
            End If
        End If

        ' Runs on the first Execute and on redo, and redo reuses the same shape and pruned vertex.
        _drawingModel.AddShape(_createdShape)
        _drawingModel.ClearActiveLine()

        If _prunedVertex IsNot Nothing Then
            ' The pruned vertex is removed only after the active line that held it has been
            ' cleared.
            _drawingModel.RemoveVertex(_prunedVertex)
        End If

        SelectionManager.ClearSelection(Nothing)
        SelectionManager.ToggleIndividualShape(_createdShape)

        ' Resets the tool so the next click starts a fresh line.
        InteractionState.Phase = InteractionPhase.Idle
        InteractionState.CurrentDrawingPhase = DrawingPhase.WaitingForFirstPoint

        TopologyManager.ReconcileAllBendVertices(_drawingModel)

        ' Re-apply the final position so segment translation is correct.
        If _closingVertex IsNot Nothing AndAlso _lastVertexPosition.HasValue Then
            _closingVertex.Position = _lastVertexPosition.Value
            _drawingModel.UpdateBendConnections(_closingVertex)
            TopologyManager.ReconcileAllBendVertices(_drawingModel)
        End If
    End Sub

    Public Sub UnExecute() Implements ICommand.UnExecute
        If _prunedVertex IsNot Nothing Then
            ' The pruned vertex returns to the model first, because the rebuilt active line below
            ' still contains it.
            _drawingModel.AddExistingVertex(_prunedVertex)
        End If

        _drawingModel.RemoveShape(_createdShape)
        SelectionManager.ClearSelection(Nothing)

        ' Nothing when Execute never ran.
        If _originalPositions IsNot Nothing Then
            For Each kvp In _originalPositions
                kvp.Key.Position = kvp.Value
            Next
        End If

        _drawingModel.ClearActiveLine()
        ' Restores the line in its original order, including the pruned vertex.
        For Each vertex In _originalVertices
            _drawingModel.AddVertexToActiveLine(vertex)
        Next
        InteractionState.Phase = _initialPhase
        InteractionState.CurrentDrawingPhase = _initialDrawingPhase
        Try
            Dim mainForm = GetMainForm()
            If mainForm IsNot Nothing AndAlso mainForm.ToolbarControl1 IsNot Nothing Then
                mainForm.ToolbarControl1.chkShowMeasurements.Checked = _wasShowingDistances
            End If
        Catch ex As Exception
            ' Ignore errors during undo, as this is a cosmetic change.
        End Try

        ' Reconciles once more now that positions and the active line are restored.
        TopologyManager.ReconcileAllBendVertices(_drawingModel)
    End Sub
    Private Function GetMainForm() As Form1
        Try
            ' Returns the first open Form1; an error while enumerating forms gives Nothing.
            For Each form As Form In Application.OpenForms
                If TypeOf form Is Form1 Then
                    Return DirectCast(form, Form1)
                End If
            Next
        Catch ex As Exception
        End Try
        Return Nothing
    End Function
End Class
