<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
    Me.components = New System.ComponentModel.Container()
    Me.mainSplitContainer = New System.Windows.Forms.SplitContainer()
    Me.pnlInspectorContainer = New System.Windows.Forms.Panel()
    Me.InspectorControl = New LineBendDrawer.InspectorControl()
    Me.ClosingTopologyGrid1 = New LineBendDrawer.ClosingTopologyGrid()
    Me.mainVerticalSplitter = New System.Windows.Forms.SplitContainer()
    Me.ShapeLibraryControl1 = New LineBendDrawer.ShapeLibraryControl()
    Me.CanvasControl1 = New LineBendDrawer.CanvasControl()
    Me.uiUpdateTimer = New System.Windows.Forms.Timer(Me.components)
    Me.stepperTimer = New System.Windows.Forms.Timer(Me.components)
    Me.ToolbarControl1 = New LineBendDrawer.ToolbarControl()
    Me.SelectionToolbar1 = New LineBendDrawer.SelectionToolbar()
    Me.inspectorUpdateTimer = New System.Windows.Forms.Timer(Me.components)
    CType(Me.mainSplitContainer, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.mainSplitContainer.Panel1.SuspendLayout()
    Me.mainSplitContainer.Panel2.SuspendLayout()
    Me.mainSplitContainer.SuspendLayout()
    Me.pnlInspectorContainer.SuspendLayout()
    CType(Me.mainVerticalSplitter, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.mainVerticalSplitter.Panel1.SuspendLayout()
    Me.mainVerticalSplitter.Panel2.SuspendLayout()
    Me.mainVerticalSplitter.SuspendLayout()
    Me.SuspendLayout()
    '
    'mainSplitContainer
    '
    Me.mainSplitContainer.Dock = System.Windows.Forms.DockStyle.Fill
    Me.mainSplitContainer.Location = New System.Drawing.Point(0, 88)
    Me.mainSplitContainer.Name = "mainSplitContainer"
    '
    'mainSplitContainer.Panel1
    '
    Me.mainSplitContainer.Panel1.Controls.Add(Me.pnlInspectorContainer)
    '
    'mainSplitContainer.Panel2
    '
    Me.mainSplitContainer.Panel2.Controls.Add(Me.mainVerticalSplitter)
    Me.mainSplitContainer.Size = New System.Drawing.Size(1651, 752)
    Me.mainSplitContainer.SplitterDistance = 570
    Me.mainSplitContainer.TabIndex = 0
    '
    'pnlInspectorContainer
    '
    Me.pnlInspectorContainer.Controls.Add(Me.InspectorControl)
    Me.pnlInspectorContainer.Controls.Add(Me.ClosingTopologyGrid1)
    Me.pnlInspectorContainer.Dock = System.Windows.Forms.DockStyle.Fill
    Me.pnlInspectorContainer.Location = New System.Drawing.Point(0, 0)
    Me.pnlInspectorContainer.Name = "pnlInspectorContainer"
    Me.pnlInspectorContainer.Size = New System.Drawing.Size(369, 752)
    Me.pnlInspectorContainer.TabIndex = 1
    '
    'InspectorControl
    '
    Me.InspectorControl.Dock = System.Windows.Forms.DockStyle.Fill
    Me.InspectorControl.Location = New System.Drawing.Point(0, 0)
    Me.InspectorControl.Name = "InspectorControl"
    Me.InspectorControl.Size = New System.Drawing.Size(369, 502)
    Me.InspectorControl.TabIndex = 0
    '
    'ClosingTopologyGrid1
    '
    Me.ClosingTopologyGrid1.Dock = System.Windows.Forms.DockStyle.Bottom
    Me.ClosingTopologyGrid1.Location = New System.Drawing.Point(0, 502)
    Me.ClosingTopologyGrid1.Name = "ClosingTopologyGrid1"
    Me.ClosingTopologyGrid1.Padding = New System.Windows.Forms.Padding(4)
    Me.ClosingTopologyGrid1.Size = New System.Drawing.Size(369, 250)
    Me.ClosingTopologyGrid1.TabIndex = 1
    Me.ClosingTopologyGrid1.Visible = False
    '
    'mainVerticalSplitter
    '
    Me.mainVerticalSplitter.Dock = System.Windows.Forms.DockStyle.Fill
    Me.mainVerticalSplitter.Location = New System.Drawing.Point(0, 0)
    Me.mainVerticalSplitter.Name = "mainVerticalSplitter"
    Me.mainVerticalSplitter.Orientation = System.Windows.Forms.Orientation.Horizontal
    '
    'mainVerticalSplitter.Panel1
    '
    Me.mainVerticalSplitter.Panel1.Controls.Add(Me.ShapeLibraryControl1)
    '
    'mainVerticalSplitter.Panel2
    '
    Me.mainVerticalSplitter.Panel2.Controls.Add(Me.CanvasControl1)
    Me.mainVerticalSplitter.Size = New System.Drawing.Size(1278, 752)
    Me.mainVerticalSplitter.SplitterDistance = 177
    Me.mainVerticalSplitter.TabIndex = 0
    '
    'ShapeLibraryControl1
    '
    Me.ShapeLibraryControl1.Dock = System.Windows.Forms.DockStyle.Fill
    Me.ShapeLibraryControl1.Location = New System.Drawing.Point(0, 0)
    Me.ShapeLibraryControl1.Name = "ShapeLibraryControl1"
    Me.ShapeLibraryControl1.Size = New System.Drawing.Size(1278, 177)
    Me.ShapeLibraryControl1.TabIndex = 0
    '
    'CanvasControl1
    '
    Me.CanvasControl1.Dock = System.Windows.Forms.DockStyle.Fill
    Me.CanvasControl1.Location = New System.Drawing.Point(0, 0)
    Me.CanvasControl1.Name = "CanvasControl1"
    Me.CanvasControl1.Size = New System.Drawing.Size(1278, 571)
    Me.CanvasControl1.TabIndex = 0
    '
    'uiUpdateTimer
    '
    Me.uiUpdateTimer.Enabled = True
    Me.uiUpdateTimer.Interval = 200
    '
    'ToolbarControl1
    '
    Me.ToolbarControl1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
    Me.ToolbarControl1.Dock = System.Windows.Forms.DockStyle.Top
    Me.ToolbarControl1.Location = New System.Drawing.Point(0, 0)
    Me.ToolbarControl1.Name = "ToolbarControl1"
    Me.ToolbarControl1.Size = New System.Drawing.Size(1651, 88)
    Me.ToolbarControl1.TabIndex = 3
    '
    'SelectionToolbar1
    '
    Me.SelectionToolbar1.AutoSize = True
    Me.SelectionToolbar1.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
    Me.SelectionToolbar1.BackColor = System.Drawing.Color.Transparent
    Me.SelectionToolbar1.Location = New System.Drawing.Point(686, 114)
    Me.SelectionToolbar1.Margin = New System.Windows.Forms.Padding(0)
    Me.SelectionToolbar1.Name = "SelectionToolbar1"
    Me.SelectionToolbar1.Size = New System.Drawing.Size(150, 30)
    Me.SelectionToolbar1.TabIndex = 4
    Me.SelectionToolbar1.Visible = False
    '
    'inspectorUpdateTimer
    '
    Me.inspectorUpdateTimer.Interval = 75
    '
    'Form1
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(1651, 840)
    Me.Controls.Add(Me.mainSplitContainer)
    Me.Controls.Add(Me.ToolbarControl1)
    Me.Controls.Add(Me.SelectionToolbar1)
    Me.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
    Me.Name = "Form1"
    Me.Text = "Line Bend Programmiersystem"
    Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
    Me.mainSplitContainer.Panel1.ResumeLayout(False)
    Me.mainSplitContainer.Panel2.ResumeLayout(False)
    CType(Me.mainSplitContainer, System.ComponentModel.ISupportInitialize).EndInit()
    Me.mainSplitContainer.ResumeLayout(False)
    Me.pnlInspectorContainer.ResumeLayout(False)
    Me.mainVerticalSplitter.Panel1.ResumeLayout(False)
    Me.mainVerticalSplitter.Panel2.ResumeLayout(False)
    CType(Me.mainVerticalSplitter, System.ComponentModel.ISupportInitialize).EndInit()
    Me.mainVerticalSplitter.ResumeLayout(False)
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub

    Friend WithEvents uiUpdateTimer As Timer
    Friend WithEvents stepperTimer As Timer
    Friend WithEvents mainSplitContainer As SplitContainer
    Friend WithEvents mainVerticalSplitter As SplitContainer
    Friend WithEvents ToolbarControl1 As ToolbarControl
    Friend WithEvents ShapeLibraryControl1 As ShapeLibraryControl
    Friend WithEvents CanvasControl1 As CanvasControl
    Friend WithEvents InspectorControl As InspectorControl
    Friend WithEvents SelectionToolbar1 As SelectionToolbar
  Friend WithEvents inspectorUpdateTimer As Timer
  Friend WithEvents pnlInspectorContainer As Panel
  Friend WithEvents ClosingTopologyGrid1 As ClosingTopologyGrid
End Class
