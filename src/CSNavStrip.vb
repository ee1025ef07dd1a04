''' <summary>
''' The strip beside the tab strip (in the same parent): back and forward buttons, each with a drop-down of the view's
''' history, and the address box. CSTabStrip points it at the active view through SetBrowser.
''' </summary>
Public Class CSNavStrip
    Inherits ToolStrip

    ''' <summary>
    ''' Where the address box asks for search suggestions: {0} is the language (Instance.SuggestLanguage), the query
    ''' follows. A run without that service points it at a stand-in on this machine.
    ''' </summary>
    Public Shared Property SuggestUrl As String = "https://suggestqueries.google.com/complete/search?client=chrome&hl={0}&q="

    Private WithEvents Web As CEFView
    Private WithEvents BtnBack As New ToolStripSplitButton("<") With {.ToolTipText = "Back"}
    Private WithEvents BtnForward As New ToolStripSplitButton(">") With {.ToolTipText = "Forward"}
    Private WithEvents Box As New UrlTextbox With {.Size = New Size(400, 28)}

    ''' <summary>The search address for text that is not an address; {0} is the search text.</summary>
    Public Property SearchUrl As String
        Get
            Return Box.SearchUrl
        End Get
        Set(value As String)
            Box.SearchUrl = value
        End Set
    End Property

    Public Sub New()
        MyBase.New()
        GripStyle = ToolStripGripStyle.Hidden
        CanOverflow = False
        Renderer = ViewRenderer.ViewRender
        SearchUrl = "https://www.google.com/search?q={0}"
        Items.AddRange({BtnBack, BtnForward, Box})
        SetBrowser(Nothing)
    End Sub

    Public Sub SetBrowser(View As CEFView)
        Web = View
        Box.Text = If(View Is Nothing, "", View.Address)
        BtnBack.Enabled = View IsNot Nothing
        BtnForward.Enabled = View IsNot Nothing
    End Sub

    Private Sub Box_Navigate(Text As String) Handles Box.Navigate
        Text = Text.Trim
        Dim IsUrl = Text.Contains("://") Or Text.StartsWith("about:") Or Text.StartsWith("data:")
        If Not IsUrl And Not Text.Contains(" ") And (Text.Contains(".") Or Text.StartsWith("localhost")) Then
            Text = "http://" & Text
        ElseIf Not IsUrl Then
            Text = SearchUrl.Replace("{0}", Uri.EscapeDataString(Text))
        End If
        ' With no tab left, the tab strip opens one.
        Dim Tabs = Parent?.Controls.OfType(Of CSTabStrip).FirstOrDefault
        If Tabs IsNot Nothing Then Tabs.NavigateTab(Text) Else Web?.Navigate(Text)
    End Sub

    Private Sub BtnBack_ButtonClick(sender As Object, e As EventArgs) Handles BtnBack.ButtonClick
        Web.Browser.Back()
    End Sub

    Private Sub BtnForward_ButtonClick(sender As Object, e As EventArgs) Handles BtnForward.ButtonClick
        Web.Browser.Forward()
    End Sub

    ''' <summary>Lists the entries, nearest first; picking one goes that many steps through the history.</summary>
    Private Sub History_DropDownOpening(sender As Object, e As EventArgs) Handles BtnBack.DropDownOpening, BtnForward.DropDownOpening
        Dim Btn As ToolStripSplitButton = sender
        Dim Back = Btn Is BtnBack
        Btn.DropDownItems.Clear()
        Dim Steps = 0
        For Each Entry In If(Back, Web.HistoryBackEntries, Web.HistoryForwardEntries)
            Steps += If(Back, -1, 1)
            Dim Go = $"history.go({Steps})"
            Btn.DropDownItems.Add(If(Entry.Title > "", Entry.Title, Entry.Url), Nothing, Sub() Web.ExecuteAsync(Go))
        Next
    End Sub

    Private Sub CSNavStrip_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        Box.Width = Math.Max(DisplayRectangle.Width - BtnBack.Width - BtnForward.Width - 8, 100)
    End Sub

    Private Sub Web_AddressChanged(sender As Object, Address As String) Handles Web.AddressChanged
        Box.Text = Address
    End Sub
End Class
