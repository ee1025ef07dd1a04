Imports System.IO
Imports CefSharp

''' <summary>The core of the browser view: page load, script, bound objects and messages, fetch,
''' navigation control, PDF, the monitor, and the rules of WaitTask, Locals and Utilities.</summary>
Public Class CoreTests
    ''' <summary>Called from the page as a bound object.</summary>
    Public Class Calc
        ''' <summary>
        ''' The page calls this as calc.add, so the binding must expose the member with a lower-case
        ''' first letter.
        ''' </summary>
        Public Function Add(A As Integer, B As Integer) As Integer
            Return A + B
        End Function
    End Class

    <Fact>
    Public Sub PageLoadsWithEventsAddressAndSource()
        TestHost.Run(
            Sub()
                Dim View = TestHost.NewView(Of DOMBase)()
                Dim Events As New List(Of String)
                ' Handlers only record event names. The order and number of calls are not checked.
                AddHandler View.DocumentLoading, Sub(S, E) Events.Add("Loading")
                AddHandler View.DOMContentLoaded, Sub(S) Events.Add("ContentLoaded")
                AddHandler View.DocumentComplete, Sub(S, E) Events.Add("Complete")
                TestHost.Load(View, "<title>T</title><p id=p>core page</p>")
                ' DOMContentLoaded may still arrive after Load returns, so it is polled for first.
                Assert.True(TestHost.WaitFor(Function() Events.Contains("ContentLoaded")))
                ' Distinct plus alphabetical ordering checks that each of the three events fired
                ' at least once, whatever their order or repeat count.
                Assert.Equal({"Complete", "ContentLoaded", "Loading"}, Events.Distinct.OrderBy(Function(X) X))
                ' Load serves the HTML from a local .html file, so the address has the file
                ' scheme.
                Assert.Equal("file", View.Url.Scheme)
                Assert.EndsWith(".html", View.Url.AbsolutePath)
                Assert.Contains("core page</p>", View.DocumentHTML)
            End Sub)
    End Sub

    <Fact>
    Public Sub ScriptRunsEveryWay()
        TestHost.Run(
            Sub()
                Dim View = TestHost.NewView(Of DOMBase)()
                TestHost.Load(View, "<p>script</p>")
                Assert.Equal(3, View.Evaluate("1+2"))
                ' With arguments, Evaluate calls the named function, here Math.max(4, 9), and
                ' returns its result.
                Assert.Equal(9, View.Evaluate("Math.max", 4, 9))
                Assert.Equal("ab", Utilities.Await(View.EvaluateAsync("'a'+'b'")).Result)
                ' ExecuteAsync does not wait for the script, so each effect is polled for with
                ' WaitFor.
                View.ExecuteAsync("document.title='exec'")
                Assert.True(TestHost.WaitFor(Function() "exec".Equals(View.Evaluate("document.title"))))
                View.ExecuteAsync("window.setTitle=function(t){document.title=t}")
                ' Calls the global setTitle("args"). This relies on the script before it, which
                ' defines setTitle, having run first.
                View.ExecuteAsync("setTitle", "args")
                Assert.True(TestHost.WaitFor(Function() "args".Equals(View.Evaluate("document.title"))))
                View.ExecuteOnLoad("document.body.dataset.on='1'")
                Assert.True(TestHost.WaitFor(Function() "1".Equals(View.Evaluate("document.body.dataset.on"))))
                ' A script from the library's own resources: the frame script stores this window in DOM.Ref.
                Dim Data As New JSResourceHelper.ResourceData With {
                    .ScriptPath = "scripts/DOM_Frame.js", .BaseFolder = Path.GetTempPath,
                    .Manager = New Resources.ResourceManager("CSBrowser.Resources", GetType(DOMBase).Assembly)}
                ' EvaluateJS reads the script from the assembly's resources and runs it in the
                ' page, returning True here.
                Assert.Equal(True, JSResourceHelper.EvaluateJS(View, Data))
                ' === makes the check pass only if the stored entry is the very same window
                ' object.
                Assert.Equal(True, View.Evaluate("DOM.Ref['win_{id}']===window"))
            End Sub)
    End Sub

    <Fact>
    Public Sub BoundObjectAndPageMessageAnswer()
        TestHost.Run(
            Sub()
                Dim View = TestHost.NewView(Of DOMBase)()
                TestHost.Load(View, "<p>bound</p>")
                Dim Changes As New List(Of String)
                ' The handler receives whether the object was bound (True) or removed (False)
                ' along with its name, giving entries such as "True calc".
                AddHandler View.JavascriptObjectChange, Sub(S, Bound, Name) Changes.Add($"{Bound} {Name}")
                ' Response is set through the ByRef argument and becomes the value that the page's
                ' sendMessage promise resolves with.
                AddHandler View.JavascriptMessage, Sub(S, ByRef E) E.Response = "pong:" & E.Message.ToString
                ' Assigning through the default property binds the object under that name.
                ' Assigning Nothing, further down, removes it, and typeof then reads "undefined".
                View("calc") = New Calc
                Assert.True(TestHost.WaitFor(Function() Changes.Contains("True calc")))
                View.ExecuteAsync("calc.add(2,3).then(function(r){window.sum=r})")
                View.ExecuteAsync("DOMHost.sendMessage('ping').then(function(r){window.reply=r})")
                ' Both calls answer through promises, so the test polls until window.sum is 5 and
                ' window.reply is "pong:ping".
                Assert.True(TestHost.WaitFor(Function() 5.Equals(View.Evaluate("window.sum")) And "pong:ping".Equals(View.Evaluate("window.reply"))))
                View("calc") = Nothing
                Assert.True(TestHost.WaitFor(Function() Changes.Contains("False calc")))
                Assert.Equal("undefined", View.Evaluate("typeof calc"))
            End Sub)
    End Sub

    <Fact>
    Public Sub FetchTextSendsMethodHeadersAndBody()
        Using Server As New TestServer(
            Sub(C)
                If C.Request.Url.AbsolutePath = "/data" Then
                    ' The server echoes back the method, the X-Key header and the request body,
                    ' separated by spaces.
                    Dim Body = New StreamReader(C.Request.InputStream).ReadToEnd
                    TestServer.Reply(C, $"{C.Request.HttpMethod} {C.Request.Headers("X-Key")} {Body}", "text/plain")
                Else
                    TestServer.Reply(C, "<p>fetch</p>")
                End If
            End Sub)
            TestHost.Run(
                Sub()
                    Dim View = TestHost.NewView(Of DOMBase)()
                    TestHost.Go(View, Server.Url)
                    ' With no header or body, the echo is "GET" followed by two spaces around an
                    ' empty header and an empty body, giving "GET  ".
                    Assert.Equal("GET  ", View.FetchText(Server.Url & "data"))
                    ' The header "X-Key:abc:1" is split only at its first colon, so the value
                    ' arrives as "abc:1". The apostrophe in the body checks that quoting survives
                    ' the trip through script.
                    Assert.Equal("POST abc:1 it's", View.FetchText(Server.Url & "data", "POST", {"X-Key:abc:1"}, "it's"))
                End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub BeforeNavigateAndResourceRequestedCancel()
        ' A concurrent bag is used because the server handler adds paths from threads other than
        ' the test's.
        Dim Asked As New Concurrent.ConcurrentBag(Of String)
        Using Server As New TestServer(
            Sub(C)
                Asked.Add(C.Request.Url.AbsolutePath)
                ' Every path returns the same page with two images, so each image request shows up
                ' as a recorded path.
                TestServer.Reply(C, "<img src=/blocked.png><img src=/open.png>")
            End Sub)
            TestHost.Run(
                Sub()
                    Dim View = TestHost.NewView(Of DOMBase)()
                    ' Setting Cancel through ByRef stops the request before it reaches the server.
                    AddHandler View.ResourceRequested, Sub(S, Request, ByRef Cancel) Cancel = Request.Url.EndsWith("/blocked.png")
                    AddHandler View.BeforeNavigate, Sub(S, Url, ByRef Cancel) Cancel = Url.EndsWith("/stay")
                    TestHost.Go(View, Server.Url)
                    ' Waiting for /open.png shows that the page's images were requested, so
                    ' /blocked.png has had its chance to be asked for.
                    Assert.True(TestHost.WaitFor(Function() Asked.Contains("/open.png")))
                    View.Navigate(Server.Url & "stay")
                    ' Pumping gives a cancelled navigation time to show up, had it not been
                    ' cancelled. The address stays the same and /stay never reaches the server.
                    TestHost.Pump(1500)
                    Assert.Equal(Server.Url, View.Url.ToString)
                    Assert.DoesNotContain("/blocked.png", Asked)
                    Assert.DoesNotContain("/stay", Asked)
                End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub HttpErrorShowsErrorPageAndPdfIsWritten()
        Using Server As New TestServer(
            Sub(C)
                ' The server sends its own body with the 404, but the test expects the browser's
                ' error page instead, showing the code and the address.
                C.Response.StatusCode = 404
                TestServer.Reply(C, "<p>server text</p>")
            End Sub)
            TestHost.Run(
                Sub()
                    Dim View = TestHost.NewView(Of DOMBase)()
                    TestHost.Go(View, Server.Url & "missing")
                    Dim Body = Function() CStr(View.Evaluate("document.body.innerText"))
                    Assert.True(TestHost.WaitFor(Function() Body().Contains("This page isn't working")))
                    Assert.Contains("Error Code: 404", Body())
                    Assert.Contains(Server.Url & "missing", Body())
                    ' A new GUID keeps the file name unique. Finally removes the file even when an
                    ' assertion fails.
                    Dim Pdf = Path.Combine(Path.GetTempPath, $"core{Guid.NewGuid}.pdf")
                    Try
                        View.PrintToPDF(Pdf)
                        ' A PDF file begins with the "%PDF" header.
                        Assert.StartsWith("%PDF", File.ReadAllText(Pdf))
                    Finally
                        File.Delete(Pdf)
                    End Try
                End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub MonitorReportsSettledChangesOnce()
        TestHost.Run(
            Sub()
                Dim View = TestHost.NewView(Of DOMBase)()
                TestHost.Load(View, "<div id=watch></div><div id=other></div>")
                Dim Updates = 0
                AddHandler View.DocumentUpdated, Sub(S) Updates += 1
                ' Only changes inside #watch are meant to count. The change to #other is followed
                ' by a quiet pump and must give no update.
                View.StartMonitor("#watch", 300)
                View.ExecuteAsync("other.textContent='not watched'")
                TestHost.Pump(800)
                Assert.Equal(0, Updates)
                ' Three quick changes settle into one report.
                View.ExecuteAsync("var n=0,t=setInterval(function(){watch.append('x');if(++n==3)clearInterval(t)},50)")
                Assert.True(TestHost.WaitFor(Function() Updates = 1))
                ' The extra pump confirms that the settled changes are not reported a second time.
                TestHost.Pump(800)
                Assert.Equal(1, Updates)
                ' After a report the monitor watches again, until it is stopped.
                View.ExecuteAsync("watch.setAttribute('class','y')")
                Assert.True(TestHost.WaitFor(Function() Updates = 2))
                View.StopMonitor()
                ' After StopMonitor, this change must no longer raise DocumentUpdated.
                View.ExecuteAsync("watch.append('z')")
                TestHost.Pump(800)
                Assert.Equal(2, Updates)
            End Sub)
    End Sub

    <Fact>
    Public Sub WaitTaskGivesScriptResultsAsText()
        ' Wait turns a script reply into text. True gives "True" and 2.5 gives its culture's
        ' ToString. A null result, a failed reply, a null task and a task that never finishes (cut
        ' off after the 200 ms TimeOut) all give "".
        Dim Waiter As New WaitTask(Nothing) With {.TimeOut = 200}
        Dim Reply = Function(Success As Boolean, Result As Object) Task.FromResult(New JavascriptResponse With {.Success = Success, .Result = Result})
        Assert.Equal("True", Waiter.Wait(Reply(True, True)))
        Assert.Equal(2.5.ToString, Waiter.Wait(Reply(True, 2.5)))
        Assert.Equal("", Waiter.Wait(Reply(True, Nothing)))
        Assert.Equal("", Waiter.Wait(Reply(False, "error text")))
        Assert.Equal("", Waiter.Wait(CType(Nothing, Task(Of JavascriptResponse))))
        Assert.Equal("", Waiter.Wait(New TaskCompletionSource(Of JavascriptResponse)().Task))
        ' For a plain Task(Of Integer) that faults, Wait returns the type's default, 0.
        Assert.Equal(0, Waiter.Wait(Task.FromException(Of Integer)(New Exception)))
        Dim Signal As New WaitEvent With {.TimeOut = 100}
        ' No Continue has been called, so the 100 ms wait times out and returns False.
        Assert.False(Signal.Wait())
        ' Continue may run before or after Wait starts. The test expects True either way, with
        ' TimeOut raised so the wait is not cut short.
        Task.Run(Sub() Signal.Continue())
        Signal.TimeOut = 5000
        Assert.True(Signal.Wait())
    End Sub

    <Fact>
    Public Sub UtilitiesRules()
        Assert.Equal("example.com", Locals.Domain("https://www.Example.com/login"))
        Assert.Equal("sub.example.com", Locals.Domain("http://sub.example.com:8080/"))
        Assert.Equal("", Locals.Domain("not an address"))
        Assert.Equal("A" & vbLf & "B" & vbTab & "say ""hi""\", Utilities.UnEscape("""\u0041\nB\tsay \""hi\""\\"""))
        Dim Data As New Dictionary(Of String, Object)
        ' A dotted path creates the nested dictionary "a". Setting "a.b" again overwrites 1 with 3
        ' and leaves "c" as it is, giving {"a":{"b":3,"c":2}}.
        Utilities.SetValue(Data, "a.b", 1)
        Utilities.SetValue(Data, "a.c", 2)
        Utilities.SetValue(Data, "a.b", 3)
        Assert.Equal("{""a"":{""b"":3,""c"":2}}", Utilities.ToJson(Data))
        Assert.Equal(3, Utilities.FromJson("{""a"":{""b"":3}}")("a")("b"))
        ' Malformed JSON gives Nothing rather than an exception.
        Assert.Null(Utilities.FromJson("{broken"))
        ' A Long is read as milliseconds, so 1000 is one second after the epoch. A Double is read
        ' as seconds, so 1000.0 is 16 minutes 40 seconds.
        Assert.Equal(New DateTime(1970, 1, 1, 0, 0, 1), Utilities.FromUnix(1000L))
        Assert.Equal(New DateTime(1970, 1, 1, 0, 16, 40), Utilities.FromUnix(1000.0))
        ' ToUTC reverses FromUnix for seconds: 90.0 goes in and 90.0 comes back.
        Assert.Equal(90.0, Utilities.ToUTC(Utilities.FromUnix(90.0)))
        Assert.True(Utilities.IsClass("{a:1}"))
        ' IsClass holds only when the text starts with "{", so a leading space makes it False.
        Assert.False(Utilities.IsClass(" {a:1}"))
    End Sub
End Class
