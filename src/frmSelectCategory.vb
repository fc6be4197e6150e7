''' <summary>
''' Modal dialog that shows ShapeLibraryManager's category hierarchy as a fully expanded tree and
''' returns a pipe-separated category path, optionally extended by a typed subcategory name. The
''' constructor builds the tree, Load selects the first root node, and OK rejects names containing
''' '|' before recording the selected node. SelectedCategoryPath is read after the dialog closes.
''' </summary>
Public Class frmSelectCategory

    Public ReadOnly Property SelectedCategoryPath As String
        Get
            ' Prefers the node captured at OK, falling back to the live selection while the dialog
            ' is still open.
            Dim selectedNode = If(_chosenNode, tvCategories.SelectedNode)
            If selectedNode Is Nothing Then Return ""

            Dim categoryNode = TryCast(selectedNode.Tag, ShapeLibraryManager.CategoryNode)
            ' A node whose Tag is not a CategoryNode gives an empty parent path.
            Dim parentPath = If(categoryNode IsNot Nothing, categoryNode.FullPath, "")

            If Not String.IsNullOrWhiteSpace(txtNewSubcategory.Text) Then
                ' Example: parent "Shapes|Basic" with " Arrows " typed gives
                ' "Shapes|Basic|Arrows"; under "(ROOT)" it gives just "Arrows".
                If parentPath = "(ROOT)" Then
                    Return txtNewSubcategory.Text.Trim
                Else
                    Return $"{parentPath}|{txtNewSubcategory.Text.Trim}"
                End If
            End If

            ' With no new name, this is the selected node's own path.
            Return parentPath
        End Get
    End Property

    ''' <summary>The node selected at OK; Mono clears the tree's selection once the dialog closes.</summary>
    Private _chosenNode As TreeNode

    Public Sub New()

        ' This call is required by the designer.
        Me.InitializeComponent()

        ' Add initialization code here
        LoadCategoryHierarchy()
    End Sub

    Private Sub frmSelectCategory_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If tvCategories.Nodes.Count > 0 Then
            tvCategories.SelectedNode = tvCategories.Nodes(0)
        End If
        txtNewSubcategory.Focus()
    End Sub

    Private Sub LoadCategoryHierarchy()
        tvCategories.Nodes.Clear()
        Dim categories = ShapeLibraryManager.GetCategoryHierarchy()

        ' Add all category nodes
        For Each category In categories
            Dim node As New TreeNode(category.Name) With {.Tag = category}
            tvCategories.Nodes.Add(node)
            ' Recursion gives each node its CategoryNode as Tag, which SelectedCategoryPath reads.
            AddChildNodes(node, category.Children)
        Next

        tvCategories.ExpandAll()
    End Sub

    Private Sub AddChildNodes(parentNode As TreeNode, children As List(Of ShapeLibraryManager.CategoryNode))
        For Each childCategory In children
            Dim childNode As New TreeNode(childCategory.Name) With {.Tag = childCategory}
            parentNode.Nodes.Add(childNode)
            AddChildNodes(childNode, childCategory.Children)
        Next
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' '|' separates path levels, so allowing it would split the new name into extra levels.
        If Not String.IsNullOrWhiteSpace(txtNewSubcategory.Text) AndAlso txtNewSubcategory.Text.Contains("|") Then
            MessageBox.Show("Category name cannot contain the '|' symbol", "Invalid Name", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' Captured before Close so SelectedCategoryPath still works after the tree loses its
        ' selection.
        _chosenNode = tvCategories.SelectedNode
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        DialogResult = DialogResult.Cancel
        Close()
    End Sub

End Class
