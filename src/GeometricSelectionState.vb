''' <summary>
''' Holds the selected vertices, boundary vertices and selected segments in separate sets. It also
''' keeps the order in which vertices were first selected and, for each vertex, the connections
''' saved when it was deselected.
''' </summary>
Public Class GeometricSelectionState

    ' ============================================================================
    ' GEOMETRIC SELECTION STATE
    ' Manages the complete selection state of vertices and segments on the canvas.
    '
    ' Geometric Selection:
    ' - A vertex is either selected OR boundary; never both
    ' - A segment is selected only when both endpoints are selected or boundary
    '
    ' All mutations should flow through SelectionManager for centralized state management.
    ' ============================================================================

    Friend ReadOnly _selectedSegments As New HashSet(Of Segment)
    Friend ReadOnly _selectedVertices As New HashSet(Of Vertex)
    Friend ReadOnly _boundaryVertices As New HashSet(Of Vertex)
    Friend ReadOnly _connectionHistory As New Dictionary(Of Vertex, HashSet(Of Vertex))
    Friend ReadOnly _selectionOrder As New List(Of Vertex)

#Region "PUBLIC API: Queries (Read-Only Access)"

    Public ReadOnly Property SelectionBounds As RectangleF
        Get
            ' Union removes duplicates. An empty selection returns RectangleF.Empty instead of
            ' calling Min and Max on no elements, which would throw.
            Dim allVertices = Enumerable.Union(_selectedVertices, _boundaryVertices).ToList()
            If allVertices.Count = 0 Then Return RectangleF.Empty
            Dim minX = allVertices.Min(Function(v) v.Position.X)
            Dim maxX = allVertices.Max(Function(v) v.Position.X)
            Dim minY = allVertices.Min(Function(v) v.Position.Y)
            Dim maxY = allVertices.Max(Function(v) v.Position.Y)
            ' The margin is 15 screen pixels turned into world units, so it looks the same at
            ' every zoom. Example: vertices at (0,0) and (100,50) at zoom 1 give (-15,-15,130,80).
            ' At zoom 2 the margin is 7.5.
            Dim margin = 15.0F / ViewManager.GetZoomFactor()
            Return New RectangleF(minX - margin, minY - margin, maxX - minX + 2 * margin, maxY - minY + 2 * margin)
        End Get
    End Property

    Public ReadOnly Property SelectedSegments As IReadOnlyCollection(Of Segment)
        Get
            ' Returns the live set, not a copy. Callers see later changes and must not mutate
            ' selection while enumerating it.
            Return _selectedSegments
        End Get
    End Property

    Public ReadOnly Property SelectedVertices As IReadOnlyCollection(Of Vertex)
        Get
            Return _selectedVertices
        End Get
    End Property

    Public ReadOnly Property BoundaryVertices As IReadOnlyCollection(Of Vertex)
        Get
            Return _boundaryVertices
        End Get
    End Property

    Public ReadOnly Property SelectionOrder As IReadOnlyList(Of Vertex)
        Get
            ' AsReadOnly wraps the live list, so the view follows later changes.
            Return _selectionOrder.AsReadOnly()
        End Get
    End Property

    Public ReadOnly Property IsEmpty As Boolean
        Get
            ' Emptiness follows only the order list. A vertex moved to boundary stays in the
            ' order, so a selection made only of boundary vertices is not empty.
            Return _selectionOrder.Count = 0
        End Get
    End Property

    Public Function ContainsVertex(vertex As Vertex) As Boolean
        Return _selectedVertices.Contains(vertex) OrElse _boundaryVertices.Contains(vertex)
    End Function

    Public Function IsVertexSelected(vertex As Vertex) As Boolean
        Return _selectedVertices.Contains(vertex)
    End Function

    Public Function IsVertexBoundary(vertex As Vertex) As Boolean
        Return _boundaryVertices.Contains(vertex)
    End Function

    Public Function ContainsSegment(segment As Segment) As Boolean
        Return _selectedSegments.Contains(segment)
    End Function

    Public Function HasConnectionHistory(vertex As Vertex) As Boolean
        ' Check if this vertex has any stored connection history when it was deselected.
        Return _connectionHistory.ContainsKey(vertex)
    End Function

#End Region

#Region "FRIEND API: Mutations (Restricted to Selection Management)"

    Friend Sub AddVertex(vertex As Vertex)
        ' Add this vertex to selection and selection order.
        ' A vertex should only be selected if it is not already selected or a boundary.

        If Not ContainsVertex(vertex) Then
            ' The ContainsVertex guard keeps a boundary vertex from also becoming selected, so no
            ' vertex is in both sets. It also keeps the order list free of duplicates.
            _selectedVertices.Add(vertex)
            _selectionOrder.Add(vertex)
        End If
    End Sub

    Friend Sub RemoveVertex(vertex As Vertex)
        ' Remove this vertex from selection, boundary and selection order.
        ' Does nothing if the vertex is not currently present.

        _selectedVertices.Remove(vertex)
        ' Selected segments and connection history are left alone. Segments ending at this vertex
        ' stay selected until the segment selection is rebuilt.
        _boundaryVertices.Remove(vertex)
        ' List.Remove drops only the first match; the guard in AddVertex keeps at most one.
        _selectionOrder.Remove(vertex)
    End Sub

    Friend Sub MoveVertexToBoundary(vertex As Vertex)
        ' Move this vertex from the list of selected vertices to the list of boundary
        ' vertices if it is currently selected.
        ' Does nothing if the vertex is not currently selected.

        If _selectedVertices.Remove(vertex) Then
            ' The vertex keeps its place in the selection order, because only the two sets change.
            _boundaryVertices.Add(vertex)
        End If
    End Sub

    Friend Sub MoveVertexFromBoundaryToSelected(vertex As Vertex)
        ' Move this vertex from the list of boundary vertices to the list of selected
        ' vertices if it is currently a boundary vertex.
        ' Does nothing if the vertex is not a boundary vertex.

        If _boundaryVertices.Remove(vertex) Then
            _selectedVertices.Add(vertex)
        End If
    End Sub

    Friend Sub ToggleVertex(vertex As Vertex)
        ' If this vertex is currently selected, move it to boundary.
        ' If this vertex is currently a boundary vertex, move it to selection.

        If _selectedVertices.Contains(vertex) Then
            ' A vertex in neither set is left unchanged, so toggling never adds a new vertex.
            _selectedVertices.Remove(vertex)
            _boundaryVertices.Add(vertex)
        ElseIf _boundaryVertices.Contains(vertex) Then
            _boundaryVertices.Remove(vertex)
            _selectedVertices.Add(vertex)
        End If
    End Sub

    Friend Sub AddSegment(segment As Segment)
        ' Add this segment to selection.
        _selectedSegments.Add(segment)
    End Sub

    Friend Sub RemoveSegment(segment As Segment)
        ' Remove this segment from selection.
        _selectedSegments.Remove(segment)
    End Sub

    Friend Sub ClearSegments()
        ' Remove all segment selections.
        _selectedSegments.Clear()
    End Sub

    ''' <summary>
    ''' Replaces any earlier history for the vertex. The caller's set is stored by reference, so
    ''' changes the caller makes to it later show up here.
    ''' </summary>
    Friend Sub StoreConnectionHistory(vertex As Vertex, connectedVertices As HashSet(Of Vertex))
        ' Store the set of selected vertices that were connected to this vertex (via segments)
        ' when the vertex was deselected.
        ' This history is used when reselecting to restore connections based on currently selected vertices.
        _connectionHistory(vertex) = connectedVertices
    End Sub

    Friend Sub RetainVerticesInOrder(verticesToKeep As HashSet(Of Vertex))
        ' Keep only the given vertices in the tracked selection order.
        _selectionOrder.RemoveAll(Function(v) Not verticesToKeep.Contains(v))
    End Sub

    Friend Sub ClearAllSelections()
        ' Clear all selection state including vertices, segments, boundary, connection history, and order.
        _selectedSegments.Clear()
        _selectedVertices.Clear()
        _boundaryVertices.Clear()
        ' This is the only place connection history is cleared; RemoveVertex keeps it.
        _connectionHistory.Clear()
        _selectionOrder.Clear()
    End Sub

#End Region

#Region "DEBUG HELPERS"

    Public Sub DebugDumpState()
        ' Walk the selection order and query the state of each vertex
        ' for debugging purposes

        For i = 0 To _selectionOrder.Count - 1
            ' Reads state only and changes nothing.
            Dim vertex = _selectionOrder(i)
            If Not IsVertexSelected(vertex) Then
                IsVertexBoundary(vertex)
            End If
        Next
    End Sub

#End Region

End Class
