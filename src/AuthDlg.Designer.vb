<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AuthDlg
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
            If disposing Then Path?.Dispose()
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.LblTitle = New System.Windows.Forms.Label()
        Me.LblHost = New System.Windows.Forms.Label()
        Me.TxtUser = New System.Windows.Forms.TextBox()
        Me.TxtPass = New System.Windows.Forms.TextBox()
        Me.OKBtn = New System.Windows.Forms.Button()
        Me.CanBtn = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'LblTitle
        '
        Me.LblTitle.Font = New System.Drawing.Font("Segoe UI", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblTitle.Location = New System.Drawing.Point(10, 10)
        Me.LblTitle.Name = "LblTitle"
        Me.LblTitle.Size = New System.Drawing.Size(380, 22)
        Me.LblTitle.TabIndex = 6
        Me.LblTitle.Text = "Sign in"
        '
        'LblHost
        '
        Me.LblHost.AutoEllipsis = True
        Me.LblHost.Location = New System.Drawing.Point(10, 34)
        Me.LblHost.Name = "LblHost"
        Me.LblHost.Size = New System.Drawing.Size(380, 20)
        Me.LblHost.TabIndex = 5
        '
        'TxtUser
        '
        Me.TxtUser.Location = New System.Drawing.Point(15, 62)
        Me.TxtUser.Name = "TxtUser"
        Me.TxtUser.Size = New System.Drawing.Size(370, 24)
        Me.TxtUser.TabIndex = 0
        '
        'TxtPass
        '
        Me.TxtPass.Location = New System.Drawing.Point(15, 96)
        Me.TxtPass.Name = "TxtPass"
        Me.TxtPass.Size = New System.Drawing.Size(370, 24)
        Me.TxtPass.TabIndex = 1
        Me.TxtPass.UseSystemPasswordChar = True
        '
        'OKBtn
        '
        Me.OKBtn.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OKBtn.BackColor = System.Drawing.Color.SteelBlue
        Me.OKBtn.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.OKBtn.FlatAppearance.BorderSize = 0
        Me.OKBtn.FlatAppearance.MouseOverBackColor = System.Drawing.Color.CornflowerBlue
        Me.OKBtn.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.OKBtn.Font = New System.Drawing.Font("Segoe UI", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.OKBtn.ForeColor = System.Drawing.Color.White
        Me.OKBtn.Location = New System.Drawing.Point(227, 132)
        Me.OKBtn.Name = "OKBtn"
        Me.OKBtn.Size = New System.Drawing.Size(75, 29)
        Me.OKBtn.TabIndex = 2
        Me.OKBtn.Text = "Sign in"
        Me.OKBtn.UseVisualStyleBackColor = False
        '
        'CanBtn
        '
        Me.CanBtn.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CanBtn.BackColor = System.Drawing.Color.SteelBlue
        Me.CanBtn.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CanBtn.FlatAppearance.BorderSize = 0
        Me.CanBtn.FlatAppearance.MouseOverBackColor = System.Drawing.Color.CornflowerBlue
        Me.CanBtn.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CanBtn.Font = New System.Drawing.Font("Segoe UI", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CanBtn.ForeColor = System.Drawing.Color.White
        Me.CanBtn.Location = New System.Drawing.Point(312, 132)
        Me.CanBtn.Name = "CanBtn"
        Me.CanBtn.Size = New System.Drawing.Size(75, 29)
        Me.CanBtn.TabIndex = 3
        Me.CanBtn.Text = "Cancel"
        Me.CanBtn.UseVisualStyleBackColor = False
        '
        'AuthDlg
        '
        Me.AcceptButton = Me.OKBtn
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.White
        Me.CancelButton = Me.CanBtn
        Me.ClientSize = New System.Drawing.Size(400, 174)
        Me.Controls.Add(Me.LblTitle)
        Me.Controls.Add(Me.LblHost)
        Me.Controls.Add(Me.TxtUser)
        Me.Controls.Add(Me.TxtPass)
        Me.Controls.Add(Me.OKBtn)
        Me.Controls.Add(Me.CanBtn)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "AuthDlg"
        Me.Padding = New System.Windows.Forms.Padding(10)
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Sign in"
        Me.TopMost = True
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents LblTitle As Label
    Friend WithEvents LblHost As Label
    Friend WithEvents TxtUser As TextBox
    Friend WithEvents TxtPass As TextBox
    Friend WithEvents OKBtn As Button
    Friend WithEvents CanBtn As Button

End Class
