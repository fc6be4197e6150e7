''' <summary>
''' Manages command history for undo/redo functionality.
''' Responsibility: Stack management ONLY. Delegates all state cleanup to the managers involved.
''' </summary>
Public Module UndoManager

    ''' <summary>
    ''' Module-level stacks, so there is one history for the whole application.
    ''' </summary>
    Private UndoStack As New Stack(Of ICommand)()
    Private RedoStack As New Stack(Of ICommand)()

    ''' <summary>
    ''' Executes a command and adds it to the undo stack.
    ''' Clears redo stack when new command is registered.
    ''' </summary>
    Public Sub RegisterAndExecute(command As ICommand)
        ' Execute the command
        command.Execute()

        ' Add to undo stack
        UndoStack.Push(command)

        ' Clear redo stack when a new action is performed
        RedoStack.Clear()

        ' Centralized Cleanup: post-command state reconciliation
        TurnManagerCrap()
    End Sub

    ''' <summary>
    ''' Undoes the last command, moving it to redo stack.
    ''' Performs cleanup and reconciliation after undo.
    ''' </summary>
    Public Sub Undo()
        If UndoStack.Count > 0 Then
            Dim item As ICommand = UndoStack.Pop()

            ' For composite commands, suppress individual rendering during UnExecute
            If TypeOf item Is CompositeCommand Then
                ' Rendering is suspended while a composite reverts its parts, so DrawCanvas
                ' returns early instead of painting half-reverted states. Finally clears the flag
                ' even if UnExecute throws.
                Try
                    InteractionState.IsRenderingSuspended = True
                    item.UnExecute()
                Finally
                    InteractionState.IsRenderingSuspended = False
                End Try
            Else
                item.UnExecute()
            End If

            ' Pushed only after UnExecute returns.
            RedoStack.Push(item)

            GetFormInstance()

            ' Clear stale transient snap data
            SynchronizeStateAfterUndoRedo()

            ' Centralized Cleanup: post-command state reconciliation
            TurnManagerCrap()
        End If
    End Sub

    ''' <summary>
    ''' Redoes the last undone command, moving it back to undo stack.
    ''' Performs cleanup and reconciliation after redo.
    ''' </summary>
    Public Sub Redo()
        If RedoStack.Count > 0 Then
            Dim item As ICommand = RedoStack.Pop()

            ' For composite commands, suppress individual rendering during Execute
            If TypeOf item Is CompositeCommand Then
                ' Same suspension as in Undo, applied to Execute.
                Try
                    InteractionState.IsRenderingSuspended = True
                    item.Execute()
                Finally
                    InteractionState.IsRenderingSuspended = False
                End Try
            Else
                item.Execute()
            End If

            UndoStack.Push(item)

            GetFormInstance()

            ' Clear stale transient snap data
            SynchronizeStateAfterUndoRedo()

            ' Centralized Cleanup: post-command state reconciliation
            TurnManagerCrap()
        End If
    End Sub

    ''' <summary>
    ''' Clears stale transient data (snap point, tangent snap data, snap phase) that may
    ''' reference vertices that are no longer in active toolpaths.
    ''' </summary>
    Private Sub SynchronizeStateAfterUndoRedo()
        ' Clear any volatile snap data that might reference uncommitted or deleted vertices
        InteractionState.SnapPoint = Nothing
        InteractionState.TangentSnapData = Nothing
        ' Setting the phase to Inactive also stops CanvasRenderer from drawing the snap indicator,
        ' whatever SnapPoint holds.
        InteractionState.CurrentSnapPhase = SnapPhase.Inactive
    End Sub


    ''' <summary>
    ''' Synchronizes InteractionState phase to reflect the current active toolpath.
    ''' After undo/redo, ensures that if vertices exist in ActiveVertices, the phase
    ''' is set to Drawing so CanvasRenderer will display the temporary preview.
    ''' </summary>
    Private Sub SynchronizePhaseAfterUndoRedo(form As Form1)
        ' Nothing is changed when no form or model is available.
        If form Is Nothing OrElse form.DrawingModel Is Nothing Then Return

        ' The sub-phase follows the active vertex count: 1 gives PlacingLineEnd, 2 gives
        ' PlacingBendEnd, 3 gives PlacingLineEnd, 4 gives PlacingBendEnd. It is recomputed only
        ' when the phase was not already Drawing.
        Dim activeVertexCount As Integer = form.DrawingModel.ActiveVertices.Count
        Dim currentPhase As InteractionPhase = InteractionState.Phase

        ' If there are active vertices, ensure phase and drawing phase are synchronized with toolpath state
        If activeVertexCount > 0 AndAlso currentPhase <> InteractionPhase.Drawing Then
            ' Restore to drawing phase with correct sub-phase based on vertex count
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

        ' Uses the phase read before the first block. That block needs at least one vertex, so the
        ' two blocks never both run.
        If activeVertexCount = 0 AndAlso currentPhase = InteractionPhase.Drawing Then
            ' No active vertices but phase is still drawing - likely undoing beyond start
            InteractionState.Phase = InteractionPhase.Idle
            InteractionState.CurrentDrawingPhase = DrawingPhase.WaitingForFirstPoint
        End If
    End Sub

    ''' <summary>
    ''' Centralized Cleanup (TurnManagerCrap): Comprehensive state cleanup function for
    ''' post-command operations. Handles state transitions, reconciliation,
    ''' and cache invalidation in one centralized location.
    ''' </summary>
    Private Sub TurnManagerCrap()
        ' Runs after every execute, undo and redo. Rendering is no longer suspended by then, so a
        ' paint handled by Application.DoEvents near the end goes through DrawCanvas normally.
        Dim form = GetFormInstance()
        ' If the form is not open, the whole cleanup is skipped, including the redraw.
        If form Is Nothing Then Return

        ' Centralized Cleanup: Update InteractionState with current mouse world position
        ' to ensure snap indicators use correct coordinates
        Dim screenPoint = form.CanvasControl1.Panel.PointToClient(Cursor.Position)
        ' Cursor.Position is in screen coordinates. PointToClient converts it to panel pixels
        ' before ScreenToWorld applies zoom and pan.
        InteractionState.CurrentMouseWorldPosition = ViewManager.ScreenToWorld(screenPoint)

        ' Centralized Cleanup: Clear transient hover state (not selection state)
        ' Hover state is transient and should reset after undo/redo
        HitDetection.UpdateHoverState(form.DrawingModel, Nothing)

        ' Centralized Cleanup: Recalculate snap points based on current state
        ' Rebuild transient snap/connection indicator cache from current model and mouse position
        VertexPositionCache.BeginFrame(form.DrawingModel, InteractionState.CurrentMouseWorldPosition)

        ' SYNCHRONIZATION: Synchronize phase with active toolpath
        SynchronizePhaseAfterUndoRedo(form)

        ' Logic Reconciliation: Ensure model state is reconciled
        TopologyManager.ReconcileAllBendVertices(form.DrawingModel)

        ' Centralized Cleanup: Validate selection
        SelectionManager.ValidateSelection(form.DrawingModel)

        selectionpivot.UpdateSelectionPivot(form)

        ' UI Synchronization: The Inspector is updated to show current values
        InspectorManager.RefreshInspector(form.InspectorControl)


        ' Request full canvas redraw with all cleanup complete
        form.CanvasControl1.RequestFullRedraw()

        ' FLUSH PENDING OPERATIONS: Process any pending rendering that was blocked during command operations
        Application.DoEvents()

        ' Centralized Cleanup: End frame (clears transient cache)
        VertexPositionCache.EndFrame()

    End Sub

    ''' <summary>
    ''' Helper to get the form instance for cleanup operations.
    ''' </summary>
    Private Function GetFormInstance() As Form1
        Return DirectCast(Application.OpenForms(c.fl.caj()), Form1)
    End Function

    ''' <summary>
    ''' Returns True if there is at least one command that can be undone.
    ''' </summary>
    Public ReadOnly Property CanUndo As Boolean
        Get
            Return UndoStack.Count > 0
        End Get
    End Property

    ''' <summary>
    ''' Returns True if there is at least one command that can be redone.
    ''' </summary>
    Public ReadOnly Property CanRedo As Boolean
        Get
            Return RedoStack.Count > 0
        End Get
    End Property

    ''' <summary>
    ''' Clears both the undo and the redo history.
    ''' </summary>
    Public Sub Clear()
        UndoStack.Clear()
        RedoStack.Clear()
    End Sub

    ''' <summary>
    ''' Forgets a cancelled line: its steps on top of the undo history (the add-point commands and
    ''' the Alt radius changes between them, down to its first add-point command) and the whole
    ''' redo history, so that neither Undo nor Redo brings the line back.
    ''' </summary>
    Public Sub DiscardActiveLine()
        Dim lineSteps = UndoStack.TakeWhile(Function(cmd) TypeOf cmd Is AddVertexToActiveLineCommand OrElse TypeOf cmd Is ChangePropertyCommand).ToList()
        For i = 0 To lineSteps.FindLastIndex(Function(cmd) TypeOf cmd Is AddVertexToActiveLineCommand)
            UndoStack.Pop()
        Next
        RedoStack.Clear()
    End Sub

    ''' <summary>
    ''' Gets the description of the next undo action.
    ''' </summary>
    Public Function GetUndoDescription() As String
        ' When the stack is empty, a fixed fallback text is returned instead of calling Peek,
        ' which would throw.
        Return If(UndoStack.Count > 0, UndoStack.Peek().ToString(), c.fl.chg())
    End Function

    ''' <summary>
    ''' Gets the description of the next redo action.
    ''' </summary>
    Public Function GetRedoDescription() As String
        Return If(RedoStack.Count > 0, RedoStack.Peek().ToString(), c.fl.chh())
    End Function

End Module
