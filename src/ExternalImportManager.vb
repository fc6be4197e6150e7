Imports System.Text.RegularExpressions

''' <summary>
''' Manages the logic for importing geometry from external sources like the system clipboard.
''' </summary>
Public Module ExternalImportManager

    ''' <summary>
    ''' Attempts to paste a polyline from the system clipboard into the current model.
    ''' It includes logic for single-line and multi-line imports; the result is placed at the center
    ''' of the form and selected.
    ''' </summary>
    ''' <param name="form">The main form instance, used for accessing the model and UI components.</param>
    ''' <returns>True if the paste was successful; otherwise, False.</returns>
    Public Function TryPasteFromExternalClipboard(form As Form1) As Boolean
        Dim importedPolylines As New List(Of PolylineShape)
        Dim importReport As New Text.StringBuilder()

        ' --- IMPORT LOGIC ---
        If Clipboard.ContainsText(TextDataFormat.Text) Then
            ' Plain text is tried first as one polyline. The multi-line parser runs only when this
            ' yields nothing.
            Dim singlePolyline As PolylineShape = ParseTextAsPointList(Clipboard.GetText(TextDataFormat.Text),
                                                                       form.DrawingModel)
            If singlePolyline IsNot Nothing Then
                importedPolylines.Add(singlePolyline)
                importReport.AppendLine(My.Resources.ExternalImportManager_Report_SingleLineImported)
            End If
        End If

        ' This replaces the list. Both parsers write into the same report, which is shown if
        ' nothing is imported.
        If importedPolylines.Count = 0 AndAlso Clipboard.ContainsText(TextDataFormat.UnicodeText) Then
            importedPolylines = ParseTextAsMultiLineCommand(Clipboard.GetText(TextDataFormat.UnicodeText),
                                                            form.DrawingModel,
                                                            importReport)
            If importedPolylines.Count > 0 Then
                importReport.AppendLine(My.Resources.ExternalImportManager_Report_MultiLineImported)
            End If
        End If

        If importedPolylines.Count = 0 Then
            MessageBox.Show(My.Resources.ExternalImportManager_Msg_ImportFailed & importReport.ToString(),
                            My.Resources.ExternalImportManager_Title_ImportFailed)
            Return False
        End If

        ' --- PLACEMENT LOGIC ---
        Dim screenCenterWorld As PointF = ViewManager.ScreenToWorld(
            form.CanvasControl1.Panel.PointToClient(New Point(form.Left + form.Width \ 2, form.Top + form.Height \ 2)))

        ' All pasted shapes move by one shared offset, so their layout relative to each other is
        ' kept. For example, x from 10 to 30 has centre 20; with the view centre at 100, deltaX is
        ' 80.
        Dim allVerticesInClip = importedPolylines.SelectMany(Function(p) p.Vertices).ToList()
        If allVerticesInClip.Count > 0 Then
            Dim clipMinX = allVerticesInClip.Min(Function(v) v.Position.X)
            Dim clipMinY = allVerticesInClip.Min(Function(v) v.Position.Y)
            Dim clipMaxX = allVerticesInClip.Max(Function(v) v.Position.X)
            Dim clipMaxY = allVerticesInClip.Max(Function(v) v.Position.Y)
            Dim deltaX As Single = screenCenterWorld.X - (clipMinX + (clipMaxX - clipMinX) / 2)
            Dim deltaY As Single = screenCenterWorld.Y - (clipMinY + (clipMaxY - clipMinY) / 2)

            For Each pasteResult As PolylineShape In importedPolylines
                For Each v As Vertex In pasteResult.Vertices
                    v.Position = New PointF(v.Position.X + deltaX, v.Position.Y + deltaY)
                Next
                ' Segments are rebuilt after the vertices move so they follow the shifted
                ' positions.
                pasteResult.RebuildSegmentsFromVertices()
                form.DrawingModel.AddShape(pasteResult)
                SelectionManager.ToggleIndividualShape(pasteResult)
            Next
        End If

        ' Bend vertices are reconciled once, after every pasted shape is in the model.
        TopologyManager.ReconcileAllBendVertices(form.DrawingModel)
        form.CanvasControl1.Panel.Invalidate()
        Return True
    End Function

    ''' <summary>
    ''' Attempts to parse a string of text as a polyline by extracting a list of coordinates.
    ''' </summary>
    ''' <param name="pastedText">The raw string content from the clipboard.</param>
    ''' <param name="Model">The data model to create the new shape in.</param>
    ''' <returns>A new PolylineShape if the text is valid, otherwise Nothing.</returns>
    Private Function ParseTextAsPointList(ByVal pastedText As String, ByVal Model As DrawingModel) As PolylineShape
        ' Each match is a single number; consecutive matches are paired as x then y.
        Dim coordinateMatches As MatchCollection = Text.RegularExpressions.Regex.Matches(pastedText, My.Resources.ExternalImportManager_Regex_PointPair)

        ' At least two points and an even count are required. An odd count rejects the whole text.
        If coordinateMatches.Count >= 4 AndAlso coordinateMatches.Count Mod 2 = 0 Then
            Dim PointList As New List(Of PointF)()
            For i As Integer = 0 To coordinateMatches.Count - 1 Step 2
                Dim x, y As Single
                ' A pair is dropped silently if either number fails to parse. Single.TryParse uses
                ' the current culture's decimal separator.
                If Single.TryParse(coordinateMatches(i).Value, x) AndAlso Single.TryParse(coordinateMatches(i + 1).Value, y) Then
                    PointList.Add(New PointF(x, y))
                End If
            Next

            ' Dropped pairs can leave fewer than two points, which is not a polyline.
            If PointList.Count < 2 Then Return Nothing

            Dim newPolyline As New PolylineShape
            Dim isClosed As Boolean = False
            If PointList.Count > 2 Then
                ' A last point within 1.0 of the first is taken as a repeat of the start and
                ' removed.
                If GeometryUtils_Core.Distance(PointList.First(), PointList.Last()) < 1.0F Then
                    isClosed = True
                    PointList.RemoveAt(PointList.Count - 1)
                Else
                    isClosed = False
                End If
            End If
            newPolyline.IsClosed = isClosed

            For Each pt In PointList
                ' Vertices are created in the model here, before the shape itself is added to it.
                Dim newVertex As Vertex = Model.CreateVertex(pt, 0.0F)
                newPolyline.AddVertexReference(newVertex)
            Next

            Return newPolyline
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Attempts to parse a string of text as a multi-line command, handling grouping characters.
    ''' </summary>
    ''' <param name="pastedText">The raw string content from the clipboard.</param>
    ''' <param name="Model">The data model to create the new shapes in.</param>
    ''' <param name="report">A StringBuilder to log the import process and any errors.</param>
    ''' <returns>A list of new PolylineShape objects found in the text.</returns>
    Private Function ParseTextAsMultiLineCommand(ByVal pastedText As String, ByVal Model As DrawingModel, ByVal report As Text.StringBuilder) As List(Of PolylineShape)
        Dim NewShapes As New List(Of PolylineShape)
        ' Group 1 of each match holds one command's coordinate text.
        Dim commandRegex As New Text.RegularExpressions.Regex(My.Resources.ExternalImportManager_Regex_LineCommand,
                                                            Text.RegularExpressions.RegexOptions.IgnoreCase)
        Dim matches = commandRegex.Matches(pastedText)

        For Each match As Text.RegularExpressions.Match In matches
            Dim fullCommand As String = match.Groups(1).Value
            ' Grouping characters are stripped so the point-list parser can read the remaining
            ' numbers.
            Dim cleanCoordinatesString As String = System.Text.RegularExpressions.Regex.Replace(fullCommand, My.Resources.ExternalImportManager_Regex_CoordinateCleaner, Translation_IT.ResourceManager.GetString("CodeExporter_Empty_String"))

            ' Each command must meet the same point-pair rules. Commands that fail are skipped
            ' without a report entry.
            Dim newPolyline As PolylineShape = ParseTextAsPointList(cleanCoordinatesString, Model)

            If newPolyline IsNot Nothing Then
                ' This overrides the closed state set by the point parser: an x, z or e anywhere
                ' in the command text, in either case, closes the shape.
                Dim isClosed As Boolean = fullCommand.ToLower.IndexOfAny(New Char() {"x"c, "z"c, "e"c}) > -1
                newPolyline.IsClosed = isClosed
                NewShapes.Add(newPolyline)
            End If
        Next
        Return NewShapes
    End Function

End Module
