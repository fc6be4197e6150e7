''' <summary>
''' Modal dialog that lets the user type a category name or pick one from the supplied list. The
''' constructor fills the combo box items and clears its text, Load selects and focuses that text,
''' and OK or Cancel set DialogResult and close. SelectedCategory returns the combo text untrimmed,
''' whichever button was pressed.
''' </summary>
Public Class frmGetCategory
    Public ReadOnly Property SelectedCategory As String
        Get
            Return cboCategory.Text
        End Get
    End Property

    Public Sub New(ByVal existingCategories As List(Of String))
        Me.InitializeComponent()
        ' Add existing categories for easy selection
        cboCategory.Items.AddRange(existingCategories.ToArray)
        ' Set default text
        cboCategory.Text = ""
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        DialogResult = DialogResult.Cancel
        Close()
    End Sub

    Private Sub frmGetCategory_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        cboCategory.SelectAll()
        cboCategory.Focus()
    End Sub
End Class
