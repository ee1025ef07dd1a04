Imports CefSharp

''' <summary>
''' The browser view used by the tab strip: a DOMBase with its find bar (top right) and its
''' download bar (bottom), which raises address, title, icon and focus events on the UI thread.
''' </summary>
Public Class CEFView
    Inherits DOMBase
    Implements IFindHandler

    Public Event Activated(sender As Object, e As EventArgs)
    Public Event AddressChanged(sender As Object, Address As String)
    Public Event TitleChanged(Browser As CEFView, Title As String)
    Public Event FaviconChanged(sender As Object, e As EventArgs)
    Public Event DOMActivated(Browser As CEFView)
    Public Event DOMDeactivated(sender As DOMBase)
    Public Event NewWindowRequested(Url As String, Target As String, ByRef NewBrowser As CEFView, ByRef Cancel As Boolean)
    Public Event AutoListChanged(Item As AutoFillItem, ChangeType As AutoListChangedType)

    Private Search As New SearchBar
    Private Downloads As New DownloadBar
    Private FindText As String = ""
    Private FindCase As Boolean

    Public Sub New()
        MyBase.New()
        Controls.Add(Search)
        Controls.Add(Downloads)
    End Sub

    Public ReadOnly Property Address As String
        Get
            If Browser Is Nothing Then Return "" Else Return Browser.Address
        End Get
    End Property

    ''' <summary>The page's icon once a page has loaded; Internet_24 where the page has none.</summary>
    Public ReadOnly Property Favicon As Image = My.Resources.Internet_24

    Public Sub RaiseAutoListChange(Item As AutoFillItem, ChangeType As AutoListChangedType)
        RaiseEvent AutoListChanged(Item, ChangeType)
    End Sub

    Friend Sub RaiseNewWindowRequested(Url As String, Target As String, ByRef NewBrowser As CEFView, ByRef Cancel As Boolean)
        RaiseEvent NewWindowRequested(Url, Target, NewBrowser, Cancel)
    End Sub

    Public Sub Find(Text As String, MatchCase As Boolean)
        FindText = Text
        FindCase = MatchCase
        If Text = "" Then
            BrowserHost?.StopFinding(True)
            Search.LblCount.Text = "0/0"
        Else
            BrowserHost?.Find(Text, True, MatchCase, False)
        End If
    End Sub

    Public Sub FindNext()
        If FindText > "" Then BrowserHost?.Find(FindText, True, FindCase, True)
    End Sub

    Public Sub FindPrevious()
        If FindText > "" Then BrowserHost?.Find(FindText, False, FindCase, True)
    End Sub

    Public Sub ShowSearch()
        Search.Location = New Point(Width - Search.Width - 20, 0)
        Search.Visible = True
        Search.BringToFront()
        Search.TxtFind.Focus()
    End Sub

    Public Sub HideSearch()
        BrowserHost?.StopFinding(True)
        Search.Visible = False
    End Sub

    Private Sub OnFindResult(chromiumWebBrowser As IWebBrowser, browser As IBrowser, identifier As Integer, count As Integer, selectionRect As Rect, activeMatchOrdinal As Integer, finalUpdate As Boolean) Implements IFindHandler.OnFindResult
        Post(Sub() Search.LblCount.Text = $"{activeMatchOrdinal}/{count}")
    End Sub

    Private Sub CEFView_BrowserCreated(sender As DOMBase) Handles MyBase.BrowserCreated
        Browser.DownloadHandler = Downloads
        Browser.FindHandler = Me
        ' The browser is added after the bars; in front it is docked last, so it fills what the
        ' download bar leaves, and the find bar is drawn over it.
        Browser.BringToFront()
        Search.BringToFront()
    End Sub

    Private Sub Browser_AddressChanged(sender As Object, e As AddressChangedEventArgs) Handles Browser.AddressChanged
        Post(Sub() RaiseEvent AddressChanged(Me, e.Address))
    End Sub

    Private Sub Browser_TitleChanged(sender As Object, e As TitleChangedEventArgs) Handles Browser.TitleChanged
        Post(Sub() RaiseEvent TitleChanged(Me, e.Title))
    End Sub

    Private Sub CEFView_HandleCreated(sender As Object, e As EventArgs) Handles Me.HandleCreated
        ' The hidden download bar gets its handle here, on the UI thread. Otherwise the download
        ' handler's Invoke, on the browser's thread, would make it there, where no messages run.
        Downloads.Handle.ToString()
    End Sub

    Private Sub CEFView_DocumentComplete(sender As DOMBase, e As Utilities.WindowLoadingArgs) Handles MyBase.DocumentComplete
        ' The <link rel=icon> of the page, else /favicon.ico of an http(s) page, else none.
        Dim Href = EvaluateAsync("(document.querySelector('link[rel~=icon]')||{}).href||(/^https?:/.test(location.href)?location.origin+'/favicon.ico':'')")
        Href?.ContinueWith(
            Sub(T)
                Dim Url = If(T.Status = TaskStatus.RanToCompletion, CStr(T.Result?.Result), "")
                Dim Icon = If(Url > "", Utilities.FetchFavicon(Url), My.Resources.Internet_24)
                Post(Sub()
                         _Favicon = Icon
                         RaiseEvent FaviconChanged(Me, EventArgs.Empty)
                     End Sub)
            End Sub)
    End Sub

    ''' <summary>
    ''' Brought to the front as its tab becomes active, the view takes the focus: where the view
    ''' or tab button that had it is removed, WinForms would give it to the first view, whose
    ''' Enter would activate that tab.
    ''' </summary>
    Public Shadows Sub BringToFront()
        MyBase.BringToFront()
        Focus()
    End Sub

    Private Sub CEFView_Enter(sender As Object, e As EventArgs) Handles Me.Enter
        RaiseEvent Activated(Me, e)
        RaiseEvent DOMActivated(Me)
        If window IsNot Nothing Then Instance.InstanceAuto.AttachBrowser(Me)
    End Sub

    Private Sub CEFView_Leave(sender As Object, e As EventArgs) Handles Me.Leave
        RaiseEvent DOMDeactivated(Me)
    End Sub

    Private Sub Post(Action As Action)
        If IsHandleCreated AndAlso Not IsDisposed Then BeginInvoke(Action)
    End Sub
End Class
