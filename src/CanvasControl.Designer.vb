<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CanvasControl
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.components = New ComponentModel.Container()
        Me.drawingPanel = New LineBendDrawer.BufferedPanel()
        Me.lblNotification = New Label()
        Me.notificationTimer = New Timer(Me.components)
        Me.drawingPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'drawingPanel
        '
        Me.drawingPanel.AllowDrop = True
        Me.drawingPanel.BackColor = Color.White
        Me.drawingPanel.BorderStyle = BorderStyle.FixedSingle
        Me.drawingPanel.Controls.Add(Me.lblNotification)
        Me.drawingPanel.Dock = DockStyle.Fill
        Me.drawingPanel.Location = New Point(0, 0)
        Me.drawingPanel.Margin = New Padding(4, 3, 4, 3)
        Me.drawingPanel.Name = "drawingPanel"
        Me.drawingPanel.Size = New Size(800, 600)
        Me.drawingPanel.TabIndex = 0
        '
        'lblNotification
        '
        Me.lblNotification.AutoSize = True
        Me.lblNotification.BackColor = SystemColors.Control
        Me.lblNotification.Dock = DockStyle.Bottom
        Me.lblNotification.Location = New Point(0, 583)
        Me.lblNotification.Margin = New Padding(4, 0, 4, 0)
        Me.lblNotification.Name = "lblNotification"
        Me.lblNotification.Size = New Size(101, 15)
        Me.lblNotification.TabIndex = 1
        Me.lblNotification.Text = "lblNotification"
        Me.lblNotification.Visible = False
        '
        'notificationTimer
        '
        Me.notificationTimer.Interval = 4000
        '
        'CanvasControl
        '
        Me.AutoScaleDimensions = New SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = AutoScaleMode.Font
        Me.Controls.Add(Me.drawingPanel)
        Me.Name = "CanvasControl"
        Me.Size = New Size(800, 600)
        Me.drawingPanel.ResumeLayout(False)
        Me.drawingPanel.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents drawingPanel As BufferedPanel
    Friend WithEvents lblNotification As Label
    Friend WithEvents notificationTimer As Timer
End Class
