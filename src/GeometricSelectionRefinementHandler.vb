''' <summary>
''' An IClickHandler implementation for the GeometricSelection interaction context.
''' It provides advanced selection behaviors for multi-selection, including toggling
''' vertex classifications and clearing the geometric selection area.
''' </summary>
Public Class GeometricSelectionRefinementHandler
    Implements IClickHandler

    Public Sub HandleLeftClick(form As Form1) Implements IClickHandler.HandleLeftClick
        ' With Alt held, the vertex under the mouse has its classification toggled. This happens
        ' only if the vertex is already part of the geometric selection. Otherwise the click does
        ' nothing.
        If (System.Windows.Forms.Control.ModifierKeys And System.Windows.Forms.Keys.Alt) = Keys.Alt Then
            Dim vertex = HitDetection.FindVertexForGeometricRefinement(form.DrawingModel)
            If vertex IsNot Nothing AndAlso SelectionManager.IsVertexInGeometricSelection(vertex) Then
                SelectionManager.ToggleGeometricVertexClassification(vertex)

                form.CanvasControl1.Panel.Invalidate()
            End If
        Else
            ' Without Alt, a click inside the selection bounds removes the most recently added
            ' vertex, stepping the selection back by one. Clicks outside the bounds are ignored.
            If IsMouseInsideGeometricSelection() Then
                Dim changed As Boolean = False
                Dim ancestorVertex As Vertex = SelectionManager.LastGeometricallySelectedVertex
                If ancestorVertex IsNot Nothing Then
                    changed = SelectionManager.RemoveVertexFromGeometricSelection(ancestorVertex, form.DrawingModel)
                End If

                ' The canvas is repainted only when the selection manager reports an actual
                ' change.
                If changed Then form.CanvasControl1.Panel.Invalidate()
            End If
        End If
    End Sub

    Public Sub HandleRightClick(form As Form1) Implements IClickHandler.HandleRightClick
        ' A right click outside the bounds, or with no geometric selection at all, clears the
        ' whole selection and refreshes the inspector. A right click inside grows the selection by
        ' one neighbouring vertex.
        If Not IsMouseInsideGeometricSelection() Then
            SelectionManager.ClearSelection(form)
            InspectorManager.RefreshInspector(form.InspectorControl)
            form.CanvasControl1.Panel.Invalidate()
        Else
            Dim changed As Boolean = False
            Dim ancestorVertex As Vertex = FindUniqueAncestorVertex(form)
            If ancestorVertex IsNot Nothing Then
                changed = SelectionManager.AddVertexToGeometricSelection(ancestorVertex, form.DrawingModel)
            End If

            If changed Then form.CanvasControl1.Panel.Invalidate()
        End If
    End Sub

    Private Function IsMouseInsideGeometricSelection() As Boolean
        ' This guard ensures CurrentGeometricSelection is read only when a geometric selection
        ' exists.
        If Not SelectionManager.HasGeometricSelection Then Return False
        Return SelectionManager.CurrentGeometricSelection.SelectionBounds.Contains(InteractionState.CurrentMouseWorldPosition)
    End Function

    Private Function FindUniqueAncestorVertex(form As Form1) As Vertex
        Dim geoState As GeometricSelectionState = SelectionManager.CurrentGeometricSelection
        If geoState Is Nothing Then Return Nothing

        ' Selected and boundary vertices both count as taken, so a candidate must lie outside both
        ' sets.
        Dim existingSelection = geoState.SelectedVertices.Union(geoState.BoundaryVertices).ToHashSet()
        ' SelectionOrder is walked newest first. Growth continues from the latest vertex and falls
        ' back to older ones only when their neighbours are all taken.
        For Each ancestorVertex In geoState.SelectionOrder.AsEnumerable().Reverse()
            Dim candidate = FindCandidateFromVertex(ancestorVertex, existingSelection, form.DrawingModel)
            If candidate IsNot Nothing Then Return candidate
        Next
        Return Nothing
    End Function

    Private Function FindCandidateFromVertex(ancestorVertex As Vertex, existingSelection As HashSet(Of Vertex), model As DrawingModel) As Vertex
        For Each shape In model.FindShapesContaining(ancestorVertex)
            Dim index As Integer = shape.GetVertexIndex(ancestorVertex)

            ' The following neighbour is tried before the preceding one. An ancestor at index 2 of
            ' a 5-vertex shape tries index 3, then index 1. At an endpoint, only the in-range side
            ' is tried.
            If index + 1 < shape.VertexCount Then
                Dim candidate As Vertex = shape.GetVertexAt(index + 1)
                If Not existingSelection.Contains(candidate) Then Return candidate
            End If

            If index - 1 >= 0 Then
                Dim candidate As Vertex = shape.GetVertexAt(index - 1)
                If Not existingSelection.Contains(candidate) Then Return candidate
            End If
        Next
        Return Nothing
    End Function
End Class
