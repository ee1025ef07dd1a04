Imports System.Reflection
Imports System.Text

''' <summary>
''' Login autofill through the program's AutoFill (Instance.InstanceAuto) on pages of a local server.
''' </summary>
Public Class AutoFillTests
    ''' <summary>
    ''' The form has no method, so it submits by GET to /done. Its field names match the UserName
    ''' and PassName that Login sets, and its ids u and p are what TypeInto focuses and what the
    ''' scripts read as u.value and p.value.
    ''' </summary>
    Private Const LoginPage As String = "<form action='/done'><input name='username' id='u'><input type='password' name='password' id='p'><button id='b'>Go</button></form>"

    Private Shared Function Site() As TestServer
        ' Every path but /done gets the login form, so the /login that OpenLogin loads shows it.
        Return New TestServer(Sub(c) TestServer.Reply(c, If(c.Request.Url.AbsolutePath = "/done", "<p>Welcome</p>", LoginPage)))
    End Function

    ''' <summary>Opens the login page in a new view and puts the focus in it.</summary>
    Private Shared Function OpenLogin(Server As TestServer, ParamArray Saved() As AutoFillItem) As CEFView
        Dim View = TestHost.NewView(Of CEFView)()
        ' AutoList is shared by all views and tests. Clearing it first keeps logins saved by an
        ' earlier test out of the menus and out of the Single() checks.
        Instance.InstanceAuto.AutoList.Clear()
        Instance.InstanceAuto.AutoList.AddRange(Saved)
        TestHost.Go(View, Server.Url & "login")
        View.Browser.Focus() ' as a click in the page does; the view's Enter attaches AutoFill
        Return View
    End Function

    ''' <summary>Puts the caret in a field and types Text there, as a user does.</summary>
    Private Shared Sub TypeInto(View As CEFView, Id As String, Text As String)
        View.Evaluate($"document.getElementById('{Id}').focus()")
        TestHost.Pump(300)
        ' With an empty Text the field is only focused, which is how SavedLoginIsOfferedAndFilled
        ' brings up the menu. The pumps give the page and the UI thread time to react before the
        ' next step.
        If Text > "" Then View.DevTools.Input.InsertTextAsync(Text).Wait(5000) : TestHost.Pump(300)
    End Sub

    ''' <summary>Enter, as the view's control sends a pressed key to the page.</summary>
    Private Shared Sub PressEnter(View As CEFView)
        ' OnKeyDown is protected, so reflection calls it. The key then goes through the control's
        ' own key handling, as a real Enter would.
        GetType(Control).GetMethod("OnKeyDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(View.Browser, {New KeyEventArgs(Keys.Enter)})
    End Sub

    Private Shared Function Login(User As String, Pass As String) As AutoFillItem
        ' Domain matches the host in the dialog title asserted below. UserName and PassName are
        ' LoginPage's field names. SetPassword stores the password through Utilities, which is why
        ' PassValue reads "enc:secret" when the fake Encrypter is set.
        Dim Item As New AutoFillItem With {.Domain = "127.0.0.1", .UserName = "username", .UserValue = User, .PassName = "password"}
        Utilities.SetPassword(Item, Pass)
        Return Item
    End Function

    <Fact>
    Public Sub TypedLoginIsOfferedAndSaved()
        Using Server = Site()
            TestHost.Run(
                Sub()
                    ' The fakes are reversible and visible: "secret" is stored as "enc:secret",
                    ' and Substring(4) strips the four-character prefix again. Finally resets both
                    ' so later tests don't get them.
                    Utilities.Encrypter = Function(P) "enc:" & P
                    Utilities.Decrypter = Function(E) E.Substring(4)
                    Try
                        Dim View = OpenLogin(Server)
                        Dim Changed As New List(Of AutoFillItem)
                        AddHandler View.AutoListChanged, Sub(Item, Kind) Changed.Add(Item)
                        TypeInto(View, "u", "alice")
                        TypeInto(View, "p", "secret")
                        PressEnter(View)
                        Dim Dlg As Form = Nothing
                        ' WaitFor polls until Dialog finds a visible form named AutoFillDlg, which
                        ' Dialog hands back through Dlg.
                        Assert.True(TestHost.WaitFor(Function() Dialog(Dlg, "AutoFillDlg")), "no save dialog")
                        Assert.Equal("Save login for 127.0.0.1", Dlg.Controls("LblTitle").Text)
                        CType(Dlg.Controls("OKBtn"), Button).PerformClick()
                        Assert.False(Dlg.Visible)
                        Dim Saved = Instance.InstanceAuto.AutoList.Single()
                        Assert.Equal({"alice", "enc:secret"}, {Saved.UserValue, Saved.PassValue})
                        ' AutoListChanged must fire exactly once, for the item that was saved.
                        Assert.Equal("alice", Changed.Single().UserValue)
                    Finally
                        Utilities.Encrypter = Nothing
                        Utilities.Decrypter = Nothing
                    End Try
                End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub RetryPageLoginIsCaptured()
        ' The login page posts to a retry page that holds the same form, as a wrong password does.
        Using Server As New TestServer(Sub(c) TestServer.Reply(c, If(c.Request.Url.AbsolutePath = "/done", "<p>Welcome</p>", LoginPage.Replace("/done", If(c.Request.Url.AbsolutePath = "/login", "/retry", "/done")))))
            TestHost.Run(
                Sub()
                    Dim View = OpenLogin(Server)
                    Dim Dlg As Form = Nothing
                    TypeInto(View, "u", "alice")
                    TypeInto(View, "p", "wrong")
                    PressEnter(View)
                    Assert.True(TestHost.WaitFor(Function() Dialog(Dlg, "AutoFillDlg")), "no dialog for the first login")
                    ' Cancel hides the first dialog. Since Dialog only finds visible forms, the
                    ' next WaitFor can only succeed on a new dialog for the retry page.
                    CType(Dlg.Controls("CanBtn"), Button).PerformClick()
                    TypeInto(View, "u", "bob")
                    TypeInto(View, "p", "right")
                    PressEnter(View)
                    Assert.True(TestHost.WaitFor(Function() Dialog(Dlg, "AutoFillDlg")), "no dialog for the retry page's login")
                    ' LblInfo begins with the user name and a line feed. This checks that the
                    ' second login, bob, was captured rather than the first.
                    Assert.StartsWith("bob" & vbLf, Dlg.Controls("LblInfo").Text)
                End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub SavedLoginIsOfferedAndFilled()
        Using Server = Site()
            TestHost.Run(
                Sub()
                    Dim View = OpenLogin(Server, Login("bob", "pw2"))
                    Dim Menu = Instance.InstanceAuto.AutoMenu
                    ' Focusing the empty user field is enough: the one saved login is offered as a
                    ' single item labelled with its user name.
                    TypeInto(View, "u", "")
                    Assert.True(TestHost.WaitFor(Function() Menu.Visible), "no menu")
                    Assert.Equal("bob", Menu.Items.Cast(Of ToolStripItem).Single().Text)
                    Click(Menu, Menu.Items(0))
                    ' On failure the message shows what the two fields actually hold.
                    Assert.True(TestHost.WaitFor(Function() CStr(View.Evaluate("u.value+'/'+p.value")) = "bob/pw2"), CStr(View.Evaluate("u.value+'/'+p.value")))
                End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub BasicAuthIsAnsweredFromTheDialog()
        ' This is the Basic scheme's header: "Basic " followed by the base64 of user:password.
        Dim Expected = "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes("carol:pw3"))
        Using Server As New TestServer(
            Sub(c)
                If c.Request.Headers("Authorization") = Expected Then
                    TestServer.Reply(c, "<p id='r'>Hello carol</p>")
                Else
                    ' Any request without the right header gets a 401 with a Basic challenge. The
                    ' browser then asks for credentials, and this test expects them to be asked
                    ' through AuthDlg.
                    c.Response.StatusCode = 401
                    c.Response.AddHeader("WWW-Authenticate", "Basic realm=""test""")
                End If
            End Sub)
            TestHost.Run(
                Sub()
                    Dim View = TestHost.NewView(Of CEFView)()
                    Instance.InstanceAuto.AutoList.Clear()
                    Instance.InstanceAuto.AutoList.Add(Login("carol", "pw3"))
                    ' PassOffers starts at -1, so if the timer never answered, the assertion sees
                    ' "-1" and fails.
                    Dim Offered As String = Nothing, PassOffers = -1
                    ' The dialog is modal; a timer of the UI thread answers it from inside its loop.
                    Dim Answer As New Timer With {.Interval = 200}
                    AddHandler Answer.Tick,
                        Sub()
                            Dim Dlg = Application.OpenForms.OfType(Of AuthDlg).FirstOrDefault()
                            ' The timer keeps ticking until the modal dialog is shown. Stop then
                            ' makes it answer only once.
                            If Dlg Is Nothing OrElse Not Dlg.Visible Then Return
                            Answer.Stop()
                            Dlg.TxtUser.Focus()
                            ' "ca" is a prefix of the saved user carol. Clicking the single
                            ' offered item should replace it with "carol". If there isn't exactly
                            ' one item, Offered stays "ca" and the test fails.
                            Dlg.TxtUser.Text = "ca"
                            Dim Menu = Instance.InstanceAuto.AutoMenu
                            If Menu.Items.Count = 1 Then Click(Menu, Menu.Items(0))
                            Offered = Dlg.TxtUser.Text
                            Dlg.TxtPass.Focus()
                            Dlg.TxtPass.Text = "ca" ' a password box offers by password only
                            PassOffers = Menu.Items.Count
                            Dlg.TxtPass.Text = "pw3"
                            Dlg.OKBtn.PerformClick()
                        End Sub
                    Answer.Start()
                    TestHost.Go(View, Server.Url)
                    ' These are read right after Go returns, so they only hold if the timer
                    ' answered the dialog by then.
                    Assert.Equal({"carol", "0"}, {Offered, PassOffers.ToString})
                    Assert.True(TestHost.WaitFor(Function() CStr(View.Evaluate("(document.getElementById('r')||{}).textContent")) = "Hello carol"))
                End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub AutoFillBarShowsSavesAndDiscards()
        TestHost.Run(
            Sub()
                Dim Host As New Form
                Dim Bar As New AutoFillBar With {.AutoItem = Login("dan", "pw4")}
                Dim Saved As New List(Of AutoFillItem)
                Bar.Callback = Sub(Item, e) Saved.Add(Item)
                Host.Controls.Add(Bar)
                Host.Show()
                ' The label shows the user, a line feed, then the password as dots. Each click on
                ' it toggles between the dots and the clear password.
                Bar.LblInfo.Text = "dan" & vbLf & ToDots("pw4")
                Bar.Show()
                Click(Bar, Bar.LblInfo)
                Assert.Equal("dan" & vbLf & "pw4", Bar.LblInfo.Text)
                Click(Bar, Bar.LblInfo)
                Assert.Equal("dan" & vbLf & ToDots("pw4"), Bar.LblInfo.Text)
                ' Save hides the bar and hands the item to Callback once. Discard also hides it,
                ' but adds nothing, so Saved stays at one item.
                Click(Bar, Bar.BtnSave)
                Assert.False(Bar.Visible)
                Assert.Equal("dan", Saved.Single().UserValue)
                Bar.Show()
                Click(Bar, Bar.BtnDiscard)
                Assert.False(Bar.Visible)
                Assert.Single(Saved)
            End Sub)
    End Sub

    ''' <summary>What a click on the item does (Mono's PerformClick raises no ItemClicked).</summary>
    Private Shared Sub Click(Strip As ToolStrip, Item As ToolStripItem)
        GetType(ToolStrip).GetMethod("OnItemClicked", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Strip, {New ToolStripItemClickedEventArgs(Item)})
    End Sub

    Private Shared Function Dialog(ByRef Found As Form, Name As String) As Boolean
        ' Only visible forms count, so a dialog that was answered and hidden is not found again.
        Found = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Name = Name AndAlso f.Visible)
        Return Found IsNot Nothing
    End Function
End Class
