Imports System.ComponentModel
Partial Public Class SearchBar
    Friend WithEvents BtnPrev As ToolStripButton
    Friend WithEvents BtnClose As ToolStripButton
    Friend WithEvents TxtFind As ToolStripTextBox
    Friend WithEvents LblCount As ToolStripLabel
    Friend WithEvents BtnNext As ToolStripButton

    Private Sub InitializeComponent()
        Dim resources As ComponentResourceManager = New ComponentResourceManager(GetType(SearchBar))
        Me.BtnPrev = New System.Windows.Forms.ToolStripButton()
        Me.BtnNext = New System.Windows.Forms.ToolStripButton()
        Me.BtnClose = New System.Windows.Forms.ToolStripButton()
        Me.TxtFind = New System.Windows.Forms.ToolStripTextBox()
        Me.LblCount = New System.Windows.Forms.ToolStripLabel()
        Me.SuspendLayout()
        '
        'BtnPrev
        '
        Me.BtnPrev.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.BtnPrev.Image = CType(resources.GetObject("BtnPrev.Image"), System.Drawing.Image)
        Me.BtnPrev.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.BtnPrev.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BtnPrev.Name = "BtnPrev"
        Me.BtnPrev.Size = New System.Drawing.Size(23, 2)
        Me.BtnPrev.Text = "Previous"
        '
        'BtnNext
        '
        Me.BtnNext.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.BtnNext.Image = CType(resources.GetObject("BtnNext.Image"), System.Drawing.Image)
        Me.BtnNext.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.BtnNext.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BtnNext.Name = "BtnNext"
        Me.BtnNext.Size = New System.Drawing.Size(23, 2)
        Me.BtnNext.Text = "Next"
        '
        'BtnClose
        '
        Me.BtnClose.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.BtnClose.Image = CType(resources.GetObject("BtnClose.Image"), System.Drawing.Image)
        Me.BtnClose.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.BtnClose.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BtnClose.Name = "BtnClose"
        Me.BtnClose.Size = New System.Drawing.Size(23, 2)
        Me.BtnClose.Text = "Close"
        Me.BtnClose.ToolTipText = "Close"
        '
        'TxtFind
        '
        Me.TxtFind.Name = "TxtFind"
        Me.TxtFind.Size = New System.Drawing.Size(200, 5)
        ' Mono lays the box out at its text's width, 0 when empty, unless it has a minimum.
        Me.TxtFind.TextBox.MinimumSize = New System.Drawing.Size(200, 0)
        '
        'LblCount
        '
        Me.LblCount.AutoSize = False
        Me.LblCount.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.LblCount.Name = "LblCount"
        Me.LblCount.Overflow = System.Windows.Forms.ToolStripItemOverflow.Never
        Me.LblCount.Size = New System.Drawing.Size(50, 20)
        Me.LblCount.Text = "0/0"
        '
        'SearchBar
        '
        Me.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BackColor = System.Drawing.Color.WhiteSmoke
        Me.CanOverflow = False
        Me.Dock = System.Windows.Forms.DockStyle.None
        Me.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TxtFind, Me.LblCount, Me.BtnPrev, Me.BtnNext, Me.BtnClose})
        Me.Padding = New System.Windows.Forms.Padding(10, 10, 0, 10)
        Me.Visible = False
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
