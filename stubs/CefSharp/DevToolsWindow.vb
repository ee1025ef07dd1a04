' Stand-in for CefSharp: ShowDevTools / CloseDevTools. Chromium's DevTools front end for the page, served by the headless
' Chromium's DevTools port, runs in a window of its own: a second, windowed Chromium in app mode with its own profile.
' inspectElementAtX/Y are not used.

Namespace CefSharp.WinForms
    Partial Friend Class BrowserHost
        Private DevToolsProcess As Process
        Private DevToolsProfile As String

        Public Sub ShowDevTools(Optional windowInfo As IWindowInfo = Nothing, Optional inspectElementAtX As Integer = 0, Optional inspectElementAtY As Integer = 0) Implements IBrowserHost.ShowDevTools
            ' A DevTools window that is already open is left as it is, whereas CEF's ShowDevTools
            ' focuses it. Without a known page target, nothing opens.
            If DevToolsProcess IsNot Nothing AndAlso Not DevToolsProcess.HasExited Then Return
            If Owner.TargetId Is Nothing Then Return
            Dim exe = Environment.GetEnvironmentVariable("CSBROWSER_CHROMIUM")
            If String.IsNullOrEmpty(exe) Then exe = ChromiumWebBrowser.ChromiumPath
            Dim port = ChromiumWebBrowser.DevToolsPort
            DevToolsProfile = IO.Path.Combine(IO.Path.GetTempPath(), "csbrowser-devtools-" & Guid.NewGuid.ToString("N"))
            Dim args = "--no-sandbox --no-first-run --disable-background-networking --disable-component-update --disable-sync " &
                """--user-data-dir=" & DevToolsProfile & """ " &
                "--app=http://127.0.0.1:" & port & "/devtools/inspector.html?ws=127.0.0.1:" & port & "/devtools/page/" & Owner.TargetId
            ' Only the position and size of windowInfo are used. Its other settings, such as a
            ' parent window, have no effect here.
            If windowInfo IsNot Nothing Then
                If windowInfo.X <> 0 OrElse windowInfo.Y <> 0 Then args &= " --window-position=" & windowInfo.X & "," & windowInfo.Y
                If windowInfo.Width > 0 AndAlso windowInfo.Height > 0 Then args &= " --window-size=" & windowInfo.Width & "," & windowInfo.Height
            End If
            Try
                DevToolsProcess = Process.Start(New ProcessStartInfo(exe, args) With {.UseShellExecute = False, .RedirectStandardError = True, .RedirectStandardOutput = True})
                DevToolsProcess.BeginErrorReadLine()
                DevToolsProcess.BeginOutputReadLine()
            Catch ex As Exception
                Console.Error.WriteLine("ShowDevTools: " & ex.Message)
            End Try
        End Sub

        Public Sub CloseDevTools() Implements IBrowserHost.CloseDevTools
            Dim p = DevToolsProcess
            DevToolsProcess = Nothing
            If p Is Nothing Then Return
            Try
                If Not p.HasExited Then p.Kill()
                p.WaitForExit(3000)
            Catch
            End Try
            ' Chromium's helper processes may still write there for a moment.
            Dim profile = DevToolsProfile
            Task.Run(Sub()
                         For i = 1 To 10
                             Try
                                 Threading.Thread.Sleep(500)
                                 IO.Directory.Delete(profile, True)
                                 If Not IO.Directory.Exists(profile) Then Return
                             Catch
                             End Try
                         Next
                     End Sub)
        End Sub
    End Class
End Namespace
