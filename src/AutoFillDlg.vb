' Autofill prompt that shows an AutoFillItem's user value and password, lets the user switch the
' password between dots and plain text, and passes the item to Callback on OK. Cancel and OK both
' hide the form instead of closing it, so the same instance can be reused.
Imports System.Drawing.Drawing2D
Friend Class AutoFillDlg

    Private Sub AutoFillDlg_HandleCreated(sender As Object, e As EventArgs) Handles Me.HandleCreated
        SetClassLong(Me.Handle, -26, 131080) 'Active l'ombrage sous windows.
    End Sub

    Private Sub CanBtn_Click(sender As Object, e As EventArgs) Handles CanBtn.Click
        Me.Hide()
    End Sub
    Private Sub LblHide_Click(sender As Object, e As EventArgs) Handles LblHide.Click
        ' The current ImageKey holds the toggle state: from "hide" the label switches to dots, and
        ' from any other key it goes back to plain text.
        If LblHide.ImageKey = "hide" Then
            LblHide.ImageKey = "show"
            LblInfo.Text = $"{AutoItem.UserValue}{vbLf}{ToDots(GetPassword(AutoItem))}"
        Else
            LblHide.ImageKey = "hide"
            LblInfo.Text = $"{AutoItem.UserValue}{vbLf}{GetPassword(AutoItem)}"
        End If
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
        Path = BorderPath(Me.Size)
        Me.Region = BorderRegion(Me.Size)

    End Sub

    Friend AutoItem As AutoFillItem
    Friend Callback As EventHandler
    Private Sub OKBtn_Click(sender As Object, e As EventArgs) Handles OKBtn.Click
        ' Callback must be assigned before OK is clicked, and it receives the item as its sender.
        Callback.Invoke(AutoItem, New EventArgs) : Me.Hide()
    End Sub
End Class
