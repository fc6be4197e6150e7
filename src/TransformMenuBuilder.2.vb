Public Module TransformMenuBuilder

    ''' <summary>
    ''' Add menu items for transform of shapes (Rotate, mirror, equalize).
    ''' </summary>
    Public Sub AddTransformMenuItems(menu As ContextMenuStrip, form As Form1, allSelectedShapes As List(Of PolylineShape))

        ' With no selection, no transform items are added.
        If allSelectedShapes.Count = 0 Then Return

        ' 1. Specific menu for GROUP operations (only If > 1 selected)

        If allSelectedShapes.Count > 1 Then
            Dim groupTransformsMenu As New ToolStripMenuItem(Localizer.CtxMenu_Group_Transforms()) ' "Group Transforms"
            ContextMenuItemBuilder.AddMenuItem(groupTransformsMenu, Localizer.CtxMenu_Group_AlignH(), Sub() ExecuteDistributeDimensionally(form, Localizer.GroupOp_AlignH()), True)
            ContextMenuItemBuilder.AddMenuItem(groupTransformsMenu, Localizer.CtxMenu_Group_AlignV(), Sub() ExecuteDistributeDimensionally(form, Localizer.GroupOp_AlignV()), True)
            ContextMenuItemBuilder.AddMenuItem(groupTransformsMenu, Localizer.CtxMenu_Group_MaintainH(), Sub() ExecuteDistributeDimensionally(form, Localizer.GroupOp_MaintainH()), True)
            ContextMenuItemBuilder.AddMenuItem(groupTransformsMenu, Localizer.CtxMenu_Group_MaintainV(), Sub() ExecuteDistributeDimensionally(form, Localizer.GroupOp_MaintainV()), True)
            ContextMenuItemBuilder.AddMenuItem(groupTransformsMenu, Localizer.CtxMenu_Group_DistH(), Sub() ExecuteDistributeDimensionally(form, Localizer.GroupOp_DistH()), True)
            ContextMenuItemBuilder.AddMenuItem(groupTransformsMenu, Localizer.CtxMenu_Group_DistV(), Sub() ExecuteDistributeDimensionally(form, Localizer.GroupOp_DistV()), True)
            menu.Items.Add(groupTransformsMenu)
        End If

        ' 2. Specific menu for EQUALIZATION operations (only If >= 3 selected)

        If allSelectedShapes.Count >= 3 Then ' Mostra solo se >= 3
            Dim equalizeMenu As New ToolStripMenuItem(Localizer.CtxMenu_Group_Equalize()) ' "Distribute Fittings" / Equalize"
            ContextMenuItemBuilder.AddMenuItem(equalizeMenu, Localizer.CtxMenu_Group_EqualizeLengths(), Sub() ExecuteEqualizationOperation(form, Localizer.GroupOp_EqualizeLengths()), True)
            ContextMenuItemBuilder.AddMenuItem(equalizeMenu, Localizer.CtxMenu_Group_EqualizeBends(), Sub() ExecuteEqualizationOperation(form, Localizer.GroupOp_EqualizeBends()), True)
            menu.Items.Add(equalizeMenu)
        End If

        ' --- Standard Equalize/Rotate/Flip (for one or more shapes) ---
        ContextMenuItemBuilder.AddMenuItem(menu, Localizer.CtxMenu_Group_EqualizeSegments(),
            Sub()
                UndoManager.RegisterAndExecute(New EqualizeSegmentsCommand(allSelectedShapes, form.DrawingModel))
                form.CanvasControl1.Panel.Invalidate()
            End Sub, True)
        ContextMenuItemBuilder.AddMenuItem(menu, Localizer.CtxMenu_Group_Rotate90CW(),
            Sub()
                ' Positions are saved before the command runs so rotation can be undone. Distinct
                ' records each vertex shared by several shapes only once.
                Dim originalPositions As New Dictionary(Of Vertex, PointF)()
                For Each v In allSelectedShapes.SelectMany(Function(s) s.Vertices).Distinct()
                    originalPositions(v) = v.Position
                Next
                UndoManager.RegisterAndExecute(New RotateGroupCommand(allSelectedShapes, 90.0F, form.DrawingModel, originalPositions))
                form.CanvasControl1.Panel.Invalidate()
            End Sub, True)
        ContextMenuItemBuilder.AddMenuItem(menu, Localizer.CtxMenu_Group_MirrorH(),
            Sub()
                UndoManager.RegisterAndExecute(New FlipGroupCommand(allSelectedShapes, FlipDirection.Horizontal, form.DrawingModel))
                form.CanvasControl1.Panel.Invalidate()
            End Sub, True)
        ContextMenuItemBuilder.AddMenuItem(menu, Localizer.CtxMenu_Group_MirrorV(),
            Sub()
                UndoManager.RegisterAndExecute(New FlipGroupCommand(allSelectedShapes, FlipDirection.Vertical, form.DrawingModel))
                form.CanvasControl1.Panel.Invalidate()
            End Sub, True)

    End Sub


    Public Sub AddAlignEdgeMenuItems(menu As ContextMenuStrip, form As Form1, shape As PolylineShape, pivotVertex As Vertex)
        ' --- Align Edge ---
        ' Get index of segment someway attached to pivot vertex
        Dim pivotIndex As Integer = shape.GetVertexIndex(pivotVertex)
        ' A vertex that is not in this shape adds no menu items.
        If pivotIndex = -1 Then Exit Sub

        Dim referenceSegmentIndex As Integer = -1

        ' Check if shape is closed
        If shape.IsClosed Then
            ' Shape is closed: the segment starting from the pivot now exists for sure.
            ' It will necessarily be at the same index.
            referenceSegmentIndex = pivotIndex
        Else
            ' Shape is open: two cases
            ' 1. The pivot isn't the last vertex, so the segment starting from the pivot exists and has the same index.
            If pivotIndex < shape.VertexCount - 1 Then
                ' Example: an open shape with vertices 0..3 and pivot 1 uses segment 1, from
                ' vertex 1 to vertex 2.
                referenceSegmentIndex = pivotIndex
                ' 2. The pivot IS the last vertex, so the logical segment to align is the previous one.
            ElseIf pivotIndex > 0 Then
                ' Example: with vertices 0..3 and pivot 3, segment 2 is used. A single-vertex open
                ' shape gets no index and exits below.
                referenceSegmentIndex = pivotIndex - 1
            End If
        End If

        ' If no reference segment has been found, stop.
        If referenceSegmentIndex = -1 Then Exit Sub

        ' I-Safety: Make sure the index is within the limits of the segments list.
        ' (This is an important safeguard).
        If referenceSegmentIndex >= shape.Segments.Count Then Exit Sub
        ' 1. SET the context and HIGHLIGHT

        InteractionState.ContextMenuReferenceSegment = shape.Segments(referenceSegmentIndex)
        form.CanvasControl1.Panel.Invalidate() ' Forza il ridisegno per mostrare l'evidenziazione

        Dim alignMenu = New ToolStripMenuItem(Localizer.CtxMenu_Segment_AlignEdge_MenuItem())

        ' 3. Adds standard alignment commands.

        ContextMenuItemBuilder.AddMenuItem(alignMenu, Localizer.CtxMenu_Segment_AlignEdge_Horizontal(), Sub() ExecuteAlignEdgeCommand(form, shape, pivotVertex, referenceSegmentIndex, 0.0F, TargetAngleMode.NearestLogical), True)
        ContextMenuItemBuilder.AddMenuItem(alignMenu, Localizer.CtxMenu_Segment_AlignEdge_Vertical(), Sub() ExecuteAlignEdgeCommand(form, shape, pivotVertex, referenceSegmentIndex, 90.0F, TargetAngleMode.NearestLogical), True)
        ContextMenuItemBuilder.AddMenuItem(alignMenu, Localizer.CtxMenu_Segment_AlignEdge_45Deg(), Sub() ExecuteAlignEdgeCommand(form, shape, pivotVertex, referenceSegmentIndex, 45.0F, TargetAngleMode.Exact), True)

        ' 4. Adds the substructure for Custom Angle.
        alignMenu.DropDownItems.Add(New ToolStripSeparator())

        ' The text box is hosted in the dropdown so an angle can be typed without leaving the
        ' menu.
        Dim customAngleTextBox As New TextBox With {.Width = 50, .Text = Localizer.CtxMenu_Segment_AlignEdge_CustomAngle_Default()}
        Dim customAngleHost As New ToolStripControlHost(customAngleTextBox)

        AddHandler customAngleTextBox.KeyDown, Sub(s, e)
                                                   If e.KeyCode = Keys.Enter Then
                                                       Dim angle As Single
                                                       ' Single.TryParse uses the current culture, so the
                                                       ' decimal separator follows the system locale.
                                                       If Single.TryParse(customAngleTextBox.Text, angle) Then
                                                           ExecuteAlignEdgeCommand(form, shape, pivotVertex, referenceSegmentIndex, angle, TargetAngleMode.Exact)
                                                           ' The menu closes only after a valid angle; invalid
                                                           ' input keeps it open and tints the box.
                                                           menu.Close()
                                                       Else
                                                           customAngleTextBox.BackColor = Color.MistyRose
                                                       End If
                                                       ' Suppressing the key stops Enter from being passed
                                                       ' on to the text box or the menu.
                                                       e.SuppressKeyPress = True
                                                   End If
                                               End Sub

        ' Adding a plain string creates a label item with no click handler.
        alignMenu.DropDownItems.Add(Localizer.CtxMenu_Segment_AlignEdge_SubMenu()) ' Add a small descriptive tag
        alignMenu.DropDownItems.Add(customAngleHost)
        ' Focus goes to the angle box as soon as the align-edge submenu opens, so typing starts there.
        AddHandler alignMenu.DropDownOpened, Sub(s, e)
                                    customAngleTextBox.Focus()
                                    customAngleTextBox.SelectAll()
                                End Sub

        menu.Items.Add(alignMenu)
    End Sub

#Region " --- Helper Methods for Menu Actions ---"
    '   (ho inserito qui perhè sono solo chiamate e non ho lambda expression li dentro

    Private Sub ExecuteAlignEdgeCommand(form As Form1, shape As PolylineShape, pivot As Vertex, indexInShape As Integer, targetAngle As Single, mode As TargetAngleMode)
        ' The segment index is the one computed when the menu was built.
        UndoManager.RegisterAndExecute(New AlignEdgeCommand(shape, pivot, indexInShape, targetAngle, form.DrawingModel, mode))
    End Sub

    ''' <summary>
    ''' Runs a group align or distribute operation on the selection. AlignH/AlignV line up the
    ''' left/top edges, MaintainH/MaintainV the horizontal/vertical centres; DistH/DistV space
    ''' the shapes evenly left to right or top to bottom.
    ''' </summary>
    Private Sub ExecuteDistributeDimensionally(form As Form1, op As String)
        Select Case op
            Case Localizer.GroupOp_AlignH()
                AlignDistributeCommands.AlignSelection(form, c.fl.cxo())
            Case Localizer.GroupOp_AlignV()
                AlignDistributeCommands.AlignSelection(form, c.fl.cxr())
            Case Localizer.GroupOp_MaintainH()
                AlignDistributeCommands.AlignSelection(form, c.fl.cxp())
            Case Localizer.GroupOp_MaintainV()
                AlignDistributeCommands.AlignSelection(form, c.fl.cxs())
            Case Localizer.GroupOp_DistH()
                AlignDistributeCommands.DistributeSelection(form, c.fl.cxu())
            Case Localizer.GroupOp_DistV()
                ' Any direction other than the horizontal key distributes vertically.
                AlignDistributeCommands.DistributeSelection(form, c.fl.cxr())
        End Select
    End Sub

    ''' <summary>
    ''' Equalizes across the selected shapes as one undo step: EqualizeLengths evens out the
    ''' segment lengths, EqualizeBends gives every bend the mean bend radius, each keeping its
    ''' direction.
    ''' </summary>
    Private Sub ExecuteEqualizationOperation(form As Form1, op As String)
        Dim shapes = SelectionManager.AllSelectedShapes
        Select Case op
            Case Localizer.GroupOp_EqualizeLengths()
                UndoManager.RegisterAndExecute(New EqualizeSegmentsCommand(shapes, form.DrawingModel))
            Case Localizer.GroupOp_EqualizeBends()
                Dim bends = shapes.SelectMany(Function(s) s.Vertices).Distinct().Where(Function(v) Math.Abs(v.BendRadius) > 0.01F).ToList()
                If bends.Count = 0 Then Return
                Dim meanRadius = bends.Average(Function(v) Math.Abs(v.BendRadius))
                Dim composite As New CompositeCommand(op)
                For Each v In bends
                    composite.AddCommand(New ChangeBendRadiusCommand(v, Math.Sign(v.BendRadius) * meanRadius, form.DrawingModel))
                Next
                UndoManager.RegisterAndExecute(composite)
        End Select
        form.CanvasControl1.Panel.Invalidate()
    End Sub
#End Region
End Module
