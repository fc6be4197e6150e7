''' <summary>
''' A two-pane library browser: a category tree on the left and a thumbnail gallery on the right,
''' both filled from ShapeLibraryManager's cached data rather than the disk. Initialize must run
''' first, since it wires every handler and stores the parent form that menus, focus and
''' notifications use. Selecting a category rebuilds the tree and refilters the gallery, and any
''' LibraryChanged event rebuilds both while keeping the category if it still exists. Dragging a
''' tree node moves a category through MoveCategoryCommand, dragging a thumbnail within the gallery
''' reorders it through ReorderTemplateCommand, and both run via UndoManager. The _isBuilding flag
''' lets code change the tree selection without AfterSelect refiltering the gallery.
''' </summary>
Public Class ShapeLibraryControl
    ''' <summary>
    ''' Raised only on gallery item activation, carrying the activated template; placing it is left
    ''' to the subscriber.
    ''' </summary>
    Public Event PlaceTemplateRequested As EventHandler(Of ShapeTemplate)

    ''' <summary>
    ''' Set only by Initialize; ClearFocus, both context menus and the reorder notification
    ''' dereference it.
    ''' </summary>
    Private _parentForm As Form1
    ''' <summary>
    ''' FullPath of the category whose templates are shown, Loc.All meaning no filter; kept across
    ''' rebuilds so library changes and reorders return to the same category.
    ''' </summary>
    Private _selectedCategoryPath As String = Loc.All
    ''' <summary>
    ''' True while the tree is rebuilt or its selection is set by code; AfterSelect is ignored then,
    ''' otherwise setting SelectedNode inside PopulateCategoryTree would call it again.
    ''' </summary>
    Private _isBuilding As Boolean = False

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Image indexes here match the ImageIndex of gallery items from the last PopulateCategoryTree
    ''' call.
    ''' </summary>
    Friend ReadOnly Property ThumbnailImageList As ImageList
        Get
            Return imgListThumbnails
        End Get
    End Property
    Friend Sub Initialize(parentForm As Form1)
        _parentForm = parentForm
        ' Without AllowDrop the tree gets no DragEnter, DragOver or DragDrop, so category moves
        ' would not work.
        tvCategories.AllowDrop = True

        ' 使用 SelectedIndexChanged 事件可能在用户通过键盘导航时更适合，但 AfterSelect 也足够
        ' 只是需要在程序设置 SelectedNode 时处理，避免重复触发或不当行为
        AddHandler lvShapeGallery.ItemActivate, AddressOf HandleTemplateDoubleClick
        AddHandler lvShapeGallery.MouseUp, AddressOf HandleLibraryTemplateMouseUp
        AddHandler lvShapeGallery.ItemDrag, AddressOf HandleListViewItemDrag

        AddHandler lvShapeGallery.DragOver, AddressOf HandleLibraryDragOver

        AddHandler lvShapeGallery.DragDrop, AddressOf HandleLibraryDragDrop

        AddHandler tvCategories.AfterSelect, AddressOf HandleTreeViewItemSelect

        ' The category menu opens on MouseDown, whatever the handler's name says.
        AddHandler tvCategories.MouseDown, AddressOf HandleTreeNodeMouseUp

        AddHandler tvCategories.ItemDrag, AddressOf HandleTreeViewItemDrag

        AddHandler tvCategories.DragEnter, AddressOf HandleCategoryTreeBase

        AddHandler tvCategories.DragOver, AddressOf HandleCategoryTreeNewDragOver

        AddHandler tvCategories.DragDrop, AddressOf HandleCategoryTreeNodeDrop

        AddHandler ShapeLibraryManager.LibraryChanged, AddressOf HandleLibraryChanged
        ' The manager's event is reached through its type, so without this removal a disposed
        ' control would still be rebuilt on each library change.
        AddHandler Disposed, Sub() RemoveHandler ShapeLibraryManager.LibraryChanged, AddressOf HandleLibraryChanged
        ' Nothing else fills the panel at startup.
        PopulateCategoryTree(Loc.All)
    End Sub

    ''' <summary>
    ''' Returns keyboard focus to the canvas, so its shortcuts keep working while the library is
    ''' shown. The click-cycling state the callers pass is not needed here.
    ''' </summary>
    Friend Sub ClearFocus(state As Object)
        _parentForm.CanvasControl1.Panel.Select()
    End Sub

    ''' <summary>
    ''' Rebuilds the panel after every library change, undo and redo included. A selected category
    ''' that no longer exists (deleted, renamed or moved) falls back to the root, so the gallery
    ''' is not left empty under it.
    ''' </summary>
    Private Sub HandleLibraryChanged(sender As Object, e As EventArgs)
        ' Matched case-insensitively, the same way the gallery filter and FindNodeByPath compare
        ' paths.
        PopulateCategoryTree(If(ShapeLibraryManager.GetUniqueCategoryNames().Contains(_selectedCategoryPath, StringComparer.OrdinalIgnoreCase), _selectedCategoryPath, Loc.All))
    End Sub

    '             ---------------------------------------------------
    '             ------形状库管理 - 分类管理：开始-------------------
    '             ---------------------------------------------------

    ' 重建分类树并填充该分类下的模板缩略图
    Friend Sub PopulateCategoryTree(Optional categoryPathToSelect As String = "All")
        ' Stored before the tree rebuild so FindNodeByPath can reselect this category.
        _selectedCategoryPath = categoryPathToSelect
        PopulateCategoryTree()

        lvShapeGallery.Clear()
        ' Images are cleared with the items so thumbnail indexes restart at zero for the new list.
        imgListThumbnails.Images.Clear()
        lvShapeGallery.Groups.Clear()

        Dim templates = ShapeLibraryManager.AllTemplates
        ' A category shows its own templates and its descendants': for "Shapes" it keeps "Shapes"
        ' and "Shapes" plus separator plus "Arrows", but not "ShapesOld", because the prefix
        ' includes the separator.
        Dim filteredTemplates =
            If(categoryPathToSelect = Loc.All,
               templates,
               templates.Where(Function(t) t.Category.Equals(categoryPathToSelect, StringComparison.OrdinalIgnoreCase) OrElse t.Category.StartsWith(categoryPathToSelect & ShapeLibraryManager.CategoryPathSeparator, StringComparison.OrdinalIgnoreCase)))

        ' Counts only decoded thumbnails, so it is always the next position in imgListThumbnails;
        ' templates A (thumbnail), B (none), C (thumbnail) get indexes 0, -1 and 1.
        Dim index As Integer = 0
        For Each template In filteredTemplates
            Dim thumbImage As Image = Nothing ' 初始化为 Nothing
            If template.ThumbnailBytes IsNot Nothing AndAlso template.ThumbnailBytes.Length > 0 Then
                ' Bytes that fail to decode leave thumbImage Nothing, so the item is shown as text
                ' only.
                Try
                    Using ms As New IO.MemoryStream(template.ThumbnailBytes)
                        Using decoded As Image = Image.FromStream(ms)
                            ' Image.FromStream needs its stream kept open, so the image is copied
                            ' into a new Bitmap before the stream and decoded image are disposed.
                            thumbImage = New Bitmap(decoded)
                        End Using
                    End Using
                Catch ex As Exception

                End Try
            End If

            Dim item As New ListViewItem(template.Name)
            ' 只有成功生成图像才添加到列表中，索引对应 imgList 中的位置
            If thumbImage IsNot Nothing Then
                imgListThumbnails.Images.Add(thumbImage)
                thumbImage.Dispose()
                item.ImageIndex = index
                index += 1
            Else
                item.ImageIndex = -1
            End If
            ' The template rides in Tag; activation, the right-click menu, dragging and reordering
            ' all read it back from here.
            item.Tag = template
            lvShapeGallery.Items.Add(item)
        Next
    End Sub

    ''' <summary>
    ''' 填充 tvCategories (左侧树)，不扫描磁盘，而使用缓存数据。
    ''' </summary>
    Private Sub PopulateCategoryTree() ' (非导出)
        _isBuilding = True ' 标记开始构建，禁止 AfterSelect 事件触发

        tvCategories.Nodes.Clear()
        ' Each TreeNode's Tag holds its CategoryNode, which the selection, menu, search and drag
        ' handlers read.
        Dim rootCategories = ShapeLibraryManager.GetCategoryHierarchy()

        For Each categoryNode In rootCategories
            Dim treeNode As New TreeNode(categoryNode.Name) With {.Tag = categoryNode}

            tvCategories.Nodes.Add(treeNode)

            PopulateTreeNodeChildren(treeNode, categoryNode.Children)
        Next

        ' --- 默认全部展开 ---
        tvCategories.ExpandAll()
        ' --- 展开结束 ---
        ' --- 尝试恢复之前的选择 ---
        Dim nodeToSelect = FindNodeByPath(tvCategories.Nodes, _selectedCategoryPath)
        If nodeToSelect IsNot Nothing Then
            tvCategories.SelectedNode = nodeToSelect
        ElseIf tvCategories.Nodes.Count > 0 Then
            tvCategories.SelectedNode = tvCategories.Nodes(0)
        End If

        _isBuilding = False ' 恢复事件触发
        ' Called after filling so the new names are measured.
        AdjustPanelWidth()
    End Sub

    Private Sub AdjustPanelWidth() '动态调整树的宽度
        Dim maxWidth As Integer = 0
        Using g As Graphics = tvCategories.CreateGraphics()
            For Each node As TreeNode In tvCategories.Nodes
                maxWidth = Math.Max(maxWidth, DFS(node, g))
            Next
        End Using

        ' Only text is measured, so indentation is covered just by this margin. Example: widest
        ' text 200 in a 600-wide splitter gives 240, under the cap of 300; text of 100 gives 140,
        ' raised to 150. Min runs after Max, so a cap under 150 wins.
        Dim calculatedTargetWidth As Integer = maxWidth + 40
        Dim maxAllowedWidth As Integer = CInt(scLibrary.Width * 0.5)
        calculatedTargetWidth = Math.Max(150, calculatedTargetWidth)
        calculatedTargetWidth = Math.Min(maxAllowedWidth, calculatedTargetWidth)

        ' --- 设置树面板宽度 ---
        If scLibrary IsNot Nothing AndAlso scLibrary.Width > calculatedTargetWidth Then
            scLibrary.SplitterDistance = calculatedTargetWidth
        End If
    End Sub

    ' 辅助函数：计算树（TreeView）的宽度。
    '递归地计算一个树节点及其所有子节点对应的文本宽度，最终目的是找到树的最宽文本宽度，以便在隐藏滚动条后调整控件的整体宽度
    '当TreeView的子节点被折叠（缩小）时，水平滚动条会消失
    '，因为TreeView的逻辑宽度（用于滚动计算的宽度）并没有被显式地设置为一个大于其可视宽度的值。
    Private Function DFS(node As TreeNode, g As Graphics) As Integer '深度优先搜索（Depth-First Search, DFS）遍历树的所有节点
        ' 使用节点本身的Font，如果为空则使用TreeView的默认Font
        Dim font As Font = If(node.NodeFont, tvCategories.Font)
        Dim width As Integer '每个节点对应的文本宽度
        ' 测量节点文本的宽度
        width = CInt(g.MeasureString(node.Text, font).Width)

        '逐个计算每个子节点对应的文本宽度，
        '遍历所有子节点（node.Nodes），递归调用自身（DFS(child, g)）计算每个子节点的宽度，
        '并使用Math.Max(width, ...)不断更新最大宽度。这样最终返回的width即为整棵树的最大文本宽度。

        For Each child As TreeNode In node.Nodes
            ' node.Nodes holds children whether or not they are expanded, so collapsed branches
            ' still count toward the widest text.
            width = Math.Max(width, DFS(child, g))
        Next
        Return width
    End Function

    ''' <summary>
    ''' Mirrors the category hierarchy recursively, tagging each node with its CategoryNode.
    ''' </summary>
    Private Sub PopulateTreeNodeChildren(parentNode As TreeNode, children As List(Of ShapeLibraryManager.CategoryNode)) ' (非导出)
        For Each childNode In children
            Dim treeNode As New TreeNode(childNode.Name) With {.Tag = childNode}
            parentNode.Nodes.Add(treeNode)

            ' 递归构建子节点
            PopulateTreeNodeChildren(treeNode, childNode.Children)
        Next
    End Sub

    Private Sub HandleTreeViewItemSelect(sender As Object, e As TreeViewEventArgs)
        ' Skips selections made during rebuilds and drag hovering.
        If _isBuilding OrElse e.Node Is Nothing Then Return

        ' 从节点的 Tag 中获取 CategoryNode 对象
        Dim categoryNode = TryCast(e.Node.Tag, ShapeLibraryManager.CategoryNode)

        If categoryNode IsNot Nothing Then
            ' 显示对应分类下所有图形模板
            PopulateCategoryTree(categoryNode.FullPath)
        End If
    End Sub

    Private Sub HandleTreeNodeMouseUp(sender As Object, e As MouseEventArgs) ' 通过右键单击菜单管理分类节点
        ' Selecting the right-clicked node fires AfterSelect, so the panel switches to that
        ' category before its menu is shown.
        If e.Button = MouseButtons.Right Then
            ' 获取右键点击位置对应的节点
            Dim clickedNode As TreeNode = tvCategories.GetNodeAt(e.X, e.Y)

            ' 如果右键点击了有效的节点
            If clickedNode IsNot Nothing Then
                ' 标记此节点为选中状态
                tvCategories.SelectedNode = clickedNode

                Dim categoryNode = TryCast(clickedNode.Tag, ShapeLibraryManager.CategoryNode)

                If categoryNode IsNot Nothing Then
                    ' 创建分类节点的右键菜单，并传入 _parentForm
                    DirectCast(LibraryMenuBuilder.CreateCategoryContextMenu(categoryNode, _parentForm), ContextMenuStrip).Show(tvCategories, e.Location)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Depth-first, a parent before its children, comparing FullPath case-insensitively; returns
    ''' Nothing when no node matches.
    ''' </summary>
    Private Function FindNodeByPath(nodes As TreeNodeCollection, path As String) As TreeNode
        For Each node As TreeNode In nodes
            Dim categoryNode = TryCast(node.Tag, ShapeLibraryManager.CategoryNode)
            If categoryNode IsNot Nothing AndAlso categoryNode.FullPath.Equals(path, StringComparison.OrdinalIgnoreCase) Then
                Return node
            End If
            Dim foundNode = FindNodeByPath(node.Nodes, path)
            If foundNode IsNot Nothing Then
                Return foundNode
            End If

        Next
        Return Nothing
    End Function

    Private Sub HandleTreeViewItemDrag(sender As Object, e As ItemDragEventArgs) '处理分类节点拖动事件，排除“所有”/“未分类”分类
        Dim draggedNode = TryCast(e.Item, TreeNode)
        ' Excluded by displayed text, so a node at any depth whose name equals either text cannot
        ' be dragged.
        If draggedNode IsNot Nothing AndAlso draggedNode.Text <> Loc.All AndAlso draggedNode.Text <> Loc.NoneCategory Then
            tvCategories.DoDragDrop(draggedNode, DragDropEffects.Move)
        End If
    End Sub

    Private Sub HandleCategoryTreeBase(sender As Object, e As DragEventArgs) ' 处理分类节点拖放事件，判断并设置拖放效果
        ' Only tree-node data is accepted, so thumbnails dragged out of the gallery are refused
        ' over the tree.
        If e.Data.GetDataPresent(GetType(TreeNode)) Then
            e.Effect = DragDropEffects.Move
        Else
            e.Effect = DragDropEffects.None
            Return ' 如果不是树节点数据，直接退出
        End If
    End Sub

    Private Sub HandleCategoryTreeNewDragOver(sender As Object, e As DragEventArgs) ' 处理 TreeView 的 DragOver 事件
        Dim draggedNode = TryCast(e.Data.GetData(GetType(TreeNode)), TreeNode)
        If draggedNode Is Nothing Then
            e.Effect = DragDropEffects.None
            Return ' 如果没有被拖拽的节点，直接退出
        End If

        ' Drag event coordinates are screen coordinates, so they are converted before hit-testing.
        Dim pt = tvCategories.PointToClient(New Point(e.X, e.Y)) ' 将鼠标位置转换为控件内坐标
        Dim targetNode = tvCategories.GetNodeAt(pt) ' 获取目标节点

        ' --- 处理拖放到无效目标的情况 ---
        Dim sourceCategoryNode = TryCast(draggedNode.Tag, ShapeLibraryManager.CategoryNode) ' 获取拖动节点的分类节点

        ' Refuses empty space, the node itself and its descendants: for source "A", a target "A"
        ' plus separator plus "B" starts with the prefix and is refused, while "AB" does not.
        If targetNode Is Nothing OrElse targetNode Is draggedNode OrElse (targetNode.Tag IsNot Nothing AndAlso (TryCast(targetNode.Tag, ShapeLibraryManager.CategoryNode).FullPath.StartsWith(sourceCategoryNode.FullPath & ShapeLibraryManager.CategoryPathSeparator))) Then
            ' 目标节点为空、是自己、或是自己的子节点
            e.Effect = DragDropEffects.None
        Else
            ' 允许放置到目标节点
            e.Effect = DragDropEffects.Move
            ' 高亮目标节点
            _isBuilding = True
            ' Highlights the hovered target without AfterSelect refiltering the gallery on every
            ' DragOver.
            tvCategories.SelectedNode = targetNode
            _isBuilding = False
        End If
    End Sub

    Private Sub HandleCategoryTreeNodeDrop(sender As Object, e As DragEventArgs) ' 处理 TreeView 的 DragDrop 事件
        Dim draggedNode = TryCast(e.Data.GetData(GetType(TreeNode)), TreeNode)

        Dim pt = tvCategories.PointToClient(New Point(e.X, e.Y))
        Dim targetNode = tvCategories.GetNodeAt(pt)
        ' --- 处理拖放到无效目标的情况 ---
        Dim sourceCategoryNode = TryCast(draggedNode.Tag, ShapeLibraryManager.CategoryNode) ' 再次获取分类节点，用于检查
        ' Repeats the DragOver checks, since a drop can arrive on a target DragOver refused.
        If draggedNode Is Nothing OrElse targetNode Is Nothing OrElse targetNode Is draggedNode OrElse (targetNode.Tag IsNot Nothing AndAlso (TryCast(targetNode.Tag, ShapeLibraryManager.CategoryNode).FullPath.StartsWith(sourceCategoryNode.FullPath & ShapeLibraryManager.CategoryPathSeparator))) Then
            ' 无效的 DragDrop，通常不经过这里，但在极端情况下可能发生
            Return
        End If

        Dim sourceNode = TryCast(draggedNode.Tag, ShapeLibraryManager.CategoryNode)
        Dim newParentNode = TryCast(targetNode.Tag, ShapeLibraryManager.CategoryNode)

        If sourceNode IsNot Nothing AndAlso newParentNode IsNot Nothing Then
            Dim oldParentPath = ShapeLibraryManager.GetParentPath(sourceNode.FullPath)
            ' A root category has an empty parent path, which is passed on as Loc.All.
            If String.IsNullOrEmpty(oldParentPath) Then oldParentPath = Loc.All

            Dim cmd = New MoveCategoryCommand(sourceNode.FullPath, newParentNode.FullPath, oldParentPath)
            ' Going through UndoManager makes the move undoable; the panel is then rebuilt showing
            ' the new parent.
            UndoManager.RegisterAndExecute(cmd)
            PopulateCategoryTree(newParentNode.FullPath)
        End If
    End Sub
    '             ---------------------------------------------------
    '             ------形状库管理 - 分类管理：结束-------------------
    '             ---------------------------------------------------

    '             ---------------------------------------------------
    '             ------形状库管理 - 模板管理：开始-------------------
    '             ---------------------------------------------------

    Private Sub HandleTemplateDoubleClick(sender As Object, e As EventArgs) ' 双击到工作区内创建实例
        ' ItemActivate follows the list's activation setting; only the first selected item is
        ' used.
        If lvShapeGallery.SelectedItems.Count > 0 Then
            Dim selectedTemplate = TryCast(lvShapeGallery.SelectedItems(0).Tag, ShapeTemplate)
            If selectedTemplate IsNot Nothing Then
                RaiseEvent PlaceTemplateRequested(Me, selectedTemplate)
            End If
        End If
    End Sub

    Private Sub HandleLibraryTemplateMouseUp(sender As Object, e As MouseEventArgs) ' 右键菜单：ZT1模板操作
        If e.Button = MouseButtons.Right Then
            ' Right-click on empty space shows nothing; the clicked item's template is used
            ' whatever the selection is.
            Dim hitInfo = lvShapeGallery.HitTest(e.Location)
            If hitInfo.Item IsNot Nothing Then
                Dim selectedTemplate = TryCast(hitInfo.Item.Tag, ShapeTemplate)
                If selectedTemplate IsNot Nothing Then
                    DirectCast(LibraryMenuBuilder.CreateTemplateContextMenu(selectedTemplate, _parentForm), ContextMenuStrip).Show(lvShapeGallery, e.Location)
                End If
            End If
        End If
    End Sub

    Private Sub HandleListViewItemDrag(sender As Object, e As ItemDragEventArgs) '让大库可以拖出实例
        If e.Button = MouseButtons.Left Then
            Dim draggedItem = TryCast(e.Item, ListViewItem)
            If draggedItem IsNot Nothing AndAlso draggedItem.Tag IsNot Nothing Then
                ' 允许对列表中的项进行移动和复制操作
                lvShapeGallery.DoDragDrop(draggedItem.Tag, DragDropEffects.Copy Or DragDropEffects.Move)
            End If
        End If
    End Sub

    Private Sub HandleLibraryDragOver(sender As Object, e As DragEventArgs) '让库里的ZT1可以通过拖动重新排序
        If e.Data.GetDataPresent(GetType(ShapeTemplate)) Then
            ' Offers Move for any template data, whichever control started the drag.
            e.Effect = DragDropEffects.Move
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub
    Private Sub HandleLibraryDragDrop(sender As Object, e As DragEventArgs) ' 处理 DragDrop 事件

        Dim draggedTemplate = TryCast(e.Data.GetData(GetType(ShapeTemplate)), ShapeTemplate)
        If draggedTemplate IsNot Nothing Then
            ' 获取拖放到的索引
            Dim pointInListView = lvShapeGallery.PointToClient(New Point(e.X, e.Y))
            ' A gap index among the shown items, from 0 to Items.Count.
            Dim targetIndex = GetTargetIndex(pointInListView)

            ' --- 在处理移动之前，获取原始索引 ---
            Dim originalIndex = ShapeLibraryManager.AllTemplates.ToList.FindIndex(Function(t) t.Id = draggedTemplate.Id)
            ' The gap counts the shown items with the dragged one still in place, and the gallery may
            ' show one category only. The dragged template takes the library index of the shown one
            ' whose place it takes: the one after the gap when moving back, before it when moving on.
            Dim shown = lvShapeGallery.Items.Cast(Of ListViewItem)().Select(Function(i) DirectCast(i.Tag, ShapeTemplate).Id).ToList()
            ' Example: shown A, B, C, D with B dragged (shown index 1). Gap 3 is past B, so
            ' shown(2), C, is used and B takes C's library index; gap 0 uses A.
            targetIndex = ShapeLibraryManager.AllTemplates.ToList.FindIndex(Function(t) t.Id = shown(If(targetIndex > shown.IndexOf(draggedTemplate.Id), targetIndex - 1, targetIndex)))

            ' 确保找到了原始索引 且 目标不等于原始的
            If originalIndex <> -1 AndAlso originalIndex <> targetIndex Then ' <-- 检查索引有效性和是否移动
                ' Execute Command
                UndoManager.RegisterAndExecute(New ReorderTemplateCommand(draggedTemplate.Id, originalIndex, targetIndex))

                ' Update UI 
                PopulateCategoryTree(_selectedCategoryPath)

                ' 提示用户操作
                _parentForm.ShowNotification(String.Format(Loc.ReorderedTemplateInLibrary, draggedTemplate.Name), NotificationType.Info)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Decides before or after by Y only, so it suits items laid out in rows; a point inside no
    ''' item's bounds, including space between icons, gives Items.Count.
    ''' </summary>
    Private Function GetTargetIndex(ByVal p As Point) As Integer '获取拖动目标的索引
        For i = 0 To lvShapeGallery.Items.Count - 1 Step 1
            Dim item As ListViewItem = lvShapeGallery.Items(i)
            ' 检查鼠标位置是否位于项目内，并判断在项目中线之前还是之后
            If item.Bounds.Contains(p) Then
                Dim midY As Double = item.Bounds.Top + item.Bounds.Height / 2
                ' Example: bounds Top 100 and Height 40 give a midline of 120; Y 110 returns i, Y
                ' 130 returns i + 1.
                Return If(p.Y < midY, i, i + 1)
            End If
        Next
        Return lvShapeGallery.Items.Count
    End Function

End Class
