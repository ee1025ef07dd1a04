Partial Class AutoFillBar
    Inherits System.Windows.Forms.ToolStrip

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents LblMessage As System.Windows.Forms.ToolStripLabel
    Friend WithEvents LblInfo As System.Windows.Forms.ToolStripLabel
    Friend WithEvents BtnSave As System.Windows.Forms.ToolStripButton
    Friend WithEvents Images As System.Windows.Forms.ImageList
    Friend WithEvents BtnDiscard As System.Windows.Forms.ToolStripButton
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AutoFillBar))
        Me.LblMessage = New System.Windows.Forms.ToolStripLabel()
        Me.LblInfo = New System.Windows.Forms.ToolStripLabel()
        Me.BtnSave = New System.Windows.Forms.ToolStripButton()
        Me.BtnDiscard = New System.Windows.Forms.ToolStripButton()
        Me.Images = New System.Windows.Forms.ImageList(Me.components)
        Me.SuspendLayout()
        '
        'LblMessage
        '
        Me.LblMessage.Image = CType(resources.GetObject("LblMessage.Image"), System.Drawing.Image)
        Me.LblMessage.Margin = New System.Windows.Forms.Padding(5)
        Me.LblMessage.Name = "LblMessage"
        Me.LblMessage.Padding = New System.Windows.Forms.Padding(5, 0, 5, 0)
        Me.LblMessage.Size = New System.Drawing.Size(145, 5)
        Me.LblMessage.Text = "Save Login Details"
        '
        'LblInfo
        '
        Me.LblInfo.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.LblInfo.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.LblInfo.ImageKey = "show"
        Me.LblInfo.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.LblInfo.Margin = New System.Windows.Forms.Padding(0, 5, 5, 5)
        Me.LblInfo.Name = "LblInfo"
        Me.LblInfo.Padding = New System.Windows.Forms.Padding(0, 2, 5, 2)
        Me.LblInfo.Size = New System.Drawing.Size(53, 5)
        Me.LblInfo.Text = "****"
        Me.LblInfo.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.LblInfo.TextImageRelation = System.Windows.Forms.TextImageRelation.TextBeforeImage
        '
        'BtnSave
        '
        Me.BtnSave.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.BtnSave.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.BtnSave.Image = CType(resources.GetObject("BtnSave.Image"), System.Drawing.Image)
        Me.BtnSave.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BtnSave.Margin = New System.Windows.Forms.Padding(5, 10, 5, 10)
        Me.BtnSave.Name = "BtnSave"
        Me.BtnSave.Padding = New System.Windows.Forms.Padding(5, 2, 5, 2)
        Me.BtnSave.Size = New System.Drawing.Size(46, 0)
        Me.BtnSave.Text = "Save"
        '
        'BtnDiscard
        '
        Me.BtnDiscard.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.BtnDiscard.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.BtnDiscard.Image = CType(resources.GetObject("BtnDiscard.Image"), System.Drawing.Image)
        Me.BtnDiscard.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BtnDiscard.Margin = New System.Windows.Forms.Padding(5, 10, 5, 10)
        Me.BtnDiscard.Name = "BtnDiscard"
        Me.BtnDiscard.Padding = New System.Windows.Forms.Padding(5, 2, 5, 2)
        Me.BtnDiscard.Size = New System.Drawing.Size(61, 0)
        Me.BtnDiscard.Text = "Discard"
        '
        'Images
        '
        Me.Images.ImageStream = CType(resources.GetObject("Images.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.Images.TransparentColor = System.Drawing.Color.Transparent
        Me.Images.Images.SetKeyName(0, "hide")
        Me.Images.Images.SetKeyName(1, "show")
        '
        'AutoFillBar
        '
        Me.BackColor = System.Drawing.Color.WhiteSmoke
        Me.CanOverflow = False
        Me.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.ImageList = Me.Images
        Me.ImageScalingSize = New System.Drawing.Size(32, 32)
        Me.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.LblMessage, Me.BtnDiscard, Me.BtnSave, Me.LblInfo})
        Me.Padding = New System.Windows.Forms.Padding(5)
        Me.Visible = False
        Me.ResumeLayout(False)

    End Sub

End Class
