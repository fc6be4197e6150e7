' Builds the tree of rows shown in an inspector DataGridView for a drawing model and keeps it in
' step with the grid. The tree holds super groups with their member shapes, ungrouped shapes, and
' a preview shape while drawing; each shape row has segment and vertex child rows. RefreshGrid
' rebuilds the full tree in _sourceRowData, flattens it into _displayedRowData, and binds that
' flat list to the grid. Only the children of expanded rows go into the flat list. Rows are
' recreated on every refresh, so expansion is carried over in a dictionary keyed by each row's
' target object. The click and paint handlers index _displayedRowData by grid row index, so they
' depend on the last refresh having bound that same list.
Imports System.ComponentModel

Public Module InspectorGridManager

    ''' <summary>
    ''' Holds geometry per shape so that a shape's segment and vertex wrappers share one
    ''' calculation. It is cleared at the start of every refresh and in-place update, so geometry
    ''' from before an edit is never reused.
    ''' </summary>
    Private _geometryCache As New Dictionary(Of PolylineShape, GeometryCalculator.ShapeGeometryCache)()

    ''' <summary>
    ''' Holds only top-level rows (preview, groups, ungrouped shapes). Deeper rows are reachable
    ''' through each row's Children list.
    ''' </summary>
    Private _sourceRowData As New List(Of InspectorRow)()

    ''' <summary>
    ''' Holds the flattened list actually bound to the grid. Its order matches the grid's row order,
    ''' which lets e.RowIndex index it directly.
    ''' </summary>
    Private _displayedRowData As New List(Of InspectorRow)()


    ''' <summary>
    ''' Returns the cached geometry for the shape, or computes it through GeometryCalculator and
    ''' stores it on first request.
    ''' </summary>
    Private Function GetGeometryCache(shape As PolylineShape) As GeometryCalculator.ShapeGeometryCache
        If _geometryCache.ContainsKey(shape) Then
            Return _geometryCache(shape)
        End If

        Dim cache As GeometryCalculator.ShapeGeometryCache = GeometryCalculator.CalculateShapeGeometry(shape)
        _geometryCache(shape) = cache
        Return cache
    End Function

    ''' <summary>
    ''' It loads data from the bound wrapper into each visual row.
    ''' </summary>
    ''' <param name="rowsToUpdate">The list of visual rows to be updated.</param>

    Public Sub UpdateRowDataInPlace(rowsToUpdate As List(Of InspectorRow))
        ' Only field values are refreshed here. Rows are neither added nor removed, so segments or
        ' vertices created or deleted since the last RefreshGrid do not appear until the next full
        ' refresh.
        _geometryCache.Clear()

        For Each row In rowsToUpdate
            If row.Wrapper IsNot Nothing Then
                PopulateRowData(row)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Only expanded rows are recorded, keyed by their target object. The top-level rows in
    ''' _sourceRowData and their children are scanned, so a group's member shapes keep their state.
    ''' </summary>
    Public Function GetCurrentExpandedState() As Dictionary(Of Object, Boolean)
        Dim expandedMap As New Dictionary(Of Object, Boolean)()

        ' Scans two levels: top-level rows and their direct children, which covers group members
        ' at level 1. Collapsed rows are left out of the map, and the row builders read a missing
        ' key as collapsed.
        For Each row In _sourceRowData.Concat(_sourceRowData.SelectMany(Function(r) r.Children))
            If row.IsExpanded Then
                expandedMap(row.TargetObject) = True
            End If
        Next

        Return expandedMap
    End Function


    ''' <summary>
    ''' Nothing is rebuilt when the grid or model is missing. Otherwise the order is: clear the
    ''' geometry cache, capture expansion state, rebuild the tree, flatten it, then bind.
    ''' </summary>
    Public Sub RefreshGrid(grid As DataGridView, drawingModel As DrawingModel, Optional expandedStateOverride As Dictionary(Of Object, Boolean) = Nothing, Optional currentMousePos As PointF? = Nothing)
        If grid Is Nothing OrElse drawingModel Is Nothing Then
            Return
        End If

        _geometryCache.Clear()

        Dim stateToUse As Dictionary(Of Object, Boolean)
        If expandedStateOverride IsNot Nothing Then
            stateToUse = expandedStateOverride
        Else
            ' This must run before GenerateSourceRowData clears _sourceRowData. If it ran after,
            ' the map would be empty and every row would reappear collapsed.
            stateToUse = GetCurrentExpandedState()
        End If

        GenerateSourceRowData(drawingModel, stateToUse, currentMousePos)
        GenerateDisplayedFromSourceRowData()

        ' Bind data to DataGridView
        Dim bindingSource = TryCast(grid.DataSource, BindingSource)
        ' The flat list is bound only when the grid's DataSource is a BindingSource. Without one,
        ' the lists are rebuilt but the grid's rows need not match _displayedRowData.
        If bindingSource IsNot Nothing Then
            bindingSource.DataSource = _displayedRowData
            ' Passing False signals that the list contents changed but the row type's properties
            ' did not.
            bindingSource.ResetBindings(False)
        End If

        ' Column order and widths are applied after binding, so they also cover any columns the
        ' binding produced from the row type.
        SetColumnPositions(grid)
    End Sub


    Public Sub HandleCellClick(grid As DataGridView, e As DataGridViewCellEventArgs)
        ' Reacts only to clicks on data rows (a negative RowIndex is the header) in the Type
        ' column, which is where the expander glyph is painted.
        If e.RowIndex >= 0 AndAlso grid.Columns.Contains(ColumnNames.Type) AndAlso e.ColumnIndex = grid.Columns(ColumnNames.Type).Index Then
            Dim clickedRow As InspectorRow = _displayedRowData(e.RowIndex)
            If clickedRow.Children.Count > 0 Then
                ' Switch the expansion state
                clickedRow.IsExpanded = Not clickedRow.IsExpanded

                ' The snapshot is taken after the toggle, so it already holds the new state.
                ' Collapsing a row removes its target from the map, which rebuilds it collapsed.
                Dim currentDimensionState = GetCurrentExpandedState()

                ' The grid must be hosted on a Form1, because the cast throws for any other form.
                ' The model is read from that form.
                Dim form As Form1 = CType(grid.FindForm(), Form1)
                RefreshGrid(grid, form.DrawingModel, currentDimensionState)
            End If
        End If
    End Sub


    ''' <summary>
    ''' Paints the Type column itself, indenting 20 pixels per level. For example, a level 2 row in
    ''' the 50 pixel Type column set by SetColumnPositions gets a 40 pixel indent, which leaves 10
    ''' pixels for the glyph.
    ''' </summary>
    Public Sub HandleCellPainting(grid As DataGridView, e As DataGridViewCellPaintingEventArgs)
        If e.RowIndex >= 0 AndAlso grid.Columns.Contains(ColumnNames.Type) AndAlso e.ColumnIndex = grid.Columns(ColumnNames.Type).Index Then
            e.PaintBackground(e.CellBounds, True)

            Dim row As InspectorRow = _displayedRowData(e.RowIndex)

            Dim indentPixels As Integer = row.Level * 20
            Dim textArea = New Rectangle(e.CellBounds.Left + indentPixels, e.CellBounds.Top, e.CellBounds.Width - indentPixels, e.CellBounds.Height)

            ' The cell shows the row's expander glyph, not its Type value.
            TextRenderer.DrawText(e.Graphics, row.Expander, e.CellStyle.Font, textArea, e.CellStyle.ForeColor, TextFormatFlags.Left Or TextFormatFlags.VerticalCenter)

            ' Marking the event handled stops the grid's default painting, so the cell value is
            ' not drawn over the glyph.
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Top-level rows are added in this order: the drawing preview first, then each super group
    ''' with its members, then shapes not in any group.
    ''' </summary>
    Private Sub GenerateSourceRowData(drawingModel As DrawingModel, Optional expandedStates As Dictionary(Of Object, Boolean) = Nothing, Optional currentMousePos As PointF? = Nothing)
        _sourceRowData.Clear()

        ' A preview row exists only while drawing and only once at least one vertex has been
        ' placed.
        If InteractionState.Phase = InteractionPhase.Drawing AndAlso drawingModel.ActiveVertices.Any() Then
            ' A copy is used so that adding the mouse vertex leaves the model's active vertex list
            ' unchanged.
            Dim potentialVertices As New List(Of Vertex)(drawingModel.ActiveVertices)
            If currentMousePos.HasValue Then

                ' The extra vertex at the mouse position takes the radius currently set on the
                ' toolbar of the open Form1.
                Dim f1 = CType(Application.OpenForms(FormNames.Form1), Form1)
                Dim radiusValue As Single = CSng(f1.ToolbarControl1.RadiusValue)
                potentialVertices.Add(New Vertex(currentMousePos.Value, radiusValue))
            End If

            ' At least two vertices are needed for a segment. One placed vertex plus a mouse
            ' position gives two and produces a preview; one vertex without a mouse position gives
            ' none.
            If potentialVertices.Count >= 2 Then
                Dim potentialShape As New PolylineShape()
                potentialShape.SetVertexReferences(potentialVertices, False)
                ' This shape is not in drawingModel.Shapes, so CreateRowFromShape builds its
                ' children through the vertex-walk path. The row is forced open, since a new shape
                ' object each refresh could never match a saved expansion key.
                Dim previewRow As InspectorRow = CreateRowFromShape(potentialShape, 0, Nothing, drawingModel, expandedStates)
                previewRow.Name = UIStrings.PreviewRowName
                previewRow.IsExpanded = True
                _sourceRowData.Add(previewRow)
            End If
        End If

        Dim completedShapes As IReadOnlyList(Of PolylineShape) = drawingModel.Shapes
        Dim superGroups As IReadOnlyList(Of SuperGroup) = drawingModel.SuperGroups

        ' Group rows sit at level 0. Their member shape rows sit at level 1 and point back to the
        ' group row as parent.
        For Each group In superGroups
            Dim groupRow As InspectorRow = CreateRowFromSuperGroup(group, expandedStates)
            _sourceRowData.Add(groupRow)

            For Each member In group.MemberShapes
                Dim memberRow As InspectorRow = CreateRowFromShape(member, 1, groupRow, drawingModel, expandedStates)
                groupRow.Children.Add(memberRow)
            Next
        Next

        For Each shape In completedShapes
            ' Skipping grouped shapes keeps each shape listed once, under its group rather than at
            ' the top level.
            If drawingModel.FindSuperGroupContainingShape(shape) Is Nothing Then
                Dim shapeRow As InspectorRow = CreateRowFromShape(shape, 0, Nothing, drawingModel, expandedStates)
                _sourceRowData.Add(shapeRow)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Expansion comes from the saved map, and a group with no entry starts collapsed.
    ''' </summary>
    Private Function CreateRowFromSuperGroup(group As SuperGroup, Optional expandedStates As Dictionary(Of Object, Boolean) = Nothing) As InspectorRow
        Dim isExpanded As Boolean = False
        If expandedStates IsNot Nothing AndAlso expandedStates.ContainsKey(group) Then
            isExpanded = expandedStates(group)
        End If

        Dim wrapper = New GroupWrapper(group)
        Dim rowData = New InspectorRow With {
            .TargetObject = group,
            .Wrapper = wrapper,
            .IsExpanded = isExpanded,
            .Level = 0
        }
        PopulateRowData(rowData)
        Return rowData
    End Function


    ''' <summary>
    ''' Segments are rebuilt from vertices first, unless the shape uses stored segments, so the
    ''' child rows and geometry below reflect current vertex positions.
    ''' </summary>
    Private Function CreateRowFromShape(shape As PolylineShape, initialDepth As Integer, parentRowData As InspectorRow, drawingModel As DrawingModel, Optional expandedStates As Dictionary(Of Object, Boolean) = Nothing) As InspectorRow
        If Not shape.IsUsingStoredSegments Then
            shape.RebuildSegmentsFromVertices()
        End If

        Dim isShapeInteractive As Boolean = False
        If expandedStates IsNot Nothing AndAlso expandedStates.ContainsKey(shape) Then
            isShapeInteractive = expandedStates(shape)
        End If

        ' This is true for any shape absent from the model's shape list, such as the drawing
        ' preview. Such a shape is renamed as a preview and its children are built by walking its
        ' vertices.
        Dim shapeHasDetachedVertices As Boolean = Not drawingModel.Shapes.Contains(shape)

        Dim wrapper = New ShapeWrapper(shape)
        Dim shapeRow = New InspectorRow With {
            .TargetObject = shape,
            .Wrapper = wrapper,
            .IsExpanded = isShapeInteractive,
            .Level = initialDepth,
            .ParentRow = parentRowData
        }
        PopulateRowData(shapeRow)

        ' PopulateRowData has already set the wrapper's display name, so the preview name is
        ' applied afterwards to replace it.
        If shapeHasDetachedVertices Then
            shapeRow.Name = UIStrings.PreviewRowName
        End If

        ' Generate Child Elements
        Dim segmentCounter As Integer = 0
        Dim vertexCounter As Integer = 0
        ' Geometry is computed once per shape through the cache and shared by every child wrapper
        ' built below.
        Dim geometry = GetGeometryCache(shape)

        If shapeHasDetachedVertices Then
            ' Step i adds segment i, then interior vertex i + 1, and the first and last vertices
            ' are never listed. With 3 vertices: at i = 0 it adds Segment 1 and vertex index 1; at
            ' i = 1 it adds Segment 2, and index 2 is the last vertex, so it is skipped.
            For i As Integer = 0 To shape.VertexReferences.Count - 2
                ' This guards against Segments holding fewer entries than there are vertex gaps.
                If i < shape.Segments.Count Then
                    Dim segment As Segment = shape.Segments(i)
                    Dim segmentWrapper = New SegmentWrapper(segment, geometry)
                    Dim segmentRow = New InspectorRow With {
                        .TargetObject = segment,
                        .Wrapper = segmentWrapper,
                        .Level = initialDepth + 1,
                        .ParentRow = shapeRow
                    }
                    PopulateRowData(segmentRow)
                    ' The wrapper's display name is replaced by a 1-based name. Segments and
                    ' vertices are counted separately.
                    segmentRow.Name = String.Format(UIStrings.SegmentNameFormat, segmentCounter + 1)
                    shapeRow.Children.Add(segmentRow)
                    segmentCounter += 1
                End If

                Dim vertexIndex As Integer = i + 1
                If vertexIndex < shape.VertexReferences.Count - 1 Then
                    Dim vertex As Vertex = shape.VertexReferences(vertexIndex)
                    ' Bend-connection vertices get no row and use no number, so vertex names stay
                    ' consecutive.
                    If Not vertex.IsBendConnection Then
                        Dim vertexWrapper = New VertexWrapper(vertex, geometry)
                        Dim vertexRow = New InspectorRow With {
                            .TargetObject = vertex,
                            .Wrapper = vertexWrapper,
                            .Level = initialDepth + 1,
                            .ParentRow = shapeRow
                        }
                        PopulateRowData(vertexRow)
                        vertexRow.Name = String.Format(UIStrings.VertexNameFormat, vertexCounter + 1)
                        shapeRow.Children.Add(vertexRow)
                        vertexCounter += 1
                    End If
                End If
            Next
        Else
            ' Completed shapes list their children in creation-history order, interleaving
            ' segments and vertices. Entries of any other type are ignored.
            For Each obj In shape.CreationHistory
                If TypeOf obj Is Segment Then
                    Dim segment As Segment = CType(obj, Segment)
                    Dim segmentWrapper = New SegmentWrapper(segment, geometry)
                    Dim segmentRow = New InspectorRow With {
                        .TargetObject = segment,
                        .Wrapper = segmentWrapper,
                        .Level = initialDepth + 1,
                        .ParentRow = shapeRow
                    }
                    PopulateRowData(segmentRow)
                    segmentRow.Name = String.Format(UIStrings.SegmentNameFormat, segmentCounter + 1)
                    shapeRow.Children.Add(segmentRow)
                    segmentCounter += 1

                ElseIf TypeOf obj Is Vertex Then
                    Dim vertex As Vertex = CType(obj, Vertex)
                    Dim vertexWrapper = New VertexWrapper(vertex, geometry)
                    Dim vertexRow = New InspectorRow With {
                        .TargetObject = vertex,
                        .Wrapper = vertexWrapper,
                        .Level = initialDepth + 1,
                        .ParentRow = shapeRow
                    }
                    PopulateRowData(vertexRow)
                    vertexRow.Name = String.Format(UIStrings.VertexNameFormat, vertexCounter + 1)
                    shapeRow.Children.Add(vertexRow)
                    vertexCounter += 1
                End If
            Next
        End If
        Return shapeRow
    End Function

    ''' <summary>
    ''' Copies the wrapper's values into the row's string columns. Name is filled only when it is
    ''' empty or NotApplicable, so names set by the builders survive in-place updates.
    ''' </summary>
    Private Sub PopulateRowData(row As InspectorRow)
        If row.Wrapper Is Nothing Then
            Return
        End If


        row.Type = row.Wrapper.TypeName
        If String.IsNullOrEmpty(row.Name) OrElse row.Name = UIStrings.NotApplicable Then
            row.Name = row.Wrapper.DisplayName
        End If

        row.Length = row.Wrapper.GetLength()
        row.Angle = row.Wrapper.GetAngle()
        row.Radius = row.Wrapper.GetRadius()

        ' Tuple items 1 to 4 map to StartX, StartY, EndX and EndY, in that order.
        Dim coords = row.Wrapper.GetCoordinates()
        row.StartX = coords.Item1
        row.StartY = coords.Item2
        row.EndX = coords.Item3
        row.EndY = coords.Item4

        row.CreatedOn = row.Wrapper.GetCreationTime()
        row.UpdatedOn = row.Wrapper.GetUpdateTime()

        ' Only vertex rows get tangent distance and bulge factor, with four decimals: 1.5 becomes
        ' "1.5000", using the current culture's decimal separator. Other rows keep their existing
        ' values.
        If TypeOf row.Wrapper Is VertexWrapper Then
            Dim vertex = CType(row.Wrapper.UnderlyingObject, Vertex)
            row.TangentDistance = String.Format("{0:F4}", vertex.TangentDistance)
            row.BulgeFactor = String.Format("{0:F4}", vertex.BulgeFactor)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the bound list by walking every top-level row in source order.
    ''' </summary>
    Private Sub GenerateDisplayedFromSourceRowData()
        _displayedRowData.Clear()
        For Each row In _sourceRowData
            AddRowToDisplayedList(row)
        Next
    End Sub
    ''' <summary>
    ''' Adds rows depth-first, each before its children. A collapsed row hides its whole subtree
    ''' even if a descendant is marked expanded: an expanded group with a collapsed member shows
    ''' both rows but not the member's segments.
    ''' </summary>
    Private Sub AddRowToDisplayedList(row As InspectorRow)
        _displayedRowData.Add(row)
        If row.IsExpanded Then
            For Each child In row.Children
                AddRowToDisplayedList(child)
            Next
        End If
    End Sub

    ''' <summary>
    ''' DisplayIndex values are assigned only to columns that exist, so they stay consecutive. If
    ''' BulgeFactor is absent, TangentDistance gets index 8 instead of 9.
    ''' </summary>
    Private Sub SetColumnPositions(grid As DataGridView)
        If grid.Columns.Count = 0 Then
            Return
        End If
        Dim desiredOrder As String() = {ColumnNames.Type, ColumnNames.Name, ColumnNames.StartX, ColumnNames.StartY, ColumnNames.EndX, ColumnNames.EndY, ColumnNames.Angle, ColumnNames.Radius, ColumnNames.BulgeFactor, ColumnNames.TangentDistance, ColumnNames.Length, ColumnNames.CreatedOn, ColumnNames.UpdatedOn, ColumnNames.Level}
        Dim currentIndex As Integer = 0

        For Each columnName As String In desiredOrder
            If grid.Columns.Contains(columnName) Then
                grid.Columns(columnName).DisplayIndex = currentIndex
                currentIndex += 1
            End If
        Next

        ' Fixed widths are set for the first three columns only. Other columns keep their widths.
        If grid.Columns.Contains(ColumnNames.Type) Then
            grid.Columns(ColumnNames.Type).Width = 50
        End If
        If grid.Columns.Contains(ColumnNames.Name) Then
            grid.Columns(ColumnNames.Name).Width = 60
        End If
        If grid.Columns.Contains(ColumnNames.StartX) Then
            grid.Columns(ColumnNames.StartX).Width = 80
        End If

    End Sub

    ''' <summary>
    ''' One grid row, bound through the BindingSource. Properties marked Browsable(False) are kept
    ''' out of the columns built from this type. The data columns are strings, so formatting happens
    ''' before binding.
    ''' </summary>
    Public Class InspectorRow
        Private _targetObject As Object
        <Browsable(False)>
        Public Property TargetObject As Object
            Get
                Return _targetObject
            End Get
            Set(value As Object)
                _targetObject = value
            End Set
        End Property

        Private _wrapper As IInspectable
        <Browsable(False)>
        Public Property Wrapper As IInspectable
            Get
                Return _wrapper
            End Get
            Set(value As IInspectable)
                _wrapper = value
            End Set
        End Property

        Private _isExpanded As Boolean = False
        <Browsable(False)>
        Public Property IsExpanded As Boolean
            Get
                Return _isExpanded
            End Get
            Set(value As Boolean)
                _isExpanded = value
            End Set
        End Property

        Private _isVisible As Boolean = True
        <Browsable(False)>
        Public Property IsVisible As Boolean
            Get
                Return _isVisible
            End Get
            Set(value As Boolean)
                _isVisible = value
            End Set
        End Property

        ''' <summary>
        ''' This back-reference is set by the builders. Top-level rows keep Nothing.
        ''' </summary>
        Private _parentRow As InspectorRow = Nothing
        <Browsable(False)>
        Public Property ParentRow As InspectorRow
            Get
                Return _parentRow
            End Get
            Set(value As InspectorRow)
                _parentRow = value
            End Set
        End Property

        ''' <summary>
        ''' The list reference never changes, and the row builders fill it in place.
        ''' </summary>
        Private ReadOnly _children As New List(Of InspectorRow)
        <Browsable(False)>
        Public ReadOnly Property Children As List(Of InspectorRow)
            Get
                Return _children
            End Get
        End Property

        ''' <summary>
        ''' Gives the tree depth: 0 for top-level rows, then one more per nesting step.
        ''' HandleCellPainting multiplies it by 20 for the indent.
        ''' </summary>
        Private _level As Integer = 0
        Public Property Level As Integer
            Get
                Return _level
            End Get
            Set(value As Integer)
                _level = value
            End Set
        End Property

        ''' <summary>
        ''' Rows with children show the expanded or collapsed icon according to IsExpanded, and leaf
        ''' rows show the leaf icon.
        ''' </summary>
        Public ReadOnly Property Expander As String
            Get
                If Children.Count > 0 Then
                    Return If(IsExpanded, UIStrings.ExpandedIcon, UIStrings.CollapsedIcon)
                Else
                    Return UIStrings.LeafNodeIcon
                End If
            End Get
        End Property


        ''' <summary>
        ''' Every display column starts as UIStrings.NotApplicable, and PopulateRowData treats that
        ''' value in Name as unset.
        ''' </summary>
        Private _type As String = UIStrings.NotApplicable
        Public Property Type As String
            Get
                Return _type
            End Get
            Set(value As String)
                _type = value
            End Set
        End Property


        Private _name As String = UIStrings.NotApplicable
        Public Property Name As String
            Get
                Return _name
            End Get
            Set(value As String)
                _name = value
            End Set
        End Property

        Private _length As String = UIStrings.NotApplicable
        Public Property Length As String
            Get
                Return _length
            End Get
            Set(value As String)
                _length = value
            End Set
        End Property

        Private _radius As String = UIStrings.NotApplicable
        Public Property Radius As String
            Get
                Return _radius
            End Get
            Set(value As String)
                _radius = value
            End Set
        End Property

        Private _angle As String = UIStrings.NotApplicable
        Public Property Angle As String
            Get
                Return _angle
            End Get
            Set(value As String)
                _angle = value
            End Set
        End Property

        Private _startX As String = UIStrings.NotApplicable
        Public Property StartX As String
            Get
                Return _startX
            End Get
            Set(value As String)
                _startX = value
            End Set
        End Property

        Private _startY As String = UIStrings.NotApplicable
        Public Property StartY As String
            Get
                Return _startY
            End Get
            Set(value As String)
                _startY = value
            End Set
        End Property

        Private _endX As String = UIStrings.NotApplicable
        Public Property EndX As String
            Get
                Return _endX
            End Get
            Set(value As String)
                _endX = value
            End Set
        End Property

        Private _endY As String = UIStrings.NotApplicable
        Public Property EndY As String
            Get
                Return _endY
            End Get
            Set(value As String)
                _endY = value
            End Set
        End Property

        Private _tangentDistance As String = UIStrings.NotApplicable
        Public Property TangentDistance As String
            Get
                Return _tangentDistance
            End Get
            Set(value As String)
                _tangentDistance = value
            End Set
        End Property

        Private _bulgeFactor As String = UIStrings.NotApplicable
        Public Property BulgeFactor As String
            Get
                Return _bulgeFactor
            End Get
            Set(value As String)
                _bulgeFactor = value
            End Set
        End Property

        Private _createdOn As String = UIStrings.NotApplicable
        Public Property CreatedOn As String
            Get
                Return _createdOn
            End Get
            Set(value As String)
                _createdOn = value
            End Set
        End Property

        Private _updatedOn As String = UIStrings.NotApplicable
        Public Property UpdatedOn As String
            Get
                Return _updatedOn
            End Get
            Set(value As String)
                _updatedOn = value
            End Set
        End Property
    End Class

End Module
