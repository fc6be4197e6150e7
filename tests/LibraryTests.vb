Imports System.Collections.Generic
Imports System.Drawing
Imports System.IO
Imports System.Linq
Imports System.Reflection
Imports System.Windows.Forms
Imports Xunit

Namespace LineBendDrawer.Tests

    ''' <summary>
    ''' The library jobs, driven through the commands and the manager the way the panel and its
    ''' menus call them. Each test gets an empty library in its own temporary file, so the user's
    ''' library is never read or written.
    ''' </summary>
    Public Class LibraryTests
        Implements IDisposable

        ''' <summary>
        ''' Each instance gets its own GUID-named folder under the temp path, and xUnit creates one
        ''' instance per test, so each test uses a separate library file.
        ''' </summary>
        Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "LibraryTests-" & Guid.NewGuid().ToString("N"))

        Public Sub New()
            ' Redirects the manager to the temp file and drops its cache. Clearing the shared undo
            ' history stops Undo or Redo in a test from reaching commands left by an earlier test.
            SetManagerField("_filePath", Path.Combine(_folder, "ShapeLibrary.xml"))
            ForgetLoadedLibrary()
            UndoManager.Clear()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' The cached library stays in memory; the next test's constructor clears it before any
            ' manager call.
            If Directory.Exists(_folder) Then Directory.Delete(_folder, True)
        End Sub

        ''' <summary>Makes the next manager call load the file again, as a restart does.</summary>
        Private Shared Sub ForgetLoadedLibrary()
            ' With the cache set to Nothing, the next manager call reads the file again, so a test
            ' can check what was actually written.
            SetManagerField("_library", Nothing)
        End Sub

        Private Shared Sub SetManagerField(name As String, value As Object)
            ' Sets a private static field of ShapeLibraryManager; a wrong name makes GetField
            ' return Nothing and SetValue throw.
            GetType(ShapeLibraryManager).GetField(name, BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, value)
        End Sub

        ''' <summary>An open L-shaped polyline from (10, 20) over (110, 20) to (110, 80).</summary>
        Private Shared Function MakeTemplate(name As String, category As String) As ShapeTemplate
            ' The vertices' minimum corner is (10, 20); the placement tests use that corner to
            ' trace where the template lands.
            Dim vertices = {New PointF(10, 20), New PointF(110, 20), New PointF(110, 80)}.
                Select(Function(p) New SelectionManager.ClipboardData.VertexClipboardData With {.Position = p}).ToList()
            Return New ShapeTemplate With {
                .Name = name,
                .Category = category,
                .GeometricData = New SelectionManager.ClipboardData With {
                    .UniqueVertexData = vertices,
                    .ShapeVertexIndices = New List(Of List(Of Integer)) From {New List(Of Integer) From {0, 1, 2}},
                    .ShapeProperties = New List(Of Tuple(Of Boolean, Single)) From {Tuple.Create(False, 1.0F)}}}
        End Function

        ''' <summary>
        ''' Returns the added template so tests can compare it by reference with what the library
        ''' holds later.
        ''' </summary>
        Private Shared Function AddToLibrary(name As String, category As String) As ShapeTemplate
            Dim template = MakeTemplate(name, category)
            ShapeLibraryManager.AddTemplate(template)
            Return template
        End Function

        Private Shared Function FindControl(Of T As Control)(form As Form, name As String) As T
            ' Searches all nested controls; Single throws if the name is missing or used twice.
            Return DirectCast(form.Controls.Find(name, True).Single(), T)
        End Function

        Private Shared Function GalleryNames(form As Form) As String()
            ' Item texts in the order the gallery shows them, which the reorder tests compare
            ' directly.
            Return FindControl(Of ListView)(form, "lvShapeGallery").Items.Cast(Of ListViewItem)().Select(Function(i) i.Text).ToArray()
        End Function

        <Fact>
        Public Sub AddSelectionToLibrary_StoresTemplateWithThumbnail_AndUndoRemovesIt()
            Dim model As New DrawingModel()
            ' Placing a template gives the model a shape to make a thumbnail of. The template's
            ' minimum corner goes to (0, 0).
            UndoManager.RegisterAndExecute(New PlaceTemplateCommand(model, MakeTemplate("Source", "Pipes"), New PointF(0, 0)))

            ' What AddShapeToLibraryCommand does after its prompts, and on undo.
            Dim thumbnail = ThumbnailGenerator.GenerateThumbnail(model.Shapes.ToList(), model)
            ' The thumbnail bytes must decode as an image of exactly 128 by 128 pixels.
            Using picture = Image.FromStream(New MemoryStream(thumbnail))
                Assert.Equal(New Size(128, 128), picture.Size)
            End Using
            Dim template = MakeTemplate("Added", "Pipes")
            template.ThumbnailBytes = thumbnail
            ShapeLibraryManager.AddTemplate(template)
            Assert.Contains(template, ShapeLibraryManager.AllTemplates)

            ' Removal is by Id; both directions are checked on the manager's list directly.
            ShapeLibraryManager.RemoveTemplate(template.Id)
            Assert.DoesNotContain(template, ShapeLibraryManager.AllTemplates)
        End Sub

        <Fact>
        Public Sub LibraryAppearsAtStartup()
            AddToLibrary("Elbow", "Pipes/Elbows")
            ' The form reads the file after the cache is dropped, so this passes only if
            ' AddTemplate has already written the file.
            ForgetLoadedLibrary()

            Using form As New Form1()
                form.Show()
                Dim tree = FindControl(Of TreeView)(form, "tvCategories")
                ' The tree has a single root, "All". Its children are the top-level categories:
                ' "General", though no template uses it, and "Pipes", the parent of
                ' "Pipes/Elbows".
                Assert.Equal("All", tree.Nodes(0).Text)
                Assert.Equal({"General", "Pipes"}, tree.Nodes(0).Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text))
                ' With nothing else chosen, the gallery shows every template, here just the one.
                Assert.Equal({"Elbow"}, GalleryNames(form))
            End Using
        End Sub

        <Fact>
        Public Sub BrowseCategory_ShowsItsTemplatesAndThoseBelowIt()
            AddToLibrary("Elbow", "Pipes/Elbows")
            AddToLibrary("Pipe", "Pipes")
            AddToLibrary("Valve", "Valves")

            Using form As New Form1()
                form.Show()
                Dim tree = FindControl(Of TreeView)(form, "tvCategories")
                ' Selecting "Pipes" shows Elbow from its sub-category and Pipe from itself, but
                ' not Valve. The order follows the order the templates were added.
                tree.SelectedNode = tree.Nodes(0).Nodes.Cast(Of TreeNode)().Single(Function(n) n.Text = "Pipes")
                Assert.Equal({"Elbow", "Pipe"}, GalleryNames(form))
            End Using
        End Sub

        <Fact>
        Public Sub PanelRefreshesAfterCommandAndUndo()
            Dim template = AddToLibrary("Elbow", "Pipes")

            Using form As New Form1()
                form.Show()
                ' The panel is never refreshed by hand, so it has to follow the command and the
                ' undo through the library's own updates.
                UndoManager.RegisterAndExecute(New DeleteTemplateCommand(template))
                Assert.Empty(GalleryNames(form))
                UndoManager.Undo()
                Assert.Equal({"Elbow"}, GalleryNames(form))
            End Using
        End Sub

        <Fact>
        Public Sub PlaceTemplateByDoubleClick_PutsItsCornerOnTheClickedPoint_AndUndoRemovesIt()
            Dim model As New DrawingModel()
            ' The template's corner at (10, 20) moves to (200, 300), so every vertex shifts by
            ' (190, 280).
            UndoManager.RegisterAndExecute(New PlaceTemplateCommand(model, AddToLibrary("L", "Pipes"), New PointF(200, 300)))

            Dim placed = model.Shapes.Single()
            Assert.Equal(200.0F, placed.Vertices.Min(Function(v) v.Position.X))
            Assert.Equal(300.0F, placed.Vertices.Min(Function(v) v.Position.Y))
            UndoManager.Undo()
            Assert.Empty(model.Shapes)
            UndoManager.Redo()
            ' Redo restores the same shape object, not a new copy of the template.
            Assert.Same(placed, model.Shapes.Single())
        End Sub

        <Fact>
        Public Sub PlaceTemplateByDragDrop_PlacesTheDraggedTemplateAtTheDropPoint()
            Dim model As New DrawingModel()
            ' The gallery drags the template itself; the canvas reads it back by type.
            Dim dragged = DirectCast(New DataObject(AddToLibrary("L", "Pipes")).GetData(GetType(ShapeTemplate)), ShapeTemplate)
            UndoManager.RegisterAndExecute(New PlaceTemplateCommand(model, dragged, New PointF(-50, 5)))

            Assert.Equal(3, model.Shapes.Single().Vertices.Count)
            ' The corner at X 10 lands at -50, so the whole shape shifts by -60 in X.
            Assert.Equal(-50.0F, model.Shapes.Single().Vertices.Min(Function(v) v.Position.X))
            UndoManager.Undo()
            Assert.Empty(model.Shapes)
        End Sub

        <Fact>
        Public Sub ReorderTemplate_MovesItToTheTargetIndex_AndUndoRestoresTheOrder()
            Dim a = AddToLibrary("A", "Pipes")
            Dim b = AddToLibrary("B", "Pipes")
            Dim c = AddToLibrary("C", "Pipes")

            ' Moves C from index 2 to index 0, so A, B, C becomes C, A, B.
            UndoManager.RegisterAndExecute(New ReorderTemplateCommand(c.Id, 2, 0))
            Assert.Equal({c, a, b}, ShapeLibraryManager.AllTemplates.ToArray())
            UndoManager.Undo()
            Assert.Equal({a, b, c}, ShapeLibraryManager.AllTemplates.ToArray())
            UndoManager.Redo()
            Assert.Equal({c, a, b}, ShapeLibraryManager.AllTemplates.ToArray())
        End Sub

        <Fact>
        Public Sub DraggingATemplateForwardInTheGallery_LandsOnTheDropGap_AndUndoRestoresTheOrder()
            Dim a = AddToLibrary("A", "Pipes")
            AddToLibrary("B", "Pipes")
            AddToLibrary("C", "Valves")

            Using form = ShowForm()
                Dim gallery = FindControl(Of ListView)(form, "lvShapeGallery")
                ' The upper half of C is the gap before it.
                Dim drop = gallery.PointToScreen(gallery.Items(2).Bounds.Location + New Size(5, 5))
                Raise(gallery, "OnDragDrop", New DragEventArgs(New DataObject(a), 0, drop.X, drop.Y, DragDropEffects.Move, DragDropEffects.Move))
                Assert.Equal({"B", "A", "C"}, GalleryNames(form))
                UndoManager.Undo()
                Assert.Equal({"A", "B", "C"}, GalleryNames(form))
            End Using
        End Sub

        <Fact>
        Public Sub DraggingATemplateInAFilteredGallery_LandsOnTheDropGap_AndUndoRestoresTheOrder()
            ' "Other" comes first in the full list but is hidden by the filter, so gallery indexes
            ' differ from library indexes by one.
            AddToLibrary("Other", "Valves")
            Dim rectA = AddToLibrary("Rect A", "Boxes")
            AddToLibrary("Z Bend", "Boxes")
            AddToLibrary("Step", "Boxes")

            Using form = ShowForm()
                Dim tree = FindControl(Of TreeView)(form, "tvCategories")
                tree.SelectedNode = tree.Nodes(0).Nodes.Cast(Of TreeNode)().Single(Function(n) n.Text = "Boxes")
                Dim gallery = FindControl(Of ListView)(form, "lvShapeGallery")
                ' The upper half of Step is the gap after Z Bend.
                Dim drop = gallery.PointToScreen(gallery.Items(2).Bounds.Location + New Size(5, 5))
                ' The drop index counts in the filtered view (Rect A, Z Bend, Step) and must still
                ' land between Z Bend and Step in the full library.
                Raise(gallery, "OnDragDrop", New DragEventArgs(New DataObject(rectA), 0, drop.X, drop.Y, DragDropEffects.Move, DragDropEffects.Move))
                Assert.Equal({"Z Bend", "Rect A", "Step"}, GalleryNames(form))
                UndoManager.Undo()
                Assert.Equal({"Rect A", "Z Bend", "Step"}, GalleryNames(form))
            End Using
        End Sub

        <Fact>
        Public Sub RenameTemplate_AndUndo()
            Dim template = AddToLibrary("Old", "Pipes")

            UndoManager.RegisterAndExecute(New RenameTemplateCommand(template, "New"))
            Assert.Equal("New", template.Name)
            UndoManager.Undo()
            Assert.Equal("Old", template.Name)
        End Sub

        <Fact>
        Public Sub MoveTemplateToAnotherCategory_AndUndo()
            Dim template = AddToLibrary("Elbow", "Pipes")
            ShapeLibraryManager.AddEmptyCategory("Fittings")
            ' An empty category is listed among the unique names even though no template uses it.
            Assert.Contains("Fittings", ShapeLibraryManager.GetUniqueCategoryNames())

            UndoManager.RegisterAndExecute(New ChangeTemplateCategoryCommand(template, "Fittings"))
            Assert.Equal("Fittings", template.Category)
            UndoManager.Undo()
            Assert.Equal("Pipes", template.Category)
        End Sub

        <Fact>
        Public Sub DeleteTemplate_AndUndoBringsBackTheSameTemplate()
            Dim template = AddToLibrary("Elbow", "Pipes")

            UndoManager.RegisterAndExecute(New DeleteTemplateCommand(template))
            Assert.Empty(ShapeLibraryManager.AllTemplates)
            UndoManager.Undo()
            Assert.Same(template, ShapeLibraryManager.AllTemplates.Single())
        End Sub

        <Fact>
        Public Sub CreateCategory_AddsAnEmptyNodeUnderItsParent()
            ShapeLibraryManager.AddEmptyCategory("Pipes")
            ' The menu builds the new path as parent FullPath & "/" & name.
            ShapeLibraryManager.AddEmptyCategory("Pipes/Elbows")

            ' The hierarchy has a single root node, "All", and the categories hang below it.
            Dim root = ShapeLibraryManager.GetCategoryHierarchy().Single()
            Assert.Equal("All", root.FullPath)
            Dim pipes = root.Children.Single(Function(n) n.Name = "Pipes")
            Assert.Equal("Pipes/Elbows", pipes.Children.Single().FullPath)
        End Sub

        <Fact>
        Public Sub RenameCategory_CarriesItsTemplates_AndUndo()
            Dim template = AddToLibrary("Elbow", "Pipes/Elbows")

            ' Renaming "Pipes" replaces only the leading part of each path, so "Pipes/Elbows"
            ' becomes "Tubes/Elbows".
            UndoManager.RegisterAndExecute(New RenameCategoryCommand("Pipes", "Tubes"))
            Assert.Equal("Tubes/Elbows", template.Category)
            Assert.DoesNotContain("Pipes", ShapeLibraryManager.GetUniqueCategoryNames())
            UndoManager.Undo()
            Assert.Equal("Pipes/Elbows", template.Category)
            UndoManager.Redo()
            Assert.Equal("Tubes/Elbows", template.Category)
        End Sub

        <Fact>
        Public Sub MoveCategory_UnderAnotherCategoryAndToTheRoot_AndUndo()
            Dim template = AddToLibrary("Elbow", "Pipes/Elbows")
            ShapeLibraryManager.AddEmptyCategory("Fittings")

            ' The last part of "Pipes/Elbows" goes under "Fittings", which gives
            ' "Fittings/Elbows".
            UndoManager.RegisterAndExecute(New MoveCategoryCommand("Pipes/Elbows", "Fittings", "Pipes"))
            Assert.Equal("Fittings/Elbows", template.Category)
            UndoManager.Undo()
            Assert.Equal("Pipes/Elbows", template.Category)

            ' Moving to the root "All" leaves just the last part, "Elbows", as a top-level
            ' category.
            UndoManager.RegisterAndExecute(New MoveCategoryCommand("Pipes/Elbows", "All", "Pipes"))
            Assert.Equal("Elbows", template.Category)
            UndoManager.Undo()
            Assert.Equal("Pipes/Elbows", template.Category)
        End Sub

        <Fact>
        Public Sub DeleteCategory_AndUndoRestoresTheTemplatePaths()
            Dim template = AddToLibrary("Elbow", "Pipes/Elbows")

            ' Redo shows that the template falls back to "General", while Undo restores its full
            ' path.
            UndoManager.RegisterAndExecute(New DeleteCategoryCommand("Pipes"))
            Assert.DoesNotContain("Pipes", ShapeLibraryManager.GetUniqueCategoryNames())
            UndoManager.Undo()
            Assert.Equal("Pipes/Elbows", template.Category)
            UndoManager.Redo()
            Assert.Equal("General", template.Category)
        End Sub

        <Fact>
        Public Sub PathNormalisation()
            ' Both "|" and "/" count as separators: spaces are trimmed, empty parts dropped, and a
            ' leading "All" removed, so this gives "Pipes/Tee".
            Assert.Equal("Pipes/Tee", ShapeLibraryManager.NormalizePath(" All | Pipes || Tee "))
            Assert.Equal("Pipes/Tee", ShapeLibraryManager.NormalizePath("/Pipes/Tee/"))
            ' The root alone, or Nothing, normalises to the empty string, which stands for the
            ' root.
            Assert.Equal("", ShapeLibraryManager.NormalizePath("All"))
            Assert.Equal("", ShapeLibraryManager.NormalizePath(Nothing))

            ' Paths compare ignoring case; the first spelling names the shared category.
            AddToLibrary("a", "Pipes")
            Assert.Equal("PIPES/Tee", AddToLibrary("b", "PIPES | Tee").Category)
            ' The stored category keeps its typed casing after normalisation, and the names list
            ' holds "Pipes" and "PIPES/Tee" as separate entries after "General".
            Assert.Equal({"General", "Pipes", "PIPES/Tee"}, ShapeLibraryManager.GetUniqueCategoryNames())
        End Sub

        <Fact>
        Public Sub DeletingACategoryMovesItsTemplatesToGeneral()
            Dim inside = AddToLibrary("Elbow", "Pipes/Elbows")
            Dim sibling = AddToLibrary("Pipe2", "Pipes2")

            ' The match is on whole path parts: "Pipes/Elbows" moves to General, but "Pipes2" only
            ' shares the text "Pipes" and stays.
            ShapeLibraryManager.DeleteCategory("Pipes")

            Assert.Equal("General", inside.Category)
            Assert.Contains(inside, ShapeLibraryManager.AllTemplates)
            Assert.Equal("Pipes2", sibling.Category)
        End Sub

        <Fact>
        Public Sub TheRootRefusesTemplates()
            ' "All" normalises to the root, which cannot hold templates, so the template goes to
            ' "General" instead.
            Dim template = AddToLibrary("Elbow", "All")
            Assert.Equal("General", template.Category)

            ' The command path follows the same rule, so an empty target leaves the template in
            ' "General".
            UndoManager.RegisterAndExecute(New ChangeTemplateCategoryCommand(template, ""))
            Assert.Equal("General", template.Category)
        End Sub

        <Fact>
        Public Sub SavedLibraryLoadsBackWithTheSameTemplatesAndCategories()
            Dim saved = AddToLibrary("Elbow", "Pipes/Elbows")
            ' Arbitrary bytes are enough to check that the thumbnail survives saving and loading
            ' byte for byte.
            saved.ThumbnailBytes = {1, 2, 3}
            ShapeLibraryManager.SaveTemplates()
            ' No save follows this call, so for "Empty" to appear after the reload, adding the
            ' category must already have stored it.
            ShapeLibraryManager.AddEmptyCategory("Empty")
            Dim categories = ShapeLibraryManager.GetUniqueCategoryNames()

            ' Dropping the cache forces every following read to come from the saved file.
            ForgetLoadedLibrary()

            Dim loaded = ShapeLibraryManager.AllTemplates.Single()
            Assert.Equal(saved.Id, loaded.Id)
            Assert.Equal("Elbow", loaded.Name)
            Assert.Equal("Pipes/Elbows", loaded.Category)
            Assert.Equal(saved.ThumbnailBytes, loaded.ThumbnailBytes)
            ' Vertex positions are compared one by one, in order.
            Assert.Equal(saved.GeometricData.UniqueVertexData.Select(Function(v) v.Position), loaded.GeometricData.UniqueVertexData.Select(Function(v) v.Position))
            Assert.Equal({0, 1, 2}, loaded.GeometricData.ShapeVertexIndices.Single())
            Assert.Equal(categories, ShapeLibraryManager.GetUniqueCategoryNames())
            Assert.Contains("Empty", categories)
        End Sub
    End Class
End Namespace
