' Stand-in for CefSharp: CefSharp.WinForms.ChromiumWebBrowser, one page target of the process's headless Chromium per control.
'
' Friend API for the other stand-in files of this project (Requests, Popups, Downloads, Dialogs, Find, Print,
' DevToolsWindow, Painting):
'   Friend Function Send(method As String, Optional params As Object = Nothing) As Task(Of Dictionary(Of String, Object))
'       A DevTools command on this page's session (waits until the session exists). params: a Dictionary(Of String, Object)
'       (or Nothing). The task completes off the socket reader with the reply's "result" object, or faults (CdpException)
'       on a protocol error.
'   Friend Shared Function SendBrowser(method As String, Optional params As Object = Nothing) As Task(Of Dictionary(Of String, Object))
'       The same on the browser-level connection (no session); starts Chromium if needed.
'   Friend Event CdpEvent(method As String, params As Dictionary(Of String, Object))
'       Every event of this page's session, after this file's own handling, raised on this browser's event thread (one
'       ordered queue per browser; not the socket reader, not the UI thread). Browser-level Target.* events whose
'       targetId, targetInfo.targetId or targetInfo.openerId is this page's target come through it too.
'   Friend Sub Post(action As Action)                      queue work on that event thread.
'   Friend Function FrameById(cdpFrameId As String) As IFrame   the frame of a CDP frameId (Nothing if unknown).
'   Friend ReadOnly Property TargetId As String           this page's CDP target id.
'   Friend Shared ReadOnly Property DevToolsPort As Integer  Chromium's DevTools HTTP/WebSocket port on 127.0.0.1.
'   Partial Private Sub OnPageAttached()                  implement it (Private Sub OnPageAttached()) to enable your
'       domains; called once on the event thread after Page/Runtime/Network are enabled, before IsBrowserInitialized
'       turns True and before the first navigation.
'   Partial Private Sub OnBrowserClosing()                called on the UI thread in Dispose before the target closes.
' This file overrides OnHandleCreated, OnSizeChanged and Dispose(Boolean): don't override them elsewhere.
Imports System.Collections.Concurrent
Imports System.Threading
Imports CefSharp.Internals

Namespace CefSharp.WinForms
    Partial Public Class ChromiumWebBrowser
        Inherits Control
        Implements IWebBrowser

        Private Shared _chromiumPath As String = "chromium"
        ''' <summary>The Chromium program (default "chromium" on the PATH); the environment variable CSBROWSER_CHROMIUM overrides it.</summary>
        Public Shared Property ChromiumPath As String
            Get
                Return _chromiumPath
            End Get
            Set(value As String)
                _chromiumPath = value
            End Set
        End Property

        Public Event IsBrowserInitializedChanged As EventHandler
        Public Event AddressChanged As EventHandler(Of AddressChangedEventArgs)
        Public Event TitleChanged As EventHandler(Of TitleChangedEventArgs)
        Public Event ConsoleMessage As EventHandler(Of ConsoleMessageEventArgs)
        Public Event FrameLoadStart As EventHandler(Of FrameLoadStartEventArgs)
        Public Event FrameLoadEnd As EventHandler(Of FrameLoadEndEventArgs)
        Public Event LoadingStateChanged As EventHandler(Of LoadingStateChangedEventArgs)
        Friend Event CdpEvent(method As String, params As Dictionary(Of String, Object))

        Public Property BrowserSettings As BrowserSettings = New BrowserSettings()
        Public Property RequestHandler As IRequestHandler
        Public Property LifeSpanHandler As ILifeSpanHandler
        Public Property DownloadHandler As IDownloadHandler
        Public Property FindHandler As IFindHandler

        Private ReadOnly Repository As JavascriptObjectRepository
        Private ReadOnly BrowserObj As CdpBrowser
        Friend ReadOnly Host As BrowserHost
        Private ReadOnly Queue As New BlockingCollection(Of Action)
        Private ReadOnly SessionReady As New TaskCompletionSource(Of String)(TaskCreationOptions.RunContinuationsAsynchronously)
        Private ReadOnly Frames As New Dictionary(Of String, CdpFrame)
        Private DevTools As DevTools.DevToolsClient
        Private SessionId As String
        Private _targetId As String
        Private MainFrameId As String
        Private _address As String
        Private _title As String
        Private _isLoading As Boolean
        Private _raisedLoading As Boolean
        ''' <summary>The about:blank history entry the target was created with; it is left out of the history.</summary>
        Private InitialEntryId As Object
        Private _initialized As Boolean
        Private _canGoBack, _canGoForward As Boolean
        Private Started As Boolean
        ''' <summary>The control's client size, the page's viewport.</summary>
        Private LastSize As Size
        ''' <summary>True once a navigation was asked for: load events of the first about:blank page are not raised.</summary>
        Private Navigated As Boolean
        Private NextTransition As TransitionType = TransitionType.Explicit
        Private ReadOnly WhenLoaded As New List(Of KeyValuePair(Of String, Boolean))

        Public Sub New(Optional address As String = "")
            _address = address
            _isLoading = Not String.IsNullOrEmpty(address)
            Repository = New JavascriptObjectRepository(Me)
            BrowserObj = New CdpBrowser(Me)
            Host = New BrowserHost(Me)
            Dim t As New Thread(AddressOf EventLoop) With {.IsBackground = True, .Name = "ChromiumWebBrowser events"}
            t.Start()
        End Sub

        Partial Private Sub OnPageAttached()
        End Sub

        Partial Private Sub OnBrowserClosing()
        End Sub

        ' ---- public surface ----

        Public ReadOnly Property Address As String Implements IWebBrowser.Address
            Get
                Return _address
            End Get
        End Property

        Public ReadOnly Property IsLoading As Boolean Implements IWebBrowser.IsLoading
            Get
                Return _isLoading
            End Get
        End Property

        Public ReadOnly Property IsBrowserInitialized As Boolean
            Get
                Return _initialized
            End Get
        End Property

        Public ReadOnly Property CanExecuteJavascriptInMainFrame As Boolean
            Get
                Dim f = MainCdpFrame()
                Return f IsNot Nothing AndAlso f.ContextId <> 0
            End Get
        End Property

        Public ReadOnly Property CanGoBack As Boolean
            Get
                Return _canGoBack
            End Get
        End Property

        Public ReadOnly Property CanGoForward As Boolean
            Get
                Return _canGoForward
            End Get
        End Property

        Public ReadOnly Property JavascriptObjectRepository As IJavascriptObjectRepository
            Get
                Return Repository
            End Get
        End Property

        Public Sub Load(url As String) Implements IWebBrowser.Load
            url = FixUrl(url)
            If Not _initialized Then
                _address = url
                _isLoading = True
                Return
            End If
            Navigate(url, TransitionType.Explicit)
        End Sub

        Public Sub [Stop]()
            If _initialized Then Send("Page.stopLoading")
        End Sub

        Public Sub Back()
            GoHistory(-1)
        End Sub

        Public Sub Forward()
            GoHistory(1)
        End Sub

        Public Sub Reload()
            Reload(False)
        End Sub

        Friend Sub Reload(ignoreCache As Boolean)
            If Not _initialized Then Return
            NextTransition = TransitionType.Reload
            Send("Page.reload", Cdp.Dict("ignoreCache", ignoreCache))
        End Sub

        Public Function GetBrowser() As IBrowser
            Return BrowserObj
        End Function

        Public Function GetBrowserHost() As IBrowserHost
            Return Host
        End Function

        Public Function GetMainFrame() As IFrame
            Return MainCdpFrame()
        End Function

        Public Function GetDevToolsClient() As DevTools.DevToolsClient
            If DevTools Is Nothing Then DevTools = New DevTools.DevToolsClient(Me)
            Return DevTools
        End Function

        Public Function EvaluateScriptAsync(script As String, Optional timeout As TimeSpan? = Nothing) As Task(Of JavascriptResponse)
            Return Evaluate(RequireMainFrame(), script, timeout)
        End Function

        Public Function EvaluateScriptAsync(methodName As String, ParamArray args() As Object) As Task(Of JavascriptResponse)
            Return EvaluateScriptAsync(CallScript(methodName, args))
        End Function

        Public Sub ExecuteScriptAsync(script As String)
            Execute(RequireMainFrame(), script)
        End Sub

        Public Sub ExecuteScriptAsync(methodName As String, ParamArray args() As Object)
            ExecuteScriptAsync(CallScript(methodName, args))
        End Sub

        ''' <summary>Runs the script now if the page has loaded, else when the main frame next finishes loading; with
        ''' oneTime False also after every later load.</summary>
        Public Sub ExecuteScriptAsyncWhenPageLoaded(script As String, Optional oneTime As Boolean = True)
            Dim runNow = _initialized AndAlso Not _isLoading AndAlso CanExecuteJavascriptInMainFrame
            If runNow Then ExecuteScriptAsync(script)
            If Not runNow OrElse Not oneTime Then
                SyncLock WhenLoaded
                    WhenLoaded.Add(New KeyValuePair(Of String, Boolean)(script, oneTime))
                End SyncLock
            End If
        End Sub

        Public Function GetSourceAsync() As Task(Of String)
            Dim t = EvaluateScriptAsync("(document.doctype?new XMLSerializer().serializeToString(document.doctype):'')+(document.documentElement?document.documentElement.outerHTML:'')")
            Return t.ContinueWith(Function(x) If(x.Result.Success, CStr(x.Result.Result), ""))
        End Function

        ' ---- Friend API for the other files of the stand-in ----

        Friend ReadOnly Property TargetId As String
            Get
                Return _targetId
            End Get
        End Property

        Friend Shared ReadOnly Property DevToolsPort As Integer
            Get
                Return Cdp.Port
            End Get
        End Property

        Friend Function Send(method As String, Optional params As Object = Nothing) As Task(Of Dictionary(Of String, Object))
            If SessionId IsNot Nothing Then Return Cdp.Send(method, params, SessionId)
            Return SessionReady.Task.ContinueWith(Function(s) Cdp.Send(method, params, s.Result)).Unwrap()
        End Function

        Friend Shared Function SendBrowser(method As String, Optional params As Object = Nothing) As Task(Of Dictionary(Of String, Object))
            Return Task.Run(Function()
                                Cdp.EnsureStarted()
                                Return Cdp.Send(method, params)
                            End Function)
        End Function

        Friend Sub Post(action As Action)
            Try
                Queue.Add(action)
            Catch ex As InvalidOperationException
                ' Closed: the browser is disposed.
            End Try
        End Sub

        Friend Function FrameById(cdpFrameId As String) As IFrame
            If cdpFrameId Is Nothing Then Return Nothing
            SyncLock Frames
                Dim f As CdpFrame = Nothing
                If Frames.TryGetValue(cdpFrameId, f) Then Return f
            End SyncLock
            Return Nothing
        End Function

        Friend Function FrameOfContext(contextId As Integer) As CdpFrame
            SyncLock Frames
                Return Frames.Values.FirstOrDefault(Function(f) f.ContextId = contextId)
            End SyncLock
        End Function

        ' ---- control life ----

        Protected Overrides Sub OnHandleCreated(e As EventArgs)
            MyBase.OnHandleCreated(e)
            If Started OrElse DesignMode Then Return
            Started = True
            LastSize = ClientSize
            Dim t As New Thread(AddressOf Initialize) With {.IsBackground = True, .Name = "ChromiumWebBrowser init"}
            t.Start()
        End Sub

        Protected Overrides Sub OnSizeChanged(e As EventArgs)
            MyBase.OnSizeChanged(e)
            LastSize = ClientSize
            If SessionId IsNot Nothing Then ApplySize(LastSize)
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing AndAlso Not Queue.IsAddingCompleted Then
                Try
                    OnBrowserClosing()
                Catch ex As Exception
                    Console.Error.WriteLine("ChromiumWebBrowser closing: " & ex.Message)
                End Try
                RemoveHandler Cdp.BrowserEvent, AddressOf OnBrowserEvent
                If SessionId IsNot Nothing Then
                    Cdp.Sessions.TryRemove(SessionId, Nothing)
                    Cdp.Send("Target.closeTarget", Cdp.Dict("targetId", _targetId))
                End If
                Queue.CompleteAdding()
                Repository.Close()
            End If
            MyBase.Dispose(disposing)
        End Sub

        Private Sub Initialize()
            Try
                Cdp.EnsureStarted()
                Dim created = Cdp.Send("Target.createTarget", Cdp.Dict("url", "about:blank")).Result
                _targetId = CStr(created("targetId"))
                AddHandler Cdp.BrowserEvent, AddressOf OnBrowserEvent
                Dim attached = Cdp.Send("Target.attachToTarget", Cdp.Dict("targetId", _targetId, "flatten", True)).Result
                Dim sid = CStr(attached("sessionId"))
                If Queue.IsAddingCompleted Then
                    ' Disposed while the target was being made.
                    Cdp.Send("Target.closeTarget", Cdp.Dict("targetId", _targetId))
                    Return
                End If
                MainFrameId = _targetId
                Cdp.Sessions(sid) = Me
                SessionId = sid
                SessionReady.TrySetResult(sid)
                Dim steps As New List(Of Task) From {
                    Send("Page.enable"),
                    Send("Network.enable"),
                    Send("Runtime.addBinding", Cdp.Dict("name", Global.CefSharp.Internals.JavascriptObjectRepository.BindingName)),
                    Send("Page.addScriptToEvaluateOnNewDocument", Cdp.Dict("source", Global.CefSharp.Internals.JavascriptObjectRepository.PageScript)),
                    Send("Emulation.setFocusEmulationEnabled", Cdp.Dict("enabled", True)),
                    Send("Runtime.enable")}
                Dim s = BrowserSettings
                If s IsNot Nothing Then
                    If s.Javascript = CefState.Disabled Then steps.Add(Send("Emulation.setScriptExecutionDisabled", Cdp.Dict("value", True)))
                    ' Chromium has no per-page switch for images: they are blocked by their usual file extensions.
                    If s.ImageLoading = CefState.Disabled Then
                        steps.Add(Send("Network.setBlockedURLs", Cdp.Dict("urls", New String() {"*.png", "*.jpg", "*.jpeg", "*.gif", "*.webp", "*.bmp", "*.ico", "*.svg", "*.avif"})))
                    End If
                    ' UniversalAccessFromFileUrls and ApplicationCache are not mapped: Chromium has no per-page setting for the
                    ' first (file: pages keep Chromium's default, like CEF's), and no longer has an application cache.
                End If
                steps.Add(ApplySize(LastSize))
                Task.WaitAll(steps.ToArray())
                Dim h = Send("Page.getNavigationHistory").Result
                InitialEntryId = DirectCast(DirectCast(h("entries"), IList)(CInt(h("currentIndex"))), Dictionary(Of String, Object))("id")
                Dim ready As New ManualResetEventSlim
                Post(Sub()
                         Try
                             OnPageAttached()
                         Catch ex As Exception
                             Console.Error.WriteLine("ChromiumWebBrowser OnPageAttached: " & ex.ToString())
                         End Try
                         _initialized = True
                         RaiseEvent IsBrowserInitializedChanged(Me, EventArgs.Empty)
                         ready.Set()
                     End Sub)
                Do Until ready.Wait(100)
                    If Queue.IsAddingCompleted Then Return
                Loop
                If Not String.IsNullOrEmpty(_address) Then Navigate(FixUrl(_address), TransitionType.Explicit)
            Catch ex As Exception
                Console.Error.WriteLine("ChromiumWebBrowser: the browser could not be created: " & If(ex.InnerException, ex).Message)
            End Try
        End Sub

        Private Function ApplySize(size As Size) As Task
            If size.Width <= 0 OrElse size.Height <= 0 Then Return Task.FromResult(0)
            Return Send("Emulation.setDeviceMetricsOverride", Cdp.Dict("width", size.Width, "height", size.Height, "deviceScaleFactor", 1, "mobile", False))
        End Function

        Private Sub EventLoop()
            For Each a In Queue.GetConsumingEnumerable()
                Try
                    a()
                Catch ex As Exception
                    Console.Error.WriteLine("ChromiumWebBrowser event handler: " & ex.ToString())
                End Try
            Next
        End Sub

        ' ---- navigation ----

        Private Shared Function FixUrl(url As String) As String
            If String.IsNullOrEmpty(url) Then Return url
            If url.Contains("://") OrElse url.StartsWith("about:") OrElse url.StartsWith("data:") OrElse url.StartsWith("javascript:") OrElse
                url.StartsWith("file:") OrElse url.StartsWith("blob:") OrElse url.StartsWith("chrome:") Then Return url
            Try
                If IO.Path.IsPathRooted(url) Then Return New Uri(url).AbsoluteUri
            Catch
            End Try
            Return "http://" & url
        End Function

        Private Sub Navigate(url As String, transition As TransitionType)
            Navigated = True
            NextTransition = transition
            _isLoading = True
            Post(Sub() SetLoading(True))
            Send("Page.navigate", Cdp.Dict("url", url)).ContinueWith(
                Sub(t)
                    ' A same-document navigation has no loaderId and no loading events.
                    If t.IsFaulted OrElse Not t.Result.ContainsKey("loaderId") Then Post(Sub() SetLoading(False))
                End Sub)
        End Sub

        ''' <summary>Page.getNavigationHistory without the first about:blank entry: the entries and the current index.</summary>
        Private Function History() As Task(Of KeyValuePair(Of List(Of Dictionary(Of String, Object)), Integer))
            Return Send("Page.getNavigationHistory").ContinueWith(
                Function(t)
                    Dim cur = CInt(t.Result("currentIndex"))
                    Dim list As New List(Of Dictionary(Of String, Object))
                    Dim all = DirectCast(t.Result("entries"), IList)
                    For i = 0 To all.Count - 1
                        Dim e = DirectCast(all(i), Dictionary(Of String, Object))
                        If Object.Equals(e("id"), InitialEntryId) Then
                            If i < cur Then cur -= 1
                        Else
                            list.Add(e)
                        End If
                    Next
                    Return New KeyValuePair(Of List(Of Dictionary(Of String, Object)), Integer)(list, cur)
                End Function)
        End Function

        Private Sub GoHistory(delta As Integer)
            If Not _initialized Then Return
            History().ContinueWith(
                Sub(t)
                    If t.IsFaulted Then Return
                    Dim i = t.Result.Value + delta
                    Dim entries = t.Result.Key
                    If i < 0 OrElse i >= entries.Count Then Return
                    Navigated = True
                    NextTransition = TransitionType.Link
                    Send("Page.navigateToHistoryEntry", Cdp.Dict("entryId", entries(i)("id")))
                End Sub)
        End Sub

        Friend Function GetNavigationEntries(currentOnly As Boolean) As Task(Of List(Of NavigationEntry))
            Return History().ContinueWith(
                Function(t)
                    Dim list As New List(Of NavigationEntry)
                    Dim cur = t.Result.Value
                    Dim entries = t.Result.Key
                    For i = 0 To entries.Count - 1
                        If currentOnly AndAlso i <> cur Then Continue For
                        Dim e = entries(i)
                        Dim url = CStr(e("url"))
                        Dim main = MainCdpFrame()
                        ' Only the current entry gets a status code in this stub, taken from the
                        ' main frame's last document response; every other entry gets 0. CEF's
                        ' navigation entries each report their own HTTP status.
                        list.Add(New NavigationEntry With {.Url = url, .DisplayUrl = url, .OriginalUrl = CStr(If(Cdp.Val(e, "userTypedURL"), url)),
                                 .Title = CStr(Cdp.Val(e, "title")), .IsCurrent = (i = cur), .IsValid = True,
                                 .HttpStatusCode = If(i = cur AndAlso main IsNot Nothing, main.Status, 0)})
                    Next
                    Return list
                End Function)
        End Function

        Private Sub UpdateHistory()
            History().ContinueWith(
                Sub(t)
                    If t.IsFaulted Then Return
                    _canGoBack = t.Result.Value > 0
                    _canGoForward = t.Result.Value < t.Result.Key.Count - 1
                End Sub)
        End Sub

        Private Sub SetLoading(value As Boolean)
            _isLoading = value
            If _raisedLoading = value Then Return
            _raisedLoading = value
            RaiseEvent LoadingStateChanged(Me, New LoadingStateChangedEventArgs(BrowserObj, _canGoForward, _canGoBack, True, value))
        End Sub

        ' ---- script ----

        Private Function MainCdpFrame() As CdpFrame
            If MainFrameId Is Nothing Then Return Nothing
            Return GetFrame(MainFrameId, Nothing)
        End Function

        Private Function RequireMainFrame() As CdpFrame
            Dim f = MainCdpFrame()
            If f Is Nothing Then Throw New InvalidOperationException("The browser has not been initialized (its handle does not exist yet).")
            Return f
        End Function

        Private Shared Function CallScript(methodName As String, args() As Object) As String
            Return methodName & "(" & String.Join(",", If(args, {}).Select(Function(a) JsValues.ToJson(a))) & ")"
        End Function

        ''' <summary>Runtime.evaluate in the frame's default context; the result by value, promises awaited.</summary>
        Friend Function Evaluate(frame As CdpFrame, script As String, Optional timeout As TimeSpan? = Nothing) As Task(Of JavascriptResponse)
            Dim p = Cdp.Dict("expression", script, "returnByValue", True, "awaitPromise", True, "userGesture", True)
            Dim ctx = frame.ContextId
            If ctx <> 0 Then
                p("contextId") = ctx
            ElseIf Not frame.IsMain Then
                Return Task.FromResult(New JavascriptResponse With {.Success = False, .Message = "The frame has no script context."})
            End If
            Dim t = Send("Runtime.evaluate", p).ContinueWith(
                Function(x)
                    If x.IsFaulted Then Return New JavascriptResponse With {.Success = False, .Message = x.Exception.InnerException.Message}
                    Dim det = TryCast(Cdp.Val(x.Result, "exceptionDetails"), Dictionary(Of String, Object))
                    If det IsNot Nothing Then Return New JavascriptResponse With {.Success = False, .Message = JsValues.ExceptionText(det)}
                    Return New JavascriptResponse With {.Success = True, .Result = JsValues.FromRemote(TryCast(Cdp.Val(x.Result, "result"), Dictionary(Of String, Object)))}
                End Function)
            If timeout.HasValue Then
                Dim limit = timeout.Value
                ' When the timeout elapses first, this stub completes with an unsuccessful
                ' response whose message names the limit, and leaves the evaluation running.
                ' CefSharp instead cancels the returned task.
                Return Task.WhenAny(t, Task.Delay(limit)).ContinueWith(
                    Function(w) If(w.Result Is t, t.Result, New JavascriptResponse With {.Success = False, .Message = "Timed out after " & limit.ToString()}))
            End If
            Return t
        End Function

        ''' <summary>Fire and forget in the frame's default context.</summary>
        Friend Sub Execute(frame As CdpFrame, script As String)
            Dim p = Cdp.Dict("expression", script, "userGesture", True)
            If frame.ContextId <> 0 Then
                p("contextId") = frame.ContextId
            ElseIf Not frame.IsMain Then
                Return
            End If
            Send("Runtime.evaluate", p)
        End Sub

        Friend Function IsMainFrame(f As CdpFrame) As Boolean
            Return f.CdpId = MainFrameId
        End Function

        Friend Function MainContextId() As Integer
            Dim f = MainCdpFrame()
            Return If(f Is Nothing, 0, f.ContextId)
        End Function

        ' ---- events ----

        ''' <summary>Called on the socket reader for each event of this page's session.</summary>
        Friend Sub OnCdpMessage(method As String, params As Dictionary(Of String, Object))
            ' Binding calls are answered here, not behind the event queue: a handler that waits on the event thread for a
            ' script which awaits a bound method must not stall it.
            If method = "Runtime.bindingCalled" AndAlso CStr(Cdp.Val(params, "name")) = Global.CefSharp.Internals.JavascriptObjectRepository.BindingName Then
                Repository.OnBindingCalled(CStr(params("payload")), CInt(params("executionContextId")))
            End If
            Post(Sub() HandleEvent(method, params))
        End Sub

        Private Sub OnBrowserEvent(method As String, params As Dictionary(Of String, Object))
            If Not method.StartsWith("Target.") OrElse _targetId Is Nothing Then Return
            Dim info = TryCast(Cdp.Val(params, "targetInfo"), Dictionary(Of String, Object))
            If CStr(Cdp.Val(params, "targetId")) = _targetId OrElse CStr(Cdp.Val(info, "targetId")) = _targetId OrElse
                CStr(Cdp.Val(info, "openerId")) = _targetId Then
                Post(Sub() HandleEvent(method, params))
            End If
        End Sub

        Private Function GetFrame(id As String, parentId As String) As CdpFrame
            SyncLock Frames
                Dim f As CdpFrame = Nothing
                If Not Frames.TryGetValue(id, f) Then
                    f = New CdpFrame(Me, id)
                    Frames(id) = f
                End If
                If parentId IsNot Nothing Then f.ParentId = parentId
                Return f
            End SyncLock
        End Function

        Friend Function ParentOf(f As CdpFrame) As CdpFrame
            If f.ParentId Is Nothing Then Return Nothing
            Return DirectCast(FrameById(f.ParentId), CdpFrame)
        End Function

        Private Sub HandleEvent(method As String, p As Dictionary(Of String, Object))
            Select Case method
                Case "Page.frameAttached"
                    GetFrame(CStr(p("frameId")), CStr(Cdp.Val(p, "parentFrameId")))
                Case "Page.frameNavigated"
                    Dim fr = DirectCast(p("frame"), Dictionary(Of String, Object))
                    Dim parent = CStr(Cdp.Val(fr, "parentId"))
                    Dim f = GetFrame(CStr(fr("id")), parent)
                    f.Url = CStr(If(Cdp.Val(fr, "unreachableUrl"), CStr(fr("url")) & CStr(Cdp.Val(fr, "urlFragment"))))
                    f.Name = CStr(If(Cdp.Val(fr, "name"), ""))
                    f.LoadEndPending = True
                    If parent Is Nothing Then
                        MainFrameId = f.CdpId
                        SetAddress(f.Url)
                        UpdateHistory()
                    End If
                Case "Page.navigatedWithinDocument"
                    Dim f = GetFrame(CStr(p("frameId")), Nothing)
                    f.Url = CStr(p("url"))
                    If f.IsMain Then
                        SetAddress(f.Url)
                        UpdateHistory()
                    End If
                Case "Page.frameDetached"
                    If CStr(Cdp.Val(p, "reason")) <> "swap" Then RemoveFrame(CStr(p("frameId")))
                Case "Page.frameStartedLoading"
                    Dim f = GetFrame(CStr(p("frameId")), Nothing)
                    If f.IsMain AndAlso Navigated Then SetLoading(True)
                Case "Page.frameStoppedLoading"
                    Dim f = GetFrame(CStr(p("frameId")), Nothing)
                    If Navigated AndAlso f.LoadEndPending Then
                        f.LoadEndPending = False
                        If Not f.StartRaised Then RaiseLoadStart(f)
                        Dim status = If(f.Url IsNot Nothing AndAlso (f.Url.StartsWith("http:") OrElse f.Url.StartsWith("https:")), f.Status, 0)
                        f.StartRaised = False
                        RaiseEvent FrameLoadEnd(Me, New FrameLoadEndEventArgs(BrowserObj, f, f.Url, status))
                    End If
                    If f.IsMain AndAlso Navigated Then
                        SetLoading(False)
                        RunWhenLoaded()
                        UpdateTitle()
                    End If
                Case "Page.domContentEventFired"
                    If Navigated Then UpdateTitle()
                Case "Runtime.executionContextCreated"
                    Dim c = DirectCast(p("context"), Dictionary(Of String, Object))
                    Dim aux = TryCast(Cdp.Val(c, "auxData"), Dictionary(Of String, Object))
                    If aux IsNot Nothing AndAlso CBool(If(Cdp.Val(aux, "isDefault"), False)) AndAlso Cdp.Val(aux, "frameId") IsNot Nothing Then
                        Dim f = GetFrame(CStr(aux("frameId")), Nothing)
                        f.ContextId = CInt(c("id"))
                        Send("Runtime.evaluate", Cdp.Dict("expression", Global.CefSharp.Internals.JavascriptObjectRepository.PageScript, "contextId", f.ContextId))
                        If Navigated Then RaiseLoadStart(f)
                    End If
                Case "Runtime.executionContextDestroyed"
                    Dim f = FrameOfContext(CInt(p("executionContextId")))
                    If f IsNot Nothing Then f.ContextId = 0
                Case "Runtime.executionContextsCleared"
                    SyncLock Frames
                        For Each f In Frames.Values
                            f.ContextId = 0
                        Next
                    End SyncLock
                Case "Runtime.consoleAPICalled"
                    Dim level As LogSeverity
                    Select Case CStr(p("type"))
                        Case "error", "assert" : level = LogSeverity.Error
                        Case "warning" : level = LogSeverity.Warning
                        Case "debug" : level = LogSeverity.Verbose
                        Case Else : level = LogSeverity.Info
                    End Select
                    Dim src = "", line = 0
                    FirstCallFrame(TryCast(Cdp.Val(p, "stackTrace"), Dictionary(Of String, Object)), src, line)
                    RaiseEvent ConsoleMessage(Me, New ConsoleMessageEventArgs(BrowserObj, level, JsValues.ConsoleLine(TryCast(p("args"), IEnumerable)), src, line))
                Case "Runtime.exceptionThrown"
                    Dim d = DirectCast(p("exceptionDetails"), Dictionary(Of String, Object))
                    Dim line = CInt(If(Cdp.Val(d, "lineNumber"), 0)) + 1
                    RaiseEvent ConsoleMessage(Me, New ConsoleMessageEventArgs(BrowserObj, LogSeverity.Error, JsValues.ExceptionText(d), CStr(If(Cdp.Val(d, "url"), "")), line))
                Case "Network.requestWillBeSent"
                    If CStr(Cdp.Val(p, "type")) = "Document" AndAlso Cdp.Val(p, "frameId") IsNot Nothing Then GetFrame(CStr(p("frameId")), Nothing).Status = 0
                Case "Network.responseReceived"
                    If CStr(Cdp.Val(p, "type")) = "Document" AndAlso Cdp.Val(p, "frameId") IsNot Nothing Then
                        Dim r = DirectCast(p("response"), Dictionary(Of String, Object))
                        GetFrame(CStr(p("frameId")), Nothing).Status = CInt(If(Cdp.Val(r, "status"), 0))
                    End If
                Case "Target.targetInfoChanged"
                    Dim info = DirectCast(p("targetInfo"), Dictionary(Of String, Object))
                    If CStr(info("targetId")) = _targetId AndAlso Navigated Then SetTitle(CStr(Cdp.Val(info, "title")))
            End Select
            RaiseEvent CdpEvent(method, p)
        End Sub

        Private Shared Sub FirstCallFrame(stack As Dictionary(Of String, Object), ByRef src As String, ByRef line As Integer)
            Dim frames = TryCast(Cdp.Val(stack, "callFrames"), IList)
            If frames Is Nothing OrElse frames.Count = 0 Then Return
            Dim cf = DirectCast(frames(0), Dictionary(Of String, Object))
            src = CStr(If(Cdp.Val(cf, "url"), ""))
            line = CInt(If(Cdp.Val(cf, "lineNumber"), 0)) + 1
        End Sub

        Private Sub RaiseLoadStart(f As CdpFrame)
            f.StartRaised = True
            Dim tt = If(f.IsMain, NextTransition, TransitionType.AutoSubFrame)
            If f.IsMain Then NextTransition = TransitionType.Link
            RaiseEvent FrameLoadStart(Me, New FrameLoadStartEventArgs(BrowserObj, f, f.Url, tt))
        End Sub

        ''' <summary>Chromium does not always tell a new title: it is also read after DOMContentLoaded and load.</summary>
        Private Sub UpdateTitle()
            Cdp.Send("Target.getTargetInfo", Cdp.Dict("targetId", _targetId)).ContinueWith(
                Sub(t)
                    If t.IsFaulted Then Return
                    Dim title = CStr(Cdp.Val(TryCast(Cdp.Val(t.Result, "targetInfo"), Dictionary(Of String, Object)), "title"))
                    Post(Sub() SetTitle(title))
                End Sub)
        End Sub

        Private Sub SetTitle(title As String)
            If title Is Nothing OrElse title = _title Then Return
            _title = title
            RaiseEvent TitleChanged(Me, New TitleChangedEventArgs(title))
        End Sub

        ''' <summary>The address last reported by AddressChanged; the first page is reported even when Load stored it early.</summary>
        Private _reportedAddress As String

        Private Sub SetAddress(url As String)
            _address = url
            If url = _reportedAddress Then Return
            _reportedAddress = url
            RaiseEvent AddressChanged(Me, New AddressChangedEventArgs(BrowserObj, url))
        End Sub

        Private Sub RemoveFrame(id As String)
            SyncLock Frames
                Dim f As CdpFrame = Nothing
                If Not Frames.TryGetValue(id, f) Then Return
                Frames.Remove(id)
                f.IsValid = False
                f.ContextId = 0
                For Each c In Frames.Values.Where(Function(x) x.ParentId = id).ToList()
                    RemoveFrame(c.CdpId)
                Next
            End SyncLock
        End Sub

        Private Sub RunWhenLoaded()
            Dim scripts As List(Of KeyValuePair(Of String, Boolean))
            SyncLock WhenLoaded
                scripts = WhenLoaded.ToList()
                WhenLoaded.RemoveAll(Function(x) x.Value)
            End SyncLock
            For Each s In scripts
                ExecuteScriptAsync(s.Key)
            Next
        End Sub
    End Class
End Namespace
