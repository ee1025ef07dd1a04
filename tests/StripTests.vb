Imports System.Reflection

''' <summary>
''' The tab strip and the navigation strip in a window made as a program makes it: the strips over a panel that takes a
''' new CEFView for each tab the strip asks for.
''' </summary>
Public Class StripTests
    ''' <summary>Makes the window with Count blank tabs, the last one active.</summary>
    Private Shared Function NewHost(Optional Count As Integer = 0) As CSTabStrip
        ' The form is shown here, before the loop makes any tab, so each tab's browser is created
        ' inside a visible window. The 1000 by 700 size leaves room for the drag test to point at
        ' tab bounds.
        Dim Host As New Form With {.Width = 1000, .Height = 700}
        Dim Views As New Panel With {.Dock = DockStyle.Fill}
        Dim Tabs As New CSTabStrip With {.Dock = DockStyle.Top}
        ' WinForms docks controls from the end of the collection backwards, so Tabs, added last,
        ' takes the top edge. The nav strip sits below it, and Views, added first, fills the rest.
        Host.Controls.AddRange({Views, New CSNavStrip With {.Dock = DockStyle.Top}, Tabs})
        ' The ByRef View is how the handler hands the strip the view for a tab. Every call makes a
        ' new view and places it in the one shared panel, not in the strip.
        AddHandler Tabs.BrowserRequested, Sub(Tab As CSTabButton, ByRef View As CEFView)
                                              View = New CEFView With {.Dock = DockStyle.Fill}
                                              Views.Controls.Add(View)
                                          End Sub
        Host.Show()
        ' With Count 0 no tab is made, so tests that call CreateTab themselves start from an empty
        ' strip.
        For I = 1 To Count
            Tabs.CreateTab(True, Nothing)
        Next
        Return Tabs
    End Function

    ''' <summary>
    ''' NewHost puts both strips directly on the same form, so the nav strip is found among the tab
    ''' strip's siblings. First throws if there is none.
    ''' </summary>
    Private Shared Function Nav(Tabs As CSTabStrip) As CSNavStrip
        Return Tabs.Parent.Controls.OfType(Of CSNavStrip).First
    End Function

    ''' <summary>
    ''' The address box is a ToolStrip item on the nav strip. Its Control holds the real TextBox
    ''' that Press and Enter drive.
    ''' </summary>
    Private Shared Function Box(Tabs As CSTabStrip) As UrlTextbox
        Return Nav(Tabs).Items.OfType(Of UrlTextbox).First
    End Function

    ''' <summary>Presses Key in the address box.</summary>
    Private Shared Sub Press(Tabs As CSTabStrip, Key As Keys)
        ' OnKeyDown is protected, so it is called through reflection. This raises KeyDown on the
        ' TextBox with no focus and no real keyboard.
        Dim Txt = Box(Tabs).Control.Controls.OfType(Of TextBox).First
        GetType(TextBox).GetMethod("OnKeyDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Txt, {New KeyEventArgs(Key)})
    End Sub

    ''' <summary>Types Text into the address box and presses Enter.</summary>
    Private Shared Sub Enter(Tabs As CSTabStrip, Text As String)
        ' Setting Text fires no key events. Only the Enter pressed next goes through the key
        ' handling.
        Box(Tabs).Control.Controls.OfType(Of TextBox).First.Text = Text
        Press(Tabs, Keys.Enter)
    End Sub

    ''' <summary>
    ''' Titles each page with its path without slashes, so a request for "/a" gets the title "Page
    ''' a". Tab texts and history items are compared against this.
    ''' </summary>
    Private Shared Function Titled(Context As HttpListenerContext) As String
        Return $"<title>Page {Context.Request.Url.PathAndQuery.Trim("/"c)}</title>"
    End Function

    <Fact>
    Public Sub TabsAreAddedActivatedTitledAndClosed()
        TestHost.Run(
            Sub()
                Using Server As New TestServer(Sub(C) TestServer.Reply(C, Titled(C)))
                    Dim Tabs = NewHost()
                    ' Both tabs are created active, so B, made second, ends up active. Titles
                    ' arrive later from the pages, hence the wait.
                    Tabs.CreateTab(Server.Url & "a", True)
                    Tabs.CreateTab(Server.Url & "b", True)
                    Dim A = Tabs.TabItems(0), B = Tabs.TabItems(1)
                    Assert.True(TestHost.WaitFor(Function() A.Text = "Page a" And B.Text = "Page b"), $"{A.Text}, {B.Text}")
                    Assert.Same(B, Tabs.ActiveTab)
                    A.Active = True
                    Assert.Same(A, Tabs.ActiveTab)
                    Assert.False(B.Active)
                    ' Setting Active on a tab that is already active must keep it active rather
                    ' than toggle it off.
                    A.Active = True ' again, as its view's focus does
                    Assert.True(A.Active)
                    ' The address box follows the active tab, so after A is activated it shows A's
                    ' address.
                    Assert.Equal(Server.Url & "a", Box(Tabs).Text)
                    ' Closing the active A leaves B as the only tab, makes it active and disposes
                    ' A's view.
                    Tabs.CloseTab(A)
                    Assert.Same(B, Tabs.ActiveTab)
                    Assert.Same(B, Tabs.TabItems.Single)
                    Assert.True(A.Browser.IsDisposed)
                    Assert.Equal(Server.Url & "b", Box(Tabs).Text)
                    Tabs.CloseTab(B)
                    ' With no tabs left there is no active tab, and the box is cleared to an empty
                    ' string.
                    Assert.Null(Tabs.ActiveTab)
                    Assert.Equal("", Box(Tabs).Text)
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub ClosingTheActiveRightmostTabActivatesItsLeftNeighbour()
        TestHost.Run(
            Sub()
                Dim Tabs = NewHost(3)
                ' ToList copies the tabs, so Order's indices keep pointing at the same tabs after
                ' one is removed.
                Dim Order = Tabs.TabItems.ToList
                Order(2).Browser.Focus() ' as a click into its page does
                Tabs.CloseTab(Order(2))
                ' Gives queued messages time to run before the strip's choice of the next active
                ' tab is checked.
                TestHost.Pump(200)
                Assert.Same(Order(1), Tabs.ActiveTab)
            End Sub)
    End Sub

    <Fact>
    Public Sub ColoursAndNavigationAfterTabsAreClosed()
        TestHost.Run(
            Sub()
                Using Server As New TestServer(Sub(C) TestServer.Reply(C, Titled(C)))
                    Dim Tabs = NewHost(3)
                    ' Two tabs remain after the first is closed. The colour is then checked only
                    ' on inactive tabs; the active one is left out.
                    Tabs.CloseTab(Tabs.TabItems(0))
                    Tabs.TabBackColor = Color.Red
                    Assert.All(Tabs.TabItems.Where(Function(T) Not T.Active), Sub(T) Assert.Equal(Color.Red, T.Control.BackColor))
                    ' After CloseAllTabs no tab exists, so entering an address must create a tab,
                    ' make it the only and active one, and load the address there.
                    Tabs.CloseAllTabs()
                    Enter(Tabs, Server.Url & "a")
                    Assert.Same(Tabs.TabItems.Single, Tabs.ActiveTab)
                    Assert.True(TestHost.WaitFor(Function() Box(Tabs).Text = Server.Url & "a"), Box(Tabs).Text)
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub PopupOpensInNewActiveTab()
        TestHost.Run(
            Sub()
                Using Server As New TestServer(Sub(C) TestServer.Reply(C, Titled(C)))
                    Dim Tabs = NewHost()
                    Dim View As CEFView = Nothing
                    ' The ByRef argument returns the new tab's view, so the test can load a page
                    ' into it directly.
                    Tabs.CreateTab(True, View)
                    TestHost.Go(View, Server.Url & "a")
                    ' The wait checks both that the popup became a second tab and that this tab
                    ' loaded page b.
                    View.ExecuteAsync($"window.open('{Server.Url}b')")
                    Assert.True(TestHost.WaitFor(Function() Tabs.TabItems.Count = 2 AndAlso Tabs.TabItems(1).Text = "Page b"))
                    Assert.Same(Tabs.TabItems(1), Tabs.ActiveTab)
                    Assert.Equal(Server.Url & "b", Tabs.ActiveTab.Browser.Address)
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub AddressBoxNavigatesActiveViewAndShowsItsAddress()
        TestHost.Run(
            Sub()
                Using Server As New TestServer(Sub(C) TestServer.Reply(C, Titled(C)))
                    Dim Tabs = NewHost()
                    Dim View As CEFView = Nothing
                    Tabs.CreateTab(True, View)
                    TestHost.Go(View, Server.Url & "a")
                    Assert.Equal(Server.Url & "a", Box(Tabs).Text)
                    ' An address without its scheme, then words, which go to the search address.
                    Enter(Tabs, Server.Url.Substring(7) & "b")
                    Assert.True(TestHost.WaitFor(Function() View.Address = Server.Url & "b" And Box(Tabs).Text = View.Address), Box(Tabs).Text)
                    ' The typed words fill {0} escaped, so "two words" becomes "two%20words".
                    Nav(Tabs).SearchUrl = Server.Url & "find?q={0}"
                    Enter(Tabs, "two words")
                    Assert.True(TestHost.WaitFor(Function() View.Address = Server.Url & "find?q=two%20words"), View.Address)
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub BackAndForwardFollowHistory()
        TestHost.Run(
            Sub()
                Using Server As New TestServer(Sub(C) TestServer.Reply(C, Titled(C)))
                    Dim Tabs = NewHost()
                    Dim View As CEFView = Nothing
                    Tabs.CreateTab(True, View)
                    ' Go waits for each load, so history holds a, b, c, with c current.
                    For Each Page In {"a", "b", "c"}
                        TestHost.Go(View, Server.Url & Page)
                    Next
                    ' The nav strip's first split button is Back and its last is Forward.
                    Dim Back = Nav(Tabs).Items.OfType(Of ToolStripSplitButton).First, Forward = Nav(Tabs).Items.OfType(Of ToolStripSplitButton).Last
                    Back.ShowDropDown()
                    ' Back's list shows earlier pages by title, nearest first. Clicking item 1,
                    ' "Page a", jumps two steps back.
                    Assert.Equal({"Page b", "Page a"}, Back.DropDownItems.Cast(Of ToolStripItem).Select(Function(I) I.Text))
                    Back.DropDownItems(1).PerformClick()
                    Assert.True(TestHost.WaitFor(Function() Box(Tabs).Text = Server.Url & "a"), Box(Tabs).Text)
                    ' From a, Forward goes one step to b, which leaves only c ahead, so Forward's
                    ' list has that one item.
                    Forward.PerformButtonClick()
                    Assert.True(TestHost.WaitFor(Function() Box(Tabs).Text = Server.Url & "b"), Box(Tabs).Text)
                    Forward.ShowDropDown()
                    Assert.Equal({"Page c"}, Forward.DropDownItems.Cast(Of ToolStripItem).Select(Function(I) I.Text))
                    Forward.DropDownItems(0).PerformClick()
                    Assert.True(TestHost.WaitFor(Function() View.Address = Server.Url & "c"), View.Address)
                    ' The plain button click moves one step, from c back to b.
                    Back.PerformButtonClick()
                    Assert.True(TestHost.WaitFor(Function() View.Address = Server.Url & "b"), View.Address)
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub SuggestionsComeFromVisitedPagesAndSuggestionServer()
        ' Binding port 0 makes the system pick a free loopback port, which is released at once and
        ' passed to the suggestion server.
        Dim Probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        Probe.Start()
        Dim Port = CType(Probe.LocalEndpoint, IPEndPoint).Port
        Probe.Stop()
        Dim Words = IO.Path.GetTempFileName()
        ' The ampersand in "help&care" exercises escaping both in menu text and in the search
        ' address.
        IO.File.WriteAllLines(Words, {"hello", "world", "help&care"})
        Dim Suggest = SuggestServer.Program.Start(Port, Words)
        Try
            TestHost.Run(
                Sub()
                    ' In the interpolated string {{0}} yields a literal {0}, which is left for the
                    ' nav strip to fill. The typed text follows q=.
                    CSNavStrip.SuggestUrl = $"http://127.0.0.1:{Port}/?hl={{0}}&q="
                    ' Only "Helpdesk" has a Search text containing "hel", so it is the single
                    ' visited page expected for "Hel".
                    Utilities.AutoUrlItems = New List(Of AutoUrlItem) From {
                        New AutoUrlItem With {.Title = "Helpdesk", .Url = "http://desk.test/?a=1&b=2", .Search = "helpdesk http://desk.test/?a=1&b=2"},
                        New AutoUrlItem With {.Title = "Other", .Url = "http://other.test/", .Search = "other http://other.test/"}}
                    Dim Tabs = NewHost()
                    Dim Url = Box(Tabs)
                    Nav(Tabs).SearchUrl = "http://search.test/?q={0}"
                    Dim Txt = Url.Control.Controls.OfType(Of TextBox).First
                    Cursor.Position = Point.Empty ' where an earlier test left it, it could pick an item by hovering
                    Txt.Focus()
                    Assert.True(TestHost.WaitFor(Function() Txt.Focused, 5000))
                    Txt.Text = "Hel"
                    ' The suggestion menu is private to UrlTextbox, so it is read through
                    ' reflection.
                    Dim Men As ContextMenuStrip = GetType(UrlTextbox).GetField("_Men", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Url)
                    Assert.True(TestHost.WaitFor(Function() Men.Visible And Men.Items.Count = 3), Men.Items.Count.ToString)
                    ' The visited page comes first, then the server's words starting with "hel";
                    ' "world" is left out. Each item is the title, a line feed, then the address.
                    ' A single & in ToolStrip text marks a mnemonic, so & shows doubled, and the
                    ' search address encodes it as %26.
                    Assert.Equal({"Helpdesk" & vbLf & "http://desk.test/?a=1&&b=2", "hello" & vbLf & "http://search.test/?q=hello", "help&&care" & vbLf & "http://search.test/?q=help%26care"},
                                 Men.Items.Cast(Of ToolStripItem).Select(Function(I) I.Text))
                    ' The visited page, picked with the arrow key and Tab, is put in the box.
                    Press(Tabs, Keys.Down)
                    Press(Tabs, Keys.Tab)
                    ' The box receives the page's plain address, with single ampersands.
                    Assert.Equal("http://desk.test/?a=1&b=2", Txt.Text)
                End Sub)
        Finally
            ' Runs whether or not the test failed, so the server stops and the temp file is
            ' removed either way.
            Suggest.Close()
            IO.File.Delete(Words)
        End Try
    End Sub

    <Fact>
    Public Sub ActiveTabDroppedOnFirstTakesItsPlace()
        TestHost.Run(
            Sub()
                Dim Tabs = NewHost(3)
                Dim Order = Tabs.TabItems.ToList
                ' Returns the screen point 50 px right of and 10 px below a tab's top-left corner,
                ' which lies inside that tab.
                Dim Over = Function(Tab As CSTabButton) Tabs.PointToScreen(New Point(Tab.Bounds.X + 50, Tab.Bounds.Y + 10))
                Cursor.Position = Over(Order(2))
                TestHost.Pump(200)
                ' A real X button press, so the strip sees a genuine mouse-down. The wait confirms
                ' WinForms reports the button as down before dragging.
                TestHost.LeftButton(True)
                Try
                    Assert.True(TestHost.WaitFor(Function() Control.MouseButtons = MouseButtons.Left, 3000))
                    ' The drag runs Mono's drag loop until the button is released.
                    Task.Delay(1500).ContinueWith(Sub(T) TestHost.LeftButton(False))
                    Cursor.Position = Over(Order(0))
                    Assert.True(TestHost.WaitFor(Function() Tabs.TabItems.First Is Order(2), 5000))
                Finally
                    ' Releasing again in Finally keeps the button from staying down for later
                    ' tests when an assert fails.
                    TestHost.LeftButton(False)
                End Try
                ' The dragged tab is first, and the other two keep their order.
                Assert.Equal({Order(2), Order(0), Order(1)}, Tabs.TabItems)
                TestHost.Pump(300)
                Assert.Same(Order(2), Tabs.ActiveTab)
            End Sub)
    End Sub
End Class
