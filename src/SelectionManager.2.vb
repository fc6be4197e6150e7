Imports System.Drawing.Drawing2D
Imports Newtonsoft.Json
Imports System.Reflection

''' <summary>
''' Module de gestion de la sélection, centralisant la logique de sélection
''' </summary>
Public Module SelectionManager

    ' --- Sélection avec état ---
#Region "Gestion de la sélection avec état"

    ''' <summary>
    ''' Clears only the items not tagged as Inspector items, then re-applies with False. Every
    ''' mutator here runs the same order: change the state, call UpdateSelectionState, apply the
    ''' state to the form, then refresh the canvas. Any exception is caught and dropped, so
    ''' callers never see a failure.
    ''' </summary>
    Public Sub ClearSelectionStateNonInspector(form As Form1)
        Try
            GetSelectionStateProvider().GroupSelectionState.ClearNonInspectorItems()
            UpdateSelectionState()
            form.ApplySelectionFromState(False) ' sans Inspector
            form.RequestCanvasRefresh()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same sequence as above, but clears only the Inspector items and re-applies with True.
    ''' </summary>
    Public Sub ClearSelectionStateInspector(form As Form1)
        Try
            GetSelectionStateProvider().GroupSelectionState.clearInspectorItems()
            UpdateSelectionState()
            form.ApplySelectionFromState(True)
            form.RequestCanvasRefresh()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Clears both kinds of items. It re-applies with True, so the Inspector side is also
    ''' brought in line.
    ''' </summary>
    Public Sub ClearSelectionState(form As Form1)
        Try
            GetSelectionStateProvider().GroupSelectionState.ClearAll()
            UpdateSelectionState()
            form.ApplySelectionFromState(True)
            form.RequestCanvasRefresh()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Selects every polyline shape on the canvas. It uses RequestRedraw rather than
    ''' RequestCanvasRefresh, and calls ApplySelectionFromState with its default argument.
    ''' </summary>
    Public Sub SelectAllItemsInSelectionState(form As Form1)
        Try
            GetSelectionStateProvider().GroupSelectionState.SelectAll(
                CanvasManager.GetPolylineShapes.Cast(Of Object).ToList())
            UpdateSelectionState()
            form.ApplySelectionFromState()
            form.RequestRedraw()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' No Try here, so an exception from the provider reaches the caller, unlike the mutators
    ''' above.
    ''' </summary>
    Public Function IsItemSelectedInSelectionState(vertex As Vertex) As Boolean
        Return GetSelectionStateProvider().GroupSelectionState.IsItemSelected(vertex)
    End Function

    Public Function IsItemSelectedInSelectionState(shape As PolylineShape) As Boolean
        Return GetSelectionStateProvider().GroupSelectionState.IsItemSelected(shape)
    End Function

    Public Function IsItemSelectedInSelectionState(segment As Segment) As Boolean
        Return GetSelectionStateProvider().GroupSelectionState.IsItemSelected(segment)
    End Function

    ' New methods without Inspector status
    Public Sub AddItemToSelectionStateNonInspector(form As Form1, vertex As Vertex)
        AddItemToSelectionStateInternal(form, vertex, False)
    End Sub

    Public Sub AddItemToSelectionStateNonInspector(form As Form1, shape As PolylineShape)
        AddItemToSelectionStateInternal(form, shape, False)
    End Sub

    Public Sub AddItemToSelectionStateNonInspector(form As Form1, segment As Segment)
        AddItemToSelectionStateInternal(form, segment, False)
    End Sub

    Public Sub RemoveItemFromSelectionStateNonInspector(form As Form1, vertex As Vertex)
        RemoveItemFromSelectionStateInternal(form, vertex, False)
    End Sub

    Public Sub RemoveItemFromSelectionStateNonInspector(form As Form1, shape As PolylineShape)
        RemoveItemFromSelectionStateInternal(form, shape, False)
    End Sub

    Public Sub RemoveItemFromSelectionStateNonInspector(form As Form1, segment As Segment)
        RemoveItemFromSelectionStateInternal(form, segment, False)
    End Sub

    ' New methods with Inspector status
    Public Sub AddItemToSelectionStateInspector(form As Form1, vertex As Vertex)
        AddItemToSelectionStateInternal(form, vertex, True)
    End Sub

    Public Sub AddItemToSelectionStateInspector(form As Form1, shape As PolylineShape)
        AddItemToSelectionStateInternal(form, shape, True)
    End Sub

    Public Sub AddItemToSelectionStateInspector(form As Form1, segment As Segment)
        AddItemToSelectionStateInternal(form, segment, True)
    End Sub

    Public Sub RemoveItemFromSelectionStateInspector(form As Form1, vertex As Vertex)
        RemoveItemFromSelectionStateInternal(form, vertex, True)
    End Sub

    Public Sub RemoveItemFromSelectionStateInspector(form As Form1, shape As PolylineShape)
        RemoveItemFromSelectionStateInternal(form, shape, True)
    End Sub

    Public Sub RemoveItemFromSelectionStateInspector(form As Form1, segment As Segment)
        RemoveItemFromSelectionStateInternal(form, segment, True)
    End Sub

    ' Shared methods to avoid code duplication
    Private Sub AddItemToSelectionStateInternal(form As Form1, vertex As Vertex, Inspector As Boolean)
        ' The same Inspector flag goes to AddItem/RemoveItem and to ApplySelectionFromState.
        ' The kind of item touched and the way the form re-applies always match.
        Try
            GetSelectionStateProvider().GroupSelectionState.AddItem(vertex, Inspector)
            UpdateSelectionState()
            form.ApplySelectionFromState(Inspector)
            form.RequestCanvasRefresh()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub AddItemToSelectionStateInternal(form As Form1, shape As PolylineShape, Inspector As Boolean)
        Try
            GetSelectionStateProvider().GroupSelectionState.AddItem(shape, Inspector)
            UpdateSelectionState()
            form.ApplySelectionFromState(Inspector)
            form.RequestCanvasRefresh()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub AddItemToSelectionStateInternal(form As Form1, segment As Segment, Inspector As Boolean)
        Try
            GetSelectionStateProvider().GroupSelectionState.AddItem(segment, Inspector)
            UpdateSelectionState()
            form.ApplySelectionFromState(Inspector)
            form.RequestCanvasRefresh()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub RemoveItemFromSelectionStateInternal(form As Form1, vertex As Vertex, Inspector As Boolean)
        Try
            GetSelectionStateProvider().GroupSelectionState.RemoveItem(vertex, Inspector)
            UpdateSelectionState()
            form.ApplySelectionFromState(Inspector)
            form.RequestCanvasRefresh()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub RemoveItemFromSelectionStateInternal(form As Form1, shape As PolylineShape, Inspector As Boolean)
        Try
            GetSelectionStateProvider().GroupSelectionState.RemoveItem(shape, Inspector)
            UpdateSelectionState()
            form.ApplySelectionFromState(Inspector)
            form.RequestCanvasRefresh()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub RemoveItemFromSelectionStateInternal(form As Form1, segment As Segment, Inspector As Boolean)
        Try
            GetSelectionStateProvider().GroupSelectionState.RemoveItem(segment, Inspector)
            UpdateSelectionState()
            form.ApplySelectionFromState(Inspector)
            form.RequestCanvasRefresh()
        Catch ex As Exception
        End Try
    End Sub

#End Region

    ' --- Méthodes principales de sélection ---
#Region "Sélection légacy"

    ''' <summary>
    ''' Efface la sélection de tous les éléments
    ''' </summary>
    ''' <param name="form">Référence au formulaire principal</param>
    Public Sub ClearSelection(form As Form1)
        ' Items tagged as Inspector items survive this call.
        ClearSelectionStateNonInspector(form)
    End Sub

    ''' <summary>
    ''' Sélectionne un vertex
    ''' </summary>
    ''' <param name="form">Référence au formulaire principal</param>
    ''' <param name="vertex">Vertex à sélectionner</param>
    Public Sub SelectVertex(form As Form1, vertex As Vertex)
        ' Adds to the current selection; nothing already selected is cleared.
        AddItemToSelectionStateNonInspector(form, vertex)
    End Sub

    ''' <summary>
    ''' Sélectionne un shape
    ''' </summary>
    ''' <param name="form">Référence au formulaire principal</param>
    ''' <param name="shape">Shape à sélectionner</param>
    Public Sub SelectShape(form As Form1, shape As PolylineShape)
        AddItemToSelectionStateNonInspector(form, shape)
    End Sub

    ''' <summary>
    ''' Sélectionne un segment
    ''' </summary>
    ''' <param name="form">Référence au formulaire principal</param>
    ''' <param name="segment">Segment à sélectionner</param>
    Public Sub SelectSegment(form As Form1, segment As Segment)
        AddItemToSelectionStateNonInspector(form, segment)
    End Sub

    Public Sub SelectAllItems(form As Form1)
        SelectAllItemsInSelectionState(form)
    End Sub

#End Region

    ' --- Méthodes utilitaires ---
#Region "Méthodes utilitaires sélection"

    ' Propriété adaptateur pour maintenir la compatibilité avec le code existant
    Public ReadOnly Property GroupSelectionState As GroupSelectionState
        Get
            ' Read through the provider on every access; this module keeps no copy of the
            ' state.
            Return GetSelectionStateProvider().GroupSelectionState
        End Get
    End Property

    ' Propriétés de compatibilité pour maintenir le code existant
    Public ReadOnly Property SelectedVertices As List(Of Vertex)
        Get
            Return GroupSelectionState.GetAllSelectedVertices()
        End Get
    End Property

    Public ReadOnly Property SelectedShapes As List(Of PolylineShape)
        Get
            Return GroupSelectionState.GetAllSelectedShapes()
        End Get
    End Property

    Public ReadOnly Property SelectedSegments As List(Of Segment)
        Get
            Return GroupSelectionState.GetAllSelectedSegments()
        End Get
    End Property

    ''' <summary>
    ''' Indique si un Vertex est sélectionné
    ''' </summary>
    Public Function IsSelected(vertex As Vertex) As Boolean
        Return IsItemSelectedInSelectionState(vertex)
    End Function

    ''' <summary>
    ''' Indique si une Shape est sélectionnée
    ''' </summary>
    Public Function IsSelected(shape As PolylineShape) As Boolean
        Return IsItemSelectedInSelectionState(shape)

    End Function

    ''' <summary>
    ''' Indique si un Segment est sélectionné
    ''' </summary>
    Public Function IsSelected(segment As Segment) As Boolean
        Return IsItemSelectedInSelectionState(segment)
    End Function

    ''' <summary>
    ''' Retourne le nombre total d'éléments sélectionnés (vertices et shapes)
    ''' </summary>
    Public ReadOnly Property SelectionCount As Integer
        Get
            ' Utilisation de la logique centralisée
            Return GroupSelectionState.GetTotalSecondarySelectionCount
        End Get
    End Property

    ' Legacy compatibility properties (can be removed if all usage is updated)
    Public Property SelectedVertex As Vertex
        Get
            ' Reads and writes InteractionState, not the group selection state used by
            ' IsSelected and SelectionCount.
            Return InteractionState.SelectedVertex
        End Get
        Set(value As Vertex)
            InteractionState.SelectedVertex = value
        End Set
    End Property

    ''' <summary>
    ''' Obtient la forme qui possède un vertex donné
    ''' </summary>
    Public Function GetOwnerShapeForVertex(vertex As Vertex) As PolylineShape
        ' A vertex that no shape holds gives Nothing.
        If vertex Is Nothing Then Return Nothing

        Dim vertices As List(Of Vertex) = CanvasManager.GetAllVertices()
        Dim shapes As List(Of PolylineShape) = CanvasManager.GetPolylineShapes()

        ' The owner is the shape whose own vertex list holds the vertex.
        For Each shape In shapes
            If shape IsNot Nothing AndAlso shape.Vertices IsNot Nothing AndAlso shape.Vertices.Contains(vertex) Then
                Return shape
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Sélectionne tous les vertices d'une forme
    ''' </summary>
    Public Sub SelectAllVerticesInShape(form As Form1, shape As PolylineShape)
        ' A null shape, or a shape with no vertices, is a no-op. The existing selection is
        ' kept and the vertices are added to it.
        If shape Is Nothing OrElse shape.Vertices Is Nothing OrElse shape.Vertices.Count = 0 Then
            Return
        End If

        For Each vertex In shape.Vertices
            ' Each vertex goes through the full add path, so the form re-applies and refreshes
            ' once per vertex.
            AddItemToSelectionStateInspector(form, vertex)
        Next
    End Sub

#End Region

    Public ReadOnly Property AllSelectedShapes As List(Of PolylineShape)
        Get
            ' Utilisation de la logique centralisée
            Return GroupSelectionState.GetAllSelectedShapes
        End Get
    End Property

#Region "Méthodes de gestion de la sélection d'Object"

    ''' <summary>
    ''' Checks if any item is currently selected in either the Inspector or Group.
    ''' This is fundamental for many operations.
    ''' </summary>
    Public ReadOnly Property HasSelection As Boolean
        Get
            ' True as soon as either Inspector or non-Inspector items exist.
            Return Not GroupSelectionState.IsEmpty()
        End Get
    End Property

#End Region

#Region "Géometrie de la selection "

    ''' <summary>
    ''' Retourne la boundingbox de tous les shapes et Vertices sélectionnés
    ''' </summary>
    Public Function GetOverallSelectionBounds() As RectangleF

        ' Result is the union of the box around selected shapes and the box around selected
        ' vertices. Example: shapes (0,0,10,10) and vertices (20,5,5,5) give (0,0,25,10). With
        ' nothing selected it stays RectangleF.Empty.
        Dim shapes = SelectionManager.AllSelectedShapes
        Dim vertices = SelectionManager.GroupSelectionState.GetAllSelectedVertices()
        Dim totalBounds = RectangleF.Empty

        ' Handle shapes if any exist
        If (shapes.Count > 0) Then
            ' Calculer la bounding box complète de toutes les formes
            Dim shapeBounds = CalculateTotalBoundingBox(shapes)
            totalBounds = GeometryUtils_Core.CloneRectangleF(shapeBounds) ' Use Core version

        End If

        ' Handle vertices if any exist
        If (vertices.Count > 0) Then
            ' Calculate vertices bounds manually
            Dim verticesBounds = CalculateRectangleFromVertices(vertices)
            ' The vertex box is used alone only when no shape is selected; a flat shape box,
            ' such as one horizontal line, is unioned with it.
            If (shapes.Count = 0) Then
                totalBounds = GeometryUtils_Core.CloneRectangleF(verticesBounds) ' Use Core version
            Else
                totalBounds = RectangleF.Union(totalBounds, verticesBounds)
            End If
        End If

        ' Retourner le résultat (soit une box vide si aucune sélection)
        Return totalBounds
    End Function

#End Region

    Public Function GetOverallSelectionCenter() As PointF
        ' With no selection the bounds are all zero, so the center is (0,0). Example: bounds
        ' (10,20,40,60) give (30,50).
        Dim bounds = GetOverallSelectionBounds()
        ' Calculer et retourner le centre de la bounding box
        Return New PointF(
            bounds.Left + bounds.Width / 2,
            bounds.Top + bounds.Height / 2
        )
    End Function

    ''' <summary>
    ''' Clears the non-Inspector items first, so the list replaces that part of the selection.
    ''' Each SelectShape call refreshes on its own, and the final apply uses the default
    ''' argument. A Nothing list throws at the For Each, and nothing here catches it.
    ''' </summary>
    Public Sub SelectShapes(form As Form1, shapes As List(Of PolylineShape))
        ClearSelection(form)
        For Each shape In shapes
            SelectShape(form, shape)
        Next
        ' After selection changes, apply selection state with bounds adjustment
        form.ApplySelectionFromState()
    End Sub

End Module
