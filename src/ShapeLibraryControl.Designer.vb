<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ShapeLibraryControl
    Inherits System.Windows.Forms.UserControl

    'UserControl 重写 Dispose，以清理组件列表。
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

    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer

    '注意: 以下过程是 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它。
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New ComponentModel.Container()
        pnlShapeLibrary = New Panel()
        scLibrary = New SplitContainer()
        tvCategories = New TreeView()
        lvShapeGallery = New ListView()
        imgListThumbnails = New ImageList(components)
        pnlShapeLibrary.SuspendLayout()
        CType(scLibrary, ComponentModel.ISupportInitialize).BeginInit()
        scLibrary.Panel1.SuspendLayout()
        scLibrary.Panel2.SuspendLayout()
        scLibrary.SuspendLayout()
        SuspendLayout()
        ' 
        ' pnlShapeLibrary
        ' 
        pnlShapeLibrary.BorderStyle = BorderStyle.FixedSingle
        pnlShapeLibrary.Controls.Add(scLibrary)
        pnlShapeLibrary.Dock = DockStyle.Fill
        pnlShapeLibrary.Location = New Point(0, 0)
        pnlShapeLibrary.Name = "pnlShapeLibrary"
        pnlShapeLibrary.Size = New Size(1209, 177)
        pnlShapeLibrary.TabIndex = 9
        ' 
        ' scLibrary
        ' 
        scLibrary.Dock = DockStyle.Fill
        scLibrary.FixedPanel = FixedPanel.Panel1
        scLibrary.Location = New Point(0, 0)
        scLibrary.Name = "scLibrary"
        ' 
        ' scLibrary.Panel1
        ' 
        scLibrary.Panel1.Controls.Add(tvCategories)
        ' 
        ' scLibrary.Panel2
        ' 
        scLibrary.Panel2.Controls.Add(lvShapeGallery)
        scLibrary.Size = New Size(1207, 175)
        scLibrary.SplitterDistance = 150
        scLibrary.TabIndex = 2
        ' 
        ' tvCategories
        ' 
        tvCategories.Dock = DockStyle.Fill
        tvCategories.HideSelection = False
        tvCategories.Location = New Point(0, 0)
        tvCategories.Name = "tvCategories"
        tvCategories.Size = New Size(150, 175)
        tvCategories.TabIndex = 0
        ' 
        ' lvShapeGallery
        ' 
        lvShapeGallery.AllowDrop = True
        lvShapeGallery.Dock = DockStyle.Fill
        lvShapeGallery.LargeImageList = imgListThumbnails
        lvShapeGallery.Location = New Point(0, 0)
        lvShapeGallery.Name = "lvShapeGallery"
        lvShapeGallery.Size = New Size(1053, 175)
        lvShapeGallery.TabIndex = 1
        lvShapeGallery.UseCompatibleStateImageBehavior = False
        ' 
        ' imgListThumbnails
        ' 
        imgListThumbnails.ColorDepth = ColorDepth.Depth32Bit
        imgListThumbnails.ImageSize = New Size(128, 128)
        imgListThumbnails.TransparentColor = Color.Transparent
        ' 
        ' ShapeLibraryControl
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        Controls.Add(pnlShapeLibrary)
        Name = "ShapeLibraryControl"
        Size = New Size(1209, 177)
        pnlShapeLibrary.ResumeLayout(False)
        scLibrary.Panel1.ResumeLayout(False)
        scLibrary.Panel2.ResumeLayout(False)
        CType(scLibrary, ComponentModel.ISupportInitialize).EndInit()
        scLibrary.ResumeLayout(False)
        ResumeLayout(False)
    End Sub
    Friend WithEvents pnlShapeLibrary As Panel
    Friend WithEvents scLibrary As SplitContainer
    Friend WithEvents tvCategories As TreeView
    Friend WithEvents lvShapeGallery As ListView
    Friend WithEvents imgListThumbnails As ImageList
End Class
