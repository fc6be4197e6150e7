Imports System.ComponentModel

''' <summary>
''' Form1 holds the DrawingModel and the timers. Most behaviour is delegated to shared managers,
''' with the form forwarding child control events to them.
''' </summary>
Public Class Form1
  'Form1 orchestrates the major UserControls: Toolbar, Canvas, and Inspector.
  Friend ReadOnly DrawingModel As New DrawingModel()
  Friend CurrentTemplate As Button = Nothing
  Friend CurrentTemplateSize As Single = 0.0F
  Private _isInspectorInitialized As Boolean 'Track if inspector was built
  ''' <summary>
  ''' The timer is created in Form1_Load rather than in InitializeComponent, so these attributes
  ''' keep the designer from listing or serializing the field.
  ''' </summary>
  <Browsable(False)>
  <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
  <EditorBrowsable(EditorBrowsableState.Never)>
  Friend MovementTimer As Timer
  ''' <summary>
  ''' This is set only by the F11 toggle. It keeps a grid the user opened from being closed when a
  ''' potential closure ends.
  ''' </summary>
  Private _closingGridExplicitlyOpened As Boolean = False
  ''' <summary>
  ''' This is true while the grid was shown automatically during drawing, and it stops the auto-show
  ''' from repeating on every tick.
  ''' </summary>
  Private _isClosingGridPassivelyVisible As Boolean = False

  Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) _
   Handles MyBase.Load
    'Initialize the keyboard repeat timer
    MovementTimer = New Timer() With {.Interval = 16}
    ' The timer is only created and wired here, not started; MovementTimer_Tick stops it again
    ' once no drag is active.
    AddHandler MovementTimer.Tick, AddressOf MovementTimer_Tick

    'Subscribe to cross-layer notification events (decoupling CodeExporter)
    AddHandler CodeExporter.NotificationRequested, AddressOf ShowNotification

    'Enable Form-level key preview for keyboard manager to work
    Me.KeyPreview = True

    '--- Factory Initialization Stage ---

    '1. Initialize the Drawing State Manager
    DrawingStateManager.Initialize(Me)
    'Set the initial "baseline" state for the entire application
    DrawingStateManager.SetContext(InteractionContext.Normal)

    '2. Update the status bar once at startup
    UpdateStatusBar()

    '3. Initialize responsive inspector width based on actual window size
    ResponsiveInspectorManager.SetInitialWidth(Me)

    AddHandler mainSplitContainer.SplitterMoved, AddressOf OnMainSplitterMoved

    ' --- UI Component Initialization ---
    mainSplitContainer.Panel1Collapsed = True
    'Expose the shape library, starts off closed
    mainVerticalSplitter.Panel1Collapsed = True
    'MainVerticalSplitter is now initialized in the Designer.

    'Set initial UI control state based on managers
    ToolbarControl1.HighlightGridButton(ViewManager.IsGridVisible)
    ' This must follow the collapse above so the inspector button starts unchecked.
    ToolbarControl1.HighlightInspectorButton(Not mainSplitContainer.Panel1Collapsed)

    '--- Child Control Wiring ---

    'Tell the library control to listen to my "shape selected" event
    ShapeLibraryControl1.Initialize(Me)

    'Initialize and set up the canvas
    CanvasControl1.SetMainForm(Me)

    'Wire up selection toolbar events (Form1 subscribes and delegates or handles)
    AddHandler SelectionToolbar1.MoveHandleMouseDown, AddressOf SelectionToolbar1_MoveMouseDown
    AddHandler SelectionToolbar1.MoveHandleMouseMove, AddressOf SelectionToolbar1_MoveMouseMove
    AddHandler SelectionToolbar1.MoveHandleMouseUp, AddressOf SelectionToolbar1_MoveMouseUp
    AddHandler SelectionToolbar1.CopyClicked, AddressOf SelectionToolbar1_CopyClicked
    AddHandler SelectionToolbar1.FlipHorizontalClicked, AddressOf SelectionToolbar1_FlipHorizontalClicked
    AddHandler SelectionToolbar1.FlipVerticalClicked, AddressOf SelectionToolbar1_FlipVerticalClicked
    AddHandler SelectionToolbar1.MoreOptionsClicked, AddressOf SelectionToolbar1_MoreOptionsClicked

    '--- Event Wiring for Global Actions ---

    'Form1 (Orchestrator) subscribes to child control events
    'Shape Library Events
    AddHandler ShapeLibraryControl1.PlaceTemplateRequested, AddressOf OnPlaceTemplateRequested

    'Toolbar Events
    AddHandler ToolbarControl1.UndoClicked, AddressOf OnToolbarUndoClicked
    AddHandler ToolbarControl1.RedoClicked, AddressOf OnToolbarRedoClicked
    AddHandler ToolbarControl1.ClearAllClicked, AddressOf OnToolbarClearAllClicked
    AddHandler ToolbarControl1.ToggleGridClicked, AddressOf OnToolbarToggleGridClicked
    AddHandler ToolbarControl1.ToggleLibraryClicked, AddressOf OnToolbarToggleLibraryClicked
    AddHandler ToolbarControl1.ResetViewClicked, AddressOf OnToolbarResetViewClicked
    AddHandler ToolbarControl1.ClearMeasurementsClicked, AddressOf OnToolbarClearMeasurementsClicked
    AddHandler ToolbarControl1.RadiusChanged, AddressOf OnToolbarRadiusChanged
    AddHandler ToolbarControl1.ShowLengthsChanged, AddressOf OnToolbarShowLengthsChanged
    AddHandler ToolbarControl1.ShowAnglesChanged, AddressOf OnToolbarShowAnglesChanged
    AddHandler ToolbarControl1.ShowBendRadiusChanged, AddressOf OnToolbarShowBendRadiusChanged
    AddHandler ToolbarControl1.ShowMeasurementsChanged, AddressOf OnToolbarShowMeasurementsChanged
    AddHandler ToolbarControl1.ToggleInspectorClicked, AddressOf ToolbarControl1_ToggleInspectorClicked
    AddHandler ToolbarControl1.PresetClicked, AddressOf OnToolbarPresetClicked
    AddHandler ToolbarControl1.ShowClickCrossChanged, AddressOf OnShowClickCrossChanged
    AddHandler ToolbarControl1.ShowBendCrossChanged, AddressOf OnShowBendCrossChanged
    AddHandler ToolbarControl1.GridToRadiusChanged, AddressOf OnGridToRadiusChanged
    AddHandler ToolbarControl1.SnapToGridChanged, AddressOf OnSnapToGridChanged
    AddHandler ToolbarControl1.ShowLineAnglesChanged, AddressOf OnShowLineAnglesChanged

    ' --- Initialization Complete ---
    ' Show ready notification to user
    ShowNotification("Ready - Grab a shape template to begin drawing!", NotificationType.Success)
  End Sub

  ''' <summary>
  ''' Shown is raised once, the first time the form is displayed.
  ''' </summary>
  Private Sub Form1_Shown(ByVal sender As Object, ByVal e As System.EventArgs) _
   Handles MyBase.Shown
    'Force focus to canvas whenever form is shown (including alt-tab)
    'This restores keyboard shortcuts after external window focus loss
    'CRITICAL: Use BeginInvoke to set focus AFTER the form is fully activated
    CanvasControl1.Panel.Select()
    ' BeginInvoke queues the call behind the messages already pending, so ClearFocus runs after
    ' activation has finished rather than inside Shown.
    Me.BeginInvoke(New Action(
     Sub()
       'Force panel to regain focus one more time after form activation completes
       'This prevents the collapsed library from stealing focus
       ShapeLibraryControl1.ClearFocus(ClickCyclingManager.CurrentState)
     End Sub))
  End Sub

  ''' <summary>
  ''' The event is reached through the CodeExporter type rather than an instance, so without this
  ''' removal it would keep a reference to this form after closing. The other handlers sit on
  ''' controls owned by this form.
  ''' </summary>
  Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) _
   Handles Me.FormClosing
    'Unsubscribe from events to prevent memory leaks
    RemoveHandler CodeExporter.NotificationRequested, AddressOf ShowNotification

    'Clean up drag state to stop rubber band timer
    DragManager.ForceClearDragState()
  End Sub

  ''' <summary>
  ''' SplitterDistance is recorded only while the inspector is expanded, so collapsing it does not
  ''' store a width.
  ''' </summary>
  Private Sub OnMainSplitterMoved(sender As Object, e As SplitterEventArgs)
    ' Only update when inspector is expanded (not collapsed)
    If Not mainSplitContainer.Panel1Collapsed Then
      ' Pass the NEW splitter position to the manager
      ResponsiveInspectorManager.UserResizedInspector(mainSplitContainer.SplitterDistance)
    End If
  End Sub

  ''' <summary>
  ''' One-Time Setup: Lazy initialization of the inspector.
  ''' Triggered on the first visibility change of the inspector.
  ''' </summary>
  ''' <remarks>
  ''' LAZY INIT: Avoids the overhead of creating controls until the user actually needs them (Lazy Loading pattern).
  ''' </remarks>
  Private Sub OnInspectorPanelVisibleChanged(sender As Object, e As EventArgs) _
   Handles mainSplitContainer.Panel1.VisibleChanged
    'This event fires when the inspector's visibility is changed.
    'LAZY INIT: We only build the complex inspector tree if the user actually asks to see it.
    If mainSplitContainer.Panel1.Visible AndAlso Not _isInspectorInitialized Then
      'Initialize the entire inspector once.
      InspectorControl.Initialize(Me)
      ' VisibleChanged also fires when the panel is hidden. This flag limits the build to the
      ' first time the panel becomes visible and is never reset.
      _isInspectorInitialized = True

      'Update adaptive layout on initial expansion
      ResponsiveInspectorManager.SetupInspector(Me)

      InspectorManager.RefreshInspector(InspectorControl)
    End If
  End Sub

  ''' <summary>
  ''' KeyPreview is set in Form1_Load, so keys arrive here before the focused child control. F12 and
  ''' F11 are consumed here and never reach KeyboardManager. Escape reaches it only when no template
  ''' is being placed.
  ''' </summary>
  Private Sub Form1_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown
    'Handle Escape key for canceling template placement
    'This is form-level behavior, not dependent on which panel has focus
    If e.KeyCode = Keys.Escape AndAlso CanvasControl1.IsPlacingTemplate Then
      CanvasControl1.CancelPlacingTemplate()
      e.Handled = True
      Return
    End If

    ' Handle F12 for closed shape debug overlay toggle
    If e.KeyCode = Keys.F12 Then
      ClosedShapeDebugOverlay.Enabled = Not ClosedShapeDebugOverlay.Enabled
      ' The overlay is drawn as part of the canvas image, so a full redraw is needed for the
      ' toggle to show at once.
      CanvasControl1.RequestFullRedraw()
      Dim statusText = If(ClosedShapeDebugOverlay.Enabled, "Enabled", "Disabled")
      ShowNotification($"Closed Shape Debug Overlay: {statusText}", NotificationType.Info)
      e.Handled = True
      Return
    End If

    ' Handle F11 for closing topology grid toggle
    If e.KeyCode = Keys.F11 Then
      ToggleClosingTopologyGrid()
      e.Handled = True
      Return
    End If

    'Delegate all other keyboard shortcuts to the manager
    KeyboardManager.Handle_Form_KeyDown(Me, e)
  End Sub

  Private Sub Form1_KeyUp(sender As Object, e As KeyEventArgs) Handles MyBase.KeyUp
    'Delegate all keyboard shortcuts to the manager
    KeyboardManager.Handle_Form_KeyUp(Me, e)
  End Sub

  Private Sub StepperTimer_Tick(sender As Object, e As EventArgs) _
   Handles stepperTimer.Tick
    'Handle radius adjustment mode (RFM alt+arrow fine adjustment)
    Dim currentMode = DrawingStateManager.CurrentMode
    ' While in AltAdjustRadius the whole tick goes to radius adjustment and StepperManager is
    ' skipped.
    If currentMode = DrawingMode.AltAdjustRadius Then
      'Process radius adjustment via MouseEventManager
      MouseEventManager.HandleRadiusAdjustTick(Me)
      Return
    End If

    'Delegate keyboard state processing and stepping to StepperManager
    StepperManager.ProcessTick()
  End Sub

  Private Sub uiUpdateTimer_Tick(sender As Object, e As EventArgs) _
    Handles uiUpdateTimer.Tick
    ' --- Step 1: Always update UI state (low-cost, synchronous) ---

    'Keep the toolbar's Undo/Redo button states in sync with the history stack.
    ToolbarControl1.UpdateUndoRedoState(UndoManager.CanUndo, UndoManager.CanRedo)

    'Keep the status bar informational text up to date.
    If InteractionState.MouseButtonsDown <> MouseButtonState.Middle Then
      ' The test is for equality, so the status bar is skipped only while the middle button is the
      ' sole button held.
      StatusManager.UpdateStatusBar(Me)
    End If

    ' --- Step 2: Update Proactive Closing Grid ---
    UpdateClosingGrid()
  End Sub


  ''' <summary>
  ''' This is a one-shot timer. It is not enabled in the designer and stops itself after a single
  ''' tick, so each request gives one lightweight refresh 75 ms later. Start calls made while it is
  ''' already running do not restart it, so a burst of requests inside that window collapses into
  ''' one refresh.
  ''' </summary>
  Private Sub InspectorUpdateTimer_Tick(sender As Object, e As EventArgs) Handles inspectorUpdateTimer.Tick
    'Execute the lightweight (non-rebuilding) refresh of the inspector control.
    If Not mainSplitContainer.Panel1Collapsed Then
      InspectorManager.LightweightRefresh(InspectorControl)
    End If
    'Don't restart the timer - it only runs when requested
    inspectorUpdateTimer.Stop()
  End Sub

  Private Sub MovementTimer_Tick(sender As Object, e As EventArgs)
    ' The timer ticks every 16 ms (about 60 per second) during a drag. It stops itself on the
    ' first tick that finds no drag mode.
    If InteractionState.DragMode <> DragModeType.None Then
      'Handle logic for MMB-RFM radius drag
      DragManager.HandleDragMove(Me)
      'Keep the selection toolbar positioned with the drag
      selectionpivot.UpdateSelectionPivot(Me)
      CanvasControl1.RequestRedraw()
    Else
      MovementTimer.Stop()
    End If
  End Sub

#Region "Form Action Handlers (Delegated to Managers)"
  Friend Sub UpdateStatusBar()
    'Drive status bar updates through the manager
    StatusManager.UpdateStatusBar(Me)
  End Sub

  ''' <summary>
  ''' Called after a shape closes: ends the potential closure and brings the status bar, the
  ''' undo/redo buttons and the inspector up to date.
  ''' </summary>
  Friend Sub UpdateUIState()
    OnPotentialClosureEnded()
    UpdateStatusBar()
    ToolbarControl1.UpdateUndoRedoState(UndoManager.CanUndo, UndoManager.CanRedo)
    InspectorManager.RefreshInspector(InspectorControl)
  End Sub

  ''' <summary>
  ''' Called after a wheel zoom. The selection toolbar sits at a screen point that depends on the
  ''' zoom, so it is placed again along with the zoom/pan text and a full redraw.
  ''' </summary>
  Friend Sub UpdateAllControlsOnZoomOrPan()
    UpdateStatusBar()
    selectionpivot.UpdateSelectionPivot(Me)
    CanvasControl1.RequestFullRedraw()
  End Sub

  ''' <summary>
  ''' The S key. The export reports its progress through CodeExporter.NotificationRequested, which
  ''' Form1_Load forwards to ShowNotification.
  ''' </summary>
  Friend Sub HandleSave()
    CodeExporter.SaveAllCodeToTextFile()
  End Sub

  Friend Sub ToggleInspectorPane()
    'Toggle the visibility of the main inspector panel (left side)
    '1. Toggle the panel state.
    mainSplitContainer.Panel1Collapsed = Not mainSplitContainer.Panel1Collapsed
    '2. Update the toolbar's checkbox to match the new state.
    Dim isVisible As Boolean = Not mainSplitContainer.Panel1Collapsed
    ToolbarControl1.HighlightInspectorButton(isVisible)

    '3. Update state machine context if inspector is being shown
    If isVisible Then
      'Update inspector layout and content when it's opened
      ResponsiveInspectorManager.SetupInspector(Me)
      ' SetupInspector runs on every opening, not only the first, before the context switch and
      ' refresh.
      DrawingStateManager.SetContext(InteractionContext.Inspector)
      InspectorManager.RefreshInspector(InspectorControl)
    Else
      DrawingStateManager.SetContext(InteractionContext.Normal)
    End If

    'Report the state the inspector was switched to
    ShowNotification($"Inspector {If(isVisible, "opened", "closed")}", NotificationType.Info)
  End Sub

  ''' <summary>
  ''' The message is dropped when the canvas does not exist, since this is also reachable from
  ''' CodeExporter's event.
  ''' </summary>
  Friend Sub ShowNotification(message As String, type As NotificationType)
    'Show notification inline, overlaid on the drawing canvas
    'Routes to CanvasControl for unified canvas-centric messaging
    If CanvasControl1 IsNot Nothing Then
      CanvasControl1.DisplayMessage(message, type)
    End If
  End Sub

  ''' <summary>
  ''' This has no effect while the inspector is collapsed, because the grid is docked at the bottom
  ''' of the inspector panel.
  ''' </summary>
  Friend Sub ShowClosingTopologyGrid()
    'Show the Closing Topology Visualization Grid Control
    If ClosingTopologyGrid1 IsNot Nothing AndAlso Not mainSplitContainer.Panel1Collapsed Then
      ClosingTopologyGrid1.Visible = True
      ClosingTopologyGrid1.RefreshData()
    End If
  End Sub

  ''' <summary>
  ''' Only the passive flag is reset here. Callers that track an explicit F11 opening reset
  ''' _closingGridExplicitlyOpened themselves.
  ''' </summary>
  Friend Sub HideClosingTopologyGrid()
    'Hide the Closing Topology Visualization Grid Control
    If ClosingTopologyGrid1 IsNot Nothing Then
      ClosingTopologyGrid1.Visible = False
      ClosingTopologyGrid1.ClearData()
      _isClosingGridPassivelyVisible = False
    End If
  End Sub

  ''' <summary>
  ''' Toggle the Closing Topology Visualization Grid Control visibility.
  ''' </summary>
  Private Sub ToggleClosingTopologyGrid()
    ' Nothing happens, and no flag changes, if the grid control does not exist.
    If ClosingTopologyGrid1 IsNot Nothing Then
      If ClosingTopologyGrid1.Visible Then
        HideClosingTopologyGrid()
        _closingGridExplicitlyOpened = False
        ShowNotification($"Closing Topology Grid closed", NotificationType.Info)
      Else
        ShowClosingTopologyGrid()
        If Not mainSplitContainer.Panel1Collapsed Then
          _closingGridExplicitlyOpened = True
          ShowNotification($"Closing Topology Grid opened", NotificationType.Info)
        End If
      End If
    End If
  End Sub

  ''' <summary>
  ''' Refreshes the Proactive Grid records while the grid is visible.
  ''' </summary>
  Friend Sub RefreshProactiveGrid()
    If ClosingTopologyGrid1 IsNot Nothing AndAlso ClosingTopologyGrid1.Visible Then
      ClosingTopologyGrid1.RefreshData()
    End If
  End Sub

  ''' <summary>
  ''' Proactively show the grid if Potential Closure is active and valid geometry exists.
  ''' </summary>
  Private Sub UpdateClosingGrid()
    ' This runs every 200 ms from uiUpdateTimer. The grid is docked inside the inspector panel, so
    ' nothing is shown or refreshed while the inspector is collapsed.
    If ClosingTopologyGrid1 IsNot Nothing AndAlso Not mainSplitContainer.Panel1Collapsed Then
      'Auto-Show: Only when Potential Closure is Active AND Valid geometry exists
      If ClosingTopologyMap.IsValid AndAlso SimpleShapeCloser.HasValidClosingGeometry AndAlso
         InteractionState.Phase = InteractionPhase.Drawing AndAlso Not _isClosingGridPassivelyVisible Then
        ' The passive flag limits the auto-show to once per closure episode.
        ' OnPotentialClosureEnded or HideClosingTopologyGrid clears it again.
        _isClosingGridPassivelyVisible = True
        ClosingTopologyGrid1.Visible = True
        ClosingTopologyGrid1.RefreshData()
      End If

      'Proactive Refresh: If already passively visible, update records
      If _isClosingGridPassivelyVisible AndAlso ClosingTopologyGrid1.Visible AndAlso ClosingTopologyMap.IsValid Then
        ' Only a passively shown grid is refreshed here. A grid opened with F11 alone is refreshed
        ' through RefreshProactiveGrid.
        ClosingTopologyGrid1.RefreshData()
      End If
    End If
  End Sub

  ''' <summary>
  ''' Called when Potential Closure ends in a State Reset.
  ''' </summary>
  Friend Sub OnPotentialClosureEnded()
    ' Clearing the passive flag first lets a later timer tick auto-show the grid again once valid
    ' closing geometry returns.
    _isClosingGridPassivelyVisible = False

    'Close the grid if it was passively shown and not explicitly requested
    If Not _closingGridExplicitlyOpened Then
      ' A grid opened with F11 stays open across closure resets; only a passively shown one is
      ' closed here.
      HideClosingTopologyGrid()
    End If
  End Sub

#End Region

#Region "Template and Toolbar Handlers"

  Private Sub OnPlaceTemplateRequested(ByVal sender As Object, ByVal selectedTemplate As ShapeTemplate)
    'Form1 receives the event and then calls the method on the control it owns
    CanvasControl1.EnterTemplatePlacementState(selectedTemplate)
  End Sub

  ''' <summary>
  ''' The selection toolbar belongs to the form, not the canvas, so its mouse position goes to
  ''' screen coordinates and then into canvas client coordinates before being stored.
  ''' MouseDownScreenPoint therefore holds a canvas client point here.
  ''' </summary>
  Private Sub SelectionToolbar1_MoveMouseDown(sender As Object, e As MouseEventArgs)
    'Translate coordinates to canvas space and delegate to DragManager
    Dim screenPoint As Point = DirectCast(sender, Control).PointToScreen(e.Location)
    Dim clientPoint As Point = CanvasControl1.Panel.PointToClient(screenPoint)

    'Update InteractionState with all tracking fields
    InteractionState.MouseButtonsDown = MouseButtonState.Left
    InteractionState.MouseDownScreenPoint = clientPoint
    InteractionState.CurrentMouseWorldPosition = ViewManager.ScreenToWorld(clientPoint)
    InteractionState.PotentialDragTarget = "anchor_point"

    DragManager.InitializeDrag(Me)
  End Sub

  Private Sub SelectionToolbar1_MoveMouseMove(sender As Object, e As MouseEventArgs)
    'Translate coordinates and delegate to MouseEventManager
    Dim screenPoint As Point = DirectCast(sender, Control).PointToScreen(e.Location)
    Dim canvasPoint As Point = CanvasControl1.Panel.PointToClient(screenPoint)
    ' The rebuilt event args carry canvas coordinates, so MouseEventManager sees the same space as
    ' for a drag started on the canvas itself.
    Dim translatedArgs As New MouseEventArgs(e.Button, e.Clicks, canvasPoint.X, canvasPoint.Y, e.Delta)

    'Delegate to MouseEventManager - it handles state checking and delegates to DragManager
    If InteractionState.DragMode <> DragModeType.None Then
      MouseEventManager.Handle_DrawingPanel_MouseMove(Me, translatedArgs)
    End If
  End Sub

  Private Sub SelectionToolbar1_MoveMouseUp(sender As Object, e As MouseEventArgs)
    'Translate coordinates and raise mouse up for canvas to handle
    Dim screenPoint As Point = DirectCast(sender, Control).PointToScreen(e.Location)
    Dim canvasPoint As Point = CanvasControl1.Panel.PointToClient(screenPoint)
    Dim translatedArgs As New MouseEventArgs(e.Button, e.Clicks, canvasPoint.X, canvasPoint.Y, e.Delta)

    'Delegate to MouseEventManager - it handles state checking and delegates to DragManager
    If InteractionState.DragMode <> DragModeType.None Then
      MouseEventManager.Handle_DrawingPanel_MouseUp(Me, translatedArgs)
    End If
  End Sub

  Private Sub SelectionToolbar1_CopyClicked(sender As Object, e As EventArgs)
    If SelectionManager.HasSelection Then
      SelectionManager.CopySelectionToAllClipboards(DrawingModel)
    End If
  End Sub

  Private Sub SelectionToolbar1_FlipHorizontalClicked(sender As Object, e As EventArgs)
    Dim selectedShapes = SelectionManager.AllSelectedShapes
    If selectedShapes.Any() Then
      ' One FlipGroupCommand covers the whole selection, so a flip is undone in a single step.
      UndoManager.RegisterAndExecute(New FlipGroupCommand(selectedShapes, FlipDirection.Horizontal, DrawingModel))
      CanvasControl1.RequestFullRedraw()
    End If
  End Sub

  Private Sub SelectionToolbar1_FlipVerticalClicked(sender As Object, e As EventArgs)
    Dim selectedShapes = SelectionManager.AllSelectedShapes
    If selectedShapes.Any() Then
      UndoManager.RegisterAndExecute(New FlipGroupCommand(selectedShapes, FlipDirection.Vertical, DrawingModel))
      CanvasControl1.RequestFullRedraw()
    End If
  End Sub

  Private Sub SelectionToolbar1_MoreOptionsClicked(sender As Object, e As EventArgs)
    ' Only the first selected shape and its first vertex feed the context menu. Nothing opens with
    ' no selection or a shape without vertices.
    Dim shape = SelectionManager.AllSelectedShapes.FirstOrDefault()
    If shape Is Nothing OrElse Not shape.Vertices.Any() Then Return

    'Use first vertex for context menu operations
    Dim contextVertex = shape.Vertices.First()
    'Create and show the context menu
    Dim contextMenu = ContextMenuDirector.CreateVertexContextMenu(Me, contextVertex, shape)

    'Calculate menu position (just below the button's top-right corner)
    Dim buttonScreenLocation = selectionpivot.GetActionToolButtonsLocation(Me)

    contextMenu.Show(buttonScreenLocation)
  End Sub

  Private Sub OnToolbarClearAllClicked(ByVal sender As Object, ByVal e As EventArgs)
    ' The clear is applied straight to the model; no command goes through UndoManager here, so the
    ' history that refers to the cleared things and any line being drawn go with it.
    DrawingModel.ClearAll()
    UndoManager.Clear()
    InteractionState.ClearAllState()

    'Clear the selection.
    SelectionManager.ClearSelection(Me)

    'Update the inspector's list to show it's empty.
    InspectorManager.RefreshInspector(InspectorControl)

    ' Execute final redraw using CanvasControl coordination
    CanvasControl1.RequestFullRedraw()

    'Clear the Self-Healing debug overlay
    ClosedShapeDebugOverlay.ClearData()

    'Clear the Closing Topology debug overlay
    ClosingTopologyMap.Clear()

    'Hide the closing grid if it is visible
    HideClosingTopologyGrid()

    'Show status bar notification for Clear All
    ShowNotification("All shapes cleared", NotificationType.Success)
  End Sub

  ''' <summary>
  ''' The phase is captured before Undo, so the check below reflects whether drawing was under way
  ''' when the button was pressed.
  ''' </summary>
  Private Sub OnToolbarUndoClicked(ByVal sender As Object, ByVal e As EventArgs)
    'Check if user is currently drawing a shape
    Dim isCurrentlyDrawing As Boolean = (InteractionState.Phase = InteractionPhase.Drawing)

    'Classic undo operates on the UndoHistory stack
    UndoManager.Undo()

    'UX improvement: After undo, check if all vertices were removed
    'If so, exit drawing state to prevent confusion (user sees empty canvas but mode still active)
    If isCurrentlyDrawing AndAlso DrawingModel.ActiveVertices.Count = 0 Then
      ' Leaving Drawing when undo removed every active vertex keeps the canvas from staying in
      ' drawing mode with nothing on it.
      InteractionState.Phase = InteractionPhase.Idle
      ShowNotification("Drawing undone", NotificationType.Info)
    End If

    'Return focus to the drawing panel after undo operation
    'This ensures keyboard shortcuts continue to work immediately after undo
    CanvasControl1.Panel.Focus()
  End Sub

  Private Sub OnToolbarRedoClicked(ByVal sender As Object, ByVal e As EventArgs)
    'Classic redo operates on the UndoHistory stack
    UndoManager.Redo()

    'Return focus to the drawing panel after redo operation
    'This ensures keyboard shortcuts continue to work immediately after redo
    CanvasControl1.Panel.Focus()
  End Sub

  Private Sub OnToolbarToggleGridClicked(ByVal sender As Object, ByVal e As EventArgs)
    'Toggle grid visibility
    ViewManager.IsGridVisible = Not ViewManager.IsGridVisible

    'Update toolbar button state
    ToolbarControl1.HighlightGridButton(ViewManager.IsGridVisible)

    'Redraw canvas to show/hide grid
    CanvasControl1.RequestFullRedraw()
  End Sub

  Private Sub OnToolbarResetViewClicked(ByVal sender As Object, ByVal e As EventArgs)
    'Reset zoom and pan to default
    ViewManager.ResetZoom()

    'Update status bar zoom display
    UpdateStatusBar()

    'Use CanvasControl to coordinate redraw
    CanvasControl1.RequestFullRedraw()
  End Sub

  Private Sub OnToolbarShowLengthsChanged(ByVal sender As Object, ByVal value As Boolean)
    'Show measurement overlays on the canvas.
    CanvasControl1.RequestFullRedraw()
  End Sub

  Private Sub OnToolbarShowAnglesChanged(ByVal sender As Object, ByVal value As Boolean)
    'Show measurement overlays on the canvas.
    CanvasControl1.RequestFullRedraw()
  End Sub

  Private Sub OnToolbarShowBendRadiusChanged(ByVal sender As Object, ByVal value As Boolean)
    'Show radius measurement on the canvas.
    CanvasControl1.RequestFullRedraw()
  End Sub

  ''' <summary>
  ''' Unlike the other overlay toggles, which only redraw, this changes stored measurement
  ''' visibility through MeasurementTool_Core.
  ''' </summary>
  Private Sub OnToolbarShowMeasurementsChanged(ByVal sender As Object, ByVal value As Boolean)
    'Show or hide measurement overlays on the canvas.
    If value Then
      MeasurementTool_Core.ShowAllMeasurements()
    Else
      MeasurementTool_Core.HideAllMeasurements()
    End If

    CanvasControl1.RequestFullRedraw()
  End Sub

  Private Sub OnToolbarClearMeasurementsClicked(ByVal sender As Object, ByVal e As EventArgs)
    'Clear the measurements for every segment across all shapes.
    'Delegated to MeasurementTool for centralized measurement lifecycle management.
    MeasurementTool_Core.ClearAllMeasurements()
    CanvasControl1.RequestFullRedraw()
  End Sub

  Private Sub OnToolbarToggleLibraryClicked(ByVal sender As Object, ByVal e As EventArgs)
    'The shape library is exposed or hidden according to the user's request.
    mainVerticalSplitter.Panel1Collapsed = Not mainVerticalSplitter.Panel1Collapsed
    'If library becomes visible, reset its focus state
    If Not mainVerticalSplitter.Panel1Collapsed Then
      ShapeLibraryControl1.ClearFocus(ClickCyclingManager.CurrentState)
    End If
  End Sub

  ''' <summary>
  ''' The Decimal value is narrowed to Single for BendRadius. A geometric (box) selection takes
  ''' precedence, and the line branch runs only when there is none.
  ''' </summary>
  Private Sub OnToolbarRadiusChanged(ByVal sender As Object, ByVal value As Decimal)
    'Set both vertices and boxes based on current selection
    Dim newRadius = CSng(value)

    'Use a HashSet to avoid processing the same shape multiple times
    Dim affectedShapes As New HashSet(Of PolylineShape)

    If SelectionManager.HasGeometricSelection Then
      'Boxes selected: Apply radius to ALL vertices of selected boxes
      For Each vertex In SelectionManager.CurrentGeometricSelection.SelectedVertices
        vertex.BendRadius = newRadius
        Dim parentShape As PolylineShape = vertex.FindParentShape()
        If parentShape IsNot Nothing Then
          affectedShapes.Add(parentShape)
        End If
      Next
    ElseIf SelectionManager.HasSelection Then
      'Lines selected: Apply radius ONLY to interior (non-anchor) vertices of selected shapes
      For Each shape In SelectionManager.AllSelectedShapes
        affectedShapes.Add(shape)
        ' First and Last are compared by reference. In an open shape of 4 vertices only vertices 1
        ' and 2 get the radius, while a closed shape of 4 sets all 4. An open shape with a single
        ' vertex gets none, since that vertex is both First and Last.
        For Each vertex In shape.Vertices
          'Skip anchor vertices (first and last) in linear topology - they should never have bend radius
          'In closed shapes, ALL vertices support bend radius including vertex 0
          If shape.IsClosed OrElse (vertex IsNot shape.Vertices.First AndAlso vertex IsNot shape.Vertices.Last) Then
            vertex.BendRadius = newRadius
          End If
        Next
      Next
    End If

    'Reconcile boxes on all affected shapes to update their radii
    TopologyManager.ReconcileAllBendVertices(DrawingModel)

    CanvasControl1.RequestFullRedraw()
  End Sub

  Private Sub ToolbarControl1_ToggleInspectorClicked(sender As Object, e As EventArgs)
    ToggleInspectorPane()
  End Sub

  Private Sub OnToolbarPresetClicked(ByVal sender As Object, ByVal value As Decimal)
    'Handle from toolbar preset button click - update radius textbox
    'The RadiusChanged event will handle applying the radius to vertices
    ToolbarControl1.RadiusValue = value
  End Sub

  Private Sub OnShowClickCrossChanged(ByVal sender As Object, ByVal show As Boolean)
    ' Turning the markers off also deletes the stored click points, and turning them back on does
    ' not restore them.
    If Not show Then
      'When turning OFF, clean up existing click roles immediately
      'This prevents "ghost" roles from persisting or marching blindly
      DrawingModel.ClearClickPoints()
    End If
    'Invalidate the canvas to show/hide click markers
    CanvasControl1.RequestFullRedraw()
  End Sub

  Private Sub OnShowBendCrossChanged(ByVal sender As Object, ByVal show As Boolean)
    ' Turning the markers off also deletes the stored bend end points, and turning them back on
    ' does not restore them.
    If Not show Then
      'When turning OFF, clean up existing bend roles immediately
      DrawingModel.ClearBendEndPoints()
    End If
    'Invalidate the canvas to show/hide bend markers
    CanvasControl1.RequestFullRedraw()
  End Sub

  Private Sub OnGridToRadiusChanged(ByVal sender As Object, ByVal enabled As Boolean)
    'Toggle whether BendRadius follows automatic grid spacing only or manual radius value
    ViewManager.SetGridToRadiusMode(enabled)
    'Invalidate the canvas to show updated radius if vertices follow grid spacing
    CanvasControl1.RequestFullRedraw()
  End Sub

  Private Sub OnSnapToGridChanged(ByVal sender As Object, ByVal enabled As Boolean)
    'Toggle grid snapping for vertices
    ViewManager.EnableSnapToGrid = enabled
    'Invalidate the canvas
    CanvasControl1.RequestFullRedraw()
  End Sub

  Private Sub OnShowLineAnglesChanged(ByVal sender As Object, ByVal checked As Boolean)
    'Redraw canvas to show/hide angle measurement instantly
    CanvasControl1.RequestFullRedraw()
  End Sub


#End Region

End Class
