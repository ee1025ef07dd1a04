' Shows one autofill entry on a tool strip. The info label toggles between the password and a
' dotted mask, Save hands AutoItem to Callback, and Save or Discard hides the bar. Both fields
' must be set before any click arrives.
Imports CSBrowser.Utilities
Public Class AutoFillBar
    Inherits ToolStrip
    Friend AutoItem As AutoFillItem
    Friend Callback As EventHandler
    Public Sub New()
        MyBase.New()
        ' This call is required by the designer.
        InitializeComponent()


        ' Add any initialization after the InitializeComponent() call.

    End Sub
    Private Sub AutoFillBar_ItemClicked(sender As Object, e As ToolStripItemClickedEventArgs) Handles Me.ItemClicked
        Select Case e.ClickedItem.Name
            Case "LblInfo"
                With e.ClickedItem
                    ' ImageKey holds the current mode: "hide" switches to the masked view, and any
                    ' other key switches to plain text.
                    If .ImageKey = "hide" Then
                        .ImageKey = "show"
                        .Text = String.Format("{0}{1}{2}", AutoItem.UserValue, vbLf, ToDots(GetPassword(AutoItem)))
                    Else
                        .ImageKey = "hide"
                        .Text = String.Format("{0}{1}{2}", AutoItem.UserValue, vbLf, GetPassword(AutoItem))
                    End If
                End With
            Case "BtnSave"
                ' AutoItem is passed to the handler as the sender, so Callback cannot be Nothing
                ' here.
                Callback.Invoke(AutoItem, New EventArgs)
                Hide()
            Case "BtnDiscard"
                Hide()
        End Select
    End Sub
End Class
