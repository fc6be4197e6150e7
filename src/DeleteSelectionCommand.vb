''' <summary>
''' ICommand for deleting the currently selected shapes and any vertices
''' that become isolated (no longer part of any remaining shape).
''' </summary>
Public Class DeleteSelectionCommand
    Implements ICommand
    Private _model As DrawingModel
    ' List of shape objects to be deleted
    Private _shapesToDelete As List(Of PolylineShape)
    ' List of isolated vertex objects identified during Execute
    Private _verticesToDelete As List(Of Vertex)
    ' Reference to MainForm needed to clear selection state via SelectionManager
    Private _form As Form1

    ''' <summary>
    ''' Initializes a new instance of the DeleteSelectionCommand class.
    ''' </summary>
    ''' <param name="drawingModel">The data model containing the shapes and vertices.</param>
    ''' <param name="shapesToDelete">List of shapes to be deleted.</param>
    ''' <param name="form">The main form instance for UI updates/selection clearing.</param>
    Public Sub New(drawingModel As DrawingModel, shapesToDelete As List(Of PolylineShape), form As Form1)
        _model = drawingModel
        ' The list is copied, so later changes to the caller's list do not change what this
        ' command deletes and restores.
        Me._shapesToDelete = shapesToDelete.ToList() ' Copy list
        Me._verticesToDelete = New List(Of Vertex)() ' Initialize empty
        _form = form
    End Sub
    ''' <summary>
    ''' Isolated vertices are found only while the list is empty, so a redo after undo removes
    ''' the same vertex objects that undo put back.
    ''' </summary>
    Public Sub Execute() Implements ICommand.Execute

        ' --- Identify Isolated Vertices (ONLY ONCE during first Execute) ---
        ' This logic needs to run *before* the shapes are actually removed.
        If Me._verticesToDelete.Count = 0 Then
            ' 1. Get all unique vertices belonging to the shapes being deleted.
            Dim candidateVertices = Me._shapesToDelete.SelectMany(Function(s) s.Vertices).Distinct().ToList()

            ' 2. For each candidate vertex, check if it exists in *any* shape *outside* the set being deleted.
            For Each candidate In candidateVertices
                ' Find all shapes containing this vertex
                Dim shapesContainingVertex = Me._model.FindShapesContaining(candidate)

                ' Check if *ALL* shapes containing this vertex are within the list of shapes TO BE DELETED.
                ' If so, the vertex becomes isolated after these shapes are removed.
                If shapesContainingVertex.All(Function(shape) Me._shapesToDelete.Contains(shape)) Then
                    ' Reached only when every shape holding the candidate is being deleted; a
                    ' vertex shared with a shape that stays is kept.
                    Me._verticesToDelete.Add(candidate)
                End If
            Next candidate
        End If
        ' --- End Identify Isolated Vertices ---


        ' --- Perform Deletion --- 
        ' Remove the selected shapes first
        For Each shape In Me._shapesToDelete
            Me._model.RemoveShape(shape)
        Next shape
        ' Remove the identified isolated vertices
        For Each isolatedVertex In Me._verticesToDelete
            ' Vertices are removed only after every shape that referenced them is gone.
            Me._model.RemoveVertex(isolatedVertex)
        Next isolatedVertex
        ' --- End Perform Deletion ---


        ' --- Clear Selection State ---
        SelectionManager.ClearSelection(_form)
        ' --- End Clear Selection State ---
    End Sub

    ''' <summary>
    ''' Undo runs in reverse order, so each vertex is back in the model before any shape that
    ''' references it.
    ''' </summary>
    Public Sub UnExecute() Implements ICommand.UnExecute
        ' Re-add the formerly isolated vertices FIRST
        For Each isolatedVertex In Me._verticesToDelete
            Me._model.AddExistingVertex(isolatedVertex) ' Use AddExistingVertex to correctly restore the existing vertex
        Next isolatedVertex
        ' Re-add the shapes
        For Each shape In Me._shapesToDelete
            Me._model.AddShape(shape)
        Next shape

        ' --- Restore Selection State (as Individual Selection) ---
        ' Restore the selection by selecting the previously deleted shapes individually.
        For Each shape In Me._shapesToDelete
            ' Execute cleared the selection, so toggling here selects each restored shape.
            SelectionManager.ToggleIndividualShape(shape)
        Next shape
        ' --- End Restore Selection State ---
    End Sub
End Class
