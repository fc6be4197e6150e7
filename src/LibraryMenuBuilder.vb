''' <summary>
''' Builds WinForms context menus for the shape library: one for a single template (rename, move to
''' another category, delete) and one for a category node (create a subcategory, rename, delete).
''' Each click handler asks the user for input through InputBox, MessageBox or frmSelectCategory.
''' Most changes then run as commands through UndoManager.RegisterAndExecute, while creating a
''' category calls ShapeLibraryManager.AddEmptyCategory directly. After the change, the handler
''' repopulates form.ShapeLibraryControl1's category tree. The handlers capture the template or
''' category node and the form passed in, and the category list in the move submenu is read when the
''' menu is built, not when it opens.
''' </summary>
Public Module LibraryMenuBuilder
    ''' <summary>Erstellt das Kontextmenü für ein Vorlagenelement.</summary>
    ''' <returns>La ContextMenuStrip completa.</returns>
    Public Function CreateTemplateContextMenu(template As ShapeTemplate, form As Form1) As ContextMenuStrip
        Dim templateContextMenu As New ContextMenuStrip()

        ' --- Menüpunkt "Rename Template" ---
        Dim renameItem As New ToolStripMenuItem(Localizer.CtxMenu_Template_Rename())
        AddHandler renameItem.Click, Sub()
                                         ' Mostra InputBox
                                         Dim newName As String = InputBox(
                                                           Localizer.CtxMenu_Template_Rename_Prompt(),
                                                           Localizer.CtxMenu_Template_Rename_Title(),
                                                           template.Name)

                                         ' InputBox returns an empty string on Cancel, so
                                         ' cancelling, a blank name or an unchanged name ends here
                                         ' with no command; this comparison is case-sensitive, so
                                         ' a change of letter case alone does register a rename.
                                         If Not String.IsNullOrWhiteSpace(newName) AndAlso newName <> template.Name Then
                                             UndoManager.RegisterAndExecute(New RenameTemplateCommand(template, newName))
                                             ' The tree is rebuilt from the "All" root so the
                                             ' renamed entry shows under its new name wherever it
                                             ' sits.
                                             form.ShapeLibraryControl1.PopulateCategoryTree(Localizer.Categories_All())
                                         End If
                                     End Sub
        ' Items appear in the order they are added: rename first, then the move submenu, then a
        ' separator and delete.
        templateContextMenu.Items.Add(renameItem)


        ' --- Zuerst die "Verschieben nach..."-Einträge ---
        AddMoveToCategoryMenuItems(templateContextMenu, template, form)


        ' --- Dann Trennlinie und "Löschen" ---
        Dim deleteItem As New ToolStripMenuItem(Localizer.CtxMenu_Template_Delete())
        AddHandler deleteItem.Click, Sub()
                                         ' Mostra un MessageBox di conferma
                                         Dim res As DialogResult = MessageBox.Show(
                                                          String.Format(Localizer.CtxMenu_Template_Delete_ConfirmationMessageBox_Message(), template.Name),
                                                          Localizer.CtxMenu_Template_Delete_Title(),
                                                          MessageBoxButtons.YesNo,
                                                          MessageBoxIcon.Warning
                                                      )

                                         ' Only an explicit Yes deletes; No or closing the box
                                         ' leaves the template untouched.
                                         If res = DialogResult.Yes Then
                                             UndoManager.RegisterAndExecute(New DeleteTemplateCommand(template))
                                             form.ShapeLibraryControl1.PopulateCategoryTree(Localizer.Categories_All())
                                         End If
                                     End Sub
        templateContextMenu.Items.Add(New ToolStripSeparator())
        templateContextMenu.Items.Add(deleteItem)

        Return templateContextMenu
    End Function

    ''' <summary>
    ''' Fügt der übergeordneten Kontextmenü-Struktur "Verschieben nach Kategorie..."-Unterpunkte hinzu.
    ''' </summary>
    Public Sub AddMoveToCategoryMenuItems(parentMenu As ContextMenuStrip, template As ShapeTemplate, form As Form1)
        ' --- Haupt-Menüpunkt "Verschieben nach..." ---
        Dim moveToMenu As New ToolStripMenuItem(Localizer.CtxMenu_Template_MoveTo())


        ' Holen Sie sich die einzigartigen Kategorien.
        Dim categories = ShapeLibraryManager.GetUniqueCategoryNames()

        ' --- Unterpunkt für jede einzelne Kategorie erstellen ---
        For Each categoryPath In categories
            ' Skipping the current category leaves only real destinations, e.g. with categories
            ' "General" and "Pipes/Elbows" and a template in "General", the submenu lists just
            ' "Pipes/Elbows"; if there is no other category, only the dialog entry remains.
            If categoryPath = template.Category Then Continue For ' Kann nicht in dieselbe Kategorie verschieben.

            Dim categoryItem As New ToolStripMenuItem(categoryPath)
            ' Each handler captures its own iteration's categoryPath, so every entry moves the
            ' template to the path shown on it.
            AddHandler categoryItem.Click, Sub()
                                               UndoManager.RegisterAndExecute(New ChangeTemplateCategoryCommand(template, categoryPath))
                                               form.ShapeLibraryControl1.PopulateCategoryTree(Localizer.Categories_All())
                                           End Sub

            ' Fügen Sie das neu erstellte Element direkt als UNTERPUNKTIEM zu "Verschieben" hinzu.
            moveToMenu.DropDownItems.Add(categoryItem)
        Next

        ' The separator only goes in when at least one category entry exists, so the dialog entry
        ' never sits under a leading separator.
        If (moveToMenu.DropDownItems.Count > 0) Then
            Dim separator As New ToolStripSeparator() ' Trennlinie nur hinzufügen, wenn es andere Elemente gibt
            moveToMenu.DropDownItems.Add(separator)
        End If

        ' --- Option "Kategorie im Dialog auswählen" hinzufügen ---
        Dim selectCategoryItem As New ToolStripMenuItem(Localizer.CtxMenu_Template_MoveToRoot())
        AddHandler selectCategoryItem.Click, Sub()
                                                 ' Using disposes the dialog once it closes;
                                                 ' SelectedCategoryPath is read inside the block,
                                                 ' before disposal.
                                                 Using categoryDialog As New frmSelectCategory()
                                                     If categoryDialog.ShowDialog() = DialogResult.OK Then
                                                         Dim selectedPath As String = categoryDialog.SelectedCategoryPath
                                                         ' The "All" entry stands for the tree root (see
                                                         ' CreateCategoryContextMenu), so it is not accepted
                                                         ' as a destination, and a blank selection is
                                                         ' ignored.
                                                         If Not String.IsNullOrWhiteSpace(selectedPath) AndAlso selectedPath <> Localizer.Categories_All() Then
                                                             UndoManager.RegisterAndExecute(New ChangeTemplateCategoryCommand(template, selectedPath))
                                                             form.ShapeLibraryControl1.PopulateCategoryTree(Localizer.Categories_All())
                                                         End If
                                                     End If
                                                 End Using
                                             End Sub
        moveToMenu.DropDownItems.Add(selectCategoryItem)

        ' --- Fügen Sie das fertige Untermenü "Verschieben nach..." zum Kontextmenü hinzu ---
        parentMenu.Items.Add(moveToMenu)
    End Sub

    ''' <summary>
    ''' Dynamisch ein Kontextmenü für eine Kategorie erzeugen.
    ''' </summary>
    Public Function CreateCategoryContextMenu(categoryNode As ShapeLibraryManager.CategoryNode, form As Form1) As ContextMenuStrip
        ' Rename and Delete are disabled for the nodes named "All" or "General"; Create new is
        ' disabled only for "General", through the last argument of its AddMenuItem call.
        Dim categoryContextMenu As New ContextMenuStrip()

        ' Verhindern Sie, dass "Allgemein" und die Stammebene umbenannt oder gelöscht werden.
        Dim isProtectedCategory As Boolean = (categoryNode.Name = Localizer.Categories_All() OrElse categoryNode.Name = Localizer.Categories_General())

        ' --- "Neu erstellen"-Anleitung ---
        AddMenuItem(categoryContextMenu, Localizer.CtxMenu_Category_CreateNew(),
             Sub()
                 ' The prompt names the parent node, and the dialog starts with a localized
                 ' default name.
                 Dim newCategoryName As String = InputBox(
                    String.Format(Localizer.CtxMenu_Category_CreateNew_Template_Prompt(), categoryNode.Name),
                    Localizer.CtxMenu_Category_CreateNew_Template_Title(),
                    Localizer.CtxMenu_Category_CreateNew_Default()
                 )

                 ' A "/" is rejected because it separates path levels; a valid name is joined to
                 ' the parent's FullPath, e.g. parent "Pipes" plus "Elbows" gives "Pipes/Elbows",
                 ' while under "All" the name alone becomes a top-level category.
                 If String.IsNullOrWhiteSpace(newCategoryName) OrElse newCategoryName.Contains("/") Then
                     ' The warning appears only for a non-blank name, so Cancel or an empty entry
                     ' leaves quietly.
                     If Not String.IsNullOrWhiteSpace(newCategoryName) Then
                         MessageBox.Show(Localizer.CtxMenu_Category_InvalidName_Message(),
                                         Localizer.CtxMenu_Category_InvalidName_Title(),
                                         MessageBoxButtons.OK, MessageBoxIcon.Warning)
                     End If
                     ' Returns from the click handler only; the menu itself is already built.
                     Return
                 End If

                 ' Execute operation here
                 ShapeLibraryManager.AddEmptyCategory(If(categoryNode.FullPath = Localizer.Categories_All(),
                                                         newCategoryName,
                                                         $"{categoryNode.FullPath}/{newCategoryName}"))

                 ' Refresh tree
                 form.ShapeLibraryControl1.PopulateCategoryTree($"{categoryNode.FullPath}")
             End Sub, categoryNode.Name <> Localizer.Categories_General())

        ' Trennlinie
        categoryContextMenu.Items.Add(New ToolStripSeparator())

        ' --- "Umbenennen"-Kurzbefehl ---
        AddMenuItem(categoryContextMenu, Localizer.CtxMenu_Template_Rename(),
             Sub()
                 Dim newCategoryName As String = InputBox(String.Format(Localizer.CtxMenu_Category_Rename_Prompt(), categoryNode.Name),
                                                   Localizer.CtxMenu_Category_Rename_Title(),
                                                   categoryNode.Name)

                 ' Unlike creation, a name containing "/" is dropped here without a warning.
                 If String.IsNullOrWhiteSpace(newCategoryName) OrElse newCategoryName.Contains("/") Then Return
                 ' The comparison ignores case, so changing only the letter case of a name counts
                 ' as no change and registers nothing.
                 If newCategoryName.Equals(categoryNode.Name, StringComparison.OrdinalIgnoreCase) Then Return

                 ' Pfad aufteilen und den Namen des letzten Teils durch den neuen Namen ersetzen
                 Dim pathParts = categoryNode.FullPath.Split("/"c).ToList()
                 ' Split always yields at least one part, so the last index is valid:
                 ' "Pipes/Elbows" renamed to "Bends" becomes "Pipes/Bends", and a top-level
                 ' "Valves" becomes just the new name.
                 pathParts(pathParts.Count - 1) = newCategoryName
                 Dim newPath = String.Join("/", pathParts)

                 ' The command receives both full paths, old and new, rather than the bare names.
                 UndoManager.RegisterAndExecute(New RenameCategoryCommand(categoryNode.FullPath, newPath))

                 ' The tree is repopulated at the new path so the renamed node is the one shown.
                 form.ShapeLibraryControl1.PopulateCategoryTree($"{newPath}")
             End Sub, Not isProtectedCategory)

        ' --- "Löschen"-Kurzbefehl ---
        AddMenuItem(categoryContextMenu, Localizer.CtxMenu_Template_Delete(),
             Sub()

                 ' The prompt and the consequence warning are joined into one message, so the user
                 ' sees both before confirming.
                 Dim res As DialogResult = MessageBox.Show(
                    $"{String.Format(Localizer.CtxMenu_Category_Delete_Prompt(), categoryNode.Name)}{Localizer.CtxMenu_Category_Delete_ConsequenceWarning()}",
                    Localizer.CtxMenu_Category_Delete_Title(),
                    MessageBoxButtons.YesNo, MessageBoxIcon.Warning)

                 If res = DialogResult.Yes Then
                     ' Deletion is addressed by the node's full path, not its display name.
                     UndoManager.RegisterAndExecute(New DeleteCategoryCommand(categoryNode.FullPath))
                     ' Refreshing from the root is needed because the deleted node's own path no
                     ' longer exists.
                     form.ShapeLibraryControl1.PopulateCategoryTree(Localizer.Categories_All()) ' Full Refresh
                 End If
             End Sub, Not isProtectedCategory)

        Return categoryContextMenu
    End Function

    ''' <summary>
    ''' Hilfsprogramm zum Erstellen und Hinzufügen eines Elements zu einem Kontextmenü.
    ''' </summary>
    Private Sub AddMenuItem(menu As ContextMenuStrip, text As String, action As Action, Optional isEnabled As Boolean = True)
        Dim menuItem As New ToolStripMenuItem(text)
        ' A disabled item stays visible but raises no Click, which is how the protected categories
        ' keep Rename and Delete in view without running them.
        menuItem.Enabled = isEnabled ' Sie können Elemente aktivieren/deaktivieren.

        ' A Nothing action yields an item with no handler; clicking it does nothing.
        If action IsNot Nothing Then
            AddHandler menuItem.Click, Sub() action.Invoke()
        End If

        ' Items are appended in call order, so the order of AddMenuItem calls sets the menu
        ' layout.
        menu.Items.Add(menuItem)
    End Sub
End Module
