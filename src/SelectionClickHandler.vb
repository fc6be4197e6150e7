Imports System.Drawing
Imports System.Linq

''' <summary>
''' On the selection tool, left clicks toggle shapes. Right clicks open the selection menu, the
''' creation menu (with Ctrl), or clear the selection.
''' </summary>
Public Class SelectionClickHandler
    Implements IClickHandler

    ''' <summary>
    ''' No toggle happens when the press may start a drag, so dragging a selected shape does not
    ''' also toggle it.
    ''' </summary>
    Public Sub HandleLeftClick(form As Form1) Implements IClickHandler.HandleLeftClick
        ' Only handle segment toggle if NOT starting a drag
        If InteractionState.PotentialDragTarget Is Nothing Then
            ' Check for segment selection toggle
            Dim zoomFactor As Single = ViewManager.GetZoomFactor()
            ' Five screen pixels converted to world units; at zoom 2 this is 2.5 units.
            Dim hitTolerance As Single = 5.0F / zoomFactor

            Dim shapeHit = HitTestManager.HitTestSegment(form.DrawingModel, InteractionState.CurrentMouseWorldPosition, hitTolerance)

            If shapeHit.IsValid Then
                SelectionManager.HandleSelectionToggleForShape(shapeHit.Segment.ParentShape, form.DrawingModel, form)
                InspectorManager.RefreshInspector(form.InspectorControl)
                form.CanvasControl1.Panel.Update()
            End If
        End If
    End Sub

    Public Sub HandleRightClick(form As Form1) Implements IClickHandler.HandleRightClick
        ' Check if right-click is on a selected shape
        Dim overallBounds = SelectionManager.GetOverallSelectionBounds()
        ' This tests the combined bounding rectangle, so a gap between selected shapes still
        ' counts as on the selection.
        If overallBounds.Contains(InteractionState.CurrentMouseWorldPosition) Then
            ' Find which shape within the selection was clicked to use for context
            Dim clickedShape = FindSelectedShapeUnderMouse(SelectionManager.AllSelectedShapes, InteractionState.CurrentMouseWorldPosition)
            Dim clickedVertex = FindClosestVertexWithinShape(clickedShape, InteractionState.CurrentMouseWorldPosition)

            ' Create and show a context menu for the selection
            Dim selectionContextMenu = ContextMenuDirector.CreateVertexContextMenu(form, clickedVertex, clickedShape)
            Dim mousePos = CanvasUI_Core.MouseCoordinateBridge.GetScreenMousePositionRelativeTo(form)
            selectionContextMenu.Show(mousePos)
        ElseIf (Control.ModifierKeys And Keys.Control) = Keys.Control Then
            ' Ctrl+right-click: show creation context menu
            ' This allows continuing to draw from anchors while keeping existing shapes selected
            CanvasMenuBuilder.CreateCanvasContextMenu(form).Show(Cursor.Position)
        Else
            ' Right-click on empty space or an unselected item.
            ' Clear the selection as a convenience.
            SelectionManager.ClearSelection(form)
            InspectorManager.RefreshInspector(form.InspectorControl)
            form.CanvasControl1.Panel.Update()
        End If
    End Sub

    Private Function FindClosestVertexWithinShape(shape As PolylineShape, worldPosition As PointF) As Vertex
        ' Returns Nothing for a missing or empty shape.
        If shape Is Nothing OrElse shape.Vertices.Count = 0 Then Return Nothing

        Return shape.Vertices.OrderBy(Function(v) GeometryUtils_Core.Distance(worldPosition, v.Position)).FirstOrDefault()
    End Function

    Private Function FindSelectedShapeUnderMouse(shapes As List(Of PolylineShape), worldPosition As PointF) As PolylineShape
        ' Find which of the selected shapes is closest to the mouse
        If shapes Is Nothing OrElse shapes.Count = 0 Then Return Nothing

        Return shapes.OrderBy(Function(shape)
                                  ' Find the closest vertex within the shape itself for the distance check
                                  Dim vertex = FindClosestVertexWithinShape(shape, worldPosition)
                                  ' Shapes without vertices sort last.
                                  If vertex Is Nothing Then Return Single.MaxValue
                                  Return GeometryUtils_Core.Distance(worldPosition, vertex.Position)
                              End Function).FirstOrDefault()
    End Function

End Class
