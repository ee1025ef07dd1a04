' Stand-in for CefSharp: the IBrowser, IFrame and IBrowserHost objects of a ChromiumWebBrowser.
Imports CefSharp.Internals

Namespace CefSharp.WinForms
    ''' <summary>A frame of the page, known by its CDP frameId; Identifier is a process-wide number.</summary>
    Friend Class CdpFrame
        Implements IFrame
        Private Shared LastId As Long
        Friend ReadOnly Owner As ChromiumWebBrowser
        Friend ReadOnly CdpId As String
        Friend ReadOnly Id As Long
        Friend ParentId As String
        Friend ContextId As Integer
        Friend Status As Integer
        Friend LoadEndPending As Boolean
        Friend StartRaised As Boolean
        Private _name As String = ""
        Private _url As String = ""
        Private _valid As Boolean = True

        Friend Sub New(owner As ChromiumWebBrowser, cdpId As String)
            Me.Owner = owner
            Me.CdpId = cdpId
            Id = Threading.Interlocked.Increment(LastId)
        End Sub

        Public ReadOnly Property Identifier As Long Implements IFrame.Identifier
            Get
                Return Id
            End Get
        End Property

        Public ReadOnly Property IsMain As Boolean Implements IFrame.IsMain
            Get
                Return Owner.IsMainFrame(Me)
            End Get
        End Property

        Public Property IsValid As Boolean Implements IFrame.IsValid
            Get
                Return _valid
            End Get
            Friend Set(value As Boolean)
                _valid = value
            End Set
        End Property

        Public ReadOnly Property Parent As IFrame Implements IFrame.Parent
            Get
                Return Owner.ParentOf(Me)
            End Get
        End Property

        Public Property Name As String Implements IFrame.Name
            Get
                Return _name
            End Get
            Friend Set(value As String)
                _name = value
            End Set
        End Property

        Public Property Url As String Implements IFrame.Url
            Get
                Return _url
            End Get
            Friend Set(value As String)
                _url = value
            End Set
        End Property

        Public ReadOnly Property Browser As IBrowser Implements IFrame.Browser
            Get
                Return Owner.GetBrowser()
            End Get
        End Property

        ''' <summary>
        ''' scriptUrl and startLine are ignored here. In CefSharp they name the script and give its
        ''' first line number for error reports.
        ''' </summary>
        Public Sub ExecuteJavaScriptAsync(code As String, Optional scriptUrl As String = "about:blank", Optional startLine As Integer = 1) Implements IFrame.ExecuteJavaScriptAsync
            Owner.Execute(Me, code)
        End Sub

        ''' <summary>
        ''' As in ExecuteJavaScriptAsync, scriptUrl and startLine are ignored; only timeout reaches
        ''' Evaluate.
        ''' </summary>
        Public Function EvaluateScriptAsync(script As String, Optional scriptUrl As String = "about:blank", Optional startLine As Integer = 1, Optional timeout As TimeSpan? = Nothing) As Task(Of JavascriptResponse) Implements IFrame.EvaluateScriptAsync
            Return Owner.Evaluate(Me, script, timeout)
        End Function
    End Class

    Friend Class CdpBrowser
        Implements IBrowser
        Private Shared LastId As Integer
        Private ReadOnly Owner As ChromiumWebBrowser
        Private ReadOnly Id As Integer

        Friend Sub New(owner As ChromiumWebBrowser)
            Me.Owner = owner
            Id = Threading.Interlocked.Increment(LastId)
        End Sub

        Public ReadOnly Property Identifier As Integer Implements IBrowser.Identifier
            Get
                Return Id
            End Get
        End Property

        Public ReadOnly Property MainFrame As IFrame Implements IBrowser.MainFrame
            Get
                Return Owner.GetMainFrame()
            End Get
        End Property

        Public ReadOnly Property CanGoBack As Boolean Implements IBrowser.CanGoBack
            Get
                Return Owner.CanGoBack
            End Get
        End Property

        Public ReadOnly Property CanGoForward As Boolean Implements IBrowser.CanGoForward
            Get
                Return Owner.CanGoForward
            End Get
        End Property

        Public Function GetHost() As IBrowserHost Implements IBrowser.GetHost
            Return Owner.GetBrowserHost()
        End Function

        Public Sub GoBack() Implements IBrowser.GoBack
            Owner.Back()
        End Sub

        Public Sub GoForward() Implements IBrowser.GoForward
            Owner.Forward()
        End Sub

        Public Sub Reload(Optional ignoreCache As Boolean = False) Implements IBrowser.Reload
            Owner.Reload(ignoreCache)
        End Sub

        Public Sub StopLoad() Implements IBrowser.StopLoad
            Owner.Stop()
        End Sub
    End Class

    ''' <summary>IBrowserHost of a ChromiumWebBrowser. Find, StopFinding, ShowDevTools, CloseDevTools and Print are in
    ''' the other files of this partial class.</summary>
    Partial Friend Class BrowserHost
        Implements IBrowserHost
        Friend ReadOnly Owner As ChromiumWebBrowser

        Friend Sub New(owner As ChromiumWebBrowser)
            Me.Owner = owner
        End Sub

        Public Function GetNavigationEntriesAsync(Optional currentOnly As Boolean = False) As Task(Of List(Of NavigationEntry)) Implements IBrowserHost.GetNavigationEntriesAsync
            Return Owner.GetNavigationEntries(currentOnly)
        End Function

        ''' <summary>
        ''' SetFocus(False) does nothing in this stub, while CefSharp's version takes focus away
        ''' from the browser. SetFocus(True) only sends Page.bringToFront.
        ''' </summary>
        Public Sub SetFocus(focus As Boolean) Implements IBrowserHost.SetFocus
            If focus Then Owner.Send("Page.bringToFront")
        End Sub
    End Class
End Namespace
