<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSelectCategory
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        lblPrompt = New Label()
        tvCategories = New TreeView()
        Label1 = New Label()
        txtNewSubcategory = New TextBox()
        btnOK = New Button()
        btnCancel = New Button()
        SuspendLayout()
        ' 
        ' lblPrompt
        ' 
        lblPrompt.AutoSize = True
        lblPrompt.Location = New Point(12, 9)
        lblPrompt.Name = "lblPrompt"
        lblPrompt.Size = New Size(245, 15)
        lblPrompt.TabIndex = 0
        lblPrompt.Text = "Select a category from the hierarchy below:"
        ' 
        ' tvCategories
        ' 
        tvCategories.HideSelection = False
        tvCategories.Location = New Point(12, 27)
        tvCategories.Name = "tvCategories"
        tvCategories.Size = New Size(360, 280)
        tvCategories.TabIndex = 1
        ' 
        ' Label1
        ' 
        Label1.AutoSize = True
        Label1.Location = New Point(13, 320)
        Label1.Name = "Label1"
        Label1.Size = New Size(138, 15)
        Label1.TabIndex = 2
        Label1.Text = "New subcategory name:"
        ' 
        ' txtNewSubcategory
        ' 
        txtNewSubcategory.Location = New Point(157, 322)
        txtNewSubcategory.Name = "txtNewSubcategory"
        txtNewSubcategory.Size = New Size(100, 23)
        txtNewSubcategory.TabIndex = 3
        ' 
        ' btnOK
        ' 
        btnOK.Location = New Point(285, 323)
        btnOK.Name = "btnOK"
        btnOK.Size = New Size(75, 23)
        btnOK.TabIndex = 4
        btnOK.Text = "OK"
        btnOK.UseVisualStyleBackColor = True
        ' 
        ' btnCancel
        ' 
        btnCancel.Location = New Point(288, 357)
        btnCancel.Name = "btnCancel"
        btnCancel.Size = New Size(75, 23)
        btnCancel.TabIndex = 5
        btnCancel.Text = "Cancel"
        btnCancel.UseVisualStyleBackColor = True
        ' 
        ' frmSelectCategory
        ' 
        AcceptButton = btnOK
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        CancelButton = btnCancel
        ClientSize = New Size(384, 411)
        Controls.Add(btnCancel)
        Controls.Add(btnOK)
        Controls.Add(txtNewSubcategory)
        Controls.Add(Label1)
        Controls.Add(tvCategories)
        Controls.Add(lblPrompt)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        Name = "frmSelectCategory"
        StartPosition = FormStartPosition.CenterParent
        Text = "Select or Add Category"
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents lblPrompt As Label
    Friend WithEvents tvCategories As TreeView
    Friend WithEvents Label1 As Label
    Friend WithEvents txtNewSubcategory As TextBox
    Friend WithEvents btnOK As Button
    Friend WithEvents btnCancel As Button
End Class
