Imports System.IO

''' <summary>The browser view CEFView: its page events, find in page, downloads and pop-ups.</summary>
Public Class ViewTests
    <Fact>
    Public Sub LoadRaisesAddressTitleAndIcon()
        Using Server As New TestServer(
            Sub(C)
                If C.Request.Url.AbsolutePath = "/red.png" Then
                    ' A 16 by 16 red PNG served as the page's icon.
                    Using Red As New Bitmap(16, 16), Paint = Graphics.FromImage(Red), Stream As New MemoryStream
                        Paint.Clear(Color.Red)
                        Red.Save(Stream, Imaging.ImageFormat.Png)
                        C.Response.ContentType = "image/png"
                        C.Response.OutputStream.Write(Stream.ToArray, 0, Stream.Length)
                    End Using
                Else
                    TestServer.Reply(C, "<html><head><title>Hello</title><link rel='shortcut icon' href=/red.png></head><body>x</body></html>")
                End If
            End Sub)
            TestHost.Run(
                Sub()
                    Dim View = TestHost.NewView(Of CEFView)()
                    ' A first page is loaded before the handlers are attached, so the events seen
                    ' come from the server page.
                    TestHost.Load(View, "<p>blank</p>")
                    Dim Address = "", Title = "", Icons = 0
                    AddHandler View.AddressChanged, Sub(sender, A) Address = A
                    AddHandler View.TitleChanged, Sub(Browser, T) Title = T
                    AddHandler View.FaviconChanged, Sub(sender, e) Icons += 1
                    TestHost.Go(View, Server.Url)
                    ' Pixel 12,12 lies inside the 16 px icon, confirming the favicon is the
                    ' server's red one.
                    Assert.True(TestHost.WaitFor(Function() Title = "Hello" AndAlso CType(View.Favicon, Bitmap).GetPixel(12, 12).ToArgb = Color.Red.ToArgb))
                    Assert.True(Icons > 0)
                    Assert.Equal(Server.Url, Address)
                    Assert.Equal(Server.Url, View.Address)
                End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub FindShowsCountInBar()
        TestHost.Run(
            Sub()
                Dim View = TestHost.NewView(Of CEFView)()
                TestHost.Load(View, "<p>apple pie, apple tart, Apple cake</p>")
                ' The search bar is a child control of the view itself.
                Dim Bar = View.Controls.OfType(Of SearchBar).Single
                View.ShowSearch()
                Assert.True(Bar.Visible)
                Dim Count = Function(Text As String) TestHost.WaitFor(Function() Bar.Items("LblCount").Text = Text)
                ' A person clicks where the box is drawn, 200 px wide at the bar's left, and types.
                View.Focus()
                Cursor.Position = Bar.PointToScreen(New Point(Bar.Items("TxtFind").Bounds.X + 100, Bar.Height \ 2))
                TestHost.Pump(200)
                TestHost.LeftButton(True)
                TestHost.LeftButton(False)
                TestHost.Pump(200)
                TestHost.TypeKeys("apple")
                ' "apple" matches all three words regardless of case, so the count starts at 1/3.
                ' Passing True to Find leaves only "Apple", giving 1/1.
                Assert.True(Count("1/3"))
                View.FindNext()
                Assert.True(Count("2/3"))
                View.FindPrevious()
                Assert.True(Count("1/3"))
                View.Find("Apple", True)
                Assert.True(Count("1/1"))
                View.HideSearch()
                Assert.False(Bar.Visible)
            End Sub)
    End Sub

    <Fact>
    Public Sub DownloadCompletesInBar()
        ' Sent in chunks with no length, so the bar shows the progress of a download of unknown size.
        Dim Release As New Threading.ManualResetEventSlim
        ' Two writes of these 2048 bytes give the 4096 bytes checked at the end.
        Dim Bytes = Enumerable.Repeat(CByte(7), 2048).ToArray
        Using Server As New TestServer(
            Sub(C)
                C.Response.ContentType = "application/octet-stream"
                C.Response.AddHeader("Content-Disposition", "attachment; filename=data.bin")
                C.Response.SendChunked = True
                C.Response.OutputStream.Write(Bytes, 0, Bytes.Length)
                C.Response.OutputStream.Flush()
                ' The response pauses after the first chunk until Release, so the bar is checked
                ' mid-download.
                Release.Wait(20000)
                C.Response.OutputStream.Write(Bytes, 0, Bytes.Length)
            End Sub)
            TestHost.Run(
                Sub()
                    Dim View = TestHost.NewView(Of CEFView)()
                    TestHost.Load(View, "<p>downloads</p>")
                    Dim Bar = View.Controls.OfType(Of DownloadBar).Single
                    Dim Done = "", Ui = Threading.Thread.CurrentThread, OnUi = False
                    ' OnUi records whether DownloadStarting was raised on the test's UI thread.
                    AddHandler Bar.DownloadStarting, Sub(Item As CefSharp.DownloadItem, ByRef Cancel As Boolean) OnUi = Threading.Thread.CurrentThread Is Ui
                    AddHandler Bar.DownloadProgress, Sub(Item As CefSharp.DownloadItem, ByRef Cancel As Boolean) If Item.IsComplete Then Done = Item.FullPath
                    Dim Shown = Function(Text As String) TestHost.WaitFor(Function() Bar.Items.OfType(Of DownloadBtn).Any(Function(B) B.Text.Contains(Text)), 30000)
                    View.Navigate(Server.Url & "data.bin")
                    Assert.True(Shown(" Mb - "))
                    Assert.True(Bar.Visible And OnUi)
                    Dim Btn = Bar.Items.OfType(Of DownloadBtn).Single
                    Assert.True(Btn.Height >= 36 And Btn.Bounds.Bottom < Bar.Height, $"{Btn.Bounds} on a bar {Bar.Height} px tall") ' its 32 px image and padding
                    Release.Set()
                    ' Release lets the second chunk go, after which the button shows completion
                    ' and the progress handler reports the full path.
                    Assert.True(Shown("Mb - Complete") And TestHost.WaitFor(Function() Done > ""))
                    Assert.NotNull(Btn.Image) ' the list's last image, at 100 percent
                    Assert.Equal(4096, File.ReadAllBytes(Done).Length)
                    Bar.BtnClose.PerformClick() ' takes the completed download off the bar
                    Assert.False(Bar.Visible Or Bar.Items.OfType(Of DownloadBtn).Any)
                    File.Delete(Done)
                End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub DownloadCancelledFromMenu()
        ' Sent slowly, a chunk at a time, until the browser drops the request.
        Dim Bytes = Enumerable.Repeat(CByte(7), 2048).ToArray
        Using Server As New TestServer(
            Sub(C)
                C.Response.ContentType = "application/octet-stream"
                C.Response.AddHeader("Content-Disposition", "attachment; filename=slow.bin")
                C.Response.SendChunked = True
                Try
                    ' Up to 100 chunks 200 ms apart. Once the browser drops the request a write
                    ' throws, and the empty Catch ends the handler.
                    For I = 1 To 100
                        C.Response.OutputStream.Write(Bytes, 0, Bytes.Length)
                        C.Response.OutputStream.Flush()
                        Threading.Thread.Sleep(200)
                    Next
                Catch
                End Try
            End Sub)
            TestHost.Run(
                Sub()
                    Dim View = TestHost.NewView(Of CEFView)()
                    TestHost.Load(View, "<p>downloads</p>")
                    Dim Bar = View.Controls.OfType(Of DownloadBar).Single
                    Dim Item As CefSharp.DownloadItem = Nothing
                    ' Keeps the latest item reported, so the cancelled state can be checked later.
                    AddHandler Bar.DownloadProgress, Sub(I As CefSharp.DownloadItem, ByRef Cancel As Boolean) Item = I
                    View.Navigate(Server.Url & "slow.bin")
                    Assert.True(TestHost.WaitFor(Function() Bar.Items.OfType(Of DownloadBtn).Any(Function(B) B.Text.Contains(" Mb - ")), 30000))
                    Bar.Items.OfType(Of DownloadBtn).Single.DropDownItems("MenCancel").PerformClick()
                    Assert.True(TestHost.WaitFor(Function() Item.IsCancelled, 30000))
                    ' After the cancel the button, the list entry and the partial file must all be
                    ' gone.
                    TestHost.Pump(500)
                    Assert.False(Bar.Items.OfType(Of DownloadBtn).Any)
                    Assert.False(Instance.DownloadList.ContainsKey(Item.Id))
                    Assert.False(File.Exists(Item.FullPath))
                End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub PopupGoesToNewWindowRequested()
        TestHost.Run(
            Sub()
                Dim View = TestHost.NewView(Of CEFView)()
                TestHost.Load(View, "<p>opener</p>")
                Dim Url = "", Target = ""
                Dim Popup As CEFView = Nothing
                ' The handler supplies the popup's view through ByRef NewBrowser, and records the
                ' address and target it was given.
                AddHandler View.NewWindowRequested,
                    Sub(U As String, T As String, ByRef NewBrowser As CEFView, ByRef Cancel As Boolean)
                        Url = U : Target = T
                        Popup = TestHost.NewView(Of CEFView)()
                        NewBrowser = Popup
                    End Sub
                ' The opener's own address plus "#second", opened in a window named "second".
                Dim Page = View.Url.AbsoluteUri & "#second"
                View.ExecuteAsync($"window.open('{Page}','second')")
                Assert.True(TestHost.WaitFor(Function() Target = "second"))
                Assert.Equal(Page, Url)
                Assert.True(TestHost.WaitFor(Function() Popup.Address = Page, 30000))
            End Sub)
    End Sub
End Class
