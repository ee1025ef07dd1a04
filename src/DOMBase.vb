Imports CefSharp
Imports CefSharp.DevTools
Imports CefSharp.WinForms

''' <summary>
''' A WinForms control that creates a ChromiumWebBrowser only when InitializeBrowser, Navigate or
''' LoadHTML first runs, keeps a tree of CSWindow objects for the page's frames, and turns browser
''' callbacks and the Friend Raise methods into the public events declared below.
''' </summary>
Public Class DOMBase
    Inherits Control
    Public Event ConsoleMessage(sender As DOMBase, Message As String)
    Public Event DocumentLoading(sender As DOMBase, e As Utilities.WindowLoadingArgs)
    Public Event DocumentComplete(sender As DOMBase, e As Utilities.WindowLoadingArgs)
    Public Event DOMContentLoaded(sender As DOMBase)
    Public Event DocumentUpdated(sender As DOMBase)
    Public Event FrameLoading(sender As DOMBase, e As Utilities.WindowLoadingArgs)
    Public Event FrameComplete(sender As DOMBase, e As Utilities.WindowLoadingArgs)
    Public Event JavascriptObjectChange(sender As DOMBase, Bound As Boolean, Name As String)
    ''' <summary>
    ''' Cancel is ByRef, so a handler that sets it to True passes that value back through
    ''' RaiseResourceRequested to whoever called it.
    ''' </summary>
    Public Event ResourceRequested(sender As DOMBase, Request As IRequest, ByRef Cancel As Boolean)
    Public Event BeforeNavigate(sender As DOMBase, Url As String, ByRef Cancel As Boolean)
    ''' <summary>
    ''' Handlers may set e.Response; RaiseDOMEvent copies it back into its ByRef Data argument.
    ''' </summary>
    Public Event JavascriptMessage(sender As DOMBase, ByRef e As Utilities.JavascriptMessageArgs)
    Public Event BrowserCreated(sender As DOMBase)
    ''' <summary>
    ''' CacheEnabled, FileCrossOrigin, ScriptEnabled and ImagesEnabled are read only by Settings,
    ''' which runs once inside InitializeBrowser, so changing them later does not affect a browser
    ''' that already exists.
    ''' </summary>
    Public Property CacheEnabled As Boolean = True
    Public Property FileCrossOrigin As Boolean = False
    Public Property ScriptEnabled As Boolean = True
    Public Property ImagesEnabled As Boolean = True
    Public Property FramesEnabled As Boolean = True
    Friend Event DOMEvent(EventName As String)
    Friend WithEvents Browser As ChromiumWebBrowser
    ''' <summary>
    ''' Returns Nothing when GetBrowserHost throws, for example while Browser is still Nothing;
    ''' HistoryBackEntries and HistoryForwardEntries dereference it without a check.
    ''' </summary>
    Friend ReadOnly Property BrowserHost As IBrowserHost
        Get
            Try
                Return Browser.GetBrowserHost()
            Catch
                Return Nothing
            End Try
        End Get
    End Property
    ''' <summary>
    ''' DOMHost is created in InitializeBrowser; _window is the root of the frame tree and is
    ''' replaced each time AddFrame gets ParentId 0.
    ''' </summary>
    Friend DOMHost As CSDOMHost
    Friend _window As CSWindow
    ''' <summary>
    ''' Falls back to about:blank when Browser is Nothing or its Address cannot be parsed as a Uri,
    ''' so LogEvent can always read Url.Host.
    ''' </summary>
    Public ReadOnly Property Url As Uri
        Get
            Try
                Return New Uri(Browser.Address)
            Catch
                Return New Uri("about:blank")
            End Try
        End Get
    End Property
    Public ReadOnly Property IsLoading As Boolean
        Get
            ' Reports True before the browser exists, so callers that wait on this do not treat an
            ' uncreated browser as finished loading.
            If Browser Is Nothing Then Return True Else Return Browser.IsLoading
        End Get
    End Property
    Public Sub [Stop]()
        Browser.Stop()
    End Sub
    ''' <summary>
    ''' ParentId 0 marks the main frame and starts a new tree. Any other id is looked up with
    ''' GetParentFrame; if the parent is not in the tree yet, the child is not recorded and False is
    ''' returned. A FrameId already present under that parent is left as it is, and True is still
    ''' returned.
    ''' </summary>
    Friend Function AddFrame(FrameId As Long, ParentId As Long) As Boolean
        If ParentId = 0 Then
            _window = New CSWindow(Me, Nothing, FrameId)
            Return True
        Else
            Dim ParentFrame = GetParentFrame(_window, ParentId)
            If ParentFrame Is Nothing Then Return False
            If ParentFrame._frames.ContainsKey(FrameId) = False Then
                ParentFrame._frames.Add(FrameId, New CSWindow(Me, ParentFrame, FrameId))
            End If
            Return True
        End If
    End Function
    ''' <summary>
    ''' The console callback arrives off the UI thread, so the event is posted with BeginInvoke. The
    ''' IsDisposed check is needed because BeginInvoke requires a live control handle.
    ''' </summary>
    Private Sub Browser_ConsoleMessage(sender As Object, e As ConsoleMessageEventArgs) Handles Browser.ConsoleMessage
        If Me.IsDisposed = False Then
            Me.BeginInvoke(
                Sub()
                    RaiseEvent ConsoleMessage(Me, e.Message)
                End Sub)
        End If
    End Sub
    Private Sub Browser_FrameLoadEnd(sender As Object, e As FrameLoadEndEventArgs) Handles Browser.FrameLoadEnd
        ' A response with a nonzero status other than 200 has its body replaced by an error page;
        ' a status of 0 is left alone. For a 404, the page shows the HTML-encoded URL and "Error
        ' Code: 404". Backslashes and CR/LF are escaped afterwards so the URL fits inside the
        ' single-quoted script literal, and HtmlEncode has already turned any quote into an
        ' entity.
        If e.HttpStatusCode > 0 And e.HttpStatusCode <> 200 Then
            e.Frame.ExecuteJavaScriptAsync(
                String.Format("document.body.innerHTML='<style>*{{font-family:sans-serif}}</style><div style=padding:10%><h2>This page isn&apos;t working</h2><h4>{0}</h4><h3>Error Code: {1}</h3></div>'",
                Net.WebUtility.HtmlEncode(e.Url).Replace("\", "\\").Replace(vbCr, "\r").Replace(vbLf, "\n"),
                e.HttpStatusCode),
                "about:blank")
        End If
    End Sub
    Private Sub Browser_FrameLoadStart(sender As Object, e As FrameLoadStartEventArgs) Handles Browser.FrameLoadStart
        ' Each time the main frame starts loading, its window.name is set to this control's Name.
        If e.Frame.IsMain Then
            e.Frame.ExecuteJavaScriptAsync(String.Format("name='{0}'", Name), "about:blank")
        End If
    End Sub
    Private Sub Browser_HandleCreated(sender As Object, e As EventArgs) Handles Browser.HandleCreated
        ' The handlers are assigned when the browser's control handle is created.
        Browser.RequestHandler = Instance.RequestHandler
        Browser.LifeSpanHandler = Instance.LifeSpanHandler
    End Sub
    Private Sub Browser_IsBrowserInitializedChanged(sender As Object, e As EventArgs) Handles Browser.IsBrowserInitializedChanged
        ' This completes a ShowDevTools call that arrived before the browser was initialized and
        ' asked to be deferred.
        If DeferDevTools And Browser.IsBrowserInitialized Then
            ShowDevTools()
        End If
    End Sub
    Friend ReadOnly Property CanExecuteScript As Boolean
        Get
            ' Script can run only when the main frame has a JavaScript context and DOMHost also
            ' reports the DOM as connected.
            If Browser.CanExecuteJavascriptInMainFrame Then Return DOMHost.IsDOMConnected Else Return False
        End Get
    End Property
    Public ReadOnly Property DevTools As DevToolsClient
        Get
            ' A Static local in an instance member is kept per instance, so the DevTools client is
            ' created on first access and then reused.
            Static Client = Browser.GetDevToolsClient
            Return Client
        End Get
    End Property
    Public ReadOnly Property document As CSDocument
        Get
            ' The main frame must already be registered through AddFrame, because _window is
            ' dereferenced here.
            Return window.document
        End Get
    End Property
    Public ReadOnly Property DocumentHTML As String
        Get
            ' Blocks the caller through Utilities.Await with a 5000 ms limit.
            Return Utilities.Await(Browser.GetSourceAsync, 5000)
        End Get
    End Property
    Public Function Evaluate(Method As String, ParamArray Args() As Object) As Object
        ' Returns only JavascriptResponse.Result; the response's success flag and message are
        ' dropped.
        Return Utilities.Await(EvaluateAsync(Method, Args), 5000).Result
    End Function
    Public Function Evaluate(Script As String) As Object
        Return Utilities.Await(EvaluateAsync(Script), 5000).Result
    End Function
    ''' <summary>
    ''' If starting the evaluation throws, the message goes to the console and Nothing is returned,
    ''' so callers of the async overloads must allow for a Nothing task.
    ''' </summary>
    Public Function EvaluateAsync(Method As String, ParamArray Args() As Object) As Task(Of JavascriptResponse)
        Try
            Return Browser.EvaluateScriptAsync(Method, Args)
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Return Nothing
        End Try
    End Function

    Public Function EvaluateAsync(Script As String) As Task(Of JavascriptResponse)
        Try
            Return Browser.EvaluateScriptAsync(Script)
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Fire-and-forget: no result comes back, and exceptions thrown while queuing are only logged
    ''' to the console.
    ''' </summary>
    Public Sub ExecuteAsync(Method As String, ParamArray Args() As Object)
        Try
            Browser.ExecuteScriptAsync(Method, Args)
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try
    End Sub
    Public Sub ExecuteAsync(Script As String)
        Try
            Browser.ExecuteScriptAsync(Script)
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try
    End Sub
    Public Sub ExecuteOnLoad(Script As String)
        Browser.ExecuteScriptAsyncWhenPageLoaded(Script, True)
    End Sub
    ''' <summary>
    ''' Despite its name, this is a depth-first search that returns any window whose FrameId equals
    ''' ParentId. For a tree 1 → 2 → 5 and the id 5, it checks 1, recurses into 2, then into 5 and
    ''' returns that window. It returns Nothing when no window matches.
    ''' </summary>
    Private Function GetParentFrame(Window As CSWindow, ParentId As Long) As CSWindow
        If Window.FrameId = ParentId Then Return Window
        For Each w In Window.frames
            Dim f As CSWindow = GetParentFrame(w, ParentId)
            If f IsNot Nothing Then Return f
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Entries before the current one are inserted at index 0, so the nearest entry comes first.
    ''' For entries A, B, C (current), D, the result is [B, A].
    ''' </summary>
    Friend ReadOnly Property HistoryBackEntries As List(Of NavigationEntry)
        Get
            Dim E As New List(Of NavigationEntry)
            For Each ne In Utilities.Await(BrowserHost.GetNavigationEntriesAsync(False), 5000)
                If ne.IsCurrent Then Exit For
                E.Insert(0, ne)
            Next
            Return E
        End Get
    End Property
    Friend ReadOnly Property HistoryForwardEntries As List(Of NavigationEntry)
        Get
            Dim E As New List(Of NavigationEntry)
            Dim Read As Boolean = False
            For Each ne In Utilities.Await(BrowserHost.GetNavigationEntriesAsync(False), 5000)
                ' Entries after the current one are collected in their original order; for A, B, C
                ' (current), D, E, the result is [D, E].
                If ne.IsCurrent Then Read = True Else If Read Then E.Add(ne)
            Next
            Return E
        End Get
    End Property
    Public Sub InitializeBrowser(Url As String)
        ' Settings and DOMHost are assigned before the browser is added to Controls. Adding it
        ' creates its handle and raises HandleCreated, and BrowserCreated then fires
        ' synchronously, before layout resumes.
        SuspendLayout()
        Browser = New ChromiumWebBrowser(Url)
        Browser.Dock = DockStyle.Fill
        Browser.BrowserSettings = Settings()
        DOMHost = New CSDOMHost(Me)
        Controls.Add(Browser)
        RaiseEvent BrowserCreated(Me)
        ResumeLayout()
    End Sub
    Public ReadOnly Property IsBrowserInitialized As Boolean
        Get
            Return Browser.IsBrowserInitialized
        End Get
    End Property
    ''' <summary>
    ''' Setting a name to Nothing unregisters the object and tells the page script to drop it. A
    ''' non-Nothing value is registered only if the name is not already bound, so assigning a second
    ''' object to a bound name is ignored. Nothing happens at all before the browser is initialized.
    ''' Registration passes True for async binding, so the object's methods return promises in the
    ''' page.
    ''' </summary>
    Default Public WriteOnly Property JavascriptObject(Name As String) As Object
        Set(value As Object)
            If Browser.IsBrowserInitialized Then
                If value Is Nothing Then
                    Browser.JavascriptObjectRepository.UnRegister(Name)
                    Browser.ExecuteScriptAsync(String.Format("DOM.RemoveObject('{0}')", Name))
                    Exit Property
                End If
                If Browser.JavascriptObjectRepository.IsBound(Name) = False Then
                    Browser.JavascriptObjectRepository.Register(Name, value, True)
                    Browser.ExecuteScriptAsync(String.Format("DOM.AddObject('{0}')", Name))
                End If
            End If
        End Set
    End Property
    Public Sub LoadHTML(Html As String)
        Dim Path As String = String.Format("{0}.html", IO.Path.Combine(IO.Path.GetTempPath, IO.Path.GetRandomFileName))
        IO.File.WriteAllText(Path, Html)
        Dim Url As String = New Uri(Path).ToString()
        If Browser Is Nothing Then
            InitializeBrowser(Url)
        Else
            Browser.Load(Url)
        End If
    End Sub
    Friend Sub LogEvent(Text As String)
        Try
            ' The line is formatted as the current time, the host of Url, then the text; any
            ' failure while writing is swallowed.
            Console.WriteLine(String.Format("{0} {1}: {2}", Now, Url.Host, Text))
        Catch
        End Try
    End Sub
    Public Sub Navigate(Url As String)
        If Browser Is Nothing Then
            InitializeBrowser(Url)
        Else
            Browser.Load(Url)
        End If
    End Sub
    Public Sub New()
        ' When hosted by the Visual Studio designer process, the control shows a caption instead
        ' of a browser, since the browser only exists after InitializeBrowser.
        If Process.GetCurrentProcess.ProcessName = "devenv" Then
            SuspendLayout()
            Dim Caption As Label = New Label
            Caption.Dock = DockStyle.Fill
            Caption.Text = "CEFView"
            Caption.Font = New System.Drawing.Font(Me.Font.Name, 16)
            Caption.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
            Me.Controls.Add(Caption)
            ResumeLayout()
        End If
    End Sub
    Public Sub Print()
        Browser.Print()
    End Sub
    Public Sub PrintToPDF(Path As String)
        ' Blocks the caller through Utilities.Await with a 5000 ms limit.
        Utilities.Await(Browser.PrintToPdfAsync(Path), 5000)
    End Sub
    Friend Sub RaiseBeforeNavigate(Request As IRequest, ByRef Cancel As Boolean)
        RaiseEvent BeforeNavigate(Me, Request.Url, Cancel)
    End Sub
    Friend Sub RaiseDocumentComplete(Args As Utilities.WindowLoadingArgs)
        ' Document events always carry the root window, whatever FrameId was reported.
        Args.Window = _window
        RaiseEvent DocumentComplete(Me, Args)
    End Sub
    Friend Sub RaiseDocumentLoading(FrameId As Long, Args As Utilities.WindowLoadingArgs)
        Args.Window = _window
        RaiseEvent DocumentLoading(Me, Args)
    End Sub
    ''' <summary>
    ''' This slot and wait handle are shared by FetchText and the "Fetch" case of RaiseDOMEvent, so
    ''' only one fetch can be outstanding at a time.
    ''' </summary>
    Private FetchRes As String
    Private FetchWait As New WaitEvent
    ''' <summary>
    ''' Events are ignored until the browser is initialized. Data is ByRef so that a "Message"
    ''' handler's Response can flow back to the caller. Names not listed in the cases are passed on
    ''' through the Friend DOMEvent.
    ''' </summary>
    Friend Sub RaiseDOMEvent(EventName As String, ByRef Data As Object)
        If Browser.IsBrowserInitialized Then
            LogEvent(EventName)
            Select Case EventName
                Case "ContentLoaded"
                    RaiseEvent DOMContentLoaded(Me)
                Case "Updated"
                    RaiseEvent DocumentUpdated(Me)
                    ' The monitor reset is sent only after DocumentUpdated handlers have run.
                    Browser.ExecuteScriptAsync("DOM.ResetMonitor()")
                Case "ObjectAdded"
                    RaiseEvent JavascriptObjectChange(Me, True, Data)
                Case "ObjectRemoved"
                    RaiseEvent JavascriptObjectChange(Me, False, Data)
                Case "Message"
                    Dim Args As New Utilities.JavascriptMessageArgs With {.Message = Data}
                    RaiseEvent JavascriptMessage(Me, Args)
                    Data = Args.Response
                Case "Fetch"
                    FetchRes = Data
                    ' Releases the FetchText call that is blocked on FetchWait.Wait.
                    FetchWait.Continue()
                Case Else
                    RaiseEvent DOMEvent(EventName)
            End Select
        End If
    End Sub
    Friend Sub RaiseFrameComplete(FrameId As Long, ParentId As Long, Args As Utilities.WindowLoadingArgs)
        ' The frame must already have been added under ParentId through AddFrame; otherwise the
        ' parent or dictionary lookup fails.
        Dim Parent As CSWindow = GetParentFrame(_window, ParentId)
        Args.Window = Parent._frames(FrameId)
        RaiseEvent FrameComplete(Me, Args)
    End Sub
    Friend Sub RaiseFrameLoading(FrameId As Long, ParentId As Long, Args As Utilities.WindowLoadingArgs)
        Dim Parent As CSWindow = GetParentFrame(_window, ParentId)
        Args.Window = Parent._frames(FrameId)
        RaiseEvent FrameLoading(Me, Args)
    End Sub
    Friend Sub RaiseResourceRequested(Request As IRequest, ByRef Cancel As Boolean)
        RaiseEvent ResourceRequested(Me, Request, Cancel)
    End Sub
    Private Function Settings() As BrowserSettings
        ' Only the four settings below are set explicitly, each mapped to Enabled or Disabled by
        ' State.
        Dim B As New BrowserSettings(False)
        B.ApplicationCache = State(CacheEnabled)
        B.UniversalAccessFromFileUrls = State(FileCrossOrigin)
        B.Javascript = State(ScriptEnabled)
        B.ImageLoading = State(ImagesEnabled)
        Return B
    End Function
    Private DeferDevTools As Boolean
    ''' <summary>
    ''' Called before initialization, this sets DeferDevTools so that IsBrowserInitializedChanged
    ''' opens DevTools later. Passing Defer False makes such an early call do nothing.
    ''' </summary>
    Public Sub ShowDevTools(Optional Defer As Boolean = True)
        If Browser.IsBrowserInitialized Then
            DeferDevTools = False
            Instance.LifeSpanHandler.ShowDevToolsAtLastLocation(Browser)
        Else
            If Defer Then DeferDevTools = True
        End If
    End Sub
    Public Sub StartMonitor()
        StartMonitor("body", 1000)
    End Sub
    Public Sub StartMonitor(Query As String)
        StartMonitor(Query, 1000)
    End Sub
    Public Sub StartMonitor(Query As String, TimeOut As Integer)
        ' The query is escaped with EscapeD for a double-quoted script string, and TimeOut is
        ' inserted as a bare number. The overloads default to "body" and 1000. Nothing is sent
        ' when the DOM is not connected.
        If DOMHost.IsDOMConnected Then Browser.ExecuteScriptAsync(String.Format("DOM.StartMonitor(""{0}"",{1})", Utilities.EscapeD(Query), TimeOut))
    End Sub
    Public Sub StartMonitor(TimeOut As Integer)
        StartMonitor("body", TimeOut)
    End Sub
    Private Function State(Enabled As Boolean) As CefState
        If Enabled Then Return CefState.Enabled Else Return CefState.Disabled
    End Function
    Public Sub StopMonitor()
        If DOMHost.IsDOMConnected Then Browser.ExecuteScriptAsync("DOM.StopMonitor()")
    End Sub
    Public ReadOnly Property window As CSWindow
        Get
            Return _window
        End Get
    End Property
    ''' <summary>
    ''' The result slot is cleared and the timeout set, then the page script is asked to fetch, and
    ''' the caller blocks until the "Fetch" DOM event calls Continue. It returns "" when the wait
    ''' times out or the DOM is not connected.
    ''' </summary>
    Public Function FetchText(Url As String, Optional Method As String = "GET", Optional Headers As String() = Nothing, Optional Post As String = "", Optional TimeOut As Integer = 5000) As String
        If DOMHost.IsDOMConnected Then
            FetchRes = ""
            FetchWait.TimeOut = TimeOut
            ExecuteAsync(String.Format("DOM.FetchText('{0}',{1})", Utilities.EscapeS(Url), Params(Method, Headers, Post)))
            If FetchWait.Wait() Then Return FetchRes Else Return ""
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Builds a script object literal. For headers {"Accept: text/plain"} and Post "a=1" with
    ''' method POST, the result is {headers:{'Accept': ' text/plain'},body: 'a=1',method: 'POST'}.
    ''' </summary>
    Private Function Params(Method As String, Headers As String(), Post As String) As String
        Dim x As String = "{"
        If Headers IsNot Nothing AndAlso Headers.Count <> 0 Then
            x = x & "headers:{"
            For Each p In Headers
                ' The split happens only at the first colon, so "Host: a:b" becomes 'Host': '
                ' a:b'. A header with no colon yields the same text as both key and value.
                Dim h As String() = p.Split(New Char() {":"c}, 2)
                x = x & String.Format("'{0}': '{1}',", Utilities.EscapeS(h.First), Utilities.EscapeS(h.Last))
            Next
            ' The trailing comma is trimmed before the headers object is closed, and a comma is
            ' added for the next member.
            x = String.Format("{0}}},", x.TrimEnd(","))
        End If
        ' The string comparison is true for any non-empty Post.
        If Post > "" Then x = x & String.Format("body: '{0}',", Utilities.EscapeS(Post))
        Return String.Format("{0}method: '{1}'}}", x, Method)
    End Function
End Class
