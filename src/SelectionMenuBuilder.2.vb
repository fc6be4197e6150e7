Public Module SelectionMenuBuilder
    ''' <summary>
    ''' Erstellt und fügt ein Menüelement hinzu, um das Auswahlatom umzuschalten.
    ''' Geben Sie TRUE zurück, wenn ein Element hinzugefügt wurde, FALSE, wenn nicht.
    ''' </summary>
    Public Function AddSelectionMenuItems(menu As ContextMenuStrip, form As Form1, vertex As Vertex, targetShape As PolylineShape) As Boolean

        ' This is always True on return, because the first item is added unconditionally.
        Dim itemsWereAdded As Boolean = False

        ' --- Grundregel: Atom hinzufügen (immer verfügbar) ---
        ContextMenuItemBuilder.AddMenuItem(
             menu,
             Localizer.CtxMenu_Selection_SelectAtom(),
             Sub()
                 ' All connected shapes are toggled one by one, so shapes already selected become
                 ' unselected while the others become selected.
                 Dim shapesToToggle As List(Of PolylineShape) = SelectionManager.FindConnectedShapes(form.DrawingModel, vertex)
                 For Each shape In shapesToToggle
                     SelectionManager.ToggleIndividualShape(shape)
                 Next
                 selectionpivot.UpdateSelectionPivot(form)
                 ' Aktualisieren Sie den Inspektor und die Leinwand.
                 InspectorManager.RefreshInspector(form.InspectorControl)
                 form.CanvasControl1.Panel.Invalidate()
             End Sub, True)
        itemsWereAdded = True

        ' --- Spezialfall: Zum Abwählen einer engeren Auswahl ---
        If SelectionManager.AllSelectedShapes.Count > 1 AndAlso SelectionManager.IsShapeSelected(targetShape) Then
            ContextMenuItemBuilder.AddMenuItem(
                 menu,
                 Localizer.CtxMenu_Selection_RemoveFromSelection(),
                 Sub()
                     SelectionManager.ToggleIndividualShape(targetShape)
                     selectionpivot.UpdateSelectionPivot(form)
                     InspectorManager.RefreshInspector(form.InspectorControl)
                     form.CanvasControl1.Panel.Invalidate()
                 End Sub, True)
            itemsWereAdded = True
        End If

        ' --- Fall „Gesamte Auswahl aufheben“ ---
        If SelectionManager.HasSelection Then ' Fügen Sie nur dann einen Löschbefehl hinzu, wenn etwas ausgewählt werden kann.
            ContextMenuItemBuilder.AddMenuItem(
                menu,
                String.Format(Localizer.CtxMenu_Selection_ClearCount(), SelectionManager.SelectionCount),
                Sub()
                    SelectionManager.ClearSelection(form)
                    InspectorManager.RefreshInspector(form.InspectorControl)
                    form.CanvasControl1.Panel.Invalidate()
                End Sub, True)
            itemsWereAdded = True
        End If

        Return itemsWereAdded
    End Function
End Module
