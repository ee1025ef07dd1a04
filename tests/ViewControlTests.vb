Imports System.IO

''' <summary>The browser view's controls: stopping a load, printing, and DevTools at their last place.</summary>
Public Class ViewControlTests
    <Fact>
    Public Sub StopEndsSlowLoad()
        ' Release holds the slow response open, so the load is still running when Stop is called.
        Dim Release As New Threading.ManualResetEventSlim
        Using Server As New TestServer(
            Sub(C)
                If C.Request.Url.AbsolutePath = "/slow" Then Release.Wait(5000)
                TestServer.Reply(C, "<p>page</p>")
            End Sub)
            TestHost.Run(
                Sub()
                    Dim View = TestHost.NewView(Of DOMBase)()
                    TestHost.Go(View, Server.Url)
                    ' Navigate, not Go, because Go would wait for a load that is held open.
                    View.Navigate(Server.Url & "slow")
                    Assert.True(TestHost.WaitFor(Function() View.IsLoading, 3000))
                    View.Stop()
                    Assert.True(TestHost.WaitFor(Function() Not View.IsLoading, 2000))
                    ' After Stop the view stays on the first page's address.
                    Assert.Equal(Server.Url, View.Url.ToString)
                End Sub)
            ' Frees a handler still waiting on the slow response before the server is disposed.
            Release.Set()
        End Using
    End Sub

    <Fact>
    Public Sub PrintWritesPdf()
        ' PDFs are matched by name in the temp folder. Before lets the test find, and later
        ' delete, only files this print made.
        Dim Pdfs = Function() Directory.GetFiles(Path.GetTempPath, "csbrowser-print-*.pdf")
        Dim Before = Pdfs()
        TestHost.Run(
            Sub()
                Dim View = TestHost.NewView(Of DOMBase)()
                TestHost.Load(View, "<p>printed</p>")
                View.Print()
                Assert.True(TestHost.WaitFor(Function() Pdfs().Except(Before).Any(Function(F) New FileInfo(F).Length > 0)))
            End Sub)
        For Each Pdf In Pdfs().Except(Before)
            File.Delete(Pdf)
        Next
    End Sub

    <Fact>
    Public Sub DevToolsAreDeferredAndOpenAtStoredPlace()
        ' The position is stored before the view exists, then expected on the DevTools process's
        ' command line as 123,45.
        Utilities.Registry("DevTools", "X") = "123"
        Utilities.Registry("DevTools", "Y") = "45"
        Assert.Equal("123", Utilities.Registry("DevTools", "X"))
        ' Reads every /proc entry's command line with NUL separators turned into spaces. Entries
        ' that cannot be read count as empty.
        Dim DevTools = Function() Directory.GetDirectories("/proc").Select(
            Function(D)
                Try
                    Return File.ReadAllText(D & "/cmdline").Replace(ChrW(0), " ")
                Catch
                    Return ""
                End Try
            End Function).Any(Function(C) C.Contains("--app=") And C.Contains("/devtools/inspector.html") And C.Contains("--window-position=123,45"))
        TestHost.Run(
            Sub()
                Dim View = TestHost.NewView(Of DOMBase)()
                View.Navigate("about:blank")
                ' DevTools are requested before the browser is initialized, so the open must be
                ' deferred and still happen.
                Assert.False(View.IsBrowserInitialized)
                View.ShowDevTools()
                Assert.True(TestHost.WaitFor(DevTools))
                View.Browser.GetBrowserHost().CloseDevTools()
                Assert.True(TestHost.WaitFor(Function() Not DevTools()))
            End Sub)
    End Sub
End Class
