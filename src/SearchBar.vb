' Find toolbar hosted inside a CEFView that forwards its buttons and typed text to that browser's
' search methods.
Imports System.ComponentModel
Partial Public Class SearchBar : Inherits ToolStrip
    Public ReadOnly Property Browser As CEFView
        Get
            ' Every handler here fails unless the bar's parent is a CEFView.
            Return DirectCast(Parent, CEFView)
        End Get
    End Property
    Private Sub BtnClose_Click(sender As Object, e As EventArgs) Handles BtnClose.Click
        Browser.HideSearch()
    End Sub
    Private Sub BtnNext_Click(sender As Object, e As EventArgs) Handles BtnNext.Click
        Browser.FindNext()
    End Sub
    Private Sub BtnPrev_Click(sender As Object, e As EventArgs) Handles BtnPrev.Click
        Browser.FindPrevious()
    End Sub

    Public Sub New()
        MyBase.New()
        ' Appel requis par le concepteur.
        InitializeComponent()
    End Sub

    Private Sub TxtFind_KeyUp(sender As Object, e As KeyEventArgs) Handles TxtFind.KeyUp
        ' Runs on every key release, including non-text keys, so the search repeats as the user
        ' types.
        Browser.Find(TxtFind.Text, False)
    End Sub
End Class
