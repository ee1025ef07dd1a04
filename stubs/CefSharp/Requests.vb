' Stand-in for CefSharp: the RequestHandler calls (OnBeforeBrowse, GetResourceRequestHandler/OnBeforeResourceLoad,
' GetAuthCredentials), made from the DevTools Fetch domain: every request of the page pauses until the handler answers.
Imports CefSharp.Internals

Namespace CefSharp.WinForms
    Partial Public Class ChromiumWebBrowser
        ''' <summary>Turns request interception on when a RequestHandler is set before the page is attached.</summary>
        Private Sub StartRequests()
            If RequestHandler Is Nothing Then Return
            AddHandler CdpEvent, AddressOf OnRequestEvent
            Send("Fetch.enable", Cdp.Dict("patterns", New Object() {Cdp.Dict("urlPattern", "*", "requestStage", "Request")},
                                          "handleAuthRequests", True)).Wait()
        End Sub

        Private Sub OnRequestEvent(method As String, p As Dictionary(Of String, Object))
            Select Case method
                Case "Fetch.requestPaused" : OnRequestPaused(p)
                Case "Fetch.authRequired" : OnAuthRequired(p)
            End Select
        End Sub

        Private Sub OnRequestPaused(p As Dictionary(Of String, Object))
            Dim id = CStr(p("requestId"))
            Dim req = DirectCast(p("request"), Dictionary(Of String, Object))
            Dim frame = If(FrameById(CStr(Cdp.Val(p, "frameId"))), GetMainFrame())
            Dim type = CStr(Cdp.Val(p, "resourceType"))
            Dim request As New CdpRequest(CStr(req("url")), CStr(req("method")), MapResourceType(type, frame, CStr(req("url"))))
            Dim handler = RequestHandler
            Dim callback As New RequestCallback(Me, id)
            Try
                If handler Is Nothing Then
                    callback.Continue(True)
                    Return
                End If
                Dim isNavigation = type = "Document"
                ' userGesture is always False in this stub, where CefSharp reports whether the
                ' navigation came from a user gesture.
                If isNavigation AndAlso handler.OnBeforeBrowse(Me, GetBrowser(), frame, request, False, Cdp.Val(p, "redirectedRequestId") IsNot Nothing) Then
                    callback.Cancel()
                    Return
                End If
                Dim disableDefault = False
                Dim initiator = ""
                ' isDownload is always False and requestInitiator always empty in this stub, where
                ' CefSharp passes whether the request is a download and the origin of the page
                ' that started it.
                Dim rh = handler.GetResourceRequestHandler(Me, GetBrowser(), frame, request, isNavigation, False, initiator, disableDefault)
                Dim answer = If(rh Is Nothing, CefReturnValue.Continue, rh.OnBeforeResourceLoad(Me, GetBrowser(), frame, request, callback))
                Select Case answer
                    Case CefReturnValue.Cancel : callback.Cancel()
                    Case CefReturnValue.Continue : callback.Continue(True)
                        ' ContinueAsync: the handler calls the callback later.
                End Select
            Catch ex As Exception
                Console.Error.WriteLine("RequestHandler: " & ex.Message)
                callback.Continue(True)
            End Try
        End Sub

        Private Sub OnAuthRequired(p As Dictionary(Of String, Object))
            Dim id = CStr(p("requestId"))
            Dim challenge = DirectCast(p("authChallenge"), Dictionary(Of String, Object))
            Dim callback As New AuthCallback(Me, id)
            Try
                Dim origin As New Uri(CStr(challenge("origin")))
                Dim handler = RequestHandler
                If handler Is Nothing OrElse Not handler.GetAuthCredentials(Me, GetBrowser(), CStr(challenge("origin")), CStr(Cdp.Val(challenge, "source")) = "Proxy",
                                                                            origin.Host, origin.Port, CStr(If(Cdp.Val(challenge, "realm"), "")),
                                                                            CStr(If(Cdp.Val(challenge, "scheme"), "")), callback) Then
                    callback.Cancel()
                End If
            Catch ex As Exception
                Console.Error.WriteLine("GetAuthCredentials: " & ex.Message)
                callback.Cancel()
            End Try
        End Sub

        ''' <summary>CDP's resourceType as CEF's: a Document is the main or a sub frame.</summary>
        Private Shared Function MapResourceType(type As String, frame As IFrame, url As String) As ResourceType
            Select Case type
                Case "Document" : Return If(frame Is Nothing OrElse frame.IsMain, ResourceType.MainFrame, ResourceType.SubFrame)
                Case "Stylesheet" : Return ResourceType.Stylesheet
                Case "Script" : Return ResourceType.Script
                ' Favicon comes only from a url ending in /favicon.ico, so a favicon served from
                ' another path counts as Image here, where CEF marks favicon requests as such
                ' whatever their url.
                Case "Image" : Return If(url.EndsWith("/favicon.ico"), ResourceType.Favicon, ResourceType.Image)
                Case "Font" : Return ResourceType.FontResource
                Case "Media", "TextTrack" : Return ResourceType.Media
                Case "XHR", "Fetch", "EventSource" : Return ResourceType.Xhr
                Case "Prefetch" : Return ResourceType.Prefetch
                Case "Ping" : Return ResourceType.Ping
                Case "CSPViolationReport" : Return ResourceType.CspReport
                Case Else : Return If(url.EndsWith("/favicon.ico"), ResourceType.Favicon, ResourceType.SubResource)
            End Select
        End Function

        ''' <summary>A paused request as CefSharp's IRequest.</summary>
        Private Class CdpRequest
            Implements IRequest
            Private ReadOnly _url, _method As String
            Private ReadOnly _type As ResourceType
            Friend Sub New(url As String, method As String, type As ResourceType)
                _url = url
                _method = method
                _type = type
            End Sub
            Public ReadOnly Property Url As String Implements IRequest.Url
                Get
                    Return _url
                End Get
            End Property
            Public ReadOnly Property Method As String Implements IRequest.Method
                Get
                    Return _method
                End Get
            End Property
            Public ReadOnly Property ResourceType As ResourceType Implements IRequest.ResourceType
                Get
                    Return _type
                End Get
            End Property
        End Class

        ''' <summary>Answers one paused request once: Fetch.continueRequest or Fetch.failRequest.</summary>
        Private Class RequestCallback
            Implements IRequestCallback
            Private ReadOnly Owner As ChromiumWebBrowser
            Private ReadOnly Id As String
            Private Done As Integer
            Friend Sub New(owner As ChromiumWebBrowser, id As String)
                Me.Owner = owner
                Me.Id = id
            End Sub
            Public Sub [Continue](allow As Boolean) Implements IRequestCallback.Continue
                If Threading.Interlocked.Exchange(Done, 1) = 1 Then Return
                If allow Then
                    Owner.Send("Fetch.continueRequest", Cdp.Dict("requestId", Id))
                Else
                    Owner.Send("Fetch.failRequest", Cdp.Dict("requestId", Id, "errorReason", "Aborted"))
                End If
            End Sub
            Public Sub Cancel() Implements IRequestCallback.Cancel
                [Continue](False)
            End Sub
        End Class

        ''' <summary>Answers one authentication challenge once: Fetch.continueWithAuth.</summary>
        Private Class AuthCallback
            Implements IAuthCallback
            Private ReadOnly Owner As ChromiumWebBrowser
            Private ReadOnly Id As String
            Private Done As Integer
            Friend Sub New(owner As ChromiumWebBrowser, id As String)
                Me.Owner = owner
                Me.Id = id
            End Sub
            Public Sub [Continue](username As String, password As String) Implements IAuthCallback.Continue
                If Threading.Interlocked.Exchange(Done, 1) = 1 Then Return
                Owner.Send("Fetch.continueWithAuth", Cdp.Dict("requestId", Id, "authChallengeResponse",
                           Cdp.Dict("response", "ProvideCredentials", "username", If(username, ""), "password", If(password, ""))))
            End Sub
            Public Sub Cancel() Implements IAuthCallback.Cancel
                If Threading.Interlocked.Exchange(Done, 1) = 1 Then Return
                Owner.Send("Fetch.continueWithAuth", Cdp.Dict("requestId", Id, "authChallengeResponse", Cdp.Dict("response", "CancelAuth")))
            End Sub
        End Class
    End Class
End Namespace
