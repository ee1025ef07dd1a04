Partial Public Class CSTabStrip

    Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'CSTabStrip
        '
        Me.CanOverflow = False
        Me.GripStyle = ToolStripGripStyle.Hidden
        Me.Padding = New System.Windows.Forms.Padding(4, 0, 1, 0)
        Me.Text = "Tabs"
        Me.ResumeLayout(False)

    End Sub

End Class
