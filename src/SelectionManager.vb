' Keeps the editor's current selection in module-level state: directly picked shapes, whole super
' groups, a vertex-based geometric selection, an inspector focus object and the last copied
' clipboard content. Shape-selection routines send a shape that belongs to a super group into the
' group list, so such shapes are held through their group rather than individually.
' AllSelectedShapes merges both lists, and the counts, membership checks, bounds and copy all read
' from that merged list. Copying builds a ClipboardData in which shared vertices are stored once
' and referenced by index, and CreatePasteCommand passes that data to a PasteCommand. Methods that
' take a form repaint through ApplySelectionColors; those without one leave repainting to the
' caller.
Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' Module for managing the selection state of shapes, superGroups, and geometric primitives
''' </summary>
Public Module SelectionManager
	''' <summary>
	''' Vertices are stored once in UniqueVertexData, and each shape refers to them by index, so a
	''' vertex shared by several copied shapes stays shared when pasted.
	''' </summary>
	Public Class ClipboardData
		Public UniqueVertexData As List(Of VertexClipboardData)
		''' <summary>
		''' Entry i lists, in vertex order, the UniqueVertexData indices of shape i; two shapes
		''' sharing one vertex might give [0, 1, 2] and [2, 3].
		''' </summary>
		Public ShapeVertexIndices As List(Of List(Of Integer))
		''' <summary>
		''' Item1 is the shape's IsClosed flag and Item2 its Thickness, kept in the same order as
		''' ShapeVertexIndices.
		''' </summary>
		Public ShapeProperties As List(Of Tuple(Of Boolean, Single))

		''' <summary>
		''' A value snapshot of a vertex's position and curve settings at copy time.
		''' </summary>
		Public Structure VertexClipboardData
			Public Position As PointF
			Public BendRadius As Single
			Public TangentDistance As Single
			Public BulgeFactor As Single
			Public TangentDistance1 As Single
			Public TangentDistance2 As Single
			Public StoredGeometry As Vertex.StoredGeometryData
		End Structure
	End Class

	Private _selectedIndividualShapes As New List(Of PolylineShape)
	Private _selectedSuperGroups As New List(Of SuperGroup)
	Private _clipboardContent As ClipboardData = Nothing
	''' <summary>
	''' Nothing means no geometric selection; AddVertexToGeometricSelection creates it on demand and
	''' SelectGeometricRegion replaces it.
	''' </summary>
	Private _currentGeometricSelection As GeometricSelectionState = Nothing
	''' <summary>
	''' Set only by SelectComponent; ClearSelection and HandleSelectionToggleForShape reset it.
	''' </summary>
	Private _inspectorFocusComponent As Object = Nothing

	''' <summary>
	''' Gets the kind of selection currently active.
	''' </summary>
	Public ReadOnly Property CurrentSelectionKind As SelectionKind
		Get
			Dim hasShapes = _selectedIndividualShapes.Count > 0 OrElse _selectedSuperGroups.Count > 0
			' A state object that exists but is empty counts as no geometry, so HasSelection stays
			' False for it.
			Dim hasGeometry = _currentGeometricSelection IsNot Nothing AndAlso Not _currentGeometricSelection.IsEmpty

			' Shape and geometric selections can coexist, because adding a vertex does not clear
			' the shape lists.
			If hasShapes AndAlso hasGeometry Then
				Return SelectionKind.Both
			ElseIf hasShapes Then
				Return SelectionKind.Shapes
			ElseIf hasGeometry Then
				Return SelectionKind.Geometric
			Else
				Return SelectionKind.None
			End If
		End Get
	End Property

	''' <summary>
	''' Gets a list of all unique shapes currently selected, either directly
	''' or as members of selected superGroups.
	''' </summary>
	Public ReadOnly Property AllSelectedShapes As List(Of PolylineShape)
		Get
			' Combine direct selection and superGroup members, ensuring uniqueness
			Dim combinedList As New List(Of PolylineShape)
			combinedList.AddRange(_selectedIndividualShapes)
			' A shape can be both directly selected and a group member; Distinct keeps one copy,
			' with direct shapes first.
			combinedList.AddRange(_selectedSuperGroups.SelectMany(Function(g) g.MemberShapes))
			Return combinedList.Distinct().ToList()
		End Get
	End Property

	Public ReadOnly Property SelectedIndividualShapes As IReadOnlyList(Of PolylineShape)
		Get
			' Callers get a read-only view, so changes go through this module's methods.
			Return _selectedIndividualShapes.AsReadOnly()
		End Get
	End Property

	Public ReadOnly Property AllSelectedSuperGroups As IReadOnlyList(Of SuperGroup)
		Get
			Return _selectedSuperGroups.AsReadOnly()
		End Get
	End Property

	Public ReadOnly Property SelectionCount As Integer
		Get
			' Builds the whole merged, de-duplicated list on every read.
			Return AllSelectedShapes.Count
		End Get
	End Property

	Public ReadOnly Property HasSelection As Boolean
		Get
			Return CurrentSelectionKind <> SelectionKind.None
		End Get
	End Property

	Public ReadOnly Property HasSuperGroupSelection As Boolean
		Get
			Return _selectedSuperGroups.Count > 0
		End Get
	End Property

	Public ReadOnly Property HasGeometricSelection As Boolean
		Get
			' Also True when shapes are selected alongside the geometry.
			Return CurrentSelectionKind = SelectionKind.Geometric OrElse CurrentSelectionKind = SelectionKind.Both
		End Get
	End Property

	Public ReadOnly Property LastGeometricallySelectedVertex As Vertex
		Get
			If HasGeometricSelection Then
				' The most recently added vertex, or Nothing when the selection order is empty.
				Return _currentGeometricSelection.SelectionOrder.LastOrDefault
			Else
				Return Nothing
			End If
		End Get
	End Property

	Public ReadOnly Property CurrentGeometricSelection As GeometricSelectionState
		Get
			Return _currentGeometricSelection
		End Get
	End Property

	Public ReadOnly Property HasClipboardData As Boolean
		Get
			Return _clipboardContent IsNot Nothing
		End Get
	End Property

	Public ReadOnly Property InspectorFocusComponent As Object
		Get
			Return _inspectorFocusComponent
		End Get
	End Property

	Public ReadOnly Property ClipboardContent As ClipboardData
		Get
			Return _clipboardContent
		End Get
	End Property

	''' <summary>
	''' Without a form the state is cleared but nothing is repainted.
	''' </summary>
	Public Sub ClearSelection(Optional form As Form1 = Nothing)
		_selectedIndividualShapes.Clear()
		_selectedSuperGroups.Clear()
		ClearGeometricSelection()

		_inspectorFocusComponent = Nothing

		If form IsNot Nothing Then
			ApplySelectionColors(form)
			' Update paints the region that ApplySelectionColors just invalidated straight away
			' instead of waiting for the next paint cycle.
			form.CanvasControl1.Panel.Update()
		End If
	End Sub

	Public Sub ClearGeometricSelection()
		If _currentGeometricSelection IsNot Nothing Then
			_currentGeometricSelection = Nothing
		End If
	End Sub

	Public Sub HandleSelectionToggleForShape(shape As PolylineShape, drawingModel As DrawingModel, form As Form1)
		Dim superGroup As SuperGroup = Nothing
		' Any toggle drops the inspector focus.
		_inspectorFocusComponent = Nothing

		superGroup =
			drawingModel.FindSuperGroupContainingShape(shape)
		If superGroup IsNot Nothing Then

			' Toggling acts on the whole group, so clicking any member selects or deselects its
			' group.
			If _selectedSuperGroups.Contains(superGroup) Then
				_selectedSuperGroups.Remove(superGroup)
			Else
				_selectedSuperGroups.Add(superGroup)
				' Once the group is selected, its members leave the direct list so they are not
				' held twice.
				_selectedIndividualShapes.RemoveAll(Function(s) superGroup.MemberShapes.Contains(s))
			End If
		Else
			ToggleIndividualShape(shape)
		End If

		ApplySelectionColors(form)
	End Sub

	Public Sub SelectComponent(component As Object, drawingModel As DrawingModel, form As Form1)
		' ClearSelection resets the focus, so the new focus must be set after it.
		ClearSelection(form)
		_inspectorFocusComponent = component

		Dim shape As PolylineShape = Nothing
		Dim superGroup As SuperGroup = Nothing

		' Vertices and segments resolve to their owning shape; other types leave both variables
		' Nothing, so only the focus is set.
		If TypeOf component Is Vertex Then
			shape = CType(component, Vertex).FindParentShape()
		ElseIf TypeOf component Is Segment Then
			shape = CType(component, Segment).ParentShape
		ElseIf TypeOf component Is PolylineShape Then
			shape = CType(component, PolylineShape)
		ElseIf TypeOf component Is SuperGroup Then
			superGroup = CType(component, SuperGroup)
		End If

		If superGroup IsNot Nothing Then
			_selectedSuperGroups.Add(superGroup)
		ElseIf shape IsNot Nothing Then
			' A shape inside a group selects the group instead.
			Dim group = drawingModel.FindSuperGroupContainingShape(shape)
			If group IsNot Nothing Then
				_selectedSuperGroups.Add(group)
			Else
				_selectedIndividualShapes.Add(shape)
			End If
		End If

		ApplySelectionColors(form)
	End Sub

	''' <summary>
	''' Does not repaint or check group membership; HandleSelectionToggleForShape handles both for
	''' clicks.
	''' </summary>
	Public Sub ToggleIndividualShape(shape As PolylineShape)
		If shape Is Nothing Then
			Return
		End If

		If _selectedIndividualShapes.Contains(shape) Then
			_selectedIndividualShapes.Remove(shape)
		Else
			_selectedIndividualShapes.Add(shape)
		End If
	End Sub

	Public Sub SelectAllShapes(drawingModel As DrawingModel, form As Form1)
		ClearSelection(form)
		' Every shape, including group members, goes into the direct list.
		_selectedIndividualShapes.AddRange(drawingModel.Shapes)
		ApplySelectionColors(form)
	End Sub

	''' <summary>
	''' Shows a selection change: repaints the canvas and places the selection handles and
	''' toolbar. Without a form nothing is shown.
	''' </summary>
	Private Sub ApplySelectionColors(form As Form1)
		If form Is Nothing Then Return
		form.CanvasControl1.Panel.Invalidate()
		selectionpivot.UpdateSelectionPivot(form)
	End Sub

	Public Sub SelectSuperGroup(group As SuperGroup)
		' Ignores duplicates and does not repaint.
		If group Is Nothing OrElse _selectedSuperGroups.Contains(group) Then
			Return
		End If

		_selectedSuperGroups.Add(group)
	End Sub

	Public Sub DeselectSuperGroup(group As SuperGroup)
		If group Is Nothing Then
			Return
		End If

		_selectedSuperGroups.Remove(group)
	End Sub

	Public Sub SelectGeometricRegion(rect As RectangleF, drawingModel As DrawingModel)
		' Also clears the shape selection and focus, without a repaint, before the built state
		' replaces any previous one.
		ClearSelection()
		_currentGeometricSelection = GeometricSelectionBuilder.BuildFromRectangle(rect, drawingModel)
	End Sub

	Public Function AddVertexToGeometricSelection(vertex As Vertex, drawingModel As DrawingModel) As Boolean
		If _currentGeometricSelection Is Nothing Then
			' Creating the state first gives the builder a target even for the first vertex.
			_currentGeometricSelection = New GeometricSelectionState()
		End If
		Return GeometricSelectionBuilder.AddVertex(vertex, _currentGeometricSelection, drawingModel)
	End Function

	Public Function RemoveVertexFromGeometricSelection(vertex As Vertex, drawingModel As DrawingModel) As Boolean
		' Nothing to remove from a missing or empty state, so the builder is skipped.
		If Not HasGeometricSelection Then
			Return False
		End If
		Return GeometricSelectionBuilder.RemoveVertex(vertex, _currentGeometricSelection, drawingModel)
	End Function

	Public Sub ToggleGeometricVertexClassification(vertex As Vertex)
		' Only vertices already in the selection can be toggled.
		If HasGeometricSelection AndAlso _currentGeometricSelection.ContainsVertex(vertex) Then
			_currentGeometricSelection.ToggleVertex(vertex)
		End If
	End Sub

	Public Function IsShapeSelected(shape As PolylineShape) As Boolean
		If shape Is Nothing Then
			Return False
		End If
		Return AllSelectedShapes.Contains(shape)
	End Function

	Public Function IsVertexInGeometricSelection(vertex As Vertex) As Boolean
		Return HasGeometricSelection AndAlso _currentGeometricSelection.ContainsVertex(vertex)
	End Function

	Public Function GetOverallSelectionBounds() As RectangleF
		' When both kinds are selected, the shape bounds win over the geometric bounds.
		If HasSuperGroupSelection OrElse _selectedIndividualShapes.Count > 0 Then
			Return GetSelectionEnvelope(AllSelectedShapes)
		ElseIf HasGeometricSelection Then
			Return _currentGeometricSelection.SelectionBounds
		End If
		Return RectangleF.Empty
	End Function

	Public Sub ValidateSelection(drawingModel As DrawingModel)
		If _selectedIndividualShapes.Count > 0 Then
			' Drops selected shapes and groups that are no longer in the model; the hash sets give
			' constant-time lookups while pruning.
			Dim validShapes As New HashSet(Of PolylineShape)(drawingModel.Shapes)
			_selectedIndividualShapes.RemoveAll(Function(s) Not validShapes.Contains(s))
		End If

		If _selectedSuperGroups.Count > 0 Then
			Dim validGroups As New HashSet(Of SuperGroup)(drawingModel.SuperGroups)
			_selectedSuperGroups.RemoveAll(Function(g) Not validGroups.Contains(g))
		End If
	End Sub

	''' <summary>
	''' Breadth-first walk from startVertex: every shape containing a dequeued vertex is collected,
	''' but only editable shapes add their vertices to the queue, so non-editable shapes are
	''' included without extending the search.
	''' </summary>
	Public Function FindConnectedShapes(drawingModel As DrawingModel, startVertex As Vertex) As List(Of PolylineShape)
		Dim foundShapes As New HashSet(Of PolylineShape)()
		Dim processedVertices As New HashSet(Of Vertex)()
		Dim queue As New Queue(Of Vertex)({startVertex})
		' Marking vertices when they are enqueued keeps each vertex from being queued twice.
		processedVertices.Add(startVertex)

		While queue.Count > 0
			Dim currentVertex As Vertex = queue.Dequeue()

			For Each connectedShape In drawingModel.FindShapesContaining(currentVertex)
				If Not foundShapes.Contains(connectedShape) Then
					foundShapes.Add(connectedShape)

					If connectedShape.State = ShapeState.Editable Then
						For Each v In connectedShape.Vertices
							If Not processedVertices.Contains(v) Then
								queue.Enqueue(v)
								processedVertices.Add(v)
							End If
						Next
					End If
				End If
			Next
		End While

		Return foundShapes.ToList()
	End Function

	Private Function GetSelectionEnvelope(shapes As List(Of PolylineShape)) As RectangleF
		If shapes Is Nothing OrElse shapes.Count = 0 Then
			Return RectangleF.Empty
		End If

		Dim totalBounds As RectangleF = GeometryUtils_Core.CalculateShapeListBounds(shapes)
		' An empty envelope from the shape bounds is passed on unpadded.
		If totalBounds = RectangleF.Empty Then
			Return RectangleF.Empty
		End If

		' Dividing by the zoom factor keeps the margin constant on screen; at zoom 2 it is 7.5
		' drawing units on each side.
		Dim padding As Single = 15.0F / ViewManager.GetZoomFactor()
		Return GeometryUtils_Core.ExpandBounds(totalBounds, padding)
	End Function

	Public Sub CopySelectionToAllClipboards(drawingModel As DrawingModel)
		If HasGeometricSelection Then
			Dim state = CurrentGeometricSelection
			' With fewer than two selected vertices nothing is copied; otherwise a temporary shape
			' is built from the vertices in the order they were selected.
			If state.SelectionOrder.Count >= 2 Then
				Dim tempShape As New PolylineShape()
				tempShape.SetVertexReferences(state.SelectionOrder.ToList(), False)

				Dim shapesToCopy = New List(Of PolylineShape) From {tempShape}
				' The internal clipboard and CopyShapesToClipboard receive the same list of
				' shapes.
				PopulateClipboardContent(shapesToCopy)
				CopyShapesToClipboard(shapesToCopy, drawingModel)
			End If
		Else
			Dim shapesToCopy = AllSelectedShapes
			If shapesToCopy.Count = 0 Then
				Return
			End If

			PopulateClipboardContent(shapesToCopy)
			CopyShapesToClipboard(shapesToCopy, drawingModel)
		End If
	End Sub

	Private Sub PopulateClipboardContent(shapes As List(Of PolylineShape))
		If shapes.Count = 0 Then
			Return
		End If

		Dim data As New ClipboardData()
		data.UniqueVertexData = New List(Of ClipboardData.VertexClipboardData)()
		data.ShapeVertexIndices = New List(Of List(Of Integer))()
		data.ShapeProperties = New List(Of Tuple(Of Boolean, Single))()

		' Distinct works on vertex references, so a vertex shared by several shapes appears once.
		Dim uniqueVertices As List(Of Vertex) = shapes.SelectMany(Function(s) s.Vertices).Distinct().ToList()
		Dim vertexMap As New Dictionary(Of Vertex, Integer)()

		For i As Integer = 0 To uniqueVertices.Count - 1
			Dim v As Vertex = uniqueVertices(i)
			' Add cannot meet a duplicate key here because uniqueVertices has already been
			' de-duplicated.
			vertexMap.Add(v, i)

			data.UniqueVertexData.Add(New ClipboardData.VertexClipboardData With {
				.Position = v.Position,
				.BendRadius = v.BendRadius,
				.TangentDistance = v.TangentDistance,
				.BulgeFactor = v.BulgeFactor,
				.TangentDistance1 = v.TangentDistance1,
				.TangentDistance2 = v.TangentDistance2,
				.StoredGeometry = v.GetStoredGeometry()
			})
		Next

		For Each shape In shapes
			' Each lookup succeeds because every vertex of these shapes was mapped above.
			data.ShapeVertexIndices.Add(shape.Vertices.Select(Function(v) vertexMap(v)).ToList())
			data.ShapeProperties.Add(New Tuple(Of Boolean, Single)(shape.IsClosed, shape.Thickness))
		Next

		' The previous content is replaced only after the new data is fully built.
		_clipboardContent = data
	End Sub

	Public Function CreatePasteCommand(drawingModel As DrawingModel, offset As PointF) As ICommand
		If Not HasClipboardData Then
			Return Nothing
		End If

		' The paste command receives the stored clipboard object together with the caller's
		' offset.
		Return New PasteCommand(drawingModel, _clipboardContent, offset)
	End Function
End Module
