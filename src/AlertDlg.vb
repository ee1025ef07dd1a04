' Alert window that stays topmost only while it is active and draws an antialiased gray outline
' along a path built once at construction, with the window clipped to a matching region.
Imports System.Drawing.Drawing2D
Friend Class AlertDlg

    Private Sub AlertDlg_HandleCreated(sender As Object, e As EventArgs) Handles Me.HandleCreated
        SetClassLong(Me.Handle, -26, 131080) 'Active l'ombrage sous windows.
    End Sub

    Private Sub Me_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        Me.TopMost = True
    End Sub
    Private Sub Me_Deactivate(sender As Object, e As EventArgs) Handles Me.Deactivate
        Me.TopMost = False
    End Sub

    Private Path As GraphicsPath
    Private Sub Me_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        e.Graphics.DrawPath(Pens.Gainsboro, Path)
    End Sub

    Public Sub New()

        ' Cet appel est requis par le concepteur.
        InitializeComponent()
        ' Built after InitializeComponent so the designer-set Size is used; neither the path nor
        ' the region is rebuilt when the form is resized.
        Path = BorderPath(Me.Size)
        Me.Region = BorderRegion(Me.Size)

    End Sub

End Class
