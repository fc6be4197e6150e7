Imports Xunit

Namespace LineBendDrawer.Tests

    ''' <summary>
    ''' Core model rules, driven through the program's commands and managers. UndoManager and
    ''' SelectionManager are shared state, so these tests run in one collection.
    ''' </summary>
    <Collection("Program state")>
    Public Class ModelTests

        ''' <summary>
        ''' Radius defaults to 0; the vertex comes from the model's own factory rather than being
        ''' built directly.
        ''' </summary>
        Private Shared Function V(model As DrawingModel, x As Single, y As Single, Optional radius As Single = 0) As Vertex
            Return model.CreateVertex(New PointF(x, y), radius)
        End Function

        ''' <summary>Draws a line through the vertices the way the drawing tool does; closed ends on the first vertex.</summary>
        Private Shared Function Draw(model As DrawingModel, vertices As Vertex(), Optional closed As Boolean = False) As PolylineShape
            ' Every vertex and the final shape go through UndoManager, so each is an undo step and
            ' a later Undo reverts the most recent one.
            For Each vx In vertices
                UndoManager.RegisterAndExecute(New AddVertexToActiveLineCommand(model, vx))
            Next
            ' Passing the first vertex as the closing vertex closes the shape on it; Nothing
            ' leaves the shape open.
            UndoManager.RegisterAndExecute(New CreateShapeFromActiveLineCommand(model, If(closed, vertices(0), Nothing), True))
            Return model.Shapes.Last()
        End Function

        ''' <summary>
        ''' Positions are Single, so they are widened to Double and compared to three decimal
        ''' places.
        ''' </summary>
        Private Shared Sub AssertAt(vx As Vertex, x As Double, y As Double)
            Assert.Equal(x, CDbl(vx.Position.X), 3)
            Assert.Equal(y, CDbl(vx.Position.Y), 3)
        End Sub

        <Fact>
        Public Sub SharedVertexIsOneObjectInBothShapes()
            Dim model As New DrawingModel()
            Dim junction = V(model, 100, 0)
            Dim a = Draw(model, {V(model, 0, 0), junction})
            Dim b = Draw(model, {junction, V(model, 100, 100)})

            ' Passing the same junction object to both draws makes both shapes hold that one
            ' instance, not a copy.
            Assert.Same(a.Vertices(1), b.Vertices(0))
            Assert.Same(a.Vertices, a.VertexReferences)
            ' The junction appears once in the model's vertex list even though two shapes use it.
            Assert.Equal(1, model.Vertices.Where(Function(x) x Is junction).Count())
            junction.Position = New PointF(120, 0)
            ' Segments read their points from the shared vertex, so moving it moves b's first
            ' segment too.
            Assert.Equal(120.0F, b.Segments(0).StartPoint.X)
        End Sub

        <Fact>
        Public Sub FindShapesContainingAndReferenceCountFollowUndo()
            Dim model As New DrawingModel()
            Dim junction = V(model, 100, 0)
            Dim a = Draw(model, {V(model, 0, 0), junction})
            Dim b = Draw(model, {junction, V(model, 100, 100)})
            ' Shapes are returned in the order they were drawn, a then b.
            Assert.Equal({a, b}, model.FindShapesContaining(junction))
            Assert.Equal(2, model.GetVertexReferenceCount(junction))

            UndoManager.Undo() ' b is removed again
            Assert.Equal({a}, model.FindShapesContaining(junction))
            Assert.Equal(1, model.GetVertexReferenceCount(junction))
            ' The junction stays in the model after b is undone because a still refers to it.
            Assert.Contains(junction, model.Vertices)
        End Sub

        <Fact>
        Public Sub ClosingAddsTheClosingSegmentAndKeepsTheOthers()
            Dim model As New DrawingModel()
            Dim pts = {V(model, 0, 0), V(model, 100, 0), V(model, 100, 100)}
            Dim open = Draw(model, pts)
            Dim before = open.Segments.ToList()
            Assert.Equal(2, before.Count)

            ' Closing an open shape appends one segment from the last vertex back to the first and
            ' keeps the existing segment objects.
            open.IsClosed = True
            Assert.Equal(3, open.Segments.Count)
            Assert.Same(before(0), open.Segments(0))
            Assert.Same(before(1), open.Segments(1))
            Assert.Same(pts(2), open.Segments(2).StartVertex)
            Assert.Same(pts(0), open.Segments(2).EndVertex)

            Dim closed = Draw(model, {V(model, 0, 200), V(model, 100, 200), V(model, 100, 300)}, closed:=True)
            Assert.True(closed.IsClosed)
            Assert.Equal(3, closed.Segments.Count)
        End Sub

        <Theory>
        <InlineData(True, 150.0, 100.0)>
        <InlineData(False, 100.0, 100.0)>
        Public Sub SetLengthMovesTheEndOrTheWholeTail(isRigid As Boolean, tailX As Double, tailY As Double)
            Dim model As New DrawingModel()
            Dim pts = {V(model, 0, 0), V(model, 100, 0), V(model, 100, 100)}
            Dim shape = Draw(model, pts)
            Dim seg = shape.Segments(0)

            ' Length 100 → 150 pushes the end vertex to 150,0; when rigid, the rest of the tail
            ' moves by the same +50, so 100,100 → 150,100, and otherwise it stays at 100,100.
            UndoManager.RegisterAndExecute(New SetSegmentPropertyCommand(seg, SegmentPropertyToEdit.Length.ToString(), seg.Length, 150, isRigid, model))
            AssertAt(pts(1), 150, 0)
            AssertAt(pts(2), tailX, tailY)

            ' Undo puts every moved vertex back, including the tail moved in the rigid case.
            UndoManager.Undo()
            AssertAt(pts(1), 100, 0)
            AssertAt(pts(2), 100, 100)
        End Sub

        <Theory>
        <InlineData(True, -100.0, 100.0)>
        <InlineData(False, 100.0, 100.0)>
        Public Sub SetAngleTurnsTheEndOrTheWholeTail(isRigid As Boolean, tailX As Double, tailY As Double)
            Dim model As New DrawingModel()
            Dim pts = {V(model, 0, 0), V(model, 100, 0), V(model, 100, 100)}
            Dim seg = Draw(model, pts).Segments(0)

            ' Turning from 0° to 90° about the start 0,0 maps x,y to −y,x: 100,0 → 0,100, and when
            ' rigid the tail 100,100 → −100,100.
            UndoManager.RegisterAndExecute(New SetSegmentPropertyCommand(seg, SegmentPropertyToEdit.Angle.ToString(), seg.Angle, 90, isRigid, model))
            AssertAt(pts(1), 0, 100)
            AssertAt(pts(2), tailX, tailY)
            Assert.Equal(90.0, CDbl(seg.Angle), 3)
        End Sub

        <Fact>
        Public Sub BendHelpersAreCreatedAndRemovedByReconcile()
            Dim model As New DrawingModel()
            Dim corner = V(model, 100, 0, 20)
            Draw(model, {V(model, 0, 0), corner, V(model, 100, 100)})
            ' Helper vertices are the ones whose BendConnectionParent is the corner; the lambda
            ' re-queries the model on each call.
            Dim helpers = Function() model.Vertices.Where(Function(x) x.BendConnectionParent Is corner).Select(Function(x) x.BendConnectionType).ToList()
            ' A radius of 20 gives three helpers in order: tangent start, mid handle and tangent
            ' end.
            Assert.Equal(New BendConnectionType() {BendConnectionType.TangentStart, BendConnectionType.MidHandle, BendConnectionType.TangentEnd}, helpers().ToArray())

            ' Setting the radius to 0 removes all three helpers, and the Undo below brings all
            ' three back.
            UndoManager.RegisterAndExecute(New ChangeBendRadiusCommand(corner, 0, model))
            Assert.Empty(helpers())

            UndoManager.Undo()
            Assert.Equal(3, helpers().Count)
        End Sub

        <Fact>
        Public Sub AnchorsAreAddedFoundAndRemoved()
            Dim model As New DrawingModel()
            Dim parent = Draw(model, {V(model, 0, 0), V(model, 100, 0)})
            Dim b = Draw(model, {V(model, 0, 50), V(model, 100, 50)})
            Dim c = Draw(model, {V(model, 0, 90), V(model, 100, 90)})

            ' One command anchors both b and c to parent; children come back in the order given.
            UndoManager.RegisterAndExecute(New CreateAnchorsCommand(model, parent, New List(Of PolylineShape) From {b, c}))
            Assert.Equal({b, c}, model.FindChildrenOf(parent))
            Assert.Same(parent, model.FindParentOf(b))

            ' Removing b's anchor leaves c anchored, and Undo restores b's link to the same
            ' parent.
            UndoManager.RegisterAndExecute(New RemoveAnchorCommand(model, b))
            Assert.Null(model.FindParentOf(b))
            Assert.Equal({c}, model.FindChildrenOf(parent))

            UndoManager.Undo()
            Assert.Same(parent, model.FindParentOf(b))
        End Sub

        <Fact>
        Public Sub GroupsAreAddedFoundAndRemoved()
            Dim model As New DrawingModel()
            Dim a = Draw(model, {V(model, 0, 0), V(model, 100, 0)})
            Dim b = Draw(model, {V(model, 0, 50), V(model, 100, 50)})

            ' Grouping puts both shapes in one super group, found from either member.
            UndoManager.RegisterAndExecute(New CreateSuperGroupCommand(model, New List(Of PolylineShape) From {a, b}))
            Dim group = model.FindSuperGroupContainingShape(a)
            Assert.NotNull(group)
            Assert.Same(group, model.FindSuperGroupContainingShape(b))
            Assert.Equal({group}, model.SuperGroups)

            ' Ungrouping removes the group from the model, and Undo restores the same group
            ' object.
            UndoManager.RegisterAndExecute(New UngroupSuperGroupCommand(model, group))
            Assert.Null(model.FindSuperGroupContainingShape(a))
            Assert.Empty(model.SuperGroups)

            UndoManager.Undo()
            Assert.Same(group, model.FindSuperGroupContainingShape(b))
        End Sub

        <Fact>
        Public Sub HitTestFindsTheTopShapeAndFollowsMovedVertices()
            Dim model As New DrawingModel()
            ' Two identical lines from 0,0 to 100,0; the second one drawn is on top.
            Draw(model, {V(model, 0, 0), V(model, 100, 0)})
            Dim topEnd = V(model, 100, 0)
            Dim top = Draw(model, {V(model, 0, 0), topEnd})

            ' With tolerance 5, the point 50,1 hits both lines, and the top, last-drawn one wins.
            Assert.Same(top.Segments(0), HitTestManager.HitTestComponent(model, New PointF(50, 1), 5))

            ' Moving the top line's end to 100,200 makes it pass through 50,100, which the lower
            ' line does not; the hit there shows hit testing uses current vertex positions.
            topEnd.Position = New PointF(100, 200)
            Assert.Same(top.Segments(0), HitTestManager.HitTestComponent(model, New PointF(50, 100), 5))
        End Sub
    End Class

End Namespace
