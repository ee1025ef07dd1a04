' Stand-in for CefSharp: starts the one headless Chromium of the process and talks the DevTools protocol to it
' over one WebSocket (flat sessions: each page's commands and events carry its sessionId).
Imports System.Collections.Concurrent
Imports System.Net.WebSockets
Imports System.Threading
Imports System.Web.Script.Serialization

Namespace CefSharp.Internals
    ''' <summary>
    ''' Unlike CefSharp, which hosts CEF inside the process through its own native libraries, this
    ''' stub starts a separate headless Chromium and sends DevTools protocol commands to it over a
    ''' WebSocket. Its timing, threads and failures therefore show nothing about how CefSharp
    ''' behaves.
    ''' </summary>
    Friend NotInheritable Class Cdp
        Private Shared ReadOnly Gate As New Object
        Private Shared Chromium As Process
        Private Shared Socket As ClientWebSocket
        Private Shared UserDataDir As String
        Private Shared NextId As Integer
        Private Shared ReadOnly Pending As New ConcurrentDictionary(Of Integer, TaskCompletionSource(Of Dictionary(Of String, Object)))
        Private Shared ReadOnly Outbox As New BlockingCollection(Of Byte())
        ''' <summary>Page sessions by sessionId; events of other sessions are dropped.</summary>
        Friend Shared ReadOnly Sessions As New ConcurrentDictionary(Of String, WinForms.ChromiumWebBrowser)
        ''' <summary>Browser-level events (no sessionId), raised on the socket reader: handlers only Post.</summary>
        Friend Shared Event BrowserEvent(method As String, params As Dictionary(Of String, Object))
        Friend Shared Port As Integer
        Private Shared Failure As Exception

        Friend Shared Function NewSerializer() As JavaScriptSerializer
            Return New JavaScriptSerializer With {.MaxJsonLength = Integer.MaxValue, .RecursionLimit = 10000}
        End Function

        ''' <summary>Starts Chromium and connects, once per process. Blocks; call it off the UI thread.</summary>
        Friend Shared Sub EnsureStarted()
            SyncLock Gate
                If Failure IsNot Nothing Then Throw New InvalidOperationException("Chromium could not be started: " & Failure.Message, Failure)
                If Socket IsNot Nothing Then Return
                Try
                    Start()
                Catch ex As Exception
                    Failure = ex
                    Throw
                End Try
            End SyncLock
        End Sub

        Private Shared Sub Start()
            Dim exe = Environment.GetEnvironmentVariable("CSBROWSER_CHROMIUM")
            If String.IsNullOrEmpty(exe) Then exe = WinForms.ChromiumWebBrowser.ChromiumPath
            UserDataDir = IO.Path.Combine(IO.Path.GetTempPath(), "csbrowser-chromium-" & Guid.NewGuid.ToString("N"))
            IO.Directory.CreateDirectory(UserDataDir)
            ' Site isolation and the back-forward cache are off so that every frame lives in the page's own
            ' session and every document gets a fresh script context. --allow-file-access-from-files is not passed:
            ' file: pages keep Chromium's (and CEF's) default, whatever BrowserSettings.UniversalAccessFromFileUrls says.
            Dim args = "--headless --no-sandbox --disable-gpu --no-first-run --disable-background-networking " &
                "--disable-component-update --disable-sync --disable-quic --disable-dev-shm-usage --mute-audio " &
                "--password-store=basic --disable-site-isolation-trials " &
                "--disable-features=site-per-process,IsolateOrigins,BackForwardCache,Translate " &
                "--remote-debugging-port=0 --remote-debugging-address=127.0.0.1 " &
                """--user-data-dir=" & UserDataDir & """ about:blank"
            Dim psi As New ProcessStartInfo(exe, args) With {.UseShellExecute = False, .RedirectStandardError = True,
                .RedirectStandardOutput = True, .CreateNoWindow = True}
            Chromium = Process.Start(psi)
            AddHandler AppDomain.CurrentDomain.ProcessExit, AddressOf Shutdown
            AddHandler AppDomain.CurrentDomain.DomainUnload, AddressOf Shutdown
            Dim wsUrl As String = Nothing
            Dim found As New ManualResetEventSlim
            Dim errLines As New Text.StringBuilder
            Dim reader As New Thread(
                Sub()
                    Try
                        Do
                            Dim line = Chromium.StandardError.ReadLine()
                            If line Is Nothing Then Exit Do
                            If wsUrl Is Nothing Then
                                Dim i = line.IndexOf("ws://")
                                If line.Contains("DevTools listening on") AndAlso i >= 0 Then
                                    wsUrl = line.Substring(i).Trim()
                                    found.Set()
                                ElseIf errLines.Length < 4000 Then
                                    errLines.AppendLine(line)
                                End If
                            End If
                        Loop
                    Catch
                    End Try
                    found.Set()
                End Sub) With {.IsBackground = True, .Name = "Chromium stderr"}
            reader.Start()
            Dim outReader As New Thread(
                Sub()
                    Try
                        Do While Chromium.StandardOutput.ReadLine() IsNot Nothing
                        Loop
                    Catch
                    End Try
                End Sub) With {.IsBackground = True, .Name = "Chromium stdout"}
            outReader.Start()
            If Not found.Wait(60000) OrElse wsUrl Is Nothing Then
                Try
                    Chromium.Kill()
                Catch
                End Try
                Throw New InvalidOperationException("No DevTools endpoint from '" & exe & "': " & errLines.ToString())
            End If
            Port = New Uri(wsUrl).Port
            Dim ws As New ClientWebSocket
            ws.Options.KeepAliveInterval = TimeSpan.Zero
            ws.ConnectAsync(New Uri(wsUrl), CancellationToken.None).Wait()
            Socket = ws
            Dim rd As New Thread(AddressOf ReadLoop) With {.IsBackground = True, .Name = "CDP reader"}
            rd.Start()
            Dim wr As New Thread(AddressOf WriteLoop) With {.IsBackground = True, .Name = "CDP writer"}
            wr.Start()
            Send("Target.setDiscoverTargets", New Dictionary(Of String, Object) From {{"discover", True}}).Wait()
        End Sub

        Private Shared Sub Shutdown(sender As Object, e As EventArgs)
            Dim p = Chromium
            Chromium = Nothing
            If p Is Nothing Then Return
            Try
                If Not p.HasExited Then p.Kill()
                p.WaitForExit(3000)
            Catch
            End Try
            Try
                IO.Directory.Delete(UserDataDir, True)
            Catch
            End Try
        End Sub

        ''' <summary>Sends one command; the task completes (off the reader thread) with its "result" object, or faults on a protocol error.</summary>
        Friend Shared Function Send(method As String, Optional params As Object = Nothing, Optional sessionId As String = Nothing) As Task(Of Dictionary(Of String, Object))
            Dim tcs As New TaskCompletionSource(Of Dictionary(Of String, Object))(TaskCreationOptions.RunContinuationsAsynchronously)
            If Socket Is Nothing Then
                tcs.SetException(New InvalidOperationException("Chromium is not connected"))
                Return tcs.Task
            End If
            Dim id = Interlocked.Increment(NextId)
            Dim msg As New Dictionary(Of String, Object) From {{"id", id}, {"method", method},
                {"params", If(params, New Dictionary(Of String, Object))}}
            If sessionId IsNot Nothing Then msg("sessionId") = sessionId
            Pending(id) = tcs
            Try
                Outbox.Add(Text.Encoding.UTF8.GetBytes(NewSerializer().Serialize(msg)))
            Catch ex As Exception
                Pending.TryRemove(id, Nothing)
                tcs.TrySetException(ex)
            End Try
            Return tcs.Task
        End Function

        Private Shared Sub WriteLoop()
            For Each bytes In Outbox.GetConsumingEnumerable()
                Try
                    Socket.SendAsync(New ArraySegment(Of Byte)(bytes), WebSocketMessageType.Text, True, CancellationToken.None).Wait()
                Catch ex As Exception
                    Console.Error.WriteLine("CDP send failed: " & ex.Message)
                End Try
            Next
        End Sub

        Private Shared Sub ReadLoop()
            Dim buffer(65535) As Byte
            Dim js = NewSerializer()
            Dim ms As New IO.MemoryStream
            Try
                Do
                    ms.SetLength(0)
                    Dim r As WebSocketReceiveResult
                    Do
                        r = Socket.ReceiveAsync(New ArraySegment(Of Byte)(buffer), CancellationToken.None).Result
                        If r.MessageType = WebSocketMessageType.Close Then Throw New WebSocketException("closed by Chromium")
                        ms.Write(buffer, 0, r.Count)
                    Loop Until r.EndOfMessage
                    Dim json = Text.Encoding.UTF8.GetString(ms.GetBuffer(), 0, CInt(ms.Length))
                    Dim msg As Dictionary(Of String, Object)
                    Try
                        msg = js.Deserialize(Of Dictionary(Of String, Object))(json)
                    Catch ex As Exception
                        Console.Error.WriteLine("CDP: bad message: " & ex.Message)
                        Continue Do
                    End Try
                    Dispatch(msg)
                Loop
            Catch ex As Exception
                For Each k In Pending.Keys.ToList()
                    Dim t As TaskCompletionSource(Of Dictionary(Of String, Object)) = Nothing
                    If Pending.TryRemove(k, t) Then t.TrySetException(New InvalidOperationException("DevTools connection lost: " & ex.Message))
                Next
            End Try
        End Sub

        Private Shared Sub Dispatch(msg As Dictionary(Of String, Object))
            If msg.ContainsKey("id") Then
                Dim t As TaskCompletionSource(Of Dictionary(Of String, Object)) = Nothing
                If Pending.TryRemove(CInt(msg("id")), t) Then
                    If msg.ContainsKey("error") Then
                        Dim er = TryCast(msg("error"), Dictionary(Of String, Object))
                        Dim text = If(er IsNot Nothing AndAlso er.ContainsKey("message"), CStr(er("message")), "protocol error")
                        If er IsNot Nothing AndAlso er.ContainsKey("data") Then text &= ": " & CStr(er("data"))
                        t.TrySetException(New CdpException(text))
                    Else
                        t.TrySetResult(If(TryCast(Val(msg, "result"), Dictionary(Of String, Object)), New Dictionary(Of String, Object)))
                    End If
                End If
                Return
            End If
            Dim method = CStr(Val(msg, "method"))
            Dim params = If(TryCast(Val(msg, "params"), Dictionary(Of String, Object)), New Dictionary(Of String, Object))
            Dim sid = TryCast(Val(msg, "sessionId"), String)
            If sid IsNot Nothing Then
                Dim b As WinForms.ChromiumWebBrowser = Nothing
                If Sessions.TryGetValue(sid, b) Then b.OnCdpMessage(method, params)
            Else
                Try
                    RaiseEvent BrowserEvent(method, params)
                Catch ex As Exception
                    Console.Error.WriteLine("CDP browser event handler: " & ex.Message)
                End Try
            End If
        End Sub

        ''' <summary>Value of a key, or Nothing.</summary>
        Friend Shared Function Val(d As Dictionary(Of String, Object), key As String) As Object
            Dim v As Object = Nothing
            If d IsNot Nothing AndAlso d.TryGetValue(key, v) Then Return v
            Return Nothing
        End Function

        Friend Shared Function Dict(ParamArray pairs() As Object) As Dictionary(Of String, Object)
            Dim d As New Dictionary(Of String, Object)
            For i = 0 To pairs.Length - 2 Step 2
                d(CStr(pairs(i))) = pairs(i + 1)
            Next
            Return d
        End Function
    End Class

    ''' <summary>A DevTools protocol error reply.</summary>
    Friend Class CdpException
        Inherits Exception
        Friend Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class
End Namespace
