Imports LineBendDrawer.MessageCatalog.Message

''' <summary>
''' Builds and edits a GeometricSelectionState. Every change is followed by reclassifying vertices
''' and regenerating segments.
''' </summary>
Public Module GeometricSelectionBuilder
    ''' <summary>
    ''' Adds a vertex to the geometric selection state if not already present.
    ''' </summary>
    ''' <param name="vertex">The vertex to add.</param>
    ''' <param name="selectionState">The current geometric selection state.</param>
    ''' <param name="drawingModel">The drawing model for relationship tracking.</param>
    ''' <returns>True if the vertex was added, false otherwise.</returns>
    Public Function AddVertex(vertex As Vertex, selectionState As GeometricSelectionState, drawingModel As DrawingModel) As Boolean
        ' Validate input
        If vertex Is Nothing OrElse selectionState.ContainsVertex(vertex) Then
            Return False
        End If

        ' Add vertex to selection order
        selectionState.AddVertex(vertex)
        GeometricSelectionConnectionTracker.TrackVertexConnections(vertex, selectionState, drawingModel)
        ' This runs after the add and the tracking because whether a vertex is actionable depends
        ' on which of its neighbours are selected.
        TransformSelectionRelationships(selectionState, drawingModel)
        Return True
    End Function

    ''' <summary>
    ''' Removes a vertex from the geometric selection state.
    ''' </summary>
    Public Function RemoveVertex(vertex As Vertex, selectionState As GeometricSelectionState, drawingModel As DrawingModel) As Boolean
        Return RemoveVertexSelection(vertex, selectionState, drawingModel)
    End Function

    ''' <summary>
    ''' Builds a geometric selection state from a rectangular region.
    ''' </summary>
    ''' <param name="rect">The selection rectangle in world coordinates.</param>
    ''' <param name="drawingModel">The drawing model containing shapes and segments.</param>
    ''' <returns>A new GeometricSelectionState with selected vertices and segments.</returns>
    Public Function BuildFromRectangle(rect As RectangleF, drawingModel As DrawingModel) As GeometricSelectionState
        Dim selectionState As New GeometricSelectionState()
        Dim selectedVertices As New List(Of Vertex)()

        ' Iterate through shapes and segments to find intersects or containment
        For Each shape In drawingModel.Shapes
            For Each segment In shape.Segments
                ' A segment counts if either endpoint is inside the rectangle or the segment
                ' crosses it. Both endpoints are then taken, even one lying outside.
                If SegmentIntersectsOrInsideRectangle(segment, rect) Then
                    If Not selectedVertices.Contains(segment.StartVertex) Then
                        selectedVertices.Add(segment.StartVertex)
                    End If
                    If Not selectedVertices.Contains(segment.EndVertex) Then
                        selectedVertices.Add(segment.EndVertex)
                    End If
                End If
            Next
        Next

        ' --- Sort vertices by their parent shape and vertex index ---
        selectedVertices = selectedVertices.OrderBy(Function(v) drawingModel.FindShapesContaining(v).FirstOrDefault()?.GetHashCode()) _
                                  .ThenBy(Function(v) drawingModel.FindShapesContaining(v).FirstOrDefault()?.GetVertexIndex(v)) _
                                  .ToList()

        ' Now add the sorted vertices to the selection state
        For Each vertex In selectedVertices
            selectionState.AddVertex(vertex)
            GeometricSelectionConnectionTracker.TrackVertexConnections(vertex, selectionState, drawingModel)
        Next

        ' Finalize segments and classifications
        TransformSelectionRelationships(selectionState, drawingModel)

        Return selectionState
    End Function

    ''' <summary>
    ''' Removes a vertex and updates dependent state.
    ''' </summary>
    Private Function RemoveVertexSelection(vertex As Vertex, selectionState As GeometricSelectionState, drawingModel As DrawingModel) As Boolean
        If vertex Is Nothing OrElse Not selectionState.ContainsVertex(vertex) Then
            Return False
        End If

        ' Remove vertex and its segments
        selectionState.RemoveVertex(vertex)
        GeometricSelectionSegmentBuilder.RebuildSegmentSelectionAfterDeselection(vertex, selectionState)

        ' Find the largest connected group to preserve
        Dim largestGroup = FindLargestConnectedGroup(selectionState)

        ' Keep only vertices in the largest group
        selectionState.RetainVerticesInOrder(largestGroup)

        ' Keep only segments connecting vertices in the largest group
        RetainGroupRelationships(largestGroup, selectionState)

        ' Update segments and classifications
        TransformSelectionRelationships(selectionState, drawingModel)

        If selectionState.IsEmpty Then
            selectionState.ClearAllSelections()
        End If

        Return True
    End Function

    ''' <summary>
    ''' Updates selected segments and vertex classifications.
    ''' </summary>
    Private Sub TransformSelectionRelationships(selectionState As GeometricSelectionState, drawingModel As DrawingModel)
        GeometricSelectionClassifier.ClassifyVerticesByActionable(selectionState, drawingModel)
        GeometricSelectionSegmentBuilder.RebuildSegmentSelection(selectionState, drawingModel)
    End Sub

    ''' <summary>
    ''' Finds the largest connected group of vertices.
    ''' Explores from each unvisited vertex, guided by selected segments.
    ''' </summary>
    ''' <param name="selectionState">The selection state containing selected segments.</param>
    ''' <returns>The largest connected group of vertices.</returns>
    Private Function FindLargestConnectedGroup(selectionState As GeometricSelectionState) As HashSet(Of Vertex)
        Dim visited As New HashSet(Of Vertex)
        Dim largestGroup As New HashSet(Of Vertex)

        For Each vertex In selectionState.SelectionOrder
            If Not visited.Contains(vertex) Then
                Dim currentGroup = ExploreConnectedGroup(vertex, selectionState, visited)
                ' The strict comparison keeps the first group found on ties. An empty selection
                ' yields an empty group, and an unconnected vertex forms a group of one.
                If currentGroup.Count > largestGroup.Count Then
                    largestGroup = currentGroup
                End If
            End If
        Next
        Return largestGroup
    End Function

    ''' <summary>
    ''' Explores a connected group starting from a vertex using selected segments.
    ''' Marks vertices as visited and returns the group.
    ''' </summary>
    ''' <param name="startVertex">The vertex to start exploring from.</param>
    ''' <param name="selectionState">The selection state containing selected segments.</param>
    ''' <param name="visited">Set of visited vertices to track exploration.</param>
    ''' <returns>The connected group containing the start vertex.</returns>
    Private Function ExploreConnectedGroup(startVertex As Vertex, selectionState As GeometricSelectionState, visited As HashSet(Of Vertex)) As HashSet(Of Vertex)
        Dim group As New HashSet(Of Vertex)
        ' A queue makes the search breadth-first. Vertices are marked visited when they are
        ' enqueued, so each enters once, and each dequeue scans every selected segment.
        Dim stack As New Queue(Of Vertex)({startVertex})
        visited.Add(startVertex)

        While stack.Count > 0
            Dim current = stack.Dequeue()
            group.Add(current)

            ' Find neighbors via selected segments
            For Each segment In selectionState.SelectedSegments
                Dim neighbor As Vertex = Nothing
                If segment.StartVertex Is current Then
                    neighbor = segment.EndVertex
                End If
                If segment.EndVertex Is current Then
                    neighbor = segment.StartVertex
                End If

                If neighbor IsNot Nothing AndAlso Not visited.Contains(neighbor) Then
                    visited.Add(neighbor)
                    stack.Enqueue(neighbor)
                End If
            Next
        End While

        Return group
    End Function

    ''' <summary>
    ''' Removes all vertices not in the specified group, preserving selection order for those retained.
    ''' </summary>
    ''' <param name="group">The group of vertices to keep.</param>
    ''' <param name="selectionState">The selection state to update.</param>
    Private Sub RetainGroupRelationships(group As HashSet(Of Vertex), selectionState As GeometricSelectionState)
        ' The order and both vertex sets are trimmed to the same group so they stay consistent.
        selectionState._selectionOrder.RemoveAll(Function(v) Not group.Contains(v))
        selectionState._selectedVertices.RemoveWhere(Function(v) Not group.Contains(v))
        selectionState._boundaryVertices.RemoveWhere(Function(v) Not group.Contains(v))
    End Sub

    ''' <summary>
    ''' Tests if a segment intersects or is contained within a rectangle.
    ''' </summary>
    Private Function SegmentIntersectsOrInsideRectangle(segment As Segment, rect As RectangleF) As Boolean
        ' RectangleF.Contains excludes the right and bottom edges. The line test runs only when
        ' both endpoints are outside.
        Return rect.Contains(segment.StartVertex.Position) OrElse rect.Contains(segment.EndVertex.Position) OrElse
           GeometryIntersection.LineIntersectsRectangle(segment.StartVertex.Position, segment.EndVertex.Position, rect)
    End Function

End Module

Public Module GeometricSelectionClassifier
    ''' <summary>
    ''' Determines if a vertex is actionable (either ActionIn or ActionOut).
    ''' </summary>
    ''' <param name="v">The vertex to check.</param>
    ''' <param name="selectionState">The geometric selection state.</param>
    ''' <returns>True if the vertex is actionable, false otherwise.</returns>
    Private Function IsVertexActionable(v As Vertex, selectionState As GeometricSelectionState, drawingModel As DrawingModel) As Boolean
        For Each shape In drawingModel.Shapes
            For Each segment In shape.Segments
                Dim otherEndpoint As Vertex = Nothing
                If segment.StartVertex Is v Then
                    otherEndpoint = segment.EndVertex
                End If
                If segment.EndVertex Is v Then
                    otherEndpoint = segment.StartVertex
                End If
                ' If there is an other endpoint that is not selected, this vertex is actionable
                If otherEndpoint IsNot Nothing AndAlso Not selectionState.ContainsVertex(otherEndpoint) Then
                    Return True
                End If
            Next
        Next
        Return False
    End Function

    ''' <summary>
    ''' Categorizes vertices in the selection state as action or occupied vertices.
    ''' </summary>
    Friend Sub ClassifyVerticesByActionable(selectionState As GeometricSelectionState, drawingModel As DrawingModel)
        For Each v In selectionState.SelectionOrder
            If IsVertexActionable(v, selectionState, drawingModel) Then
                selectionState.MoveVertexToBoundary(v)
            Else
                selectionState.MoveVertexFromBoundaryToSelected(v)
            End If
        Next
    End Sub
End Module

''' <summary>
''' Tracks the connections of vertices in geometric selections.
''' </summary>
Public Module GeometricSelectionConnectionTracker

    ''' <summary>
    ''' Tracks a vertex and its immediate connected neighbors for defining selection relationships.
    ''' </summary>
    Friend Sub TrackVertexConnections(vertex As Vertex, selectionState As GeometricSelectionState, drawingModel As DrawingModel)
        ' The HashSet removes duplicate neighbours, and a vertex shared by several shapes gets the
        ' neighbours from all of them.
        Dim connectedNeighbors As New HashSet(Of Vertex)
        For Each shape In drawingModel.Shapes
            For Each segment In shape.Segments
                If segment.StartVertex Is vertex Then
                    connectedNeighbors.Add(segment.EndVertex)
                ElseIf segment.EndVertex Is vertex Then
                    connectedNeighbors.Add(segment.StartVertex)
                End If
            Next
        Next
        selectionState.StoreConnectionHistory(vertex, connectedNeighbors)
    End Sub

End Module
