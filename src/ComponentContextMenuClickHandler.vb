' Left clicks, only in the Inspector context, hit-test the component under the mouse and select it
' for the inspector panel. Right clicks open a vertex context menu for whatever is hovered. Both
' read the shared InteractionState for the current mouse world position and the hover target, and
' both work on the form's DrawingModel. A right click first resolves a vertex. It then needs a
' segment at that junction, marks that segment as the menu's reference component and repaints
' before showing the menu.
Imports System.Drawing

''' <summary>
''' An IClickHandler implementation for the Inspector interaction context. It selects a
''' single, topmost component for editing in the inspector panel.
''' </summary>
Public Class ComponentContextMenuClickHandler
    Implements IClickHandler

    Public Sub HandleLeftClick(form As Form1) Implements IClickHandler.HandleLeftClick
        If DrawingStateManager.CurrentContext = InteractionContext.Inspector Then
            Dim zoom As Single = ViewManager.GetZoomFactor()
            ' A fixed tolerance of 5 is divided by the zoom factor, so the clickable radius stays
            ' the same on screen. At zoom 2 it becomes 2.5 world units.
            Dim hitToleranceWorld As Single = 5.0F / zoom
            Dim hitComponent As Object = HitTestManager.HitTestComponent(form.DrawingModel, InteractionState.CurrentMouseWorldPosition, hitToleranceWorld)

            If hitComponent IsNot Nothing Then
                SelectionManager.SelectComponent(hitComponent, form.DrawingModel, form)
                InspectorManager.RefreshInspector(form.InspectorControl)
            End If
        End If
    End Sub

    Public Sub HandleRightClick(form As Form1) Implements IClickHandler.HandleRightClick
        Dim hoveredComponent As Object = InteractionState.HoveredComponent
        ' If nothing is hovered, no menu is shown.
        If hoveredComponent Is Nothing Then Return

        Dim vertexForMenu As Vertex
        If TypeOf hoveredComponent Is Vertex Then
            Dim vertex = DirectCast(hoveredComponent, Vertex)
            ' A bend connection vertex stands in for its parent, so the menu always acts on the
            ' parent vertex.
            vertexForMenu = If(vertex.IsBendConnection, vertex.BendConnectionParent, vertex)
        ElseIf TypeOf hoveredComponent Is Segment Then
            vertexForMenu = GetClosestVertexOnSegment(DirectCast(hoveredComponent, Segment), InteractionState.CurrentMouseWorldPosition)
        Else
            ' Hovered objects that are neither vertices nor segments get no menu.
            Return
        End If

        ' If no segment meets the resolved vertex near the mouse, nothing is shown.
        Dim segmentAtJunction = HitTestManager.FindClosestSegmentAtJunction(form.DrawingModel, vertexForMenu, InteractionState.CurrentMouseWorldPosition)
        If segmentAtJunction IsNot Nothing Then
            ' This is set before Invalidate so the repaint can draw the reference component
            ' highlighted.
            InteractionState.ContextMenuReferenceComponent = segmentAtJunction
            form.CanvasControl1.Panel.Invalidate()

            Dim parentShape As PolylineShape = segmentAtJunction.ParentShape
            Dim menu = ContextMenuDirector.CreateVertexContextMenu(form, vertexForMenu, parentShape)
            Dim locationOnScreen As Point = Helpers.ContextMenuPlacement.GetMenuScreenLocation(form)
            menu.Show(locationOnScreen)
        End If
    End Sub

    Private Function GetClosestVertexOnSegment(segment As Segment, mouseWorldPos As PointF) As Vertex
        If segment Is Nothing Then Return Nothing
        Dim distToStart = GeometryUtils_Core.Distance(mouseWorldPos, segment.StartVertex.Position)
        Dim distToEnd = GeometryUtils_Core.Distance(mouseWorldPos, segment.EndVertex.Position)
        ' Ties go to the start vertex. With distances of 3 and 3, StartVertex is returned.
        Return If(distToStart <= distToEnd, segment.StartVertex, segment.EndVertex)
    End Function
End Class
