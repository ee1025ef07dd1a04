''' <summary>
''' The picture of a tab that CSTabButton shows (as the default instance, Drag) while the tab is dragged. It follows the
''' pointer while the left button is down; where the button is released over another tab of TabStrip, the dragged tab
''' (the active one) takes that tab's place. Then it closes.
''' </summary>
Friend Class Drag : Inherits Form
    ''' <summary>Where the pointer holds the tab, from the tab's left edge.</summary>
    Friend Offset As Integer
    Friend TabStrip As CSTabStrip
    Private WithEvents Follow As New Timer With {.Interval = 15, .Enabled = True}

    Public Sub New()
        FormBorderStyle = FormBorderStyle.None
        ShowInTaskbar = False
        StartPosition = FormStartPosition.Manual
        TopMost = True
    End Sub

    Private Sub Follow_Tick(sender As Object, e As EventArgs) Handles Follow.Tick
        If (MouseButtons And MouseButtons.Left) <> 0 Then
            Left = MousePosition.X - Offset
            Exit Sub
        End If
        Follow.Stop()
        Dim Target = TryCast(TabStrip.GetItemAt(TabStrip.PointToClient(MousePosition)), CSTabButton)
        Dim Tab = TabStrip.ActiveTab
        If Target IsNot Nothing And Tab IsNot Nothing And Target IsNot Tab Then
            Dim Index = TabStrip.Items.IndexOf(Target)
            ' The view takes the focus from the tab button, so removing the button does not give
            ' it to the first view, whose Enter would activate that tab.
            Tab.Web.Focus()
            TabStrip.Items.Remove(Tab)
            TabStrip.Items.Insert(Index, Tab)
        End If
        Close()
        BackgroundImage.Dispose()
    End Sub
End Class
