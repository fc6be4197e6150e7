<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ToolbarControl
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides Dispose to clean up the component list.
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
        components = New ComponentModel.Container()
        btnToggleLibrary = New Button()
        lblModeIndicator = New Label()
        btnClearMeasurements = New Button()
        chkShowMeasurements = New CheckBox()
        chkShowBendRadius = New CheckBox()
        ChkShowAngles = New CheckBox()
        chkShowLengths = New CheckBox()
        lblDrawingStatus = New Label()
        btnToggleGrid = New Button()
        lblZoomPanInfo = New Label()
        btnRedo = New Button()
        btnUndo = New Button()
        btnClear = New Button()
        nudRadius = New NumericUpDown()
        lblRadius = New Label()
        btnToggleInspector = New Button()
        txtPreset1 = New TextBox()
        txtPreset2 = New TextBox()
        txtPreset3 = New TextBox()
        btnToggleClickCross = New Button()
        ToolTip1 = New ToolTip(components)
        btnToggleBendCross = New Button()
        chkGridToRadius = New CheckBox()
        chkSnapToGrid = New CheckBox()
        chkShowLineAngles = New CheckBox()
        CType(nudRadius, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' btnToggleLibrary
        ' 
        btnToggleLibrary.Location = New Point(1456, 6)
        btnToggleLibrary.Name = My.Resources.btnToggleLibrary_Name
        btnToggleLibrary.Size = New Size(75, 23)
        btnToggleLibrary.TabIndex = 17
        btnToggleLibrary.Text = My.Resources.btnToggleLibrary_Text
        btnToggleLibrary.UseVisualStyleBackColor = True
        ' 
        ' lblModeIndicator
        ' 
        lblModeIndicator.AutoSize = True
        lblModeIndicator.Font = New Font(My.Resources.MsgBox_Font, 8.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        lblModeIndicator.ForeColor = Color.DimGray
        lblModeIndicator.Location = New Point(5, 6)
        lblModeIndicator.Name = My.Resources.lblModeIndicator_Name
        lblModeIndicator.Size = New Size(49, 13)
        lblModeIndicator.TabIndex = 16
        lblModeIndicator.Text = My.Resources.Mode
        ' 
        ' btnClearMeasurements
        ' 
        btnClearMeasurements.Location = New Point(1039, 29)
        btnClearMeasurements.Name = My.Resources.btnClearMeasurements_Name
        btnClearMeasurements.Size = New Size(136, 23)
        btnClearMeasurements.TabIndex = 15
        btnClearMeasurements.Text = My.Resources.btnClearMeasurements_Text
        btnClearMeasurements.UseVisualStyleBackColor = True
        ' 
        ' chkShowMeasurements
        ' 
        chkShowMeasurements.AutoSize = True
        chkShowMeasurements.Checked = True
        chkShowMeasurements.CheckState = CheckState.Checked
        chkShowMeasurements.Location = New Point(1039, 5)
        chkShowMeasurements.Name = My.Resources.chkShowMeasurements_Name
        chkShowMeasurements.Size = New Size(136, 19)
        chkShowMeasurements.TabIndex = 14
        chkShowMeasurements.Text = My.Resources.chkShowMeasurements_Text
        chkShowMeasurements.UseVisualStyleBackColor = True
        ' 
        ' chkShowBendRadius
        ' 
        chkShowBendRadius.AutoSize = True
        chkShowBendRadius.Checked = True
        chkShowBendRadius.CheckState = CheckState.Checked
        chkShowBendRadius.Location = New Point(850, 46)
        chkShowBendRadius.Name = My.Resources.chkShowBendRadius_Name
        chkShowBendRadius.Size = New Size(139, 19)
        chkShowBendRadius.TabIndex = 13
        chkShowBendRadius.Text = My.Resources.chkShowBendRadius_Text
        chkShowBendRadius.UseVisualStyleBackColor = True
        ' 
        ' ChkShowAngles
        ' 
        ChkShowAngles.AutoSize = True
        ChkShowAngles.Checked = True
        ChkShowAngles.CheckState = CheckState.Checked
        ChkShowAngles.Location = New Point(850, 66)
        ChkShowAngles.Name = My.Resources.ChkShowAngles_Name
        ChkShowAngles.Size = New Size(172, 19)
        ChkShowAngles.TabIndex = 12
        ChkShowAngles.Text = My.Resources.ChkShowAngles_Text
        ChkShowAngles.UseVisualStyleBackColor = True
        ' 
        ' chkShowLengths
        ' 
        chkShowLengths.AutoSize = True
        chkShowLengths.Checked = True
        chkShowLengths.CheckState = CheckState.Checked
        chkShowLengths.Location = New Point(850, 26)
        chkShowLengths.Name = My.Resources.chkShowLengths_Name
        chkShowLengths.Size = New Size(130, 19)
        chkShowLengths.TabIndex = 11
        chkShowLengths.Text = My.Resources.chkShowLengths_Text
        chkShowLengths.UseVisualStyleBackColor = True
        ' 
        ' lblDrawingStatus
        ' 
        lblDrawingStatus.AutoSize = True
        lblDrawingStatus.Location = New Point(60, 5)
        lblDrawingStatus.Name = My.Resources.lblDrawingStatus_Name
        lblDrawingStatus.Size = New Size(234, 15)
        lblDrawingStatus.TabIndex = 10
        lblDrawingStatus.Text = My.Resources.lblDrawingStatus_Text
        ' 
        ' btnToggleGrid
        ' 
        btnToggleGrid.Location = New Point(304, 26)
        btnToggleGrid.Name = My.Resources.btnToggleGrid_Name
        btnToggleGrid.Size = New Size(75, 23)
        btnToggleGrid.TabIndex = 6
        btnToggleGrid.Text = My.Resources.btnToggleGrid_Text
        btnToggleGrid.UseVisualStyleBackColor = True
        ' 
        ' lblZoomPanInfo
        ' 
        lblZoomPanInfo.BorderStyle = BorderStyle.FixedSingle
        lblZoomPanInfo.Dock = DockStyle.Right
        lblZoomPanInfo.Location = New Point(1632, 0)
        lblZoomPanInfo.Name = My.Resources.lblZoomPanInfo_Name
        lblZoomPanInfo.Size = New Size(251, 88)
        lblZoomPanInfo.TabIndex = 8
        lblZoomPanInfo.Text = My.Resources.lblZoomPanInfo_Text
        lblZoomPanInfo.TextAlign = ContentAlignment.MiddleCenter
        ' 
        ' btnRedo
        ' 
        btnRedo.Enabled = False
        btnRedo.Location = New Point(757, 38)
        btnRedo.Name = My.Resources.btnRedo_Name
        btnRedo.Size = New Size(75, 23)
        btnRedo.TabIndex = 5
        btnRedo.Text = My.Resources.btnRedo_Text
        btnRedo.UseVisualStyleBackColor = True
        ' 
        ' btnUndo
        ' 
        btnUndo.Enabled = False
        btnUndo.Location = New Point(757, 9)
        btnUndo.Name = My.Resources.btnUndo_Name
        btnUndo.Size = New Size(75, 23)
        btnUndo.TabIndex = 4
        btnUndo.Text = My.Resources.btnUndo_Text
        btnUndo.UseVisualStyleBackColor = True
        ' 
        ' btnClear
        ' 
        btnClear.Location = New Point(1038, 57)
        btnClear.Margin = New Padding(4, 3, 4, 3)
        btnClear.Name = My.Resources.btnClear_Name
        btnClear.Size = New Size(136, 23)
        btnClear.TabIndex = 2
        btnClear.Text = My.Resources.btnClear_Text
        btnClear.UseVisualStyleBackColor = True
        ' 
        ' nudRadius
        ' 
        nudRadius.DecimalPlaces = 1
        nudRadius.Location = New Point(83, 25)
        nudRadius.Margin = New Padding(4, 3, 4, 3)
        nudRadius.Maximum = New Decimal(New Integer() {2000, 0, 0, 0})
        nudRadius.Minimum = New Decimal(New Integer() {500, 0, 0, Integer.MinValue})
        nudRadius.Name = My.Resources.nudRadius_Name
        nudRadius.Size = New Size(75, 23)
        nudRadius.TabIndex = 1
        nudRadius.Value = New Decimal(New Integer() {3, 0, 0, 0})
        ' 
        ' lblRadius
        ' 
        lblRadius.AutoSize = True
        lblRadius.Location = New Point(1, 29)
        lblRadius.Margin = New Padding(4, 0, 4, 0)
        lblRadius.Name = My.Resources.lblRadius_Name
        lblRadius.Size = New Size(75, 15)
        lblRadius.TabIndex = 0
        lblRadius.Text = My.Resources.lblRadius_Text
        ' 
        ' btnToggleInspector
        ' 
        btnToggleInspector.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnToggleInspector.BackColor = SystemColors.Control
        btnToggleInspector.Font = New Font(My.Resources.MsgBox_Font, 9F, FontStyle.Bold)
        btnToggleInspector.Location = New Point(1549, 5)
        btnToggleInspector.Name = My.Resources.btnToggleInspector_Name
        btnToggleInspector.Size = New Size(80, 80)
        btnToggleInspector.TabIndex = 18
        btnToggleInspector.Text = My.Resources.btnToggleInspector_Text
        btnToggleInspector.UseVisualStyleBackColor = False
        ' 
        ' txtPreset1
        ' 
        txtPreset1.Cursor = Cursors.Hand
        txtPreset1.Location = New Point(165, 26)
        txtPreset1.Name = My.Resources.txtPreset1_Name
        txtPreset1.ReadOnly = True
        txtPreset1.Size = New Size(40, 23)
        txtPreset1.TabIndex = 19
        txtPreset1.Text = My.Resources.txtPreset1_Text
        txtPreset1.TextAlign = HorizontalAlignment.Center
        ToolTip1.SetToolTip(txtPreset1, My.Resources.txtPreset_Tooltip)
        ' 
        ' txtPreset2
        ' 
        txtPreset2.Cursor = Cursors.Hand
        txtPreset2.Location = New Point(207, 26)
        txtPreset2.Name = My.Resources.txtPreset2_Name
        txtPreset2.ReadOnly = True
        txtPreset2.Size = New Size(40, 23)
        txtPreset2.TabIndex = 20
        txtPreset2.Text = My.Resources.txtPreset2_Text
        txtPreset2.TextAlign = HorizontalAlignment.Center
        ToolTip1.SetToolTip(txtPreset2, My.Resources.txtPreset_Tooltip)
        ' 
        ' txtPreset3
        ' 
        txtPreset3.Cursor = Cursors.Hand
        txtPreset3.Location = New Point(249, 26)
        txtPreset3.Name = My.Resources.txtPreset3_Name
        txtPreset3.ReadOnly = True
        txtPreset3.Size = New Size(40, 23)
        txtPreset3.TabIndex = 21
        txtPreset3.Text = My.Resources.txtPreset3_Text
        txtPreset3.TextAlign = HorizontalAlignment.Center
        ToolTip1.SetToolTip(txtPreset3, My.Resources.txtPreset_Tooltip)
        ' 
        ' btnToggleClickCross
        ' 
        btnToggleClickCross.Location = New Point(631, 9)
        btnToggleClickCross.Name = My.Resources.btnToggleClickCross_Name
        btnToggleClickCross.Size = New Size(120, 23)
        btnToggleClickCross.TabIndex = 22
        btnToggleClickCross.Text = My.Resources.btnToggleClickCross_Text
        ToolTip1.SetToolTip(btnToggleClickCross, My.Resources.btnToggleClickCross_Tooltip)
        btnToggleClickCross.UseVisualStyleBackColor = True
        ' 
        ' btnToggleBendCross
        ' 
        btnToggleBendCross.Location = New Point(631, 41)
        btnToggleBendCross.Name = My.Resources.btnToggleBendCross_Name
        btnToggleBendCross.Size = New Size(120, 23)
        btnToggleBendCross.TabIndex = 23
        btnToggleBendCross.Text = My.Resources.btnToggleBendCross_Text
        ToolTip1.SetToolTip(btnToggleBendCross, My.Resources.btnToggleBendCross_Tooltip)
        btnToggleBendCross.UseVisualStyleBackColor = True
        ' 
        ' chkGridToRadius
        ' 
        chkGridToRadius.AutoSize = True
        chkGridToRadius.Location = New Point(391, 28)
        chkGridToRadius.Name = My.Resources.chkGridToRadius_Name
        chkGridToRadius.Size = New Size(100, 19)
        chkGridToRadius.TabIndex = 24
        chkGridToRadius.Text = My.Resources.chkGridToRadius_Text
        ToolTip1.SetToolTip(chkGridToRadius, My.Resources.chkGridToRadius_Tooltip)
        chkGridToRadius.UseVisualStyleBackColor = True
        ' 
        ' chkSnapToGrid
        ' 
        chkSnapToGrid.AutoSize = True
        chkSnapToGrid.Location = New Point(391, 53)
        chkSnapToGrid.Name = My.Resources.chkSnapToGrid_Name
        chkSnapToGrid.Size = New Size(91, 19)
        chkSnapToGrid.TabIndex = 25
        chkSnapToGrid.Text = My.Resources.chkSnapToGrid_Text
        ToolTip1.SetToolTip(chkSnapToGrid, My.Resources.chkSnapToGrid_Tooltip)
        chkSnapToGrid.UseVisualStyleBackColor = True
        ' 
        ' chkShowLineAngles
        ' 
        chkShowLineAngles.AutoSize = True
        chkShowLineAngles.Checked = True
        chkShowLineAngles.CheckState = CheckState.Checked
        chkShowLineAngles.Location = New Point(850, 6)
        chkShowLineAngles.Name = My.Resources.chkShowLineAngles_Name
        chkShowLineAngles.Size = New Size(124, 19)
        chkShowLineAngles.TabIndex = 26
        chkShowLineAngles.Text = My.Resources.chkShowLineAngles_Text
        chkShowLineAngles.UseVisualStyleBackColor = True
        ' 
        ' ToolbarControl
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        BorderStyle = BorderStyle.Fixed3D
        Controls.Add(chkShowLineAngles)
        Controls.Add(chkSnapToGrid)
        Controls.Add(chkGridToRadius)
        Controls.Add(btnToggleBendCross)
        Controls.Add(btnToggleClickCross)
        Controls.Add(txtPreset3)
        Controls.Add(txtPreset2)
        Controls.Add(txtPreset1)
        Controls.Add(btnToggleInspector)
        Controls.Add(btnToggleLibrary)
        Controls.Add(lblModeIndicator)
        Controls.Add(btnClearMeasurements)
        Controls.Add(chkShowMeasurements)
        Controls.Add(chkShowBendRadius)
        Controls.Add(ChkShowAngles)
        Controls.Add(chkShowLengths)
        Controls.Add(lblDrawingStatus)
        Controls.Add(btnToggleGrid)
        Controls.Add(lblZoomPanInfo)
        Controls.Add(btnRedo)
        Controls.Add(btnUndo)
        Controls.Add(btnClear)
        Controls.Add(nudRadius)
        Controls.Add(lblRadius)
        Name = My.Resources.ToolbarControl_Name
        Size = New Size(1883, 88)
        CType(nudRadius, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents btnToggleLibrary As Button
    Friend WithEvents lblModeIndicator As Label
    Friend WithEvents btnClearMeasurements As Button
    Friend WithEvents chkShowMeasurements As CheckBox
    Friend WithEvents chkShowBendRadius As CheckBox
    Friend WithEvents ChkShowAngles As CheckBox
    Friend WithEvents chkShowLengths As CheckBox
    Friend WithEvents lblDrawingStatus As Label
    Friend WithEvents btnToggleGrid As Button
    Friend WithEvents lblZoomPanInfo As Label
    Friend WithEvents btnRedo As Button
    Friend WithEvents btnUndo As Button
    Friend WithEvents btnClear As Button
    Friend WithEvents nudRadius As NumericUpDown
    Friend WithEvents lblRadius As Label
    Friend WithEvents btnToggleInspector As Button
    Friend WithEvents txtPreset1 As TextBox
    Friend WithEvents txtPreset2 As TextBox
    Friend WithEvents txtPreset3 As TextBox
    Friend WithEvents btnToggleClickCross As Button
    Friend WithEvents ToolTip1 As ToolTip
    Friend WithEvents btnToggleBendCross As Button
    Friend WithEvents chkGridToRadius As CheckBox
    Friend WithEvents chkSnapToGrid As CheckBox
    Friend WithEvents chkShowLineAngles As CheckBox
End Class
