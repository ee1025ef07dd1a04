''' <summary>
''' The library's start: a window with the tab strip, the navigation strip and a panel of browser
''' views, opening the address given on the command line (a new tab without one).
''' </summary>
Public Module Program
    <STAThread>
    Public Sub Main(Args As String())
        Application.EnableVisualStyles()
        Application.Run(New MainForm(If(Args.Length > 0, Args(0), "")))
    End Sub
End Module

Public Class MainForm
    Inherits Form
    Private WithEvents Tabs As New CSTabStrip With {.Dock = DockStyle.Top}
    Private ReadOnly Nav As New CSNavStrip With {.Dock = DockStyle.Top}
    Private ReadOnly Views As New Panel With {.Dock = DockStyle.Fill}

    Public Sub New(Url As String)
        Text = "CSBrowser"
        Size = New Size(1100, 750)
        Controls.Add(Views)
        Controls.Add(Nav)
        Controls.Add(Tabs)
        If Url = "" Then
            Tabs.CreateTab(True, Nothing)
        Else
            Tabs.CreateTab(Url, True)
        End If
    End Sub

    ' Each tab that the strip asks for gets a new view in the panel.
    Private Sub Tabs_BrowserRequested(Tab As CSTabButton, ByRef NewBrowser As CEFView) Handles Tabs.BrowserRequested
        NewBrowser = New CEFView With {.Dock = DockStyle.Fill}
        Views.Controls.Add(NewBrowser)
    End Sub
End Class
