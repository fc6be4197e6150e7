''' <summary>
''' Saves a set of polyline shapes as a library template, with undo and redo. The first Execute asks
''' for a name and a destination category, packs the shapes into shared-vertex geometric data,
''' renders a thumbnail and keeps the finished template. Later Execute calls (redo) reuse that
''' stored template without asking again. Execute adds the template to ShapeLibraryManager and
''' UnExecute removes it by Id, and each refreshes the main form's category tree when the form and
''' its library control exist.
''' </summary>
Public Class AddShapeToLibraryCommand
    Implements ICommand

    Private ReadOnly _shapes As List(Of PolylineShape)
    Private ReadOnly _drawingModel As DrawingModel
    Private _newTemplate As ShapeTemplate
    Private ReadOnly _mainForm As Form1

    Public ReadOnly Property WasExecutedSuccessfully As Boolean
        Get
            ' True once the first run finished building the template; stays False if the user
            ' cancelled, gave a blank name, picked the root category, or there were no shapes.
            Return _newTemplate IsNot Nothing
        End Get
    End Property

    Public Sub New(shapesToSave As List(Of PolylineShape), drawingModel As DrawingModel, form As Form1)
        ' A copy, so later changes to the caller's list do not change what gets saved.
        _shapes = shapesToSave.ToList()
        _drawingModel = drawingModel
        _mainForm = form
    End Sub

    Public Sub Execute() Implements ICommand.Execute
        ' Only the first run prompts; on redo the same template object is added again, so its Id
        ' still matches what UnExecute removes.
        If _newTemplate Is Nothing Then
            ' --- FIRST-RUN LOGIC ---
            ' Prompt user for all information that can become invalid.
            Dim name = InputBox(Get_SHAPE_NAME_Message(), Get_COMMAND_Message(), Get_DEFAULT_NEW_SHAPE_Message())
            ' A cancelled InputBox returns an empty string, so cancelling also ends here with no
            ' template stored.
            If String.IsNullOrWhiteSpace(name) Then Return

            Dim destinationCategory As String
            Using dialog As New frmSelectCategory()
                If dialog.ShowDialog() <> DialogResult.OK Then Return
                destinationCategory = dialog.SelectedCategoryPath
                ' Templates may not be saved directly on the root category; the check ignores
                ' case.
                If destinationCategory.Equals(Get_ROOT_DIRECTORY_Message(), StringComparison.OrdinalIgnoreCase) Then
                    MessageBox.Show(Get_CANNOT_SAVE_ON_ROOT_MESSAGE(),
                                    Get_Saving_Failed_Message(),
                                    MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If
            End Using

            Dim geoData = CreateGeometricClipboardData()
            ' Nothing only for an empty shape list, which leaves the command unexecuted like a
            ' cancel.
            If geoData Is Nothing Then Return

            ' Generate the thumbnail here and store it in the command.
            Dim thumbnail = ThumbnailGenerator.GenerateThumbnail(_shapes, _drawingModel)

            _newTemplate = New ShapeTemplate With {
                .Name = name,
                .Category = destinationCategory,
                .GeometricData = geoData,
                .ThumbnailBytes = thumbnail
            }
        End If

        ' --- All Runs (Execute & Redo) ---
        ShapeLibraryManager.AddTemplate(_newTemplate)

        ' Command is responsible for causing the refresh.
        If _mainForm IsNot Nothing AndAlso _mainForm.ShapeLibraryControl1 IsNot Nothing Then
            ' The tree is rebuilt from the root so the new template's category shows up.
            _mainForm.ShapeLibraryControl1.PopulateCategoryTree(Get_ROOT_DIRECTORY_Message())
            _mainForm.ShowNotification(Get_SHAPE_ADDED_TO_LIBRARY_Message(), NotificationType.Success)
        End If
    End Sub

    Public Sub UnExecute() Implements ICommand.UnExecute
        ' --- UNDO LOGIC ---
        If _newTemplate IsNot Nothing Then
            ' Removes by the Id of the exact template that Execute added.
            ShapeLibraryManager.RemoveTemplate(_newTemplate.Id)

            ' Command is responsible for causing the refresh.
            If _mainForm IsNot Nothing AndAlso _mainForm.ShapeLibraryControl1 IsNot Nothing Then
                _mainForm.ShapeLibraryControl1.PopulateCategoryTree(Get_ROOT_DIRECTORY_Message())
            End If
        End If
    End Sub
    ''' <summary>
    ''' Generates the structured geometric data from a collection of PolylineShapes.
    ''' </summary>
    ''' <returns>A ClipboardData object containing the geometry descriptor.</returns>
    Private Function CreateGeometricClipboardData() As SelectionManager.ClipboardData

        ' An empty shape list produces no data, and Execute treats that as a cancel.
        If _shapes.Count = 0 Then Return Nothing

        Dim data = New SelectionManager.ClipboardData With {
            .UniqueVertexData = New List(Of SelectionManager.ClipboardData.VertexClipboardData)(),
            .ShapeVertexIndices = New List(Of List(Of Integer))(),
            .ShapeProperties = New List(Of Tuple(Of Boolean, Single))()
        }

        ' Distinct stores each vertex shared between shapes only once; for shapes [A,B,C] and
        ' [C,D] the unique list is A,B,C,D with indices 0 to 3.
        Dim uniqueVertices = _shapes.SelectMany(Function(shape) shape.Vertices).Distinct().ToList()
        Dim vertexToIndexMap As New Dictionary(Of Vertex, Integer)()
        For i = 0 To uniqueVertices.Count - 1
            Dim v = uniqueVertices(i)
            ' Add cannot hit a duplicate key because Distinct and the dictionary both use the
            ' default equality for Vertex.
            vertexToIndexMap.Add(v, i)
            data.UniqueVertexData.Add(New SelectionManager.ClipboardData.VertexClipboardData With {
                .Position = v.Position,
                .BendRadius = v.BendRadius,
                .TangentDistance = v.TangentDistance,
                .BulgeFactor = v.BulgeFactor,
                .TangentDistance1 = v.TangentDistance1,
                .TangentDistance2 = v.TangentDistance2,
                .StoredGeometry = v.GetStoredGeometry()
            })
        Next


        For Each shape In _shapes
            ' Each shape becomes indices into UniqueVertexData; continuing the example, the shapes
            ' store [0,1,2] and [2,3], so C is referenced twice but saved once.
            data.ShapeVertexIndices.Add(shape.Vertices.Select(Function(v) vertexToIndexMap(v)).ToList())
            ' ShapeProperties lines up with ShapeVertexIndices by position: Item1 is the closed
            ' flag, Item2 the thickness.
            data.ShapeProperties.Add(New Tuple(Of Boolean, Single)(shape.IsClosed, shape.Thickness))
        Next

        Return data
    End Function
End Class
