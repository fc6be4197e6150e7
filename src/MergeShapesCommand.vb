''' <summary>
''' An ICommand implementation that encapsulates the logic for stitching together a
''' group of selected PolylineShape objects and their connecting Vertex objects into a
''' single, new PolylineShape. This command is only executable if the selection of
''' shapes forms a valid, contiguous, unbranched line segment.
''' </summary>
Public Class MergeShapesCommand
    Implements LineBendDrawer.ICommand

#Region "Fields and Properties"

    Private ReadOnly _drawingModel As LineBendDrawer.DrawingModel
    Private ReadOnly _initialShapes As List(Of LineBendDrawer.PolylineShape)
    ''' <summary>
    ''' This is set once by the constructor's validation and never changes, so Execute and
    ''' UnExecute behave the same on every call.
    ''' </summary>
    Private _isExecutable As Boolean = False

    ' State stored for undo
    Private _originalShapes As List(Of LineBendDrawer.PolylineShape)
    Private _originalVertices As List(Of LineBendDrawer.Vertex)
    Private _resultingShape As LineBendDrawer.PolylineShape

    ''' <summary>
    ''' Indicates whether the selection passed validation and the merge can be performed.
    ''' </summary>
    Public ReadOnly Property WasExecutedSuccessfully As Boolean
        Get
            Return Me._isExecutable
        End Get
    End Property

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Initializes a new instance of the MergeShapesCommand.
    ''' </summary>
    ''' <param name="drawingModel">The authoritative DrawingModel.</param>
    ''' <param name="shapesToMerge">
    ''' The complete list of shapes to be merged, typically from the current selection.
    ''' </param>
    Public Sub New(drawingModel As LineBendDrawer.DrawingModel, shapesToMerge As List(Of LineBendDrawer.PolylineShape))
        Me._drawingModel = drawingModel
        ' The list is copied, so later changes to the caller's selection list do not alter
        ' what this command merges.
        Me._initialShapes = shapesToMerge.ToList()

        ' Pre-validate the operation during construction.
        ValidateMergeability()
    End Sub

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Executes the merge operation.
    ''' </summary>
    Public Sub Execute() Implements LineBendDrawer.ICommand.Execute
        ' When validation failed, both Execute and UnExecute do nothing, so an invalid merge
        ' can still be pushed and undone without effect.
        If Not Me._isExecutable Then Return

        ' Redo reuses the merged shape and the recorded joining vertices, so the chain walk
        ' runs only on the first Execute.
        If Me._resultingShape Is Nothing Then
            ' First execution: Perform the full calculation and creation.
            ' Store originals for a pure and correct undo.
            Me._originalShapes = Me._initialShapes.ToList()
            Me._originalVertices = New List(Of LineBendDrawer.Vertex)

            ' Identify a robust starting shape using endpoints with orange vertices as determinators.
            Dim startShape As LineBendDrawer.PolylineShape = Me._initialShapes.FirstOrDefault(
                Function(s) Helpers.ChainTopology.IsChainEndpoint(s.Vertices.First(), Me._initialShapes) OrElse Helpers.ChainTopology.IsChainEndpoint(s.Vertices.Last(), Me._initialShapes))

            ' A closed loop has no open end, because every end vertex is shared by two shapes,
            ' so any shape can start the walk.
            If startShape Is Nothing Then
                startShape = Me._initialShapes.First()
            End If

            Dim allPinkVertices As New List(Of LineBendDrawer.Vertex)
            Dim visitedShapes As New HashSet(Of LineBendDrawer.PolylineShape)

            Dim currentShape As LineBendDrawer.PolylineShape = startShape
            ' The walk starts from the open end so that it moves inward along the chain. In a
            ' loop, the last vertex is used instead.
            Dim currentVertex As LineBendDrawer.Vertex = If(Helpers.ChainTopology.IsChainEndpoint(currentShape.Vertices.First(), Me._initialShapes),
                                                            currentShape.Vertices.First(),
                                                            currentShape.Vertices.Last())

            ' Initialize with the first shape, ensuring correct vertex order.
            If currentVertex Is currentShape.Vertices.First() Then
                allPinkVertices.AddRange(currentShape.Vertices)
            Else
                ' The shape is reversed so its open end comes first and the vertex shared with
                ' the next shape comes last.
                allPinkVertices.AddRange(currentShape.Vertices.AsEnumerable().Reverse())
            End If
            visitedShapes.Add(currentShape)
            ' The far end of the shape just added is where the next shape must attach.
            currentVertex = allPinkVertices.Last()

            ' Traverse the shape chain.
            While visitedShapes.Count < Me._initialShapes.Count
                Dim nextShapeInfo As Tuple(Of LineBendDrawer.PolylineShape, LineBendDrawer.Vertex) = FindNextShapeInChain(currentVertex, visitedShapes)
                ' This stops the walk if no unvisited shape touches the current vertex.
                ' Without it, the loop would never end when the chain breaks.
                If nextShapeInfo Is Nothing Then Exit While

                Dim nextShape As LineBendDrawer.PolylineShape = nextShapeInfo.Item1
                Dim entryVertex As LineBendDrawer.Vertex = nextShapeInfo.Item2

                ' Each joining vertex is recorded so Execute can remove it from the model and
                ' UnExecute can add it back with AddExistingVertex.
                Me._originalVertices.Add(entryVertex) ' Store pink vertex for undo

                ' Add the vertices from the next shape.
                If nextShape.Vertices.First() Is entryVertex Then
                    ' Skip(1) drops the entry vertex, because it is already the last entry.
                    ' For example, A-B followed by B-C gives A,B,C and not A,B,B,C.
                    allPinkVertices.AddRange(nextShape.Vertices.Skip(1))
                Else
                    ' A shape entered at its last vertex is walked backward.
                    allPinkVertices.AddRange(nextShape.Vertices.AsEnumerable().Reverse().Skip(1))
                End If

                visitedShapes.Add(nextShape)
                currentVertex = allPinkVertices.Last()
            End While

            ' Create the "mold" for the merged shape.
            Me._resultingShape = New PolylineShape()
            Me._resultingShape.SetVertexReferences(allPinkVertices, False)
            ' This matches the validation rule that only Editable shapes can be merged, so the
            ' result can itself be merged again.
            Me._resultingShape.State = ShapeState.Editable
        End If

        ' --- Atomic Model Change ---
        ' Add the resulting shape to the model first.
        Me._drawingModel.AddShape(Me._resultingShape)

        ' Remove the original shapes.
        For Each shape In Me._originalShapes
            Me._drawingModel.RemoveShape(shape)
        Next

        ' Remove the original "pink" vertices.
        For Each vertex In Me._originalVertices
            Me._drawingModel.RemoveVertex(vertex)
        Next

        ' Select the newly created shape.
        LineBendDrawer.SelectionManager.ClearSelection(Nothing)
        ' Clearing the selection first leaves the merged shape as the only selection.
        LineBendDrawer.SelectionManager.ToggleIndividualShape(Me._resultingShape)

        ' Run global cleanup.
        LineBendDrawer.TopologyManager.ReconcileAllBendVertices(Me._drawingModel)
    End Sub

    ''' <summary>
    ''' Reverses the merge operation.
    ''' </summary>
    Public Sub UnExecute() Implements LineBendDrawer.ICommand.UnExecute
        If Not Me._isExecutable Then Return

        Me._drawingModel.RemoveShape(Me._resultingShape)

        For Each shape In Me._originalShapes
            Me._drawingModel.AddShape(shape)
        Next

        For Each vertex In Me._originalVertices
            Me._drawingModel.AddExistingVertex(vertex)
        Next

        ' Restore original selection.
        LineBendDrawer.SelectionManager.ClearSelection(Nothing)
        ' Every original shape is selected again. Any other selection that existed before the
        ' merge is not restored.
        For Each shape In Me._originalShapes
            LineBendDrawer.SelectionManager.ToggleIndividualShape(shape)
        Next

        LineBendDrawer.TopologyManager.ReconcileAllBendVertices(Me._drawingModel)
    End Sub

#End Region

#Region "Private Helpers"

    ''' <summary>
    ''' Performs a pre-condition check. Identifies shapes with orange (shared) vertices
    ''' to determine if they form a contiguous chain. The command is executable only
    ''' if the chain is unbranched.
    ''' Sets the private executable flag accordingly.
    ''' </summary>
    Private Sub ValidateMergeability()
        ' A merge is only possible with 2 or more shapes.
        If Me._initialShapes.Count < 2 Then
            ' A single shape or an empty list is rejected. This also guarantees that First()
            ' is safe in the walk and in the search below.
            Me._isExecutable = False
            Return
        End If

        ' All shapes in a merge operation must be in an editable state.
        If Me._initialShapes.Any(Function(s) s.State <> LineBendDrawer.ShapeState.Editable) Then
            Me._isExecutable = False
            Return
        End If

        ' Build a graph of connections between the shapes based on shared orange vertices.
        Dim adjacencyList As New Dictionary(Of LineBendDrawer.PolylineShape, List(Of LineBendDrawer.PolylineShape))
        For Each s In Me._initialShapes
            ' Every shape gets an entry, even without neighbours, so an isolated shape is
            ' counted as an end below.
            adjacencyList(s) = New List(Of LineBendDrawer.PolylineShape)()
        Next

        ' Find all connections between shapes.
        For i As Integer = 0 To Me._initialShapes.Count - 1
            ' Each unordered pair is checked once, and the link is recorded in both
            ' directions.
            For j As Integer = i + 1 To Me._initialShapes.Count - 1
                Dim shapeA As LineBendDrawer.PolylineShape = Me._initialShapes(i)
                Dim shapeB As LineBendDrawer.PolylineShape = Me._initialShapes(j)

                ' Connections must always be made by shared orange vertices.
                Dim aSharesFirstVertexWithB As Boolean = shapeA.Vertices.First() Is shapeB.Vertices.First()
                Dim aSharesFirstVertexWithLastOfB As Boolean = shapeA.Vertices.First() Is shapeB.Vertices.Last()
                Dim aSharesLastVertexWithFirstOfB As Boolean = shapeA.Vertices.Last() Is shapeB.Vertices.First()
                Dim aSharesLastVertexWithLastOfB As Boolean = shapeA.Vertices.Last() Is shapeB.Vertices.Last()

                ' Only end vertices connect shapes, so sharing an interior vertex does not
                ' link them. Two shapes sharing both ends are still linked only once.
                If aSharesFirstVertexWithB OrElse aSharesFirstVertexWithLastOfB OrElse aSharesLastVertexWithFirstOfB OrElse aSharesLastVertexWithLastOfB Then
                    adjacencyList(shapeA).Add(shapeB)
                    adjacencyList(shapeB).Add(shapeA)
                End If
            Next
        Next

        ' An end vertex shared by more than two shape ends is a branch point, even when every
        ' shape still has at most two neighbours.
        Dim endVertices As List(Of LineBendDrawer.Vertex) = Me._initialShapes.
            SelectMany(Function(s) {s.Vertices.First(), s.Vertices.Last()}).ToList()
        If endVertices.Any(Function(v) endVertices.Where(Function(o) o Is v).Count() > 2) Then
            Me._isExecutable = False
            Return
        End If

        ' A valid chain must have 0 or 2 "ends". 0 means it's a closed loop.
        Dim endPointCount As Integer = adjacencyList.Values.
            Where(Function(neighbors) neighbors.Count <= 1).
            Count()

        ' The condition is valid if it's a simple chain (2 ends) or a closed loop (0 ends).
        If Not adjacencyList.Values.All(Function(neighbors) neighbors.Count <= 2) OrElse (endPointCount <> 2 AndAlso endPointCount <> 0) Then
            Me._isExecutable = False
            Return
        End If

        ' Use a graph traversal (BFS) to visit every shape.
        Dim visitedShapes As New HashSet(Of LineBendDrawer.PolylineShape)
        Dim queue As New Queue(Of LineBendDrawer.PolylineShape)
        ' The degree checks alone would accept two separate loops, because both have 0 ends
        ' and all degrees are 2. The BFS catches that case.
        queue.Enqueue(Me._initialShapes.First())
        visitedShapes.Add(Me._initialShapes.First())

        While queue.Count > 0
            Dim currentShape As LineBendDrawer.PolylineShape = queue.Dequeue()
            For Each neighbor As LineBendDrawer.PolylineShape In adjacencyList(currentShape)
                If Not visitedShapes.Contains(neighbor) Then
                    visitedShapes.Add(neighbor)
                    queue.Enqueue(neighbor)
                End If
            Next
        End While

        ' If the traversal visited all shapes, the group is connected.
        If visitedShapes.Count <> Me._initialShapes.Count Then
            Me._isExecutable = False
            Return
        End If

        ' If we've passed all checks, the command is executable.
        Me._isExecutable = True
    End Sub

    ''' <summary>
    ''' Finds the next shape in a contiguous chain based on a shared orange vertex.
    ''' </summary>
    ''' <param name="currentVertex">The last pink vertex reached in the traversal.</param>
    ''' <param name="visitedShapes">Set of shapes already processed.</param>
    ''' <returns>A tuple containing the next shape and the entry vertex on that shape, or null if not found.</returns>
    Private Function FindNextShapeInChain(currentVertex As LineBendDrawer.Vertex, visitedShapes As HashSet(Of LineBendDrawer.PolylineShape)) As Tuple(Of LineBendDrawer.PolylineShape, LineBendDrawer.Vertex)
        ' Shapes are scanned in list order, and the first unvisited shape ending on the vertex
        ' wins. The returned vertex is the same object as currentVertex.
        For Each shape In Me._initialShapes
            If Not visitedShapes.Contains(shape) Then
                If shape.Vertices.First() Is currentVertex Then
                    Return Tuple.Create(shape, shape.Vertices.First())
                End If
                If shape.Vertices.Last() Is currentVertex Then
                    Return Tuple.Create(shape, shape.Vertices.Last())
                End If
            End If
        Next
        Return Nothing
    End Function

#End Region

End Class
