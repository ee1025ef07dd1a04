Partial Class DownloadBar
    Inherits ToolStrip

    Private components As ComponentModel.IContainer
    Friend WithEvents Images As ImageList
    Friend WithEvents BtnClose As ToolStripButton

    Private Sub InitializeComponent()
        components = New ComponentModel.Container()
        Dim resources As ComponentModel.ComponentResourceManager = New ComponentModel.ComponentResourceManager(GetType(DownloadBar))
        Images = New ImageList(components)
        BtnClose = New ToolStripButton()
        SuspendLayout()
        ' 
        ' Images
        ' 
        Images.ImageStream = CType(resources.GetObject("Images.ImageStream"), ImageListStreamer)
        Images.TransparentColor = Color.Transparent
        Images.Images.SetKeyName(0, "005.png")
        Images.Images.SetKeyName(1, "010.png")
        Images.Images.SetKeyName(2, "015.png")
        Images.Images.SetKeyName(3, "020.png")
        Images.Images.SetKeyName(4, "025.png")
        Images.Images.SetKeyName(5, "030.png")
        Images.Images.SetKeyName(6, "035.png")
        Images.Images.SetKeyName(7, "040.png")
        Images.Images.SetKeyName(8, "045.png")
        Images.Images.SetKeyName(9, "050.png")
        Images.Images.SetKeyName(10, "055.png")
        Images.Images.SetKeyName(11, "060.png")
        Images.Images.SetKeyName(12, "065.png")
        Images.Images.SetKeyName(13, "070.png")
        Images.Images.SetKeyName(14, "075.png")
        Images.Images.SetKeyName(15, "080.png")
        Images.Images.SetKeyName(16, "085.png")
        Images.Images.SetKeyName(17, "090.png")
        Images.Images.SetKeyName(18, "095.png")
        Images.Images.SetKeyName(19, "100.png")
        ' 
        ' BtnClose
        ' 
        BtnClose.Alignment = ToolStripItemAlignment.Right
        BtnClose.DisplayStyle = ToolStripItemDisplayStyle.Image
        BtnClose.Image = CType(resources.GetObject("BtnClose.Image"), Image)
        BtnClose.ImageScaling = ToolStripItemImageScaling.None
        BtnClose.ImageTransparentColor = Color.Magenta
        BtnClose.Name = "BtnClose"
        BtnClose.Size = New Size(23, 0)
        ' 
        ' DownloadBar
        ' 
        BackColor = Color.Gainsboro
        CanOverflow = False
        Dock = DockStyle.Bottom
        GripStyle = ToolStripGripStyle.Hidden
        ImageList = Images
        ImageScalingSize = New Size(32, 32)
        Items.AddRange(New ToolStripItem() {BtnClose})
        Padding = New Padding(5)
        Size = New Size(100, 40)
        Text = "Download"
        Visible = False
        ResumeLayout(False)
    End Sub

End Class
