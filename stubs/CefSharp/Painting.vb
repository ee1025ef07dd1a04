' Stand-in for CefSharp: what the control shows and how a person uses it. The page's screencast frames
' (Page.startScreencast, at most about 20 a second) are painted in OnPaint; clicks, the wheel and typed text go to the page
' through Input.dispatchMouseEvent, Input.insertText and Input.dispatchKeyEvent.
Imports CefSharp.Internals

Namespace CefSharp.WinForms
    Partial Public Class ChromiumWebBrowser
        Private ReadOnly ScreenLock As New Object
        Private Screen As Bitmap
        Private LastFrame As DateTime
        Private LastMove As DateTime
        Private PressedClicks As Integer = 1

        ''' <summary>
        ''' CefSharp.WinForms hosts Chromium's own child window. Here the page is only a picture:
        ''' each screencast frame is a JPEG at quality 85, drawn unscaled in OnPaint.
        ''' </summary>
        Private Sub StartPainting()
            AddHandler CdpEvent, AddressOf OnPaintEvent
            Send("Page.startScreencast", Cdp.Dict("format", "jpeg", "quality", 85, "everyNthFrame", 1))
        End Sub

        Private Sub StopPainting()
            SyncLock ScreenLock
                If Screen IsNot Nothing Then Screen.Dispose()
                Screen = Nothing
            End SyncLock
        End Sub

        Private Sub OnPaintEvent(method As String, p As Dictionary(Of String, Object))
            If method <> "Page.screencastFrame" Then Return
            Dim frame As Bitmap = Nothing
            Try
                Using ms As New IO.MemoryStream(Convert.FromBase64String(CStr(p("data"))))
                    Using img = Image.FromStream(ms)
                        frame = New Bitmap(img)
                    End Using
                End Using
            Catch ex As Exception
                Console.Error.WriteLine("Screencast frame: " & ex.Message)
            End Try
            If frame IsNot Nothing Then
                SyncLock ScreenLock
                    If IsDisposed Then
                        frame.Dispose()
                    Else
                        If Screen IsNot Nothing Then Screen.Dispose()
                        Screen = frame
                    End If
                End SyncLock
                If IsHandleCreated AndAlso Not IsDisposed Then
                    Try
                        BeginInvoke(New Action(Sub() Invalidate()))
                    Catch
                    End Try
                End If
            End If
            ' The next frame comes after the acknowledgement: holding it back keeps to about 20 frames a second.
            Dim wait = CInt(50 - Math.Min(50, (Now - LastFrame).TotalMilliseconds))
            LastFrame = Now
            Dim ack = Cdp.Dict("sessionId", p("sessionId"))
            If wait > 0 Then
                Task.Delay(wait).ContinueWith(Sub(t) Send("Page.screencastFrameAck", ack))
            Else
                Send("Page.screencastFrameAck", ack)
            End If
        End Sub

        Protected Overrides Sub OnPaintBackground(e As PaintEventArgs)
            If Screen Is Nothing Then MyBase.OnPaintBackground(e)
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            SyncLock ScreenLock
                If Screen IsNot Nothing Then
                    e.Graphics.DrawImage(Screen, 0, 0, Screen.Width, Screen.Height)
                    If Screen.Width < ClientSize.Width Then e.Graphics.FillRectangle(SystemBrushes.Window, Screen.Width, 0, ClientSize.Width - Screen.Width, ClientSize.Height)
                    If Screen.Height < ClientSize.Height Then e.Graphics.FillRectangle(SystemBrushes.Window, 0, Screen.Height, ClientSize.Width, ClientSize.Height - Screen.Height)
                End If
            End SyncLock
            MyBase.OnPaint(e)
        End Sub

        ' ---- input ----

        Private Sub SendMouse(type As String, e As MouseEventArgs, clicks As Integer)
            If Not _initialized Then Return
            Dim button = "none"
            Select Case e.Button
                Case MouseButtons.Left : button = "left"
                Case MouseButtons.Right : button = "right"
                Case MouseButtons.Middle : button = "middle"
            End Select
            Dim p = Cdp.Dict("type", type, "x", e.X, "y", e.Y, "button", button, "clickCount", clicks, "modifiers", Modifiers())
            If type = "mouseWheel" Then
                p("deltaX") = 0
                p("deltaY") = -e.Delta
            End If
            Send("Input.dispatchMouseEvent", p)
        End Sub

        Private Shared Function Modifiers() As Integer
            Dim m = 0
            If (ModifierKeys And Keys.Alt) = Keys.Alt Then m = m Or 1
            If (ModifierKeys And Keys.Control) = Keys.Control Then m = m Or 2
            If (ModifierKeys And Keys.Shift) = Keys.Shift Then m = m Or 8
            Return m
        End Function

        Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
            If Not Focused Then Focus()
            PressedClicks = Math.Max(1, e.Clicks)
            SendMouse("mousePressed", e, PressedClicks)
            MyBase.OnMouseDown(e)
        End Sub

        Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
            SendMouse("mouseReleased", e, PressedClicks)
            MyBase.OnMouseUp(e)
        End Sub

        ''' <summary>
        ''' CefSharp.WinForms's native browser window receives every mouse move itself, so this
        ''' throttling happens only in the stub.
        ''' </summary>
        Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
            ' Hover and drag selection; at most one move each 40 ms.
            If (Now - LastMove).TotalMilliseconds >= 40 Then
                LastMove = Now
                SendMouse("mouseMoved", e, 0)
            End If
            MyBase.OnMouseMove(e)
        End Sub

        Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
            SendMouse("mouseWheel", e, 0)
            MyBase.OnMouseWheel(e)
        End Sub

        Protected Overrides Sub OnKeyPress(e As KeyPressEventArgs)
            ' Ctrl combinations without Alt are never inserted, and KeyName covers only 13 named
            ' keys, so shortcuts such as Ctrl+C or F5 produce no key events in the page. In
            ' CefSharp the native browser window receives them.
            If _initialized AndAlso e.KeyChar >= " "c AndAlso (ModifierKeys And (Keys.Control Or Keys.Alt)) <> Keys.Control Then
                Send("Input.insertText", Cdp.Dict("text", e.KeyChar.ToString()))
                e.Handled = True
            End If
            MyBase.OnKeyPress(e)
        End Sub

        ''' <summary>The keys sent as key events (name, code); typed characters go through OnKeyPress.</summary>
        Private Shared Function KeyName(k As Keys) As String()
            Select Case k
                Case Keys.Enter : Return {"Enter", "Enter"}
                Case Keys.Back : Return {"Backspace", "Backspace"}
                Case Keys.Tab : Return {"Tab", "Tab"}
                Case Keys.Delete : Return {"Delete", "Delete"}
                Case Keys.Escape : Return {"Escape", "Escape"}
                Case Keys.Left : Return {"ArrowLeft", "ArrowLeft"}
                Case Keys.Right : Return {"ArrowRight", "ArrowRight"}
                Case Keys.Up : Return {"ArrowUp", "ArrowUp"}
                Case Keys.Down : Return {"ArrowDown", "ArrowDown"}
                Case Keys.Home : Return {"Home", "Home"}
                Case Keys.End : Return {"End", "End"}
                Case Keys.PageUp : Return {"PageUp", "PageUp"}
                Case Keys.PageDown : Return {"PageDown", "PageDown"}
                Case Else : Return Nothing
            End Select
        End Function

        Protected Overrides Function IsInputKey(keyData As Keys) As Boolean
            Return KeyName(keyData And Keys.KeyCode) IsNot Nothing OrElse MyBase.IsInputKey(keyData)
        End Function

        Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
            Dim name = KeyName(e.KeyCode)
            If _initialized AndAlso name IsNot Nothing Then
                Dim down = Cdp.Dict("type", "rawKeyDown", "key", name(0), "code", name(1), "windowsVirtualKeyCode", CInt(e.KeyCode),
                                    "nativeVirtualKeyCode", CInt(e.KeyCode), "modifiers", Modifiers())
                If e.KeyCode = Keys.Enter Then
                    down("type") = "keyDown"
                    down("text") = vbCr
                    down("unmodifiedText") = vbCr
                End If
                Send("Input.dispatchKeyEvent", down)
                Send("Input.dispatchKeyEvent", Cdp.Dict("type", "keyUp", "key", name(0), "code", name(1), "windowsVirtualKeyCode", CInt(e.KeyCode),
                                                        "nativeVirtualKeyCode", CInt(e.KeyCode), "modifiers", Modifiers()))
                e.Handled = True
            End If
            MyBase.OnKeyDown(e)
        End Sub
    End Class
End Namespace
