Imports System.IO
Imports System.Reflection
Imports Xunit

Namespace LineBendDrawer.Tests

    ''' <summary>
    ''' Library placement paths that LibraryTests leaves out (L3, L4, the category dialog of L5/L7)
    ''' and the inspector jobs (I1-I6, I8, I9), driven through the controls and handlers of a shown
    ''' Form1. The library lives in a temporary file, so the user's library is never touched.
    ''' </summary>
    <Collection("Program state")>
    Public Class LibraryInspectorJobTests
        Implements IDisposable

        ''' <summary>
        ''' Each instance gets its own folder under the temp path, named with a fresh GUID. xUnit
        ''' creates a new instance for every test, so each test has its own library file. The folder
        ''' is not created here, so Dispose deletes it only if it exists.
        ''' </summary>
        Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "LibraryInspectorJobTests-" & Guid.NewGuid().ToString("N"))

        Public Sub New()
            ' Points the library manager's private static path at the temp file and clears its
            ' cached library. The next manager call then loads from the temp location and starts
            ' empty.
            SetLibraryField("_filePath", Path.Combine(_folder, "ShapeLibrary.xml"))
            SetLibraryField("_library", Nothing)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Clears the cache again so later tests do not see this test's templates, then removes
            ' the folder and everything in it.
            SetLibraryField("_library", Nothing)
            If Directory.Exists(_folder) Then Directory.Delete(_folder, True)
        End Sub

        Private Shared Sub SetLibraryField(name As String, value As Object)
            ' Sets a private static field of ShapeLibraryManager by reflection. The name must
            ' match a field of that class exactly; otherwise GetField returns Nothing and SetValue
            ' throws.
            GetType(ShapeLibraryManager).GetField(name, BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, value)
        End Sub

        ''' <summary>Saves an L-shaped line from (10, 20) over (110, 20) to (110, 80) in the library.</summary>
        Private Shared Function AddLTemplate() As ShapeTemplate
            ' Three world points; the single index list 0, 1, 2 joins them in order into one
            ' shape, and the shape gets one properties tuple.
            Dim vertices = {New PointF(10, 20), New PointF(110, 20), New PointF(110, 80)}.
                Select(Function(p) New SelectionManager.ClipboardData.VertexClipboardData With {.Position = p}).ToList()
            Dim template As New ShapeTemplate With {
                .Name = "L",
                .Category = "Pipes",
                .GeometricData = New SelectionManager.ClipboardData With {
                    .UniqueVertexData = vertices,
                    .ShapeVertexIndices = New List(Of List(Of Integer)) From {New List(Of Integer) From {0, 1, 2}},
                    .ShapeProperties = New List(Of Tuple(Of Boolean, Single)) From {Tuple.Create(False, 1.0F)}}}
            ' The template goes through the manager, so it is in the library before any form is
            ' shown and loads into the gallery.
            ShapeLibraryManager.AddTemplate(template)
            Return template
        End Function

        ''' <summary>
        ''' Checks the minimum X and minimum Y of all vertices to two decimals. For the L template
        ''' both minima come from its first vertex (10, 20), so this finds where that corner landed.
        ''' </summary>
        Private Shared Sub AssertCornerAt(shape As PolylineShape, world As PointF)
            Assert.Equal(world.X, shape.Vertices.Min(Function(v) v.Position.X), 2)
            Assert.Equal(world.Y, shape.Vertices.Min(Function(v) v.Position.Y), 2)
        End Sub

        <Fact>
        Public Sub L3_ActivatingAGalleryItemThenClickingTheCanvasPlacesTheTemplateThereSelected()
            AddLTemplate()
            Using form = ShowForm()
                ' Searches the whole library control for the gallery by name; Single throws if the
                ' name is missing or appears twice.
                Dim gallery = DirectCast(form.ShapeLibraryControl1.Controls.Find("lvShapeGallery", True).Single(), ListView)
                gallery.Items(0).Selected = True
                ' Activating the selected first item puts the canvas into template placement,
                ' which the next assertion checks before any click.
                Raise(gallery, "OnItemActivate", EventArgs.Empty)
                Assert.True(form.CanvasControl1.IsPlacingTemplate)

                Dim click As New Point(300, 200)
                ' A move first, so the canvas knows the pointer position, then a press and a
                ' release at the same point, as a real click sends.
                For Each method In {"OnMouseMove", "OnMouseDown", "OnMouseUp"}
                    Raise(form.CanvasControl1.Panel, method, New MouseEventArgs(MouseButtons.Left, 1, click.X, click.Y, 0))
                Next

                ' The expected corner is the click converted to world coordinates with the current
                ' view, so the check holds at any zoom or pan.
                AssertCornerAt(form.DrawingModel.Shapes.Single(), ViewManager.ScreenToWorld(click))
                Assert.False(form.CanvasControl1.IsPlacingTemplate)
                ' The release of the placing click, on the copy's own corner, leaves the copy selected.
                Assert.True(SelectionManager.IsShapeSelected(form.DrawingModel.Shapes.Single()))
            End Using
        End Sub

        <Fact>
        Public Sub L4_DroppingATemplateOnTheCanvasPlacesItAtTheDropPoint()
            Dim template = AddLTemplate()
            Using form = ShowForm()
                Dim panel = form.CanvasControl1.Panel
                Dim drop As New Point(250, 150)
                Dim screen = panel.PointToScreen(drop)
                ' Drag-drop event coordinates are in screen space, so the panel point goes through
                ' PointToScreen first. The data object carries the template object itself.
                Raise(panel, "OnDragDrop", New DragEventArgs(New DataObject(template), 0, screen.X, screen.Y, DragDropEffects.Copy, DragDropEffects.Copy))

                AssertCornerAt(form.DrawingModel.Shapes.Single(), ViewManager.ScreenToWorld(drop))
                ' One undo empties the model, which shows that the drop was registered as a single
                ' undoable step.
                UndoManager.Undo()
                Assert.Empty(form.DrawingModel.Shapes)
            End Using
        End Sub

        <Fact>
        Public Sub L5_CategoryDialogStillGivesTheChosenPathAfterItCloses()
            ' With "Pipes" created, the dialog's tree holds more than its root, yet the typed name
            ' must still go under the preselected root.
            ShapeLibraryManager.AddEmptyCategory("Pipes")
            Using dialog As New frmSelectCategory()
                dialog.Show()
                ' The root node is preselected; a typed name becomes a sub-category of it.
                dialog.txtNewSubcategory.Text = "Elbows"
                ' PerformClick runs the OK handler, which may close the dialog. The chosen path is
                ' then read afterwards, from the closed dialog.
                dialog.btnOK.PerformClick()
                ' NormalizePath drops the root name, so a sub-category directly under the root
                ' reduces to "Elbows".
                Assert.Equal("Elbows", ShapeLibraryManager.NormalizePath(dialog.SelectedCategoryPath))
            End Using
        End Sub

        ''' <summary>A shown form with an open, unselected line (0,0)-(100,0)-(100,100) and the inspector open.</summary>
        Private Shared Function FormWithInspector(ByRef shape As PolylineShape) As Form1
            Dim form = ShowForm()
            shape = DrawLine(form.DrawingModel, New PointF(0, 0), New PointF(100, 0), New PointF(100, 100))
            ' Unselected, so the shape's row starts closed.
            SelectionManager.ClearSelection(form)
            ' The inspector opens after the selection is cleared, so its grid is built with the
            ' shape row closed. The short pump lets the pane finish showing.
            form.ToggleInspectorPane()
            Pump(50)
            Return form
        End Function

        Private Shared Function RowOf(grid As DataGridView, target As Object) As Integer
            ' Matches the bound row whose target is the same object (reference comparison with
            ' Is). First throws if the object has no row, for example a segment whose shape row is
            ' closed.
            Return grid.Rows.Cast(Of DataGridViewRow)().First(Function(r) DirectCast(r.DataBoundItem, InspectorGridManager.InspectorRow).TargetObject Is target).Index
        End Function

        Private Shared Function Targets(Of T)(grid As DataGridView) As List(Of T)
            ' Returns the targets of the given type in row order, so First and Last are the first
            ' and last segments as the grid lists them.
            Return grid.Rows.Cast(Of DataGridViewRow)().Select(Function(r) DirectCast(r.DataBoundItem, InspectorGridManager.InspectorRow).TargetObject).OfType(Of T)().ToList()
        End Function

        ''' <summary>Opens the row of the shape or group with its expander cell, as a click on it does.</summary>
        Private Shared Sub Expand(grid As DataGridView, target As Object)
            ' Calls the grid's own cell-click handler with the expander column and the target's
            ' current row index, so the test follows the same path as a user click.
            InspectorGridManager.HandleCellClick(grid, New DataGridViewCellEventArgs(grid.Columns("colExpander").Index, RowOf(grid, target)))
        End Sub

        ''' <summary>Types the text into the cell and commits it, as Enter does.</summary>
        Private Shared Sub EditCell(grid As DataGridView, target As Object, column As String, text As String)
            grid.CurrentCell = grid(column, RowOf(grid, target))
            ' BeginEdit(True) selects all existing text, so setting the editor's text replaces the
            ' old value. The assertion fails if the cell is read-only.
            Assert.True(grid.BeginEdit(True))
            grid.EditingControl.Text = text
            ' EndEdit commits through the grid's normal parse path. The pump lets any deferred
            ' refresh run before the caller reads the model.
            grid.EndEdit()
            Pump(50)
        End Sub

        <Fact>
        Public Sub I1_ToggleShowsTheInspectorWithTheShapeRowAndHidesIt()
            Dim shape As PolylineShape = Nothing
            Using form = FormWithInspector(shape)
                ' Panel1Collapsed being False means the inspector side of the main split is
                ' visible.
                Assert.False(form.mainSplitContainer.Panel1Collapsed)
                Dim grid = form.InspectorControl.Grid
                Dim row = grid.Rows(RowOf(grid, shape))
                Assert.NotEqual(UIStrings.NotApplicable, row.Cells("colName").Value)
                ' The shape row's start X shows the first vertex at (0, 0), formatted to two
                ' decimals.
                Assert.Equal("0.00", row.Cells("colStartX").Value)

                form.ToggleInspectorPane()
                Assert.True(form.mainSplitContainer.Panel1Collapsed)
            End Using
        End Sub

        <Fact>
        Public Sub I2_ExpanderOpensAndClosesTheShape_AndTabWalksTheEditableCells()
            Dim shape As PolylineShape = Nothing
            Using form = FormWithInspector(shape)
                Dim grid = form.InspectorControl.Grid
                Expand(grid, shape)
                ' Two segments and the middle vertex below the shape.
                Assert.Equal(4, grid.RowCount)

                Dim firstSegment = Targets(Of Segment)(grid).First()
                Dim vertex = Targets(Of Vertex)(grid).Single()
                grid.Focus()
                ' The current cell starts on the first segment's end Y, so one Tab has to leave
                ' that segment's row.
                grid.CurrentCell = grid("colEndY", RowOf(grid, firstSegment))
                Dim tab = Sub(keys As Keys)
                              Dim message As New Message()
                              ' ProcessCmdKey is protected, so it is invoked by reflection with a
                              ' blank Message and the key combination under test.
                              form.InspectorControl.GetType().GetMethod("ProcessCmdKey", BindingFlags.Instance Or BindingFlags.NonPublic).
                                  Invoke(form.InspectorControl, New Object() {message, keys})
                          End Sub
                ' EndY is the segment's last editable cell; the next is the vertex's radius.
                tab(Keys.Tab)
                Assert.Equal(RowOf(grid, vertex), grid.CurrentCell.RowIndex)
                Assert.Equal("colRadius", grid.CurrentCell.OwningColumn.Name)
                ' Shift+Tab walks back from the vertex's radius to the segment's end Y, which is
                ' the reverse of the forward step.
                tab(Keys.Tab Or Keys.Shift)
                Assert.Equal("colEndY", grid.CurrentCell.OwningColumn.Name)

                ' Clicking the expander of an open shape closes it, which leaves only the shape's
                ' own row.
                Expand(grid, shape)
                Assert.Equal(1, grid.RowCount)

                ' A shape under an opened group opens as well: group, shape, its three rows, the other shape.
                Dim other = DrawLine(form.DrawingModel, New PointF(200, 0), New PointF(300, 0))
                ' The group is made through the undo manager, like a user action. Clearing the
                ' selection and refreshing then rebuild the grid, so the group row starts closed.
                UndoManager.RegisterAndExecute(New CreateSuperGroupCommand(form.DrawingModel, New List(Of PolylineShape) From {shape, other}))
                SelectionManager.ClearSelection(form)
                InspectorManager.RefreshInspector(form.InspectorControl)
                Expand(grid, form.DrawingModel.SuperGroups.Single())
                Expand(grid, shape)
                Assert.Equal(6, grid.RowCount)
            End Using
        End Sub

        <Fact>
        Public Sub I3_ClickingASegmentRowFocusesThatSegment()
            Dim shape As PolylineShape = Nothing
            Using form = FormWithInspector(shape)
                Dim grid = form.InspectorControl.Grid
                Expand(grid, shape)
                Dim segment = Targets(Of Segment)(grid).Last()
                ' Only the current cell moves, with no click raised, and this alone must make the
                ' segment the inspector's focus component.
                grid.CurrentCell = grid("colName", RowOf(grid, segment))
                Assert.Same(segment, SelectionManager.InspectorFocusComponent)
            End Using
        End Sub

        <Fact>
        Public Sub I4_I5_EditingASegmentsLengthAngleAndStartChangesIt()
            Dim shape As PolylineShape = Nothing
            Using form = FormWithInspector(shape)
                Dim grid = form.InspectorControl.Grid
                Expand(grid, shape)
                Dim segment = Targets(Of Segment)(grid).First()

                ' The first segment runs from (0, 0) to (100, 0), so its length starts at 100 and
                ' its angle at 0 before these edits.
                EditCell(grid, segment, "colLength", "150")
                Assert.Equal(150.0, segment.Length, 1)
                ' The degree sign is typed as part of the text, so the angle cell's parser has to
                ' accept it.
                EditCell(grid, segment, "colAngle", "45°")
                Assert.Equal(45.0, segment.Angle, 1)
                ' Start X belongs to the first vertex, so the edit is read back through the
                ' segment's start vertex.
                EditCell(grid, segment, "colStartX", "-20")
                Assert.Equal(-20.0F, segment.StartVertex.Position.X)

                ' Undo reverses only the last edit, the start X, and puts it back at 0.
                UndoManager.Undo()
                Assert.Equal(0.0F, segment.StartVertex.Position.X)
                ' Mono's grid clears its selection while the form is disposed, after the canvas.
                grid.ClearSelection()
            End Using
        End Sub

        <Fact>
        Public Sub I6_EditingAVertexsRadiusTangentAndBulgeChangesIt()
            Dim shape As PolylineShape = Nothing
            Using form = FormWithInspector(shape)
                Dim grid = form.InspectorControl.Grid
                Expand(grid, shape)
                Dim vertex = Targets(Of Vertex)(grid).Single()

                ' Each value is typed as text and must reach the middle vertex as a Single, one
                ' property per column.
                EditCell(grid, vertex, "colRadius", "7")
                Assert.Equal(7.0F, vertex.BendRadius)
                EditCell(grid, vertex, "colTangentDistance", "2")
                Assert.Equal(2.0F, vertex.TangentDistance)
                EditCell(grid, vertex, "colBulgeFactor", "0.5")
                Assert.Equal(0.5F, vertex.BulgeFactor)
            End Using
        End Sub

        <Fact>
        Public Sub I8_HoldingTheStepperChangesTheValueAsOneUndoStep()
            Dim shape As PolylineShape = Nothing
            Using form = FormWithInspector(shape)
                Dim grid = form.InspectorControl.Grid
                Expand(grid, shape)
                Dim segment = Targets(Of Segment)(grid).Last()
                Dim startAngle = segment.Angle
                Dim start = segment.StartVertex.Position

                ' Up on an angle cell lowers the angle; the hold ends where the cell showed it, and
                ' the segment turns about its start, as the committed edit does.
                Dim cell = grid("colAngle", RowOf(grid, segment))
                ' Direction 1 starts a held step on the angle cell. The 800 ms pump lets the
                ' stepper repeat while the hold lasts.
                StepperManager.BeginStepping(grid, form, 1, cell)
                Pump(800)
                ' During the hold the segment's start vertex, (100, 0) for the last segment, must
                ' not move.
                Assert.Equal(start, segment.StartVertex.Position)
                ' The value the cell displayed at the end of the hold, which the segment's angle
                ' must match after EndStepping.
                Dim shown = Single.Parse(CStr(cell.Value))
                StepperManager.EndStepping()
                Assert.True(shown < startAngle)
                Assert.Equal(shown, segment.Angle, 1)
                Assert.Equal(start, segment.StartVertex.Position)
                ' One undo returns the angle to its starting value, so the whole hold counts as a
                ' single undo step.
                UndoManager.Undo()
                Assert.Equal(startAngle, segment.Angle, 1)

                ' The Radius column steps the vertex's bend radius.
                Dim vertex = Targets(Of Vertex)(grid).Single()
                ' Ending the hold straight after beginning it still leaves a stepped value; here
                ' the radius ends at exactly 1.
                StepperManager.BeginStepping(grid, form, 1, grid("colRadius", RowOf(grid, vertex)))
                StepperManager.EndStepping()
                Assert.Equal(1.0F, vertex.BendRadius)
            End Using
        End Sub

        ''' <summary>
        ''' The closing-topology grid shows by itself while Shift offers the closure on the start vertex,
        ''' and closes when the offer ends without closing (Shift released, or Escape); opened with F11 it stays.
        ''' </summary>
        <Fact>
        Public Sub I9_TheClosingGridShownByAPossibleClosureClosesWhenItEnds_AnF11GridStays()
            Using form = DrawingJobTests.NewDrawing(20D)
                form.ToggleInspectorPane()
                Dim offerClosure = Sub()
                                       ' Three clicks build a line in progress from (50, 50) over
                                       ' (250, 50) to (250, 150). Moving to (52, 52) with Shift
                                       ' held puts the pointer next to the start vertex.
                                       For Each p In {New PointF(50, 50), New PointF(250, 50), New PointF(250, 150)}
                                           DrawingJobTests.ClickAt(form, p.X, p.Y)
                                       Next
                                       DrawingJobTests.Hold(Keys.Shift, True)
                                       DrawingJobTests.MoveTo(form, 52, 52)
                                       ' Refresh repaints the panel at once, so the state the
                                       ' paint produces is in place before visibility is read.
                                       form.CanvasControl1.Panel.Refresh()
                                       Pump(300)
                                   End Sub
                ' Finally releases Shift even if an assertion fails, so the held key does not
                ' carry over into later tests.
                Try
                    offerClosure()
                    Assert.True(form.ClosingTopologyGrid1.Visible)
                    DrawingJobTests.Hold(Keys.Shift, False)
                    form.CanvasControl1.Panel.Refresh()
                    Assert.False(form.ClosingTopologyGrid1.Visible)

                    Key(form, Keys.Escape)
                    offerClosure()
                    Assert.True(form.ClosingTopologyGrid1.Visible)
                    ' This time the offer is ended by Escape while Shift is still held.
                    Key(form, Keys.Escape)
                    form.CanvasControl1.Panel.Refresh()
                    Assert.False(form.ClosingTopologyGrid1.Visible)

                    ' F11 goes through the form's key handler. A grid opened this way must stay
                    ' visible when the closure offer ends.
                    Raise(form, "OnKeyDown", New KeyEventArgs(Keys.F11))
                    offerClosure()
                    Key(form, Keys.Escape)
                    form.CanvasControl1.Panel.Refresh()
                    Assert.True(form.ClosingTopologyGrid1.Visible)
                Finally
                    DrawingJobTests.Hold(Keys.Shift, False)
                End Try
            End Using
        End Sub

        <Fact>
        Public Sub I8_ShiftHoldOnASegmentsLengthOrEndShowsTheRigidEditThatReleaseCommitsOnce()
            Dim shape As PolylineShape = Nothing
            Using form = FormWithInspector(shape)
                Dim grid = form.InspectorControl.Grid
                Expand(grid, shape)
                Dim segment = Targets(Of Segment)(grid).First()
                ' A snapshot of all three positions, used to compare both during the hold and
                ' after undo.
                Dim before = shape.Vertices.Select(Function(v) v.Position).ToList()

                ' With Shift the corner after the segment's end moves with it while ▲ is held.
                For Each column In {"colLength", "colEndX"}
                    ' Shift is down only while stepping begins and is released before the pump, so
                    ' the hold keeps the mode chosen at its start.
                    DrawingJobTests.Hold(Keys.Shift, True)
                    StepperManager.BeginStepping(grid, form, 1, grid(column, RowOf(grid, segment)))
                    DrawingJobTests.Hold(Keys.Shift, False)
                    Pump(800)
                    Dim held = shape.Vertices.Select(Function(v) v.Position).ToList()
                    ' Index 2 is the corner at (100, 100) after the first segment's end; it must
                    ' move during the hold.
                    Assert.NotEqual(before(2), held(2))
                    StepperManager.EndStepping()
                    ' Ending the hold must commit exactly the positions shown during it, with no
                    ' further change.
                    Assert.Equal(held, shape.Vertices.Select(Function(v) v.Position))
                    ' A single undo restores every vertex, so the hold is one step. The loop then
                    ' repeats the check for end X from the restored shape.
                    UndoManager.Undo()
                    Assert.Equal(before, shape.Vertices.Select(Function(v) v.Position))
                Next
            End Using
        End Sub

    End Class

End Namespace
