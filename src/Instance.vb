Imports CefSharp
Imports CefSharp.WinForms

''' <summary>
''' What all browser views of the process share: the browser handlers, the one AutoFill and the
''' running downloads.
''' </summary>
Public Module Instance
    Friend ReadOnly RequestHandler As New CSRequestHandler
    Friend ReadOnly LifeSpanHandler As New CSLifeSpanHandler
    ''' <summary>
    ''' Download id to its button in a DownloadBar, while the download runs.
    ''' </summary>
    Friend ReadOnly DownloadList As New Dictionary(Of Integer, DownloadBtn)
    Private _InstanceAuto As AutoFill

    ''' <summary>
    ''' The one AutoFill, created on first use. A program hands the logins it kept (from
    ''' CEFView.AutoListChanged) back to its AutoList.
    ''' </summary>
    Public ReadOnly Property InstanceAuto As AutoFill
        Get
            If _InstanceAuto Is Nothing Then _InstanceAuto = New AutoFill
            Return _InstanceAuto
        End Get
    End Property

    ''' <summary>
    ''' The language code sent with a suggestion request.
    ''' </summary>
    Friend ReadOnly Property SuggestLanguage As String
        Get
            Return Globalization.CultureInfo.CurrentUICulture.TwoLetterISOLanguageName
        End Get
    End Property

    ''' <summary>
    ''' The DOMBase that holds this browser, or Nothing.
    ''' </summary>
    Private Function View(Browser As IWebBrowser) As DOMBase
        Return TryCast(TryCast(Browser, Control)?.Parent, DOMBase)
    End Function

    ''' <summary>
    ''' Runs Action on the view's UI thread and waits for it; False when the view is gone.
    ''' </summary>
    Private Function OnView(Browser As IWebBrowser, Action As Action(Of DOMBase)) As Boolean
        Dim Target = View(Browser)
        If Target Is Nothing OrElse Target.IsDisposed Then Return False
        Try
            Target.Invoke(Sub() Action(Target))
            Return True
        Catch Ex As Exception When TypeOf Ex Is ObjectDisposedException OrElse TypeOf Ex Is InvalidOperationException
            Return False
        End Try
    End Function

    Friend Class CSRequestHandler
        Inherits Handler.RequestHandler
        Private ReadOnly ResourceHandler As New CSResourceRequestHandler

        Protected Overrides Function OnBeforeBrowse(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame, request As IRequest, userGesture As Boolean, isRedirect As Boolean) As Boolean
            Dim Cancel As Boolean
            OnView(chromiumWebBrowser, Sub(Target) Target.RaiseBeforeNavigate(request, Cancel))
            Return Cancel
        End Function

        Protected Overrides Function GetResourceRequestHandler(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame, request As IRequest, isNavigation As Boolean, isDownload As Boolean, requestInitiator As String, ByRef disableDefaultHandling As Boolean) As IResourceRequestHandler
            Return ResourceHandler
        End Function

        ''' <summary>
        ''' Asks for the site's login with AuthDlg on the view's UI thread, offering the saved logins
        ''' of the host while it is open, and answers the browser later.
        ''' </summary>
        Protected Overrides Function GetAuthCredentials(chromiumWebBrowser As IWebBrowser, browser As IBrowser, originUrl As String, isProxy As Boolean, host As String, port As Integer, realm As String, scheme As String, callback As IAuthCallback) As Boolean
            Dim Target = View(chromiumWebBrowser)
            If Target Is Nothing OrElse Target.IsDisposed Then Return False
            Target.BeginInvoke(
                Sub()
                    ' Host is the site key that AutoFill matches saved logins on.
                    Using Dlg As New AuthDlg With {.Host = Locals.Domain($"http://{host}/")}
                        InstanceAuto.AttachAuthDlg(Dlg)
                        Dim Result = Dlg.ShowDialog(Target.FindForm())
                        InstanceAuto.DetachAuthDlg(Dlg)
                        If Result = DialogResult.OK Then
                            callback.Continue(Dlg.TxtUser.Text, Dlg.TxtPass.Text)
                        Else
                            callback.Cancel()
                        End If
                    End Using
                End Sub)
            Return True
        End Function
    End Class

    Friend Class CSResourceRequestHandler
        Inherits Handler.ResourceRequestHandler

        Protected Overrides Function OnBeforeResourceLoad(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame, request As IRequest, callback As IRequestCallback) As CefReturnValue
            Dim Cancel As Boolean
            OnView(chromiumWebBrowser, Sub(Target) Target.RaiseResourceRequested(request, Cancel))
            If Cancel Then Return CefReturnValue.Cancel Else Return CefReturnValue.Continue
        End Function
    End Class

    Friend Class CSLifeSpanHandler
        Implements ILifeSpanHandler

        ''' <summary>
        ''' Offers a pop-up to the view's NewWindowRequested. A view handed back there loads the
        ''' address itself, and the pop-up is cancelled; with none, the pop-up goes on as usual.
        ''' </summary>
        Public Function OnBeforePopup(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame, targetUrl As String, targetFrameName As String, targetDisposition As WindowOpenDisposition, userGesture As Boolean, ByRef newBrowser As IWebBrowser) As Boolean Implements ILifeSpanHandler.OnBeforePopup
            Dim Cancel As Boolean
            Dim NewView As CEFView = Nothing
            OnView(chromiumWebBrowser,
                   Sub(Target)
                       If TypeOf Target Is CEFView Then
                           CType(Target, CEFView).RaiseNewWindowRequested(targetUrl, targetFrameName, NewView, Cancel)
                           If Not Cancel AndAlso NewView IsNot Nothing Then NewView.Navigate(targetUrl)
                       End If
                   End Sub)
            newBrowser = Nothing
            Return Cancel OrElse NewView IsNot Nothing
        End Function

        Public Sub OnAfterCreated(chromiumWebBrowser As IWebBrowser, browser As IBrowser) Implements ILifeSpanHandler.OnAfterCreated
        End Sub

        Public Function DoClose(chromiumWebBrowser As IWebBrowser, browser As IBrowser) As Boolean Implements ILifeSpanHandler.DoClose
            Return False
        End Function

        Public Sub OnBeforeClose(chromiumWebBrowser As IWebBrowser, browser As IBrowser) Implements ILifeSpanHandler.OnBeforeClose
        End Sub

        ''' <summary>
        ''' Opens DevTools where they were last placed (kept in Utilities.Registry, section DevTools).
        ''' </summary>
        Friend Sub ShowDevToolsAtLastLocation(Browser As ChromiumWebBrowser)
            Dim Info As New WindowInfo
            Info.SetAsPopup(IntPtr.Zero, "DevTools")
            Info.X = Setting("X", 100)
            Info.Y = Setting("Y", 100)
            Info.Width = Setting("Width", 1000)
            Info.Height = Setting("Height", 700)
            Browser.GetBrowserHost().ShowDevTools(Info)
            Utilities.Registry("DevTools", "X") = Info.X.ToString
            Utilities.Registry("DevTools", "Y") = Info.Y.ToString
            Utilities.Registry("DevTools", "Width") = Info.Width.ToString
            Utilities.Registry("DevTools", "Height") = Info.Height.ToString
        End Sub

        Private Function Setting(Name As String, DefaultValue As Integer) As Integer
            Dim Value As Integer
            If Integer.TryParse(Utilities.Registry("DevTools", Name), Value) Then Return Value
            Return DefaultValue
        End Function
    End Class
End Module
