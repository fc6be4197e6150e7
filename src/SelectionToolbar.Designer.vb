<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class SelectionToolbar
    Inherits System.Windows.Forms.UserControl

    'UserControl 覆寫 Dispose 以清除元件清單。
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

    '為 Windows Form 設計工具的必要項
    Private components As System.ComponentModel.IContainer

    '注意: 以下為 Windows Form 設計工具所需的程序
    '可以使用 Windows Form 設計工具進行修改。
    '請不要使用程式碼編輯器進行修改。
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.FlowLayoutPanel1 = New System.Windows.Forms.FlowLayoutPanel()
        Me.btnMove = New System.Windows.Forms.Label()
        Me.btnCopy = New System.Windows.Forms.Label()
        Me.btnFlipHorizontal = New System.Windows.Forms.Label()
        Me.btnFlipVertical = New System.Windows.Forms.Label()
        Me.btnMore = New System.Windows.Forms.Label()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.FlowLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'FlowLayoutPanel1
        '
        Me.FlowLayoutPanel1.AutoSize = True
        Me.FlowLayoutPanel1.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.FlowLayoutPanel1.BackColor = System.Drawing.Color.Transparent
        Me.FlowLayoutPanel1.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.FlowLayoutPanel1.Controls.Add(Me.btnMove)
        Me.FlowLayoutPanel1.Controls.Add(Me.btnCopy)
        Me.FlowLayoutPanel1.Controls.Add(Me.btnFlipHorizontal)
        Me.FlowLayoutPanel1.Controls.Add(Me.btnFlipVertical)
        Me.FlowLayoutPanel1.Controls.Add(Me.btnMore)
        Me.FlowLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.FlowLayoutPanel1.Margin = New System.Windows.Forms.Padding(0)
        Me.FlowLayoutPanel1.Name = "FlowLayoutPanel1"
        Me.FlowLayoutPanel1.Size = New System.Drawing.Size(152, 30)
        Me.FlowLayoutPanel1.TabIndex = 0
        Me.FlowLayoutPanel1.WrapContents = False
        '
        'btnMove
        '
        Me.btnMove.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.btnMove.Cursor = System.Windows.Forms.Cursors.SizeAll
        Me.btnMove.Font = New System.Drawing.Font("Consolas", 9.0!, System.Drawing.FontStyle.Bold)
        Me.btnMove.Location = New System.Drawing.Point(1, 1)
        Me.btnMove.Margin = New System.Windows.Forms.Padding(1)
        Me.btnMove.Name = "btnMove"
        Me.btnMove.Size = New System.Drawing.Size(28, 28)
        Me.btnMove.TabIndex = 0
        Me.btnMove.Text = ""
        Me.btnMove.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.ToolTip1.SetToolTip(Me.btnMove, "拖曳移動")
        '
        'btnCopy
        '
        Me.btnCopy.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.btnCopy.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnCopy.Font = New System.Drawing.Font("Consolas", 9.0!, System.Drawing.FontStyle.Bold)
        Me.btnCopy.Location = New System.Drawing.Point(31, 1)
        Me.btnCopy.Margin = New System.Windows.Forms.Padding(1)
        Me.btnCopy.Name = "btnCopy"
        Me.btnCopy.Size = New System.Drawing.Size(28, 28)
        Me.btnCopy.TabIndex = 1
        Me.btnCopy.Text = ""
        Me.btnCopy.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.ToolTip1.SetToolTip(Me.btnCopy, "複製此圖元 (Ctrl+C)")
        '
        'btnFlipHorizontal
        '
        Me.btnFlipHorizontal.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.btnFlipHorizontal.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnFlipHorizontal.Font = New System.Drawing.Font("Consolas", 9.0!, System.Drawing.FontStyle.Bold)
        Me.btnFlipHorizontal.Location = New System.Drawing.Point(61, 1)
        Me.btnFlipHorizontal.Margin = New System.Windows.Forms.Padding(1)
        Me.btnFlipHorizontal.Name = "btnFlipHorizontal"
        Me.btnFlipHorizontal.Size = New System.Drawing.Size(28, 28)
        Me.btnFlipHorizontal.TabIndex = 2
        Me.btnFlipHorizontal.Text = ""
        Me.btnFlipHorizontal.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.ToolTip1.SetToolTip(Me.btnFlipHorizontal, "水平翻轉圖元")
        '
        'btnFlipVertical
        '
        Me.btnFlipVertical.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.btnFlipVertical.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnFlipVertical.Font = New System.Drawing.Font("Consolas", 9.0!, System.Drawing.FontStyle.Bold)
        Me.btnFlipVertical.Location = New System.Drawing.Point(91, 1)
        Me.btnFlipVertical.Margin = New System.Windows.Forms.Padding(1)
        Me.btnFlipVertical.Name = "btnFlipVertical"
        Me.btnFlipVertical.Size = New System.Drawing.Size(28, 28)
        Me.btnFlipVertical.TabIndex = 3
        Me.btnFlipVertical.Text = ""
        Me.btnFlipVertical.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.ToolTip1.SetToolTip(Me.btnFlipVertical, "垂直翻轉圖元")
        '
        'btnMore
        '
        Me.btnMore.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.btnMore.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnMore.Font = New System.Drawing.Font("Consolas", 9.0!, System.Drawing.FontStyle.Bold)
        Me.btnMore.Location = New System.Drawing.Point(121, 1)
        Me.btnMore.Margin = New System.Windows.Forms.Padding(1)
        Me.btnMore.Name = "btnMore"
        Me.btnMore.Size = New System.Drawing.Size(28, 28)
        Me.btnMore.TabIndex = 4
        Me.btnMore.Text = ""
        Me.btnMore.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.ToolTip1.SetToolTip(Me.btnMore, "更多選項")
        '
        'SelectionToolbar
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.BackColor = System.Drawing.Color.Transparent
        Me.Controls.Add(Me.FlowLayoutPanel1)
        Me.Margin = New System.Windows.Forms.Padding(0)
        Me.Name = "SelectionToolbar"
        Me.Size = New System.Drawing.Size(152, 30)
        Me.FlowLayoutPanel1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents FlowLayoutPanel1 As FlowLayoutPanel
    Friend WithEvents btnMove As Label
    Friend WithEvents btnCopy As Label
    Friend WithEvents btnFlipHorizontal As Label
    Friend WithEvents btnFlipVertical As Label
    Friend WithEvents btnMore As Label
    Friend WithEvents ToolTip1 As ToolTip
End Class
