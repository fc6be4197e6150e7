<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class InspectorControl
    Inherits System.Windows.Forms.UserControl

    'Control overrides dispose to clean up the component list.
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

    'Required by the Control Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Windows Form Designer
    ' It can be modified using the Windows Form Designer.  
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim DataGridViewCellStyle1 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Me.dgvInspector = New DataGridView()
        Me.pnlStepper = New Panel()
        Me.btnStepperUp = New Button()
        Me.btnStepperDown = New Button()
        Me.colExpander = New DataGridViewTextBoxColumn()
        Me.colType = New DataGridViewTextBoxColumn()
        Me.colName = New DataGridViewTextBoxColumn()
        Me.colLength = New DataGridViewTextBoxColumn()
        Me.colRadius = New DataGridViewTextBoxColumn()
        Me.colAngle = New DataGridViewTextBoxColumn()
        Me.colStartX = New DataGridViewTextBoxColumn()
        Me.colStartY = New DataGridViewTextBoxColumn()
        Me.colEndX = New DataGridViewTextBoxColumn()
        Me.colEndY = New DataGridViewTextBoxColumn()
        Me.colTangentDistance = New DataGridViewTextBoxColumn()
        Me.colBulgeFactor = New DataGridViewTextBoxColumn()
        Me.colCreatedOn = New DataGridViewTextBoxColumn()
        Me.colUpdatedOn = New DataGridViewTextBoxColumn()
        Me.colLevel = New DataGridViewTextBoxColumn()
        CType(Me.dgvInspector, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlStepper.SuspendLayout()
        Me.SuspendLayout()
        ' 
        ' dgvInspector
        ' 
        Me.dgvInspector.AllowUserToAddRows = False
        Me.dgvInspector.AllowUserToDeleteRows = False
        Me.dgvInspector.AllowUserToResizeRows = False
        Me.dgvInspector.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells
        Me.dgvInspector.BackgroundColor = SystemColors.Control
        Me.dgvInspector.BorderStyle = BorderStyle.None
        Me.dgvInspector.CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal
        Me.dgvInspector.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvInspector.Columns.AddRange(New DataGridViewColumn() {Me.colExpander, Me.colType, Me.colName, Me.colLength, Me.colRadius, Me.colAngle, Me.colStartX, Me.colStartY, Me.colEndX, Me.colEndY, Me.colTangentDistance, Me.colBulgeFactor, Me.colCreatedOn, Me.colUpdatedOn, Me.colLevel})
        DataGridViewCellStyle1.Alignment = DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = SystemColors.Control
        DataGridViewCellStyle1.Font = New Font("Arial", 9F)
        DataGridViewCellStyle1.ForeColor = SystemColors.WindowText
        DataGridViewCellStyle1.SelectionBackColor = SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = DataGridViewTriState.True
        Me.dgvInspector.DefaultCellStyle = DataGridViewCellStyle1
        Me.dgvInspector.Dock = DockStyle.Fill
        Me.dgvInspector.Location = New Point(0, 0)
        Me.dgvInspector.MultiSelect = False
        Me.dgvInspector.Name = "dgvInspector"
        Me.dgvInspector.RowHeadersVisible = False
        Me.dgvInspector.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        Me.dgvInspector.Size = New Size(1034, 752)
        Me.dgvInspector.TabIndex = 0
        ' 
        ' pnlStepper
        ' 
        Me.pnlStepper.BorderStyle = BorderStyle.FixedSingle
        Me.pnlStepper.Controls.Add(Me.btnStepperUp)
        Me.pnlStepper.Controls.Add(Me.btnStepperDown)
        Me.pnlStepper.Location = New Point(232, 24)
        Me.pnlStepper.Name = "pnlStepper"
        Me.pnlStepper.Size = New Size(80, 25)
        Me.pnlStepper.TabIndex = 1
        Me.pnlStepper.Visible = False
        ' 
        ' btnStepperUp
        ' 
        Me.btnStepperUp.Font = New Font("Arial", 9F, FontStyle.Bold)
        Me.btnStepperUp.Location = New Point(42, 1)
        Me.btnStepperUp.Name = "btnStepperUp"
        Me.btnStepperUp.Size = New Size(35, 21)
        Me.btnStepperUp.TabIndex = 1
        Me.btnStepperUp.Text = "▲"
        Me.btnStepperUp.UseVisualStyleBackColor = True
        ' 
        ' btnStepperDown
        ' 
        Me.btnStepperDown.Font = New Font("Arial", 9F, FontStyle.Bold)
        Me.btnStepperDown.Location = New Point(2, 1)
        Me.btnStepperDown.Name = "btnStepperDown"
        Me.btnStepperDown.Size = New Size(35, 21)
        Me.btnStepperDown.TabIndex = 0
        Me.btnStepperDown.Text = "▼"
        Me.btnStepperDown.UseVisualStyleBackColor = True
        ' 
        ' colExpander
        ' 
        Me.colExpander.DataPropertyName = "Expander"
        Me.colExpander.HeaderText = "⊞"
        Me.colExpander.Name = "colExpander"
        Me.colExpander.ReadOnly = True
        Me.colExpander.Width = 19
        ' 
        ' colType
        ' 
        Me.colType.DataPropertyName = "Type"
        Me.colType.HeaderText = "Type"
        Me.colType.Name = "colType"
        Me.colType.ReadOnly = True
        Me.colType.Width = 56
        ' 
        ' colName
        ' 
        Me.colName.AutoSizeMode = DataGridViewAutoSizeColumnMode.None
        Me.colName.DataPropertyName = "Name"
        Me.colName.HeaderText = "Name"
        Me.colName.Name = "colName"
        Me.colName.ReadOnly = True
        Me.colName.Width = 64
        ' 
        ' colLength
        ' 
        Me.colLength.DataPropertyName = "Length"
        Me.colLength.HeaderText = "Length"
        Me.colLength.Name = "colLength"
        Me.colLength.Width = 106
        ' 
        ' colRadius
        ' 
        Me.colRadius.DataPropertyName = "Radius"
        Me.colRadius.HeaderText = "Radius"
        Me.colRadius.Name = "colRadius"
        Me.colRadius.Width = 75
        ' 
        ' colAngle
        ' 
        Me.colAngle.DataPropertyName = "Angle"
        Me.colAngle.HeaderText = "Angle"
        Me.colAngle.Name = "colAngle"
        Me.colAngle.Width = 63
        ' 
        ' colStartX
        ' 
        Me.colStartX.DataPropertyName = "StartX"
        Me.colStartX.HeaderText = "Start X"
        Me.colStartX.Name = "colStartX"
        Me.colStartX.Width = 61
        ' 
        ' colStartY
        ' 
        Me.colStartY.DataPropertyName = "StartY"
        Me.colStartY.HeaderText = "Start Y"
        Me.colStartY.Name = "colStartY"
        Me.colStartY.Width = 61
        ' 
        ' colEndX
        ' 
        Me.colEndX.DataPropertyName = "EndX"
        Me.colEndX.HeaderText = "End X"
        Me.colEndX.Name = "colEndX"
        Me.colEndX.Width = 52
        ' 
        ' colEndY
        ' 
        Me.colEndY.DataPropertyName = "EndY"
        Me.colEndY.HeaderText = "End Y"
        Me.colEndY.Name = "colEndY"
        Me.colEndY.Width = 52
        ' 
        ' colTangentDistance
        ' 
        Me.colTangentDistance.DataPropertyName = "TangentDistance"
        Me.colTangentDistance.HeaderText = "Tangent Dist."
        Me.colTangentDistance.Name = "colTangentDistance"
        Me.colTangentDistance.Width = 89
        ' 
        ' colBulgeFactor
        ' 
        Me.colBulgeFactor.DataPropertyName = "BulgeFactor"
        Me.colBulgeFactor.HeaderText = "Bulge Factor"
        Me.colBulgeFactor.Name = "colBulgeFactor"
        Me.colBulgeFactor.Width = 90
        ' 
        ' colCreatedOn
        ' 
        Me.colCreatedOn.DataPropertyName = "CreatedOn"
        Me.colCreatedOn.HeaderText = "Created On"
        Me.colCreatedOn.Name = "colCreatedOn"
        Me.colCreatedOn.ReadOnly = True
        Me.colCreatedOn.Width = 73
        ' 
        ' colUpdatedOn
        ' 
        Me.colUpdatedOn.DataPropertyName = "UpdatedOn"
        Me.colUpdatedOn.HeaderText = "Updated On"
        Me.colUpdatedOn.Name = "colUpdatedOn"
        Me.colUpdatedOn.ReadOnly = True
        Me.colUpdatedOn.Width = 77
        ' 
        ' colLevel
        ' 
        Me.colLevel.DataPropertyName = "Level"
        Me.colLevel.HeaderText = "⊞"
        Me.colLevel.Name = "colLevel"
        Me.colLevel.ReadOnly = True
        Me.colLevel.Visible = False
        Me.colLevel.Width = 19
        ' 
        ' InspectorControl
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        Me.Controls.Add(Me.pnlStepper)
        Me.Controls.Add(Me.dgvInspector)
        Me.Name = "InspectorControl"
        Me.Size = New Size(1034, 752)
        CType(Me.dgvInspector, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlStepper.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents dgvInspector As DataGridView
    Friend WithEvents pnlStepper As Panel
    Friend WithEvents btnStepperUp As Button
    Friend WithEvents btnStepperDown As Button
    Friend WithEvents colExpander As DataGridViewTextBoxColumn
    Friend WithEvents colType As DataGridViewTextBoxColumn
    Friend WithEvents colName As DataGridViewTextBoxColumn
    Friend WithEvents colLength As DataGridViewTextBoxColumn
    Friend WithEvents colRadius As DataGridViewTextBoxColumn
    Friend WithEvents colAngle As DataGridViewTextBoxColumn
    Friend WithEvents colStartX As DataGridViewTextBoxColumn
    Friend WithEvents colStartY As DataGridViewTextBoxColumn
    Friend WithEvents colEndX As DataGridViewTextBoxColumn
    Friend WithEvents colEndY As DataGridViewTextBoxColumn
    Friend WithEvents colTangentDistance As DataGridViewTextBoxColumn
    Friend WithEvents colBulgeFactor As DataGridViewTextBoxColumn
    Friend WithEvents colCreatedOn As DataGridViewTextBoxColumn
    Friend WithEvents colUpdatedOn As DataGridViewTextBoxColumn
    Friend WithEvents colLevel As DataGridViewTextBoxColumn
End Class
