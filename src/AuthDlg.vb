Imports System.Drawing.Drawing2D
''' <summary>
''' Asks for the user name and password of a site's HTTP authentication. While it is open,
''' Instance.RequestHandler attaches it to Instance.InstanceAuto, which offers the saved logins of
''' Host in the two text boxes (told apart by their Names, "TxtUser" and "TxtPass").
''' </summary>
Public Class AuthDlg

    Private _Host As String
    Public Property Host As String
        Get
            Return _Host
        End Get
        Set(value As String)
            _Host = value
            LblHost.Text = value
        End Set
    End Property

    Private Sub AuthDlg_HandleCreated(sender As Object, e As EventArgs) Handles Me.HandleCreated
        SetClassLong(Me.Handle, -26, 131080) ' Drop shadow on Windows.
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
        InitializeComponent()
        Path = BorderPath(Me.Size)
        Me.Region = BorderRegion(Me.Size)
    End Sub

End Class
