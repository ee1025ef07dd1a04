''' <summary>
''' The DOM jobs through DOMBase and the page wrappers (CSDocument, CSElement, CSInput, CSRange, CSWindow, ...).
''' </summary>
Public Class DomTests
    ''' <summary>
    ''' Opens a new DOMBase view on the given HTML and returns it loaded.
    ''' </summary>
    Private Shared Function Page(Html As String) As DOMBase
        Dim View = TestHost.NewView(Of DOMBase)()
        TestHost.Load(View, Html)
        Return View
    End Function

    <Fact>
    Public Sub ReadsAndChangesTheDom()
        TestHost.Run(Sub()
                         Dim Doc = Page("<title>T</title><div id='a' style='color:red'>Hi <b>x</b><b>y</b></div><i id='x:y'>q</i>").document
                         Assert.Equal("T", Doc.title)
                         Dim A = Doc.getElementById("a")
                         A.setAttribute("data-k", "v")
                         Assert.Equal("v", A.getAttribute("data-k"))
                         ' The apostrophe and backslash (VB strings do not escape them) check that
                         ' attribute values survive being passed into page script unchanged.
                         A.setAttribute("title", "it's C:\new")
                         Assert.Equal("it's C:\new", A.getAttribute("title"))
                         A.style.setProperty("font-family", "'Open Sans', serif")
                         Assert.Contains("Open Sans", A.style.fontFamily)
                         Assert.Equal("red", A.style.color)
                         A.style.color = "blue"
                         ' ComputedStyle returns the browser's resolved form, so "blue" comes back
                         ' as "rgb(0, 0, 255)".
                         Assert.Equal("rgb(0, 0, 255)", A.ComputedStyle.color)
                         ' The three child nodes are the text "Hi " and the two b elements.
                         Assert.Equal(3, A.childNodes.length)
                         ' QueryXPath returns the first match and QueryXPathAll returns every
                         ' match in document order, so index 1 is the "y" element.
                         Assert.Equal("x", A.QueryXPath(".//b").innerText)
                         Assert.Equal("y", A.QueryXPathAll(".//b")(1).innerText)
                         ' The double quotes inside the XPath check that the expression is passed
                         ' to script intact.
                         Assert.Equal("y", A.QueryXPath(".//b[text()=""y""]").innerText)
                         ' In VB the backslash is kept as written, so CSS receives "#x\:y", the
                         ' escaped form of the id x:y.
                         Assert.Equal("q", Doc.querySelector("#x\:y").innerText)
                         Dim Frag = Doc.createDocumentFragment()
                         Dim I = Doc("i")
                         I.innerText = "z"
                         Frag.appendChild(I)
                         Assert.Equal("z", Frag.querySelector("i").innerText)
                         Assert.Equal(1, Frag.Children.length)
                         ' Appending a fragment moves its children into A, so A's text becomes "Hi
                         ' xy" plus "z".
                         A.append(Frag)
                         Assert.Equal("Hi xyz", A.innerText)
                         ' write is called after the page has loaded, and the written element is
                         ' expected to be found by id afterwards.
                         Doc.write("<p id='w'>it's written</p>")
                         Assert.Equal("it's written", Doc.getElementById("w").innerText)
                     End Sub)
    End Sub

    <Fact>
    Public Sub CountsChildElementsAndMatchesSelectors()
        TestHost.Run(Sub()
                         Dim Doc = Page("<div id='a'><b>x</b><b>y</b></div>").document
                         Dim A = Doc.getElementById("a")
                         ' childElementCount counts only elements: the two b elements, not text
                         ' nodes.
                         Assert.Equal(2, A.childElementCount)
                         Assert.True(A.matches("div#a"))
                         Assert.Equal(0, Doc.createDocumentFragment().childElementCount)
                     End Sub)
    End Sub

    <Fact>
    Public Sub NodesReachTheirDocumentAndAttributesTheirElement()
        TestHost.Run(Sub()
                         Dim Doc = Page("<title>Own</title><p id='p' lang='en'>t</p>").document
                         Dim P = Doc.getElementById("p")
                         Assert.Equal("Own", P.ownerDocument.title)
                         ' Attributes keep source order, so Last is lang, which follows id in the
                         ' markup.
                         Dim Lang = P.attributes.Last()
                         Assert.Equal("lang", Lang.name)
                         Assert.Equal("p", Lang.ownerElement.id)
                     End Sub)
    End Sub

    <Fact>
    Public Sub ImageGivesItsSourceSizeAndPlace()
        TestHost.Run(Sub()
                         Dim Gif = "data:image/gif;base64,R0lGODlhAQABAIAAAAAAAP///yH5BAEAAAAALAAAAAABAAEAAAIBRAA7"
                         Dim Img As CSImage = Page($"<img id='i' style='margin-left:7px' src='{Gif}'>").document.getElementById("i")
                         Assert.True(TestHost.WaitFor(Function() Img.complete))
                         Assert.Equal(Gif, Img.currentSrc)
                         ' The image is 1×1. x is 15 from the 7px margin plus the body's default
                         ' 8px margin, and y is 8 from that same body margin.
                         Assert.Equal({1, 1, 15, 8}, {Img.naturalWidth, Img.naturalHeight, Img.x, Img.y})
                     End Sub)
    End Sub

    <Fact>
    Public Sub PageEventsReachDotNetUntilRemoved()
        TestHost.Run(Sub()
                         Dim B = Page("<button id='b'>x</button>").document.getElementById("b")
                         Dim Got As New List(Of String)
                         ' DOMEventAsync gets the event type and a wrapper for the page event,
                         ' whose target reports the button's id.
                         AddHandler B.DOMEventAsync, Sub(Type As String, E As CSEvent) Got.Add(Type & ":" & E.target.id)
                         B.AddEventHandler("click")
                         B.click()
                         Assert.True(TestHost.WaitFor(Function() Got.Count = 1))
                         Assert.Equal("click:b", Got(0))
                         B.RemoveEventHandler("click")
                         B.click()
                         ' Pumping gives a removed listener time to report if it were still
                         ' attached, so the count must stay at 1.
                         TestHost.Pump(500)
                         Assert.Equal(1, Got.Count)
                         ' A capturing handler, removed and added again, reports a click once.
                         B.AddEventHandler("click", True)
                         B.RemoveEventHandler("click")
                         B.AddEventHandler("click", True)
                         B.click()
                         Assert.True(TestHost.WaitFor(Function() Got.Count = 2))
                         ' The extra pump confirms that the click was not also reported by a
                         ' second, leftover listener.
                         TestHost.Pump(500)
                         Assert.Equal(2, Got.Count)
                     End Sub)
    End Sub

    <Fact>
    Public Sub FillsAndSubmitsAForm()
        Dim Sent As String = Nothing
        ' Only the text input and the select have a name, so only t and s can appear in the
        ' submitted query.
        Dim Html = "<form id='f' action='/sent'><input id='t' name='t' value='old'><input id='c' type='checkbox' checked>" &
                   "<input id='u' type='file'><input id='n' type='number' min='0.5'><select id='s' name='s'><option value='1'>One</option><option id='o2' value='2'>Two</option></select></form>"
        Using Server As New TestServer(Sub(C)
                                           ' Every path returns the form, so the submit's GET to
                                           ' /sent loads another page. Only its query string is
                                           ' kept.
                                           If C.Request.Url.AbsolutePath = "/sent" Then Sent = C.Request.Url.Query
                                           TestServer.Reply(C, Html)
                                       End Sub)
            ' A real temporary file is needed for SetFiles. It is deleted once the browser work is
            ' done.
            Dim File = IO.Path.GetTempFileName()
            TestHost.Run(Sub()
                             Dim View = TestHost.NewView(Of DOMBase)()
                             TestHost.Go(View, Server.Url)
                             Dim Doc = View.document
                             Dim T As CSInput = Doc.getElementById("t")
                             ' EnterText replaces the existing value "old" rather than adding to
                             ' it.
                             T.EnterText("typed")
                             Assert.Equal("typed", T.value)
                             ' Inserting at range 0..0 puts the text before "typed".
                             T.setRangeText("it's ", 0, 0)
                             Assert.Equal("it's typed", T.value)
                             Dim C As CSInput = Doc.getElementById("c")
                             C.Checked = False
                             Assert.False(C.Checked)
                             Dim U As CSInput = Doc.getElementById("u")
                             U.SetFiles({File})
                             ' The file list reports only the file's name, not its folder.
                             Assert.Equal(IO.Path.GetFileName(File), U.files(0).name)
                             Dim S As CSSelect = Doc.getElementById("s")
                             ' SelectByText returns the matching option and selects it, so the
                             ' select's value becomes "2".
                             Assert.Equal("Two", Utilities.SelectByText(S, "Two").text)
                             Assert.Equal("2", S.value)
                             Utilities.SelectByValue(S, "1")
                             Assert.Equal(0, S.selectedIndex)
                             S.size = 3
                             Assert.Equal(3, S.size)
                             Assert.Equal("Two", CType(S.options.namedItem("o2"), CSOption).text)
                             ' Under the comma culture, min="0.5" must still read as 0.5.
                             Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE") ' as a program may run
                             Assert.Equal(0.5D, CType(Doc.getElementById("n"), CSInput).min)
                             Dim F As CSForm = Doc.getElementById("f")
                             Assert.Equal("it's typed", CType(F.elements.namedItem("t"), CSInput).value)
                             F.submit()
                             Assert.True(TestHost.WaitFor(Function() Sent IsNot Nothing))
                         End Sub)
            IO.File.Delete(File)
        End Using
        ' The apostrophe is sent as %27 and the space as +, in form encoding:
        ' "?t=it%27s+typed&s=1".
        Assert.Equal("?t=it%27s+typed&s=1", Sent)
    End Sub

    <Fact>
    Public Sub RangesAndSelection()
        TestHost.Run(Sub()
                         Dim Doc = Page("<p id='p'>Hello world</p>").document
                         Dim P = Doc.getElementById("p")
                         Dim R = Doc.createRange
                         ' Offsets 0 to 5 in the paragraph's text node cover "Hello".
                         R.setStart(P.firstChild, 0)
                         R.setEnd(P.firstChild, 5)
                         Assert.Equal("Hello", R.toString())
                         ' cloneContents returns a fragment whose first child is a text node copy
                         ' holding "Hello".
                         Assert.Equal("Hello", R.cloneContents().firstChild.nodeValue)
                         Dim S = Doc.getSelection
                         S.removeAllRanges()
                         S.addRange(R)
                         Assert.Equal("Hello", S.toString)
                         S.collapseToEnd()
                         Assert.True(S.isCollapsed)
                         ' collapse(True) moves the range's end onto its start, leaving it empty.
                         R.collapse(True)
                         Assert.True(R.collapsed)
                     End Sub)
    End Sub

    <Fact>
    Public Sub FormAndRangeMembersReachThePageNames()
        TestHost.Run(Sub()
                         Dim Doc = Page("<form id='f' enctype='text/plain' novalidate><input id='i' type='submit' formenctype='text/plain'></form><p id='p'>Hello world</p>").document
                         Dim F As CSForm = Doc.getElementById("f")
                         ' Members such as encType, noValidate and formEncType are expected to
                         ' read and write the page's properties of the same names.
                         Assert.Equal("text/plain", F.encType)
                         F.noValidate = False
                         Assert.False(F.noValidate)
                         Assert.Equal("text/plain", CType(Doc.getElementById("i"), CSInput).formEncType)
                         Dim P = Doc.getElementById("p")
                         Dim R = Doc.createRange
                         R.selectNode(P)
                         ' selectNode covers the whole paragraph, so its text node intersects the
                         ' range.
                         Assert.True(R.intersectNode(P.firstChild))
                         Dim S = Doc.getSelection
                         S.setBaseAndExtend(P.firstChild, 0, P.firstChild, 5)
                         Assert.Equal("Hello", S.toString)
                     End Sub)
    End Sub

    <Fact>
    Public Sub MutationObserverReportsChanges()
        TestHost.Run(Sub()
                         Dim View = Page("<div id='a'></div>")
                         Dim A = View.document.getElementById("a")
                         Dim Seen As New List(Of String)
                         ' The callback gets the batch of records, and each record adds its type
                         ' followed by the number of added nodes.
                         Dim Observer As New CSMutationObserver(View, Sub(List)
                                                                          For Each Record In List
                                                                              Seen.Add(Record.type & Record.addedNodes.length)
                                                                          Next
                                                                      End Sub)
                         Observer.observe(A, New CSMutationObserver.MutationObserverInit With {.childList = True})
                         ' Setting innerHTML adds one b element, so the first record reads
                         ' "childList1".
                         A.innerHTML = "<b>x</b>"
                         Assert.True(TestHost.WaitFor(Function() Seen.Count > 0))
                         Assert.Equal("childList1", Seen(0))
                     End Sub)
    End Sub

    <Fact>
    Public Sub FramesRaiseLoadingAndComplete()
        ' /kid returns the child page. Every other path returns a page with an iframe named kid
        ' that loads /kid.
        Using Server As New TestServer(Sub(C) TestServer.Reply(C, If(C.Request.Url.AbsolutePath = "/kid", "<p id='k'>kid</p>", "<iframe name='kid' src='/kid'></iframe>")))
            TestHost.Run(Sub()
                             Dim View = TestHost.NewView(Of DOMBase)()
                             Dim Loading As String = Nothing, Complete As CSWindow = Nothing
                             ' FrameLoading gives the frame's name. FrameComplete gives its
                             ' window, whose document, owner and url are checked below.
                             AddHandler View.FrameLoading, Sub(S As DOMBase, E As Utilities.WindowLoadingArgs) Loading = E.Name
                             AddHandler View.FrameComplete, Sub(S As DOMBase, E As Utilities.WindowLoadingArgs) Complete = E.Window
                             TestHost.Go(View, Server.Url)
                             Assert.True(TestHost.WaitFor(Function() Complete IsNot Nothing And Loading IsNot Nothing))
                             Assert.Equal("kid", Loading)
                             Assert.Equal("kid", Complete.document.getElementById("k").innerText)
                             ' The frame's owner is expected to be the very same window object the
                             ' view exposes.
                             Assert.Same(View.window, Complete.owner)
                             Assert.Equal(Server.Url & "kid", Complete.url)
                         End Sub)
        End Using
    End Sub

    ''' <summary>
    ''' The timer polls every 100 ms for the dialog form by its name. It must start before alert,
    ''' confirm or prompt, because those calls do not return until the dialog is answered. On first
    ''' sight of the dialog the timer disposes itself, so only one answer is given. The text and
    ''' click go through Invoke, on the dialog's own thread.
    ''' </summary>
    Private Shared Sub Answer(ButtonName As String, Optional Text As String = Nothing)
        ' Clicks a button of the stand-in's script dialog once it shows.
        Dim Tmr As New Timer With {.Interval = 100}
        AddHandler Tmr.Tick, Sub()
                                 Dim Dlg = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(F) F.Name = "CefSharpJsDialog")
                                 If Dlg Is Nothing Then Return
                                 Tmr.Dispose()
                                 Dlg.Invoke(Sub()
                                                If Text IsNot Nothing Then Dlg.Controls.Find("Prompt", True)(0).Text = Text
                                                CType(Dlg.Controls.Find(ButtonName, True)(0), Button).PerformClick()
                                            End Sub)
                             End Sub
        Tmr.Start()
    End Sub

    <Fact>
    Public Sub WindowDialogsFramesAndConsole()
        TestHost.Run(Sub()
                         ' The 3000px-tall paragraph makes the page tall enough to scroll to 300.
                         Dim View = Page("<p style='height:3000px'>w</p>")
                         Dim Win = View.window
                         Dim Messages As New List(Of String)
                         AddHandler View.ConsoleMessage, Sub(S As DOMBase, M As String) Messages.Add(M)
                         Win.console.log("hello")
                         Assert.True(TestHost.WaitFor(Function() Messages.Contains("hello")))
                         Win.Evaluate("scrollTo(0,300)")
                         Assert.Equal(300, Win.pageOffsetY)
                         Dim Stamp As Double
                         ' The callback receives the frame time, which is expected to be above
                         ' zero.
                         Win.requestAnimationFrame(Sub(T) Stamp = T)
                         Assert.True(TestHost.WaitFor(Function() Stamp > 0))
                         Answer("OK")
                         Win.alert("hi")
                         Answer("Cancel")
                         ' Cancel makes confirm return False. The next prompt returns the typed
                         ' "Bob" instead of its default "x".
                         Assert.False(Win.confirm("sure?"))
                         Answer("OK", "Bob")
                         Assert.Equal("Bob", Win.prompt("name?", "x"))
                     End Sub)
    End Sub

    ''' <summary>
    ''' Set by OnNewWindow, as the target name and the address joined by a space.
    ''' </summary>
    Private Opened As String

    ''' <summary>
    ''' Setting Cancel to True stops any new window from being made. Only the request is recorded.
    ''' </summary>
    Private Sub OnNewWindow(Url As String, Target As String, ByRef NewBrowser As CEFView, ByRef Cancel As Boolean)
        Opened = Target & " " & Url
        Cancel = True
    End Sub

    <Fact>
    Public Sub WindowOpenAsksForANewWindow()
        TestHost.Run(Sub()
                         ' This test uses CEFView rather than DOMBase, because OnNewWindow's
                         ' NewBrowser argument is of that type.
                         Dim View = TestHost.NewView(Of CEFView)()
                         AddHandler View.NewWindowRequested, AddressOf OnNewWindow
                         TestHost.Load(View, "<p>o</p>")
                         ' The second argument is the target name, which shows up first in Opened:
                         ' "w2 about:blank#two".
                         View.window.open("about:blank#two", "w2")
                         Assert.True(TestHost.WaitFor(Function() Opened IsNot Nothing))
                         Assert.Equal("w2 about:blank#two", Opened)
                     End Sub)
    End Sub
End Class
