' Collects the project's code files and writes them into one text file in the user's Documents
' folder. Progress and results are reported only through NotificationRequested. The public
' SaveAllCodeToTextFile first walks up from the startup path to find a source folder. If none is
' found, it asks the user to pick one and hands off to the private overload. Both paths then share
' one pipeline: GatherCodeFiles sorts the files into three groups, CreateExportFilePath builds the
' target name, and WriteCodeToFile writes a header and one section per non-empty group.
Imports System.IO
Imports System.Text

''' <summary>
''' A specialized class to handle exporting the project's source code.
''' </summary>
Public Module CodeExporter

    ''' <summary>
    ''' All feedback except the folder dialog goes through this event, so nothing reaches the user
    ''' unless a subscriber handles it.
    ''' </summary>
    Public Event NotificationRequested(message As String, type As NotificationType)

    ' --- Data Structure for Organized Output ---

    Private Class CodeFileCollection
        ''' <summary>
        ''' Each gathered file lands in exactly one of these three lists, and each list becomes its
        ''' own section of the export.
        ''' </summary>
        Public Property ModuleFiles As New List(Of String)
        Public Property DesignerFiles As New List(Of String)
        Public Property AssemblyFiles As New List(Of String)
        Public ReadOnly Property TotalCount As Integer
            Get
                ' The sum is used both to detect an empty export and as the file count shown in
                ' the success message.
                Return ModuleFiles.Count + DesignerFiles.Count + AssemblyFiles.Count
            End Get
        End Property
    End Class

    ' --- Public Triggers ---

    Public Sub SaveAllCodeToTextFile()
        RaiseEvent NotificationRequested(My.Resources.CodeExporter_Msg_StartingExport, NotificationType.Info)

        Try
            Dim sourceDir As String = FindSourceDirectory()
            If String.IsNullOrEmpty(sourceDir) Then
                ' PromptUserForFolder reports its own outcome, so this method raises nothing more.
                ' Because the call sits inside the Try, exceptions from the dialog path also end
                ' up in the Catch below.
                PromptUserForFolder()
                Return
            End If

            Dim collection As CodeFileCollection = GatherCodeFiles(sourceDir)
            ' An empty collection is rejected before a path is built, so no export file is
            ' created.
            If collection.TotalCount = 0 Then
                RaiseEvent NotificationRequested(My.Resources.CodeExporter_Msg_NoCodeFiles, NotificationType.Failure)
                Return
            End If

            Dim filePath As String = CreateExportFilePath()
            WriteCodeToFile(collection, filePath, sourceDir)

            Dim successMessage As String = String.Format(My.Resources.CodeExporter_Msg_ExportSuccess, collection.TotalCount)
            RaiseEvent NotificationRequested(successMessage, NotificationType.Success)

        Catch ex As Exception
            RaiseEvent NotificationRequested(My.Resources.CodeExporter_Msg_UnexpectedError & ex.Message, NotificationType.Failure)
        End Try
    End Sub

    ' --- Private Helper Methods ---

    Private Function CreateExportFilePath() As String
        Dim appName As String = Application.ProductName
        Dim timestamp As String = DateTime.Now.ToString(My.Resources.CodeExporter_Time_Format)
        Dim fileName As String = String.Format(My.Resources.CodeExporter_FileName_Format, appName, timestamp)
        ' File.WriteAllText replaces an existing file of the same name, so the time format decides
        ' whether repeated exports keep separate files.
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), fileName)
    End Function

    Private Sub PromptUserForFolder()
        RaiseEvent NotificationRequested(My.Resources.CodeExporter_Msg_SourceNotFound, NotificationType.Warning)

        Using dialog As New FolderBrowserDialog()
            dialog.Description = My.Resources.CodeExporter_Dialog_SelectDescription
            dialog.ShowNewFolderButton = False

            If dialog.ShowDialog() = DialogResult.OK Then
                Dim selectedPath As String = dialog.SelectedPath
                ' This check counts every matching file, including those under bin or obj, so
                ' GatherCodeFiles can still come back empty. The overload reports that case with
                ' its own message.
                If Directory.GetFiles(selectedPath, My.Resources.CodeExporter_Filter_VBFiles, SearchOption.AllDirectories).Length > 0 Then
                    SaveAllCodeToTextFile(selectedPath)
                Else
                    RaiseEvent NotificationRequested(My.Resources.CodeExporter_Msg_FolderInvalid, NotificationType.Failure)
                End If
            Else
                RaiseEvent NotificationRequested(My.Resources.CodeExporter_Msg_ExportCancelled, NotificationType.Info)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Differs from the public method only in its messages and in having no Try of its own. Errors
    ''' here propagate to the public method's Catch.
    ''' </summary>
    Private Sub SaveAllCodeToTextFile(sourceDir As String)
        Dim collection As CodeFileCollection = GatherCodeFiles(sourceDir)
        If collection.TotalCount > 0 Then
            Dim filePath As String = CreateExportFilePath()
            WriteCodeToFile(collection, filePath, sourceDir)
            Dim successMessage As String = String.Format(My.Resources.CodeExporter_Msg_ExportSuccessFromDialog, collection.TotalCount)
            RaiseEvent NotificationRequested(successMessage, NotificationType.Success)
        Else
            RaiseEvent NotificationRequested(My.Resources.CodeExporter_Msg_NoFilesAfterSelection, NotificationType.Failure)
        End If
    End Sub

    ''' <summary>
    ''' Starts at the parent of the startup path and climbs at most six levels (i from 0 to 5). A
    ''' level is considered only if it holds a solution or project file match. There it prefers a
    ''' subfolder named after the product if that subfolder contains code files, then falls back to
    ''' the level itself. Returns Nothing when the root is reached or all six levels fail.
    ''' </summary>
    Private Function FindSourceDirectory() As String
        Dim projectFolderName As String = Application.ProductName
        Dim currentDir As String = Application.StartupPath
        For i As Integer = 0 To 5
            Dim parentDirInfo = Directory.GetParent(currentDir)
            If parentDirInfo Is Nothing Then Exit For
            Dim parentPath As String = parentDirInfo.FullName
            If Directory.GetFiles(parentPath, My.Resources.CodeExporter_Filter_SolutionFile).Length > 0 OrElse
               Directory.GetFiles(parentPath, My.Resources.CodeExporter_Filter_ProjectFile).Length > 0 Then

                Dim potentialSourceDir As String = Path.Combine(parentPath, projectFolderName)
                If Directory.Exists(potentialSourceDir) AndAlso
                   Directory.GetFiles(potentialSourceDir, My.Resources.CodeExporter_Filter_VBFiles, SearchOption.AllDirectories).Length > 0 Then
                    Return potentialSourceDir
                End If
                ' The fallback searches the whole level recursively, so code from sibling folders
                ' is included too.
                If Directory.Exists(parentPath) AndAlso
                   Directory.GetFiles(parentPath, My.Resources.CodeExporter_Filter_VBFiles, SearchOption.AllDirectories).Length > 0 Then
                    Return parentPath
                End If
            End If
            currentDir = parentPath
        Next
        Return Nothing
    End Function

    Private Function GatherCodeFiles(sourceDir As String) As CodeFileCollection
        Dim collection As New CodeFileCollection()
        Dim allFiles As List(Of String) = Directory.GetFiles(sourceDir, My.Resources.CodeExporter_Filter_VBFiles, SearchOption.AllDirectories).ToList()

        For Each codeFile As String In allFiles
            Dim fileName As String = Path.GetFileName(codeFile)
            ' The exclusions are plain substring matches on the full path, not whole folder-name
            ' comparisons.
            If codeFile.Contains(My.Resources.CodeExporter_Exclusion_BinDirectory) OrElse codeFile.Contains(My.Resources.CodeExporter_Exclusion_ObjDirectory) Then
                Continue For
            End If
            ' The designer test runs first, so a file matching both patterns is filed as a
            ' designer file.
            If fileName.EndsWith(My.Resources.CodeExporter_Filter_DesignerPattern) Then
                collection.DesignerFiles.Add(codeFile)
            ElseIf fileName.Contains(My.Resources.CodeExporter_Filter_AssemblyPattern) Then
                collection.AssemblyFiles.Add(codeFile)
            Else
                collection.ModuleFiles.Add(codeFile)
            End If
        Next

        ' Sorting full paths groups files by folder, then by name, within each section.
        collection.ModuleFiles.Sort()
        collection.DesignerFiles.Sort()
        collection.AssemblyFiles.Sort()
        Return collection
    End Function

    Private Sub WriteCodeToFile(collection As CodeFileCollection, filePath As String, sourceDir As String)
        ' The whole export is built in memory and written in a single call at the end. Read
        ' failures become text in the output rather than stopping the write.
        Dim sb As New StringBuilder()

        sb.AppendLine(My.Resources.CodeExporter_Header_Separator)
        sb.AppendLine(String.Format(My.Resources.CodeExporter_Header_Project, Application.ProductName))
        sb.AppendLine(String.Format(My.Resources.CodeExporter_Header_Date, DateTime.Now))
        sb.AppendLine(String.Format(My.Resources.CodeExporter_Header_SourcePath, sourceDir))
        sb.AppendLine(My.Resources.CodeExporter_Header_Separator)
        sb.AppendLine()

        ' Sections always appear in this order; AppendSection skips an empty list, leaving no
        ' header for it.
        AppendSection(sb, My.Resources.CodeExporter_Section_Modules, collection.ModuleFiles, sourceDir)
        AppendSection(sb, My.Resources.CodeExporter_Section_Designers, collection.DesignerFiles, sourceDir)
        AppendSection(sb, My.Resources.CodeExporter_Section_Assembly, collection.AssemblyFiles, sourceDir)

        File.WriteAllText(filePath, sb.ToString())
    End Sub

    Private Sub AppendSection(sb As StringBuilder, sectionTitle As String, files As List(Of String), sourceDir As String)
        If files.Count = 0 Then Return

        sb.AppendLine(String.Format(My.Resources.CodeExporter_File_SectionHeader, sectionTitle))
        sb.AppendLine()

        For Each codeFile As String In files
            Try
                ' Removes every occurrence of the full source path followed by the separator
                ' resource. A file whose path lacks that prefix keeps its full path in the
                ' heading.
                Dim relativePath As String = Path.GetFullPath(codeFile).Replace(Path.GetFullPath(sourceDir) & My.Resources.CodeExporter_Separator_PathChar, My.Resources.CodeExporter_Empty_String)
                sb.AppendLine(String.Format(My.Resources.CodeExporter_File_Separator, relativePath))
                sb.AppendLine(File.ReadAllText(codeFile))
                sb.AppendLine()
                sb.AppendLine()
            Catch ex As Exception
                ' The per-file Catch lets one unreadable file be noted, by name only, while the
                ' rest are still exported.
                sb.AppendLine(String.Format(My.Resources.CodeExporter_File_Error, Path.GetFileName(codeFile)))
                sb.AppendLine(String.Format(My.Resources.CodeExporter_Error_Message, ex.Message))
                sb.AppendLine()
            End Try
        Next
    End Sub

End Module
