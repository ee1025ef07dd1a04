' Stand-in for CefSharp: pop-ups (window.open, links with a target) offered to LifeSpanHandler.OnBeforePopup before they
' run, and the set-up of this stand-in's extra DevTools domains when a page is attached.
' Every new page target is auto-attached paused (Target.setAutoAttach on the browser with waitForDebuggerOnStart): pages
' that are no pop-up of a ChromiumWebBrowser go on at once; a pop-up waits for OnBeforePopup, with the url and name
' that its opener's Page.windowOpen told. A pop-up opened on about:blank and then sent elsewhere by its opener runs
' until that navigation is known (or 2 s passed), so the handler gets the real url; that page has then been requested.
' A pop-up that the handler lets open stays a hidden headless page; one given a newBrowser is closed and its url
' loaded into newBrowser.
Imports CefSharp.Internals

Namespace CefSharp.WinForms
    Partial Public Class ChromiumWebBrowser
        ''' <summary>The browsers whose page is attached, to route browser-level events.</summary>
        Private Shared ReadOnly Live As New List(Of ChromiumWebBrowser)
        Private Shared SharedStarted As Boolean
        ''' <summary>The opener of each pop-up target (a pop-up's main frame id is its target id).</summary>
        Private Shared ReadOnly PopupOpeners As New Collections.Concurrent.ConcurrentDictionary(Of String, String)
        ''' <summary>Page.windowOpen events not yet matched with their pop-up target.</summary>
        Private ReadOnly WindowOpens As New Queue(Of Dictionary(Of String, Object))
        ''' <summary>About:blank pop-ups waiting for their first real url: targetId to (sessionId, windowOpen).</summary>
        Private ReadOnly BlankPopups As New Dictionary(Of String, KeyValuePair(Of String, Dictionary(Of String, Object)))

        Private Sub OnPageAttached()
            Dim first As Boolean
            SyncLock Live
                Live.Add(Me)
                first = Not SharedStarted
                SharedStarted = True
            End SyncLock
            If first Then
                AddHandler Cdp.BrowserEvent, AddressOf OnSharedBrowserEvent
                Try
                    Cdp.Send("Target.setAutoAttach", Cdp.Dict("autoAttach", True, "waitForDebuggerOnStart", True, "flatten", True,
                                                               "filter", New Object() {Cdp.Dict("type", "page")})).Wait()
                    StartDownloadBehavior()
                Catch ex As Exception
                    Console.Error.WriteLine("CefSharp stand-in: pop-ups or downloads are not watched: " & If(ex.InnerException, ex).Message)
                End Try
            End If
            AddHandler CdpEvent, AddressOf OnPopupEvent
            StartRequests()
            StartDownloads()
            StartDialogs()
            StartPainting()
        End Sub

        Private Sub OnBrowserClosing()
            SyncLock Live
                Live.Remove(Me)
            End SyncLock
            Host.CloseDevTools()
            StopPainting()
            Dim dialog = JsDialog
            JsDialog = Nothing
            If dialog IsNot Nothing Then dialog.Close()
        End Sub

        ''' <summary>The attached browser that owns a target or frame id, or Nothing.</summary>
        Friend Shared Function BrowserOf(Optional targetId As String = Nothing, Optional frameId As String = Nothing) As ChromiumWebBrowser
            SyncLock Live
                For Each b In Live
                    If targetId IsNot Nothing AndAlso b.TargetId = targetId Then Return b
                    If frameId IsNot Nothing AndAlso b.FrameById(frameId) IsNot Nothing Then Return b
                Next
            End SyncLock
            Return Nothing
        End Function

        ''' <summary>On the socket reader: lets every new page that is not a pop-up of a ChromiumWebBrowser run, and drops that
        ''' auto-attached session.</summary>
        Private Shared Sub OnSharedBrowserEvent(method As String, p As Dictionary(Of String, Object))
            If method <> "Target.attachedToTarget" Then
                If method.StartsWith("Browser.download") Then OnSharedDownloadEvent(method, p)
                Return
            End If
            ' Only auto-attached new pages wait; a session that ChromiumWebBrowser attached itself never does.
            If Not CBool(If(Cdp.Val(p, "waitingForDebugger"), False)) Then Return
            Dim info = TryCast(Cdp.Val(p, "targetInfo"), Dictionary(Of String, Object))
            Dim opener = CStr(Cdp.Val(info, "openerId"))
            If opener IsNot Nothing Then PopupOpeners(CStr(info("targetId"))) = opener
            If opener IsNot Nothing AndAlso BrowserOf(opener) IsNot Nothing Then Return
            Dim sid = CStr(p("sessionId"))
            Cdp.Send("Runtime.runIfWaitingForDebugger", Nothing, sid)
            Cdp.Send("Target.detachFromTarget", Cdp.Dict("sessionId", sid))
        End Sub

        Private Sub OnPopupEvent(method As String, p As Dictionary(Of String, Object))
            Select Case method
                Case "Page.windowOpen"
                    p("time") = Now
                    WindowOpens.Enqueue(p)
                Case "Target.attachedToTarget"
                    Dim info = DirectCast(p("targetInfo"), Dictionary(Of String, Object))
                    If CStr(Cdp.Val(info, "openerId")) <> TargetId OrElse Not CBool(Cdp.Val(p, "waitingForDebugger")) Then Return
                    ' A window.open that reused a named window made no target: its entry is dropped once it is old.
                    Do While WindowOpens.Count > 0 AndAlso (Now - CDate(WindowOpens.Peek()("time"))).TotalSeconds > 5
                        WindowOpens.Dequeue()
                    Loop
                    Dim open = If(WindowOpens.Count > 0, WindowOpens.Dequeue(), Cdp.Dict("url", CStr(Cdp.Val(info, "url")), "windowName", "", "userGesture", False))
                    open("openerFrameId") = Cdp.Val(info, "openerFrameId")
                    Dim target = CStr(info("targetId"))
                    Dim sid = CStr(p("sessionId"))
                    Dim url = CStr(If(Cdp.Val(open, "url"), ""))
                    If url = "" OrElse url = "about:blank" Then
                        ' Its opener may send it elsewhere: let it run until its url is known.
                        BlankPopups(target) = New KeyValuePair(Of String, Dictionary(Of String, Object))(sid, open)
                        Cdp.Send("Runtime.runIfWaitingForDebugger", Nothing, sid)
                        Task.Delay(2000).ContinueWith(Sub(t) Post(Sub() DecideBlankPopup(target, Nothing)))
                    Else
                        DecidePopup(target, sid, url, open, True)
                    End If
                Case "Target.targetInfoChanged"
                    Dim info = DirectCast(p("targetInfo"), Dictionary(Of String, Object))
                    Dim url = CStr(Cdp.Val(info, "url"))
                    If Not String.IsNullOrEmpty(url) AndAlso url <> "about:blank" Then DecideBlankPopup(CStr(info("targetId")), url)
                Case "Target.targetDestroyed"
                    BlankPopups.Remove(CStr(p("targetId")))
            End Select
        End Sub

        Private Sub DecideBlankPopup(target As String, url As String)
            Dim waiting As KeyValuePair(Of String, Dictionary(Of String, Object)) = Nothing
            If Not BlankPopups.TryGetValue(target, waiting) Then Return
            BlankPopups.Remove(target)
            DecidePopup(target, waiting.Key, If(url, "about:blank"), waiting.Value, False)
        End Sub

        ''' <summary>Asks the LifeSpanHandler about a pop-up, then closes it, moves its url to newBrowser or lets it run.</summary>
        Private Sub DecidePopup(target As String, sessionId As String, url As String, open As Dictionary(Of String, Object), paused As Boolean)
            Dim handler = LifeSpanHandler
            Dim cancel = False
            Dim newBrowser As IWebBrowser = Nothing
            If handler IsNot Nothing Then
                Dim features = TryCast(Cdp.Val(open, "windowFeatures"), IList)
                Dim popup = features IsNot Nothing AndAlso features.Cast(Of Object).Any(Function(f) CStr(f).StartsWith("width") OrElse CStr(f).StartsWith("height") OrElse CStr(f) = "popup")
                Dim name = CStr(If(Cdp.Val(open, "windowName"), ""))
                Try
                    cancel = handler.OnBeforePopup(Me, GetBrowser(), If(FrameById(CStr(Cdp.Val(open, "openerFrameId"))), GetMainFrame()), url, If(name = "_blank", "", name),
                                                   If(popup, WindowOpenDisposition.NewPopup, WindowOpenDisposition.NewForegroundTab),
                                                   CBool(If(Cdp.Val(open, "userGesture"), False)), newBrowser)
                Catch ex As Exception
                    Console.Error.WriteLine("OnBeforePopup: " & ex.Message)
                End Try
            End If
            If cancel OrElse newBrowser IsNot Nothing Then
                Dim close = Sub() Cdp.Send("Target.closeTarget", Cdp.Dict("targetId", target))
                If paused Then
                    ' A paused pop-up can hold its opener's renderer, so it is let go first: with its requests held (nobody
                    ' answers Fetch.requestPaused for it) and its navigation replaced by about:blank before it closes, so
                    ' its url is never requested.
                    Cdp.Send("Fetch.enable", Cdp.Dict("patterns", New Object() {Cdp.Dict("urlPattern", "*")}), sessionId)
                    Cdp.Send("Runtime.runIfWaitingForDebugger", Nothing, sessionId)
                    Cdp.Send("Page.navigate", Cdp.Dict("url", "about:blank"), sessionId).ContinueWith(Sub(t) close())
                Else
                    close()
                End If
                If Not cancel Then newBrowser.Load(url)
            Else
                If paused Then Cdp.Send("Runtime.runIfWaitingForDebugger", Nothing, sessionId)
                Cdp.Send("Target.detachFromTarget", Cdp.Dict("sessionId", sessionId))
            End If
        End Sub
    End Class
End Namespace
