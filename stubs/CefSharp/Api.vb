' Stand-in for CefSharp: the public types (enums, interfaces, event args, data classes) the library uses.
Namespace CefSharp
    Public Enum CefState
        [Default]
        Enabled
        Disabled
    End Enum

    Public Enum LogSeverity
        [Default]
        Verbose
        Info
        Warning
        [Error]
        Fatal
        Disable = 99
    End Enum

    Public Enum TransitionType
        Link = 0
        Explicit = 1
        AutoSubFrame = 3
        ManualSubFrame = 4
        FormSubmit = 7
        Reload = 8
    End Enum

    Public Enum ResourceType
        MainFrame
        SubFrame
        Stylesheet
        Script
        Image
        FontResource
        SubResource
        [Object]
        Media
        Worker
        SharedWorker
        Prefetch
        Favicon
        Xhr
        Ping
        ServiceWorker
        CspReport
        PluginResource
    End Enum

    Public Enum CefReturnValue
        Cancel
        [Continue]
        ContinueAsync
    End Enum

    Public Enum WindowOpenDisposition
        Unknown
        CurrentTab
        SingletonTab
        NewForegroundTab
        NewBackgroundTab
        NewPopup
        NewWindow
        SaveToDisk
        OffTheRecord
        IgnoreAction
    End Enum

    ''' <summary>Settings read when the page target is created (see ChromiumWebBrowser).</summary>
    Public Class BrowserSettings
        ''' <summary>
        ''' The autoDispose argument is ignored in this stub; in CefSharp, passing True makes the
        ''' settings object dispose itself once the browser that uses it has been created.
        ''' </summary>
        Public Sub New(Optional autoDispose As Boolean = False)
        End Sub
        Public Property Javascript As CefState
        Public Property ImageLoading As CefState
        Public Property UniversalAccessFromFileUrls As CefState
        Public Property ApplicationCache As CefState
    End Class

    Public Class JavascriptResponse
        Public Property Success As Boolean
        Public Property Message As String
        Public Property Result As Object
    End Class

    Public Class NavigationEntry
        Public Property Url As String
        Public Property DisplayUrl As String
        Public Property OriginalUrl As String
        Public Property Title As String
        Public Property IsCurrent As Boolean
        Public Property IsValid As Boolean
        Public Property HttpStatusCode As Integer
    End Class

    Public Structure Rect
        Public Property X As Integer
        Public Property Y As Integer
        Public Property Width As Integer
        Public Property Height As Integer
        Public Sub New(x As Integer, y As Integer, width As Integer, height As Integer)
            Me.X = x
            Me.Y = y
            Me.Width = width
            Me.Height = height
        End Sub
    End Structure

    Public Class CdmRegistration
        Public Property ErrorCode As Integer
        Public Property ErrorMessage As String
    End Class

    Public Class DownloadItem
        Public Property Id As Integer
        Public Property Url As String
        Public Property OriginalUrl As String
        Public Property SuggestedFileName As String
        Public Property FullPath As String
        Public Property ContentDisposition As String
        Public Property MimeType As String
        Public Property StartTime As DateTime?
        Public Property EndTime As DateTime?
        Public Property ReceivedBytes As Long
        Public Property TotalBytes As Long
        Public Property CurrentSpeed As Long
        Public Property PercentComplete As Integer
        Public Property IsValid As Boolean
        Public Property IsInProgress As Boolean
        Public Property IsComplete As Boolean
        Public Property IsCancelled As Boolean
    End Class

    Public Interface IWebBrowser
        ReadOnly Property Address As String
        ReadOnly Property IsLoading As Boolean
        Sub Load(url As String)
    End Interface

    Public Interface IBrowser
        ReadOnly Property Identifier As Integer
        ReadOnly Property MainFrame As IFrame
        Function GetHost() As IBrowserHost
        Sub GoBack()
        Sub GoForward()
        ReadOnly Property CanGoBack As Boolean
        ReadOnly Property CanGoForward As Boolean
        Sub Reload(Optional ignoreCache As Boolean = False)
        Sub StopLoad()
    End Interface

    Public Interface IFrame
        ReadOnly Property Identifier As Long
        ReadOnly Property IsMain As Boolean
        ReadOnly Property IsValid As Boolean
        ReadOnly Property Parent As IFrame
        ReadOnly Property Name As String
        ReadOnly Property Url As String
        ReadOnly Property Browser As IBrowser
        Sub ExecuteJavaScriptAsync(code As String, Optional scriptUrl As String = "about:blank", Optional startLine As Integer = 1)
        Function EvaluateScriptAsync(script As String, Optional scriptUrl As String = "about:blank", Optional startLine As Integer = 1, Optional timeout As TimeSpan? = Nothing) As Task(Of JavascriptResponse)
    End Interface

    Public Interface IRequest
        ReadOnly Property Url As String
        ReadOnly Property Method As String
        ReadOnly Property ResourceType As ResourceType
    End Interface

    Public Interface IWindowInfo
        Property X As Integer
        Property Y As Integer
        Property Width As Integer
        Property Height As Integer
        Sub SetAsPopup(parentHandle As IntPtr, windowName As String)
    End Interface

    Public Class WindowInfo
        Implements IWindowInfo
        Public Property X As Integer Implements IWindowInfo.X
        Public Property Y As Integer Implements IWindowInfo.Y
        Public Property Width As Integer Implements IWindowInfo.Width
        Public Property Height As Integer Implements IWindowInfo.Height
        Friend ParentHandle As IntPtr
        Friend WindowName As String
        ''' <summary>
        ''' In this stub SetAsPopup only keeps the parent handle and the name; CefSharp's WindowInfo
        ''' also sets the native window style, so the browser opens as a top-level popup owned by
        ''' that parent and titled with that name.
        ''' </summary>
        Public Sub SetAsPopup(parentHandle As IntPtr, windowName As String) Implements IWindowInfo.SetAsPopup
            Me.ParentHandle = parentHandle
            Me.WindowName = windowName
        End Sub
    End Class

    Public Interface IBrowserHost
        Sub Find(searchText As String, forward As Boolean, matchCase As Boolean, findNext As Boolean)
        Sub StopFinding(clearSelection As Boolean)
        Function GetNavigationEntriesAsync(Optional currentOnly As Boolean = False) As Task(Of List(Of NavigationEntry))
        Sub ShowDevTools(Optional windowInfo As IWindowInfo = Nothing, Optional inspectElementAtX As Integer = 0, Optional inspectElementAtY As Integer = 0)
        Sub CloseDevTools()
        Sub Print()
        Sub SetFocus(focus As Boolean)
    End Interface

    Public Class ConsoleMessageEventArgs
        Inherits EventArgs
        Public Sub New(browser As IBrowser, level As LogSeverity, message As String, source As String, line As Integer)
            Me.Browser = browser
            Me.Level = level
            Me.Message = message
            Me.Source = source
            Me.Line = line
        End Sub
        Public ReadOnly Property Browser As IBrowser
        Public ReadOnly Property Level As LogSeverity
        Public ReadOnly Property Message As String
        Public ReadOnly Property Source As String
        Public ReadOnly Property Line As Integer
    End Class

    Public Class AddressChangedEventArgs
        Inherits EventArgs
        Public Sub New(browser As IBrowser, address As String)
            Me.Browser = browser
            Me.Address = address
        End Sub
        Public ReadOnly Property Browser As IBrowser
        Public ReadOnly Property Address As String
    End Class

    Public Class TitleChangedEventArgs
        Inherits EventArgs
        Public Sub New(title As String)
            Me.Title = title
        End Sub
        Public ReadOnly Property Title As String
    End Class

    Public Class FrameLoadStartEventArgs
        Inherits EventArgs
        Public Sub New(browser As IBrowser, frame As IFrame, url As String, transitionType As TransitionType)
            Me.Browser = browser
            Me.Frame = frame
            Me.Url = url
            Me.TransitionType = transitionType
        End Sub
        Public ReadOnly Property Browser As IBrowser
        Public ReadOnly Property Frame As IFrame
        Public ReadOnly Property Url As String
        Public ReadOnly Property TransitionType As TransitionType
    End Class

    Public Class FrameLoadEndEventArgs
        Inherits EventArgs
        Public Sub New(browser As IBrowser, frame As IFrame, url As String, httpStatusCode As Integer)
            Me.Browser = browser
            Me.Frame = frame
            Me.Url = url
            Me.HttpStatusCode = httpStatusCode
        End Sub
        Public ReadOnly Property Browser As IBrowser
        Public ReadOnly Property Frame As IFrame
        Public ReadOnly Property Url As String
        Public ReadOnly Property HttpStatusCode As Integer
    End Class

    Public Class LoadingStateChangedEventArgs
        Inherits EventArgs
        Public Sub New(browser As IBrowser, canGoForward As Boolean, canGoBack As Boolean, canReload As Boolean, isLoading As Boolean)
            Me.Browser = browser
            Me.CanGoForward = canGoForward
            Me.CanGoBack = canGoBack
            Me.CanReload = canReload
            Me.IsLoading = isLoading
        End Sub
        Public ReadOnly Property Browser As IBrowser
        Public ReadOnly Property CanGoForward As Boolean
        Public ReadOnly Property CanGoBack As Boolean
        Public ReadOnly Property CanReload As Boolean
        Public ReadOnly Property IsLoading As Boolean
    End Class

    Public Interface IRequestCallback
        Sub [Continue](allow As Boolean)
        Sub Cancel()
    End Interface

    Public Interface IAuthCallback
        Sub [Continue](username As String, password As String)
        Sub Cancel()
    End Interface

    Public Interface IResourceRequestHandler
        Function OnBeforeResourceLoad(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame, request As IRequest, callback As IRequestCallback) As CefReturnValue
    End Interface

    Public Interface IRequestHandler
        Function OnBeforeBrowse(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame, request As IRequest, userGesture As Boolean, isRedirect As Boolean) As Boolean
        Function GetResourceRequestHandler(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame, request As IRequest, isNavigation As Boolean, isDownload As Boolean, requestInitiator As String, ByRef disableDefaultHandling As Boolean) As IResourceRequestHandler
        Function GetAuthCredentials(chromiumWebBrowser As IWebBrowser, browser As IBrowser, originUrl As String, isProxy As Boolean, host As String, port As Integer, realm As String, scheme As String, callback As IAuthCallback) As Boolean
    End Interface

    Public Interface ILifeSpanHandler
        Function OnBeforePopup(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame, targetUrl As String, targetFrameName As String, targetDisposition As WindowOpenDisposition, userGesture As Boolean, ByRef newBrowser As IWebBrowser) As Boolean
        Sub OnAfterCreated(chromiumWebBrowser As IWebBrowser, browser As IBrowser)
        Function DoClose(chromiumWebBrowser As IWebBrowser, browser As IBrowser) As Boolean
        Sub OnBeforeClose(chromiumWebBrowser As IWebBrowser, browser As IBrowser)
    End Interface

    Public Interface IFindHandler
        Sub OnFindResult(chromiumWebBrowser As IWebBrowser, browser As IBrowser, identifier As Integer, count As Integer, selectionRect As Rect, activeMatchOrdinal As Integer, finalUpdate As Boolean)
    End Interface

    Public Interface IBeforeDownloadCallback
        Sub [Continue](downloadPath As String, showDialog As Boolean)
    End Interface

    Public Interface IDownloadItemCallback
        Sub Cancel()
        Sub Pause()
        Sub [Resume]()
    End Interface

    Public Interface IDownloadHandler
        Sub OnBeforeDownload(chromiumWebBrowser As IWebBrowser, browser As IBrowser, downloadItem As DownloadItem, callback As IBeforeDownloadCallback)
        Sub OnDownloadUpdated(chromiumWebBrowser As IWebBrowser, browser As IBrowser, downloadItem As DownloadItem, callback As IDownloadItemCallback)
    End Interface

    Public Interface IJavascriptObjectRepository
        Sub Register(name As String, objectToBind As Object, Optional isAsync As Boolean = True, Optional options As Object = Nothing)
        Function UnRegister(name As String) As Boolean
        Function IsBound(name As String) As Boolean
    End Interface

    Public Interface IRegisterCdmCallback
        ReadOnly Property IsDisposed As Boolean
        Sub OnRegistrationComplete(registration As CdmRegistration)
        Sub Dispose()
    End Interface

    ''' <summary>A V8 script context (the renderer side is not run by this stand-in).</summary>
    Public Interface IV8Context
    End Interface
End Namespace

Namespace CefSharp.Handler
    Public Class RequestHandler
        Implements IRequestHandler
        Protected Overridable Function OnBeforeBrowse(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame, request As IRequest, userGesture As Boolean, isRedirect As Boolean) As Boolean
            Return False
        End Function
        Protected Overridable Function GetResourceRequestHandler(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame, request As IRequest, isNavigation As Boolean, isDownload As Boolean, requestInitiator As String, ByRef disableDefaultHandling As Boolean) As IResourceRequestHandler
            Return Nothing
        End Function
        Protected Overridable Function GetAuthCredentials(chromiumWebBrowser As IWebBrowser, browser As IBrowser, originUrl As String, isProxy As Boolean, host As String, port As Integer, realm As String, scheme As String, callback As IAuthCallback) As Boolean
            Return False
        End Function
        Private Function IRequestHandler_OnBeforeBrowse(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame, request As IRequest, userGesture As Boolean, isRedirect As Boolean) As Boolean Implements IRequestHandler.OnBeforeBrowse
            Return OnBeforeBrowse(chromiumWebBrowser, browser, frame, request, userGesture, isRedirect)
        End Function
        Private Function IRequestHandler_GetResourceRequestHandler(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame, request As IRequest, isNavigation As Boolean, isDownload As Boolean, requestInitiator As String, ByRef disableDefaultHandling As Boolean) As IResourceRequestHandler Implements IRequestHandler.GetResourceRequestHandler
            Return GetResourceRequestHandler(chromiumWebBrowser, browser, frame, request, isNavigation, isDownload, requestInitiator, disableDefaultHandling)
        End Function
        Private Function IRequestHandler_GetAuthCredentials(chromiumWebBrowser As IWebBrowser, browser As IBrowser, originUrl As String, isProxy As Boolean, host As String, port As Integer, realm As String, scheme As String, callback As IAuthCallback) As Boolean Implements IRequestHandler.GetAuthCredentials
            Return GetAuthCredentials(chromiumWebBrowser, browser, originUrl, isProxy, host, port, realm, scheme, callback)
        End Function
    End Class

    Public Class ResourceRequestHandler
        Implements IResourceRequestHandler
        Protected Overridable Function OnBeforeResourceLoad(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame, request As IRequest, callback As IRequestCallback) As CefReturnValue
            Return CefReturnValue.Continue
        End Function
        Private Function IResourceRequestHandler_OnBeforeResourceLoad(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame, request As IRequest, callback As IRequestCallback) As CefReturnValue Implements IResourceRequestHandler.OnBeforeResourceLoad
            Return OnBeforeResourceLoad(chromiumWebBrowser, browser, frame, request, callback)
        End Function
    End Class
End Namespace

Namespace CefSharp.ModelBinding
    ''' <summary>Turns a value that came from script into a .NET value of the asked type.</summary>
    Public Interface IBinder
        Function Bind(obj As Object, modelType As Type) As Object
    End Interface
End Namespace

Namespace CefSharp.RenderProcess
    Public Interface IRenderProcessHandler
        Sub OnContextCreated(browser As IBrowser, frame As IFrame, context As IV8Context)
        Sub OnContextReleased(browser As IBrowser, frame As IFrame, context As IV8Context)
        Sub OnWebKitInitialized()
    End Interface
End Namespace

Namespace CefSharp.BrowserSubprocess
    ''' <summary>
    ''' CefSharp's subprocess runner. Chromium here runs its own renderers, so no process is ever started
    ''' with this program: Main only reads the process type and returns 0.
    ''' </summary>
    Public Class WcfBrowserSubprocessExecutable
        ''' <summary>
        ''' The handler is never called in this stub; CefSharp's subprocess runs Chromium's renderer
        ''' loop, calls OnWebKitInitialized, OnContextCreated and OnContextReleased on the handler
        ''' as those events occur, and returns the process's real exit code.
        ''' </summary>
        Public Function Main(args() As String, handler As RenderProcess.IRenderProcessHandler) As Integer
            Dim type = If(args, {}).FirstOrDefault(Function(a) a.StartsWith("--type="))
            Console.Error.WriteLine("CefSharp stand-in subprocess: " & If(type, "--type=(none)") & "; no renderer runs here.")
            Return 0
        End Function
    End Class
End Namespace
