Public Module DragHandlerUtils
    

    ''' <summary>
    ''' Expands the vertices to move and predicts the positions of their connected tangents/handles.
    ''' </summary>
    Friend Function ExpandWithConnectedHandles(
        verticesToMove As IReadOnlyDictionary(Of Vertex, PointF),
        drawingModel As DrawingModel
    ) As Dictionary(Of Vertex, PointF)
        ' Copies the input so the caller's dictionary is never changed; predicted handle positions
        ' are added on top of this copy.
        Dim result = verticesToMove.ToDictionary(Function(kv) kv.Key, Function(kv) kv.Value) ' Start with the selected ones

        ' Find connected tangent handles to move along
        Dim connectedTangents As New HashSet(Of Vertex)(verticesToMove.Keys) ' Start with vertices being moved
        For Each movedVertex In verticesToMove.Keys
            For Each shape In drawingModel.FindShapesContaining(movedVertex)
                Dim vertexIndex = shape.GetVertexIndex(movedVertex)
                If vertexIndex <> -1 Then
                    ' Check previous neighbor
                    If vertexIndex > 0 Then
                        connectedTangents.Add(shape.GetVertexAt(vertexIndex - 1))
                    ElseIf shape.IsClosed AndAlso shape.VertexCount > 2 Then
                        ' Wrap-around applies only to closed shapes with more than two vertices.
                        ' With two, the wrapped neighbour is already the direct one.
                        connectedTangents.Add(shape.Vertices.Last()) ' Wrap around for closed shapes
                    End If
                    ' Check next neighbor
                    If vertexIndex < shape.VertexCount - 1 Then
                        connectedTangents.Add(shape.GetVertexAt(vertexIndex + 1))
                    ElseIf shape.IsClosed AndAlso shape.VertexCount > 2 Then
                        connectedTangents.Add(shape.Vertices.First()) ' Wrap around for closed shapes
                    End If
                End If
            Next
        Next

        ' Only calculate the final positions for bend handles and add them to the result
        For Each tangentVertex In connectedTangents
            If Not result.ContainsKey(tangentVertex) Then
                ' A neighbour that is not moved directly keeps its current position, so the
                ' preview sees a complete set of positions.
                result.Add(tangentVertex, tangentVertex.Position) ' Add baseline if not already being moved directly
            End If

            ' The preview is computed from the predicted positions in result, not the live ones.
            ' That is why every tangent vertex must be added to result first.
            Dim bendPoints = GeometryUtils_Connections.GetBendConnectionPoints_Preview(drawingModel, tangentVertex, result)
            If bendPoints.HasBend Then
                ' This vertex has a bend, update the predicted positions of its handles
                For Each proxy In drawingModel.Vertices.Where(Function(v) v.BendConnectionParent Is tangentVertex)
                    Select Case proxy.BendConnectionType
                        Case BendConnectionType.TangentStart
                            result(proxy) = bendPoints.StartTangent
                        Case BendConnectionType.MidHandle
                            result(proxy) = bendPoints.MidPoint
                        Case BendConnectionType.TangentEnd
                            result(proxy) = bendPoints.EndTangent
                    End Select
                Next
            End If
        Next
        Return result
    End Function
    Public Sub UpdateBendConnectionsForDrag(modifiedVertex As Vertex, drawingModel As DrawingModel)
        If modifiedVertex Is Nothing OrElse drawingModel Is Nothing Then Return

        ' We will update the shape's topology first via the manager, then update things that depend on it.
        ' This prevents a direct dependency between the two systems.

        Dim verticesToUpdate As New HashSet(Of Vertex)()
        verticesToUpdate.Add(modifiedVertex)

        ' Find the specific shape from the model to handle complexities like closed shapes
        Dim visited As New HashSet(Of PolylineShape)()
        For Each shape In drawingModel.FindShapesContaining(modifiedVertex)
            Dim idx = shape.GetVertexIndex(modifiedVertex)
            ' An index of -1 means the shape does not actually hold this vertex.
            If idx = -1 Then Continue For

            ' Use the master topology manager for closed shapes.
            If shape.IsClosed AndAlso shape.VertexCount >= 3 Then
                ' Each closed shape goes through the topology manager once, even if it is listed
                ' more than once.
                If Not visited.Contains(shape) Then
                    ClosedShapeGeometryManager.OnVertexModified(modifiedVertex, drawingModel)
                    visited.Add(shape)
                    ' Update bend connections of all vertices of the updated closed shape
                    For Each v In shape.Vertices : drawingModel.UpdateBendConnections(v) : Next
                End If
            Else
                ' For open shapes, we can still handle neighbor updates here.
                ' This part still affects vertex positions which is fine.
                If idx > 0 Then verticesToUpdate.Add(shape.GetVertexAt(idx - 1))
                If idx < shape.VertexCount - 1 Then verticesToUpdate.Add(shape.GetVertexAt(idx + 1))
            End If
        Next

        ' Reconcile any non-closed shapes that don't need special handling.
        If visited.Count = 0 OrElse verticesToUpdate.Count > 1 Then
            For Each v In verticesToUpdate : drawingModel.UpdateBendConnections(v) : Next
            TopologyManager.ReconcileAllBendVertices(drawingModel)
        End If

    End Sub
    Public Sub StoreVertexPositions(vertices As IEnumerable(Of Vertex), targetDictionary As Dictionary(Of Vertex, PointF))
        If vertices Is Nothing OrElse targetDictionary Is Nothing Then Return
        ' Clears first, so the dictionary holds only this call's vertices. For a duplicate vertex,
        ' the first entry wins.
        targetDictionary.Clear()
        For Each v In vertices
            If Not targetDictionary.ContainsKey(v) Then targetDictionary(v) = v.Position ' Store only if not already present
        Next
    End Sub

    ''' <summary> Restores vertex positions from a dictionary. </summary>
    Public Sub RestoreVertexPositions(storedPositions As Dictionary(Of Vertex, PointF))
        If storedPositions Is Nothing Then Return
        For Each kvp In storedPositions
            kvp.Key.Position = kvp.Value
        Next
    End Sub

    ''' <summary> Updates bend connections for a collection of vertices. </summary>
    Public Sub UpdateAllBendConnections(vertices As IEnumerable(Of Vertex), drawingModel As DrawingModel)
        If vertices Is Nothing OrElse drawingModel Is Nothing Then Return
        For Each v In vertices
            drawingModel.UpdateBendConnections(v)
        Next
    End Sub

    ''' <summary>
    ''' Checks measurement toolbar state to determine if full redraw might be needed.
    ''' </summary>
    Public Function AreMeasurementsLikelyVisible() As Boolean
        ' Looks up the open form by name. If it is not open, the result is False and no full
        ' invalidate is forced.
        Dim form = TryCast(Application.OpenForms(NameOf(Form1)), Form1)
        If form Is Nothing OrElse form.ToolbarControl1 Is Nothing Then Return False ' Cannot check

        Return form.ToolbarControl1.chkShowLengths.Checked OrElse
               form.ToolbarControl1.ChkShowAngles.Checked OrElse form.ToolbarControl1.chkShowBendRadius.Checked OrElse
               form.ToolbarControl1.chkShowMeasurements.Checked OrElse form.ToolbarControl1.chkShowLineAngles.Checked
    End Function

    ''' <summary> Forces full invalidation if measurements might be visible. </summary>
    Public Function ForceFullInvalidateIfMeasurementsVisible() As Boolean
        ' Returns whether a full invalidate was forced.
        If AreMeasurementsLikelyVisible() Then
            DirtyRegionTracker.ForceFullInvalidate()
            Return True
        End If
        Return False
    End Function

End Module
