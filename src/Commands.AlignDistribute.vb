' Aligns or evenly spaces the current selection through undoable commands. The two public subs
' check the selection size, build an AlignCommand or DistributeCommand, pass it to
' UndoManager.RegisterAndExecute and then invalidate the canvas panel so it repaints. Each command
' saves every affected vertex's position in a dictionary before moving anything, and UnExecute
' restores from that dictionary. Alignment moves each selected super group as one rigid unit
' alongside shapes that sit in no group. Distribution works on the selected shapes directly.
Imports c


Module AlignDistributeCommands

#Region "Alignment and Distribution Commands"

    Public Sub AlignSelection(mainForm As Form1, mode As String)
        If mainForm Is Nothing Then Return

        ' Get selected objects
        Dim selectedGroups = SelectionManager.AllSelectedSuperGroups.ToList()
        ' Only shapes outside every super group are kept, so a shape inside a selected group is
        ' moved once, through its group, and not a second time on its own.
        Dim looseShapes = SelectionManager.AllSelectedShapes.Where(Function(shp) mainForm.DrawingModel.FindSuperGroupContainingShape(shp) Is Nothing).ToList()

        ' A group counts as one item here, so one group plus one loose shape is enough to align.
        If selectedGroups.Count + looseShapes.Count < 2 Then
            mainForm.ShowNotification(fl.cqf(), NotificationType.Warning)
            Return
        End If

        UndoManager.RegisterAndExecute(New AlignCommand(selectedGroups, looseShapes, mode, mainForm.DrawingModel))
        mainForm.CanvasControl1.Panel.Invalidate()
    End Sub

    Public Sub DistributeSelection(mainForm As Form1, direction As String)
        If mainForm Is Nothing Then Return

        Dim selectedShapes = SelectionManager.AllSelectedShapes
        ' Spacing needs at least three shapes, because the first and last stay where they are and
        ' only the ones between have anything to move into.
        If selectedShapes.Count < 3 Then
            mainForm.ShowNotification(fl.cqg(), NotificationType.Warning)
            Return
        End If

        UndoManager.RegisterAndExecute(New DistributeCommand(selectedShapes, direction))
        mainForm.CanvasControl1.Panel.Invalidate()
    End Sub

    Public Class AlignCommand : Implements ICommand
        ''' <summary>
        ''' Wraps a super group so that all its member shapes move together by the same offset,
        ''' using the group's overall bounds.
        ''' </summary>
        Friend Class GroupItem
            Implements IAlignable

            Public Group As SuperGroup

            Public ReadOnly Property Bounds As RectangleF Implements IAlignable.Bounds
                Get
                    Return Group.Bounds
                End Get
            End Property

            Public Function GetVertices() As List(Of Vertex) Implements IAlignable.GetVertices
                ' Distinct means a vertex shared by two member shapes is returned once, so MoveBy
                ' shifts it by the offset once and not twice.
                Return Group.MemberShapes.SelectMany(Function(x) x.Vertices).Distinct().ToList()
            End Function

            Public Sub MoveBy(offset As PointF, model As DrawingModel) Implements IAlignable.MoveBy
                For Each vert In GetVertices()
                    vert.Position = New PointF(vert.Position.X + offset.X, vert.Position.Y + offset.Y)
                Next
            End Sub
        End Class

        Friend Class ShapeItem
            Implements IAlignable

            Public Shape As PolylineShape

            Public ReadOnly Property Bounds As RectangleF Implements IAlignable.Bounds
                Get
                    Return GeometryUtils_Core.CalculateVertexBounds(Shape.Vertices)
                End Get
            End Property

            Public Function GetVertices() As List(Of Vertex) Implements IAlignable.GetVertices
                Return Shape.Vertices.ToList()
            End Function

            Public Sub MoveBy(offset As PointF, model As DrawingModel) Implements IAlignable.MoveBy
                For Each vert In Shape.Vertices
                    vert.Position = New PointF(vert.Position.X + offset.X, vert.Position.Y + offset.Y)
                Next
            End Sub
        End Class

        Friend Interface IAlignable
            ReadOnly Property Bounds As RectangleF
            Sub MoveBy(offset As PointF, model As DrawingModel)
            Function GetVertices() As List(Of Vertex)
        End Interface

        ''' <summary>
        ''' Groups are added before loose shapes, but the order has no effect on the result because
        ''' every target is worked out from all bounds first.
        ''' </summary>
        Private _items As List(Of IAlignable)
        Private _mode As String
        Private _model As DrawingModel
        ''' <summary>
        ''' Holds each vertex's position from before Execute, and UnExecute restores from it.
        ''' </summary>
        Private _originalPositions As Dictionary(Of Vertex, PointF)

        Public Sub New(groups As List(Of SuperGroup), shapes As List(Of PolylineShape), mode As String, model As DrawingModel)
            _mode = mode
            _model = model
            _originalPositions = New Dictionary(Of Vertex, PointF)()

            _items = New List(Of IAlignable)()
            _items.AddRange(groups.Select(Function(grp) New GroupItem With {.Group = grp}))
            _items.AddRange(shapes.Select(Function(shp) New ShapeItem With {.Shape = shp}))
        End Sub

        Public Sub Execute() Implements ICommand.Execute
            ' Store original vertex positions for undo functionality
            DragHandlerUtils.StoreVertexPositions(_items.SelectMany(Function(item) item.GetVertices()).Distinct(), _originalPositions)

            If _items.Count < 2 Then
                Return
            End If

            ' Bounds are taken once, before any item moves, so the target is based on the layout
            ' as it was.
            Dim boundsList = _items.Select(Function(item) item.Bounds).ToList()

            Dim targetX As Single = 0.0
            Dim targetY As Single = 0.0

            ' A mode that matches no case leaves both targets and offsets at zero, so nothing
            ' moves.
            Select Case _mode.ToLower()
                Case fl.cxo()
                    targetX = boundsList.Min(Function(r) r.Left)
                Case fl.cxp()
                    Dim minLeft = boundsList.Min(Function(r) r.Left)
                    Dim maxRight = boundsList.Max(Function(r) r.Right)
                    ' The target is the midpoint of the combined span. For example, with lefts 0
                    ' and 100 and rights 50 and 200, targetX = 0 + (200 − 0) / 2 = 100.
                    targetX = minLeft + (maxRight - boundsList.Min(Function(r) r.Left)) / 2
                Case fl.cxq()
                    targetX = boundsList.Max(Function(r) r.Right)
                Case fl.cxr()
                    targetY = boundsList.Min(Function(r) r.Top)
                Case fl.cxs()
                    Dim minTop = boundsList.Min(Function(r) r.Top)
                    Dim maxBottom = boundsList.Max(Function(r) r.Bottom)
                    targetY = minTop + (maxBottom - boundsList.Min(Function(r) r.Top)) / 2
                Case fl.cxt()
                    targetY = boundsList.Max(Function(r) r.Bottom)
            End Select


            For Each entry In _items
                Dim entryBounds = entry.Bounds
                Dim offsetX As Single = 0.0
                Dim offsetY As Single = 0.0

                Select Case _mode.ToLower()
                    Case fl.cxo()
                        offsetX = targetX - entryBounds.Left
                    Case fl.cxp()
                        ' Each item's centre is moved onto the target. Continuing the example, an
                        ' item spanning 0 to 50 has its centre at 25 and is shifted by +75, while
                        ' one spanning 100 to 200 has its centre at 150 and is shifted by −50.
                        offsetX = targetX - (entryBounds.Left + entryBounds.Width / 2)
                    Case fl.cxq()
                        offsetX = targetX - entryBounds.Right
                    Case fl.cxr()
                        offsetY = targetY - entryBounds.Top
                    Case fl.cxs()
                        offsetY = targetY - (entryBounds.Top + entryBounds.Height / 2)
                    Case fl.cxt()
                        offsetY = targetY - entryBounds.Bottom
                End Select

                ' Only one axis gets a non-zero offset for any given mode, so items keep their
                ' position on the other axis.
                entry.MoveBy(New PointF(offsetX, offsetY), _model)
            Next

            ' The stored keys are exactly the vertices that were moved, so only bends connected to
            ' those vertices are recalculated.
            DragHandlerUtils.UpdateAllBendConnections(_originalPositions.Keys, _model)
        End Sub

        Public Sub UnExecute() Implements ICommand.UnExecute
            ' Restore original vertex positions and update connected BendShapes
            DragHandlerUtils.RestoreVertexPositions(_originalPositions)

            ' After restoring vertex positions, update all connected BendShapes
            DragHandlerUtils.UpdateAllBendConnections(_originalPositions.Keys, _model)
        End Sub
    End Class

    Public Class DistributeCommand : Implements ICommand
        Private _shapes As List(Of PolylineShape)
        Private _direction As String
        Private _originalPositions As Dictionary(Of Vertex, PointF)

        Friend Class ShapeBounds
            Public Property Shape As PolylineShape
            Public Property Bounds As RectangleF
        End Class

        Public Sub New(shapes As List(Of PolylineShape), direction As String)
            ' The list is copied, so later changes to the selection collection do not alter what
            ' this command moves or undoes.
            _shapes = shapes.ToList()
            _direction = direction
            _originalPositions = New Dictionary(Of Vertex, PointF)()
        End Sub

        Public Sub Execute() Implements ICommand.Execute
            DragHandlerUtils.StoreVertexPositions(_shapes.SelectMany(Function(shp) shp.Vertices).Distinct(), _originalPositions)

            ' Each shape's bounds are stored here, before any shape moves. The distribution
            ' methods then read these stored values and do not recompute them from vertices that
            ' have already shifted.
            Dim items = _shapes.Select(Function(shp) New ShapeBounds With {.Shape = shp, .Bounds = GeometryUtils_Core.CalculateVertexBounds(shp.Vertices)}).ToList()

            ' Any direction other than the value from fl.cxu() falls through to vertical spacing.
            ' Sorting by leading edge sets the order in which shapes are placed.
            If _direction = fl.cxu() Then
                items = items.OrderBy(Function(sb) sb.Bounds.Left).ToList()
                DistributeHorizontally(items)
            Else
                items = items.OrderBy(Function(sb) sb.Bounds.Top).ToList()
                DistributeVertically(items)
            End If
        End Sub

        Public Sub UnExecute() Implements ICommand.UnExecute
            DragHandlerUtils.RestoreVertexPositions(_originalPositions)
        End Sub

        Private Sub DistributeHorizontally(items As List(Of ShapeBounds))
            If items.Count <= 1 Then Return
            Dim firstBounds = items.First().Bounds
            Dim lastBounds = items.Last().Bounds
            ' The first shape's leading edge and the last shape's trailing edge set the span.
            ' Whatever is left after subtracting all widths is split evenly between the shapes.
            ' For example, widths 10, 20 and 10 with lefts 0, 15 and 90 give a span of 100, a
            ' total width of 40 and a gap of (100 − 40) / 2 = 30.
            Dim totalSpan = lastBounds.Right - firstBounds.Left
            Dim totalSize = items.Sum(Function(sb) sb.Bounds.Width)
            Dim gap = (totalSpan - totalSize) / (items.Count - 1)
            Dim nextPos = firstBounds.Left
            For index As Integer = 0 To items.Count - 1
                Dim current = items(index)
                ' The first shape never moves. In the example, the second shape is moved from 15
                ' to 40 (delta 25), and the third gets nextPos 40 + 20 + 30 = 90, which is its
                ' current left, so its delta is 0.
                If index > 0 Then
                    Dim delta = nextPos - current.Bounds.Left
                    For Each vert In current.Shape.Vertices
                        vert.Position = New PointF(vert.Position.X + delta, vert.Position.Y)
                    Next
                End If
                ' The stored width is used, which is still correct after the move because a shift
                ' along X does not change a shape's width.
                nextPos += current.Bounds.Width + gap
            Next
        End Sub

        Private Sub DistributeVertically(items As List(Of ShapeBounds))
            If items.Count <= 1 Then Return
            Dim firstBounds = items.First().Bounds
            Dim lastBounds = items.Last().Bounds
            Dim totalSpan = lastBounds.Bottom - firstBounds.Top
            Dim totalSize = items.Sum(Function(sb) sb.Bounds.Height)
            ' This mirrors the horizontal case on the Y axis. Shapes that overlap can give a
            ' negative gap, which pulls the shapes closer together while keeping the first top and
            ' the last bottom fixed.
            Dim gap = (totalSpan - totalSize) / (items.Count - 1)
            Dim nextPos = firstBounds.Top
            For index As Integer = 0 To items.Count - 1
                Dim current = items(index)
                If index > 0 Then
                    Dim delta = nextPos - current.Bounds.Top
                    For Each vert In current.Shape.Vertices
                        vert.Position = New PointF(vert.Position.X, vert.Position.Y + delta)
                    Next
                End If
                nextPos += current.Bounds.Height + gap
            Next
        End Sub
    End Class

#End Region
End Module
