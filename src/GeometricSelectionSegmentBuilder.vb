''' <summary>
''' Static utility class that rebuilds geometric segment selection.
'''
''' This builder enforces a strict policy: segments can only be selected if
''' both endpoints are present in the GeometricSelectionState (selected or boundary).
''' The algorithm is idempotent and derives segment ownership from vertex state and shape
''' topology, not from stored segment references.
'''
''' This class is called after any operation that modifies geometric selection
''' state (vertex selection, deselection, or vertex transitions).
''' </summary>
Public Module GeometricSelectionSegmentBuilder

    ''' <summary>
    ''' Rebuilds segment selection for geometric selections. Clears all selected
    ''' segments, then selects every segment whose endpoints are both in the selection.
    ''' </summary>
    ''' <param name="selection">The geometric selection state to mutate</param>
    ''' <param name="model">The drawing model containing shapes and segment objects</param>
    ''' <remarks>
    ''' This method is idempotent: calling it multiple times with the same state
    ''' produces identical results.
    ''' </remarks>
    Friend Sub RebuildSegmentSelection(selection As GeometricSelectionState, model As DrawingModel)
        ' Clear all existing segment selections first.
        selection.ClearSegments()

        ' Build a combined HashSet for O(1) membership lookup.
        ' This includes both selected and boundary vertices.
        Dim allVerticesInSelection As New HashSet(Of Vertex)
        ' Boundary vertices count as endpoints just like selected ones. A segment from a selected
        ' vertex to a boundary vertex is therefore selected too.
        For Each v In selection.SelectedVertices
            allVerticesInSelection.Add(v)
        Next
        For Each v In selection.BoundaryVertices
            allVerticesInSelection.Add(v)
        Next

        ' Iterate through all segments in shapes
        ' and check if BOTH endpoints are in our selected vertices set.
        For Each shape In model.Shapes
            ' Every segment of every shape is tested, so the cost grows with the size of the
            ' model, not the size of the selection. The result depends only on the current vertex
            ' sets, which is why repeated calls give the same segment set.
            For Each segment In shape.Segments

                ' Check if both endpoints of this segment are in our selection.
                If ShouldSelectSegment(segment, selection, allVerticesInSelection) Then
                    selection.AddSegment(segment)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Determines whether a segment should be selected based on geometric rules.
    ''' A segment qualifies if BOTH its endpoints are present in the selection.
    ''' </summary>
    ''' <param name="segment">The segment to evaluate</param>
    ''' <param name="selection">The geometric selection state to check against</param>
    ''' <param name="allVerticesInSelection">Combined HashSet of selected and boundary vertices for O(1) lookup</param>
    ''' <returns>True if the segment should be selected; False otherwise</returns>
    ''' <remarks>
    ''' Segment ownership requires both endpoints to be in the vertex selection.
    ''' Segments touching boundary vertices are selected as well.
    ''' </remarks>
    Private Function ShouldSelectSegment(
        segment As Segment,
        selection As GeometricSelectionState,
        allVerticesInSelection As HashSet(Of Vertex)
    ) As Boolean

        ' Check if both segment endpoints are in the selection (selected OR boundary).
        ' Using O(1) HashSet lookup instead of O(N) ContainsVertex checks.
        Dim startOK = allVerticesInSelection.Contains(segment.StartVertex)
        ' A segment is selected only when both endpoints are in the combined set. One endpoint
        ' alone is not enough.
        Dim endOK = allVerticesInSelection.Contains(segment.EndVertex)

        ' Selection if both endpoints are selected.
        Return startOK AndAlso endOK
    End Function

    ''' <summary>
    ''' Updates segment selection after a vertex was deselected:
    ''' removes every selected segment that has the deselected vertex as an endpoint.
    ''' </summary>
    ''' <param name="deselectedVertex">The vertex that was just deselected</param>
    ''' <param name="selection">The geometric selection state to mutate</param>
    Friend Sub RebuildSegmentSelectionAfterDeselection(deselectedVertex As Vertex, selection As GeometricSelectionState)
        ' Find all segments that contain the deselected vertex and remove them from selection.
        ' This is correct because deselecting a vertex invalidates all segments connected to it.

        Dim segmentsToRemove As New List(Of Segment)

        ' Matches are collected first. SelectedSegments hands out the live set, so removing from
        ' it during this loop would break the enumeration.
        For Each segment In selection.SelectedSegments
            ' Comparison is by reference with Is, so a different vertex object at the same
            ' position does not match. Nothing is added here, so segments between other
            ' still-selected vertices stay as they are.
            If segment.StartVertex Is deselectedVertex OrElse segment.EndVertex Is deselectedVertex Then
                segmentsToRemove.Add(segment)
            End If
        Next

        ' Remove all identified segments from selection.
        For Each segment In segmentsToRemove
            selection.RemoveSegment(segment)
        Next
    End Sub

    ''' <summary>
    ''' Shared helper: finds the shared vertex between two segments (if adjacent).
    ''' </summary>
    ''' <param name="segment1">First segment</param>
    ''' <param name="segment2">Second segment</param>
    ''' <returns>The shared vertex if segments are adjacent, Nothing otherwise</returns>
    Private Function FindAdjacentSegmentVertex(segment1 As Segment, segment2 As Segment) As Vertex
        ' Check if segments share an endpoint
        If segment1.StartVertex Is segment2.StartVertex OrElse segment1.StartVertex Is segment2.EndVertex Then
            ' If the two segments share both endpoints, the start vertex of the first segment
            ' wins.
            Return segment1.StartVertex
        ElseIf segment1.EndVertex Is segment2.StartVertex OrElse segment1.EndVertex Is segment2.EndVertex Then
            Return segment1.EndVertex
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Shared helper: gets the opposite vertex of a segment relative to a given vertex.
    ''' </summary>
    ''' <param name="segment">The segment to query</param>
    ''' <param name="vertex">The reference vertex</param>
    ''' <returns>The other endpoint, or Nothing if vertex not on segment</returns>
    Private Function GetOppositeSegmentVertex(segment As Segment, vertex As Vertex) As Vertex
        ' Verify this vertex is one of the segment's endpoints
        If segment.StartVertex Is vertex Then Return segment.EndVertex
        If segment.EndVertex Is vertex Then Return segment.StartVertex
        ' Also reached when the vertex lies on neither end of the segment.
        Return Nothing
    End Function

End Module
