' Stand-in for CefSharp: downloads reported to DownloadHandler (OnBeforeDownload, OnDownloadUpdated) from the DevTools
' Browser.downloadWillBegin / downloadProgress events. Chromium writes each download into a temporary folder under its
' guid; when it completes the file is moved to the path given to IBeforeDownloadCallback.Continue ("" = the user's
' Downloads folder and the suggested name). showDialog is not honoured (there is no save dialog). A download whose
' OnBeforeDownload returns without Continue is cancelled. DevTools can cancel a download but not pause it:
' IDownloadItemCallback.Pause and Resume do nothing.
Imports CefSharp.Internals

Namespace CefSharp.WinForms
    Partial Public Class ChromiumWebBrowser
        Private Shared ReadOnly DownloadTemp As String = IO.Path.Combine(IO.Path.GetTempPath(), "csbrowser-downloads-" & Guid.NewGuid.ToString("N"))
        Private Shared LastDownloadId As Integer
        ''' <summary>The downloads of this browser by guid.</summary>
        Private ReadOnly Downloads As New Dictionary(Of String, DownloadState)
        ''' <summary>Mime type and Content-Disposition of the latest documents, by url (a download's response is one).</summary>
        Private ReadOnly DocumentHeaders As New Dictionary(Of String, String())

        Private Class DownloadState
            Implements IBeforeDownloadCallback, IDownloadItemCallback
            Friend Guid As String
            Friend Item As DownloadItem
            Friend Continued As Boolean
            Friend LastTime As DateTime
            Friend LastBytes As Long

            Public Sub [Continue](downloadPath As String, showDialog As Boolean) Implements IBeforeDownloadCallback.Continue
                If Continued Then Return
                Continued = True
                Dim name = If(String.IsNullOrEmpty(Item.SuggestedFileName), "download", Item.SuggestedFileName)
                ' CEF puts a blank path under the default temp directory. Here it goes to the
                ' user's Downloads folder, and a taken name is numbered: report.pdf becomes report
                ' (1).pdf, then report (2).pdf.
                If String.IsNullOrEmpty(downloadPath) Then
                    Dim folder = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "Downloads")
                    IO.Directory.CreateDirectory(folder)
                    downloadPath = IO.Path.Combine(folder, name)
                    Dim n = 1
                    Do While IO.File.Exists(downloadPath)
                        downloadPath = IO.Path.Combine(folder, IO.Path.GetFileNameWithoutExtension(name) & " (" & n & ")" & IO.Path.GetExtension(name))
                        n += 1
                    Loop
                ElseIf IO.Directory.Exists(downloadPath) Then
                    downloadPath = IO.Path.Combine(downloadPath, name)
                End If
                Item.FullPath = IO.Path.GetFullPath(downloadPath)
            End Sub

            Public Sub Cancel() Implements IDownloadItemCallback.Cancel
                Cdp.Send("Browser.cancelDownload", Cdp.Dict("guid", Guid))
            End Sub

            Public Sub Pause() Implements IDownloadItemCallback.Pause
            End Sub

            Public Sub [Resume]() Implements IDownloadItemCallback.Resume
            End Sub
        End Class

        ''' <summary>Once per process: downloads go to the temporary folder (Chromium makes it), with events.</summary>
        Private Shared Sub StartDownloadBehavior()
            AddHandler AppDomain.CurrentDomain.ProcessExit, Sub(s, e)
                                                                Try
                                                                    IO.Directory.Delete(DownloadTemp, True)
                                                                Catch
                                                                End Try
                                                            End Sub
            Cdp.Send("Browser.setDownloadBehavior", Cdp.Dict("behavior", "allowAndName", "downloadPath", DownloadTemp, "eventsEnabled", True)).Wait()
        End Sub

        ''' <summary>On the socket reader: passes a download event to the browser whose frame (or pop-up) started it.</summary>
        Private Shared Sub OnSharedDownloadEvent(method As String, p As Dictionary(Of String, Object))
            Dim guid = CStr(Cdp.Val(p, "guid"))
            Dim owner As ChromiumWebBrowser = Nothing
            SyncLock Live
                If method = "Browser.downloadWillBegin" Then
                    Dim frameId = CStr(Cdp.Val(p, "frameId"))
                    Dim opener As String = Nothing
                    If frameId IsNot Nothing Then PopupOpeners.TryGetValue(frameId, opener)
                    owner = If(BrowserOf(frameId:=frameId), BrowserOf(targetId:=opener))
                    ' A download from a page this stand-in does not know goes to the first browser with a handler.
                    If owner Is Nothing Then owner = Live.FirstOrDefault(Function(b) b.DownloadHandler IsNot Nothing)
                    If owner IsNot Nothing Then
                        SyncLock owner.Downloads
                            owner.Downloads(guid) = Nothing
                        End SyncLock
                    End If
                Else
                    owner = Live.FirstOrDefault(Function(b)
                                                    SyncLock b.Downloads
                                                        Return b.Downloads.ContainsKey(guid)
                                                    End SyncLock
                                                End Function)
                End If
            End SyncLock
            If owner IsNot Nothing Then owner.Post(Sub() owner.OnDownloadEvent(method, p))
        End Sub

        Private Sub StartDownloads()
            AddHandler CdpEvent, Sub(method, p)
                                     If method = "Network.responseReceived" Then NoteDocumentResponse(p)
                                 End Sub
        End Sub

        Private Sub OnDownloadEvent(method As String, p As Dictionary(Of String, Object))
            Dim guid = CStr(p("guid"))
            Dim st As DownloadState = Nothing
            SyncLock Downloads
                Downloads.TryGetValue(guid, st)
            End SyncLock
            If method = "Browser.downloadWillBegin" Then
                Dim url = CStr(p("url"))
                Dim headers As String() = Nothing
                SyncLock DocumentHeaders
                    DocumentHeaders.TryGetValue(url, headers)
                End SyncLock
                ' OriginalUrl is the same as Url here, while CEF keeps the address from before
                ' redirects. MimeType and ContentDisposition stay empty unless a Document response
                ' for the same url was noted.
                st = New DownloadState With {.Guid = guid, .LastTime = Now, .Item = New DownloadItem With {
                    .Id = Threading.Interlocked.Increment(LastDownloadId), .Url = url, .OriginalUrl = url,
                    .SuggestedFileName = CStr(If(Cdp.Val(p, "suggestedFilename"), "")), .FullPath = "",
                    .MimeType = If(headers Is Nothing, "", headers(0)), .ContentDisposition = If(headers Is Nothing, "", headers(1)),
                    .StartTime = Now, .IsValid = True, .IsInProgress = True}}
                SyncLock Downloads
                    Downloads(guid) = st
                End SyncLock
                Dim handler = DownloadHandler
                Try
                    If handler IsNot Nothing Then handler.OnBeforeDownload(Me, GetBrowser(), st.Item, st)
                Catch ex As Exception
                    Console.Error.WriteLine("OnBeforeDownload: " & ex.Message)
                End Try
                If Not st.Continued Then
                    st.Cancel()
                    Return
                End If
                ' The first update tells the path before any byte arrives, as CEF does.
                ReportDownload(st)
                Return
            End If
            If st Is Nothing Then Return
            Dim temp = CStr(If(Cdp.Val(p, "filePath"), IO.Path.Combine(DownloadTemp, guid)))
            Dim state = CStr(p("state"))
            If Not st.Continued Then
                ' Cancelled before it began: its end is only cleaned up.
                If state <> "inProgress" Then
                    SyncLock Downloads
                        Downloads.Remove(guid)
                    End SyncLock
                    Try
                        If IO.File.Exists(temp) Then IO.File.Delete(temp)
                    Catch
                    End Try
                End If
                Return
            End If
            Dim item = st.Item
            item.TotalBytes = CLng(If(Cdp.Val(p, "totalBytes"), 0))
            item.ReceivedBytes = CLng(If(Cdp.Val(p, "receivedBytes"), 0))
            Dim seconds = (Now - st.LastTime).TotalSeconds
            If seconds > 0.2 Then
                item.CurrentSpeed = CLng((item.ReceivedBytes - st.LastBytes) / seconds)
                st.LastTime = Now
                st.LastBytes = item.ReceivedBytes
            End If
            ' An unknown total gives 0 here, where CEF's percent complete is -1.
            item.PercentComplete = If(item.TotalBytes > 0, CInt(item.ReceivedBytes * 100 \ item.TotalBytes), 0)
            Select Case state
                Case "completed"
                    Try
                        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(item.FullPath))
                        If IO.File.Exists(item.FullPath) Then IO.File.Delete(item.FullPath)
                        IO.File.Move(temp, item.FullPath)
                        item.IsComplete = True
                        item.PercentComplete = 100
                        If item.TotalBytes <= 0 Then item.TotalBytes = item.ReceivedBytes
                    Catch ex As Exception
                        Console.Error.WriteLine("Download " & item.Url & ": could not write " & item.FullPath & ": " & ex.Message)
                        item.IsCancelled = True
                    End Try
                    item.IsInProgress = False
                    item.EndTime = Now
                    SyncLock Downloads
                        Downloads.Remove(guid)
                    End SyncLock
                Case "canceled"
                    item.IsInProgress = False
                    item.IsCancelled = True
                    item.EndTime = Now
                    Try
                        If IO.File.Exists(temp) Then IO.File.Delete(temp)
                    Catch
                    End Try
                    SyncLock Downloads
                        Downloads.Remove(guid)
                    End SyncLock
            End Select
            ReportDownload(st)
        End Sub

        Private Sub ReportDownload(st As DownloadState)
            Dim handler = DownloadHandler
            If handler Is Nothing Then Return
            Try
                handler.OnDownloadUpdated(Me, GetBrowser(), st.Item, st)
            Catch ex As Exception
                Console.Error.WriteLine("OnDownloadUpdated: " & ex.Message)
            End Try
        End Sub

        ''' <summary>Keeps the mime type and Content-Disposition of document responses for a download that may follow.</summary>
        Private Sub NoteDocumentResponse(p As Dictionary(Of String, Object))
            If CStr(Cdp.Val(p, "type")) <> "Document" Then Return
            Dim r = TryCast(Cdp.Val(p, "response"), Dictionary(Of String, Object))
            If r Is Nothing Then Return
            Dim headers = TryCast(Cdp.Val(r, "headers"), Dictionary(Of String, Object))
            Dim disposition = ""
            If headers IsNot Nothing Then
                For Each h In headers
                    If String.Equals(h.Key, "Content-Disposition", StringComparison.OrdinalIgnoreCase) Then disposition = CStr(h.Value)
                Next
            End If
            SyncLock DocumentHeaders
                If DocumentHeaders.Count > 50 Then DocumentHeaders.Clear()
                DocumentHeaders(CStr(r("url"))) = {CStr(If(Cdp.Val(r, "mimeType"), "")), disposition}
            End SyncLock
        End Sub
    End Class
End Namespace
