' Serves as the drawing surface's code-behind: repaint requests go through DirtyRegionTracker and
' become either a clipped partial invalidate or a full one, and painting is delegated to
' CanvasRenderer with optional debug overlays. Templates reach the drawing in two ways,
' click-to-place mode and drag-and-drop from a library, and both run a PlaceTemplateCommand
' through UndoManager. Mouse input is mostly forwarded to MouseEventManager, but MouseDown and
' MouseUp share _placedOnPress so that a placing click is not also handled as a normal click.
' SetMainForm must be called before painting or placing, because those paths read mainForm's
' model, toolbar and inspector.
Imports System.Drawing.Drawing2D

Partial Public Class CanvasControl

    Private mainForm As Form1
    ''' <summary>
    ''' Set to Placing only by EnterTemplatePlacementState and back to Inactive by
    ''' CancelPlacingTemplate, which also clears _templateToPlace.
    ''' </summary>
    Private _placementState As TemplatePlacementState = TemplatePlacementState.Inactive
    Private _templateToPlace As ShapeTemplate = Nothing
    ''' <summary>
    ''' True only between a MouseDown that placed a template and the next MouseUp, which resets it
    ''' whatever the outcome.
    ''' </summary>
    Private _placedOnPress As Boolean = False

    ''' <summary>
    ''' Set on DragEnter when the data holds a ShapeTemplate, and cleared on drop, leave, or
    ''' non-template data.
    ''' </summary>
    Private _draggedTemplatePreview As ShapeTemplate = Nothing

    Private _showDirtyRegionOverlay As Boolean = False
    ''' <summary>
    ''' Panel-client rectangle of the last partial invalidate; full invalidates reset it to Empty,
    ''' which suppresses the dirty-region overlay.
    ''' </summary>
    Private _lastInvalidatedRegion As Rectangle = Rectangle.Empty

    <ComponentModel.Browsable(False)>
    <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property DraggedTemplatePreview As ShapeTemplate
        Get
            Return _draggedTemplatePreview
        End Get
        Set(value As ShapeTemplate)
            _draggedTemplatePreview = value
        End Set
    End Property

    Friend ReadOnly Property Panel As BufferedPanel
        Get
            Return drawingPanel
        End Get
    End Property

    <ComponentModel.Browsable(False)>
    <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    <ComponentModel.DefaultValue(False)>
    Public Property ShowDirtyRegionOverlay As Boolean
        Get
            Return _showDirtyRegionOverlay
        End Get
        Set(value As Boolean)
            _showDirtyRegionOverlay = value
        End Set
    End Property

    Friend Sub SetMainForm(frm As Form1)
        Me.mainForm = frm
    End Sub

    ''' <summary>
    ''' Uses a partial invalidate only when tracking is enabled, a region is pending and no full
    ''' repaint was flagged; any other case, including a region clipped to nothing, falls through to
    ''' a full invalidate.
    ''' </summary>
    Public Sub RequestRedraw()
        ' Returning here leaves the tracker's pending region untouched, so it is still used by the
        ' next request made once the panel exists.
        If drawingPanel Is Nothing Then Return
        If DirtyRegionTracker.Enabled AndAlso DirtyRegionTracker.HasDirtyRegion AndAlso Not DirtyRegionTracker.NeedsFullInvalidate Then
            Dim screenRect = DirtyRegionTracker.GetDirtyRegionScreen()
            If Not screenRect.IsEmpty Then
                screenRect = ClampToPanelBounds(screenRect)
                If screenRect.Width > 0 AndAlso screenRect.Height > 0 Then
                    _lastInvalidatedRegion = screenRect
                    drawingPanel.Invalidate(screenRect)
                    ' The tracker is cleared after recording, so the next request only covers what
                    ' was marked after this one.
                    DirtyRegionTracker.RecordPartialInvalidate()
                    DirtyRegionTracker.Clear()
                    Return
                End If
            End If
        End If
        PerformFullInvalidate()
    End Sub

    Public Sub RequestFullRedraw()
        PerformFullInvalidate()
    End Sub

    ''' <summary>
    ''' Bounds are in world coordinates; GetDirtyRegionScreen converts the accumulated region to
    ''' screen space in RequestRedraw.
    ''' </summary>
    Public Sub InvalidateRegion(worldBounds As RectangleF)
        DirtyRegionTracker.MarkDirty(worldBounds)
        RequestRedraw()
    End Sub

    Public Sub InvalidateVertex(vertex As Vertex)
        If vertex Is Nothing Then Return
        DirtyRegionTracker.MarkVertexWithBendGeometryDirty(vertex, 15.0F)
        RequestRedraw()
    End Sub

    Public Sub InvalidateShape(shape As PolylineShape)
        If shape Is Nothing Then Return
        DirtyRegionTracker.MarkShapeDirty(shape)
        RequestRedraw()
    End Sub

    ''' <summary>
    ''' Clearing the tracker here discards any pending partial region, since the whole panel is
    ''' repainted anyway.
    ''' </summary>
    Private Sub PerformFullInvalidate()
        _lastInvalidatedRegion = Rectangle.Empty
        drawingPanel.Invalidate()
        DirtyRegionTracker.RecordFullInvalidate()
        DirtyRegionTracker.Clear()
    End Sub

    ''' <summary>
    ''' Example: rect (-10, 5, 30, 20) on an 800x600 panel clamps to (0, 5, 20, 20); a rect wholly
    ''' off-panel intersects to Empty and triggers a full redraw.
    ''' </summary>
    Private Function ClampToPanelBounds(screenRect As Rectangle) As Rectangle

        Dim panelBounds As New Rectangle(0, 0, drawingPanel.Width, drawingPanel.Height)
        Return Rectangle.Intersect(screenRect, panelBounds)
    End Function

    Public ReadOnly Property IsPlacingTemplate As Boolean
        Get
            Return _placementState = TemplatePlacementState.Placing
        End Get
    End Property

    Public ReadOnly Property CurrentTemplatePlacementState As TemplatePlacementState
        Get
            Return _placementState
        End Get
    End Property

    ''' <summary>
    ''' template must not be Nothing, because its Name is read for the message.
    ''' </summary>
    Friend Sub EnterTemplatePlacementState(template As ShapeTemplate)
        _placementState = TemplatePlacementState.Placing
        _templateToPlace = template

        drawingPanel.Cursor = Cursors.Cross
        DisplayMessage($"Click to place '{template.Name}'.", NotificationType.Info)
    End Sub

    Public Sub CancelPlacingTemplate()
        _placementState = TemplatePlacementState.Inactive
        _templateToPlace = Nothing
        drawingPanel.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Does nothing unless placement mode is active with a template; the name is captured first
    ''' because CancelPlacingTemplate clears _templateToPlace before the success message is shown.
    ''' </summary>
    Private Sub PlaceComponentAtMouse(clickPoint As Point)
        If _placementState = TemplatePlacementState.Placing AndAlso _templateToPlace IsNot Nothing Then
            Dim templateName = _templateToPlace.Name
            ' clickPoint is the MouseDown location in panel client coordinates.
            Dim worldPos = ViewManager.ScreenToWorld(clickPoint)

            Dim command As New PlaceTemplateCommand(mainForm.DrawingModel, _templateToPlace, worldPos)
            UndoManager.RegisterAndExecute(command)

            DrawingStateManager.UpdateDrawingMode()

            InspectorManager.RefreshInspector(mainForm.InspectorControl)

            CancelPlacingTemplate()
            RequestFullRedraw()
            DisplayMessage($"'{templateName}' placed.", NotificationType.Success)
        End If
    End Sub

    ''' <summary>
    ''' Only ShapeTemplate data is accepted; accepting it stores the preview and switches to
    ''' LibraryDragDrop mode.
    ''' </summary>
    Private Sub drawingPanel_DragEnter(sender As Object, e As DragEventArgs) Handles drawingPanel.DragEnter
        If e.Data.GetDataPresent(GetType(ShapeTemplate)) Then
            e.Effect = DragDropEffects.Copy
            DraggedTemplatePreview = CType(e.Data.GetData(GetType(ShapeTemplate)), ShapeTemplate)
            DrawingStateManager.SetMode(DrawingMode.LibraryDragDrop)
        Else
            e.Effect = DragDropEffects.None
            DraggedTemplatePreview = Nothing
        End If
    End Sub

    Private Sub drawingPanel_DragOver(sender As Object, e As DragEventArgs) Handles drawingPanel.DragOver
        ' Drag coordinates are screen-based, so they are converted to client and then world space
        ' to keep the shared mouse position current during the drag.
        InteractionState.CurrentMouseWorldPosition = ViewManager.ScreenToWorld(drawingPanel.PointToClient(New Point(e.X, e.Y)))
        If e.Data.GetDataPresent(GetType(ShapeTemplate)) Then
            e.Effect = DragDropEffects.Copy
        Else
            e.Effect = DragDropEffects.None
        End If
        ' A full redraw on every DragOver repaints the canvas at the new pointer position.
        RequestFullRedraw()
    End Sub

    ''' <summary>
    ''' Whether or not a template was dropped, the preview is cleared, the panel takes focus and the
    ''' mode becomes CtrlMove before ShapeManager.HandlePotentialDragStart runs.
    ''' </summary>
    Private Sub drawingPanel_DragDrop(sender As Object, e As DragEventArgs) Handles drawingPanel.DragDrop
        Dim droppedTemplate = CType(e.Data.GetData(GetType(ShapeTemplate)), ShapeTemplate)
        If droppedTemplate IsNot Nothing Then
            Dim dropTargetInfo = ViewManager.ScreenToWorld(drawingPanel.PointToClient(New Point(e.X, e.Y)))
            Dim command As New PlaceTemplateCommand(mainForm.DrawingModel, droppedTemplate, dropTargetInfo)
            UndoManager.RegisterAndExecute(command)

            InspectorManager.RefreshInspector(mainForm.InspectorControl)
            DisplayMessage($"Dropped template: '{droppedTemplate.Name}'", NotificationType.Success)
        End If

        DraggedTemplatePreview = Nothing

        drawingPanel.Focus()
        DrawingStateManager.SetMode(DrawingMode.CtrlMove)
        ShapeManager.HandlePotentialDragStart(mainForm)
        ' Pending window messages are pumped before the final redraw.
        Application.DoEvents()
        RequestFullRedraw()
    End Sub

    Private Sub drawingPanel_DragLeave(sender As Object, e As EventArgs) Handles drawingPanel.DragLeave
        DraggedTemplatePreview = Nothing
        RequestFullRedraw()
        ' Leaving the panel returns to NormalDraw, undoing the LibraryDragDrop mode set in
        ' DragEnter.
        DrawingStateManager.SetMode(DrawingMode.NormalDraw)
    End Sub

    ''' <summary>
    ''' Success is green, Failure red, Warning orange-red; Info and any other type gray. Stopping
    ''' then starting the timer gives each new message a full display interval.
    ''' </summary>
    Friend Sub DisplayMessage(message As String, type As NotificationType)
        lblNotification.Text = message
        lblNotification.Visible = True

        Select Case type
            Case NotificationType.Success : lblNotification.ForeColor = Color.Green
            Case NotificationType.Failure : lblNotification.ForeColor = Color.Red
            Case NotificationType.Warning : lblNotification.ForeColor = Color.OrangeRed
            Case Else : lblNotification.ForeColor = Color.DimGray
        End Select

        notificationTimer.Stop()
        notificationTimer.Start()
    End Sub

    Private Sub DrawingPanel_Paint(sender As Object, e As PaintEventArgs) Handles drawingPanel.Paint

        ' The designer gets a placeholder, so the code below, which reads mainForm, never runs at
        ' design time.
        If Me.DesignMode Then
            Using brush = New SolidBrush(Color.Gainsboro)
                Using font = New Font(FontNames.DefaultUI, 10)
                    e.Graphics.Clear(Color.White)
                    e.Graphics.FillRectangle(brush, Me.ClientRectangle)
                    e.Graphics.DrawString("CanvasControl", font, Brushes.DimGray, 10, 10)
                End Using
            End Using
            Return
        End If

        ' Measurement-label flags come straight from the toolbar checkboxes on each paint.
        Dim measurementVisibility = MeasurementVisibilityHelper.FromBooleans(
            mainForm.ToolbarControl1.chkShowLengths.Checked,
            mainForm.ToolbarControl1.ChkShowAngles.Checked,
            mainForm.ToolbarControl1.chkShowBendRadius.Checked,
            mainForm.ToolbarControl1.chkShowLineAngles.Checked
        )

        ' The third argument is True whenever the split container's first panel is expanded.
        CanvasRenderer.DrawCanvas(e.Graphics, mainForm, Not mainForm.mainSplitContainer.Panel1Collapsed, measurementVisibility)

        If ClosedShapeDebugOverlay.Enabled Then
            Dim currentZoom = ViewManager.GetZoomFactor()
            ClosedShapeDebugOverlay.DrawDebugOverlay(e.Graphics, currentZoom)
        End If

        ' Shown only after a partial invalidate, because full invalidates reset
        ' _lastInvalidatedRegion to Empty.
        If _showDirtyRegionOverlay AndAlso Not _lastInvalidatedRegion.IsEmpty Then
            DrawDirtyRegionOverlay(e.Graphics)
        End If

    End Sub

    ''' <summary>
    ''' The transform is reset because _lastInvalidatedRegion is in panel pixels, not world space;
    ''' the saved matrix is restored afterwards and then disposed.
    ''' </summary>
    Private Sub DrawDirtyRegionOverlay(g As Graphics)
        Dim prevTransform = g.Transform
        g.ResetTransform()

        Using fillBrush As New SolidBrush(Color.FromArgb(50, Color.Red))
            g.FillRectangle(fillBrush, _lastInvalidatedRegion)
        End Using

        Using borderPen As New Pen(Color.Red, 2)
            borderPen.DashStyle = DashStyle.Dash
            g.DrawRectangle(borderPen, _lastInvalidatedRegion)
        End Using

        ' For example, a 120 by 40 region is labeled "120x40" at its top-left corner.
        Dim widthText = $"{_lastInvalidatedRegion.Width}x{_lastInvalidatedRegion.Height}"

        Using font As New Font(FontNames.DefaultMono, 8)
            Dim textPos = New PointF(_lastInvalidatedRegion.Left + 2, _lastInvalidatedRegion.Top + 2)
            g.DrawString(widthText, font, Brushes.Red, textPos)
        End Using

        g.Transform = prevTransform
        prevTransform.Dispose()
    End Sub

    Private Sub drawingPanel_MouseDown(sender As Object, e As MouseEventArgs) Handles drawingPanel.MouseDown

        ' Capture potential dragging state before doing anything else
        If e.Button = MouseButtons.Left Then
            ' The hit test uses the world position last tracked by mouse movement, not e.Location;
            ' a hit starts a drag and skips placement and the normal MouseDown handler.
            Dim target = selectionpivot.HandleTest(InteractionState.CurrentMouseWorldPosition)
            If target IsNot Nothing Then
                InteractionState.PotentialDragTarget = target
                DragManager.InitializeDrag(mainForm)
                Return
            End If
        End If

        If _placementState = TemplatePlacementState.Placing AndAlso e.Button = MouseButtons.Left Then
            PlaceComponentAtMouse(e.Location)
            _placedOnPress = True
            Return

        ElseIf e.Button = MouseButtons.Left Then
            ' This uses the live cursor position rather than e.Location.
            Dim screenPt = drawingPanel.PointToClient(Cursor.Position)
            Dim worldPt = ViewManager.ScreenToWorld(screenPt)
            InteractionState.AccurateClickWorldPosition = worldPt ' Sets the location of the next shape to be dropped

        End If

        ' Reached for non-left buttons and for left presses that neither hit a pivot handle nor
        ' placed a template.
        MouseEventManager.Handle_DrawingPanel_MouseDown(mainForm, e)
    End Sub

    Private Sub drawingPanel_MouseUp(sender As Object, e As MouseEventArgs) Handles drawingPanel.MouseUp
        ' As a click, the release of a placing press would toggle off the copy just placed and selected.
        If Not _placedOnPress Then MouseEventManager.Handle_DrawingPanel_MouseUp(mainForm, e)
        ' Reset unconditionally, so only the single release after a placing press is suppressed.
        _placedOnPress = False
    End Sub

    Private Sub drawingPanel_MouseMove(sender As Object, e As MouseEventArgs) Handles drawingPanel.MouseMove
        MouseEventManager.Handle_DrawingPanel_MouseMove(mainForm, e)
    End Sub

    Private Sub drawingPanel_MouseWheel(sender As Object, e As MouseEventArgs) Handles drawingPanel.MouseWheel
        ' Forward the event to the helper function
        ViewManager.HandleMouseWheel(e, drawingPanel)
        ' Runs after every wheel event so that controls depending on zoom or pan are refreshed.
        mainForm.UpdateAllControlsOnZoomOrPan()
    End Sub

    ''' <summary>
    ''' Hides the notification after one interval; stopping the timer prevents further ticks until
    ''' DisplayMessage restarts it.
    ''' </summary>
    Private Sub notificationTimer_Tick(sender As Object, e As EventArgs) Handles notificationTimer.Tick
        lblNotification.Visible = False
        notificationTimer.Stop()
    End Sub

End Class
