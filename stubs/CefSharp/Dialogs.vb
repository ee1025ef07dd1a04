' Stand-in for CefSharp: the page's alert, confirm, prompt and beforeunload dialogs (Page.javascriptDialogOpening), shown
' as a small WinForms form on the control's UI thread and answered with Page.handleJavaScriptDialog. The form is named
' "CefSharpJsDialog", its buttons "OK" and "Cancel" and its text box "Prompt".
Imports CefSharp.Internals

Namespace CefSharp.WinForms
    Partial Public Class ChromiumWebBrowser
        ''' <summary>The dialog form now open for this page, if any.</summary>
        Private JsDialog As Form

        Private Sub StartDialogs()
            AddHandler CdpEvent, AddressOf OnDialogEvent
        End Sub

        Private Sub OnDialogEvent(method As String, p As Dictionary(Of String, Object))
            Select Case method
                Case "Page.javascriptDialogOpening"
                    Dim type = CStr(p("type"))
                    Dim message = CStr(If(Cdp.Val(p, "message"), ""))
                    Dim defaultPrompt = CStr(If(Cdp.Val(p, "defaultPrompt"), ""))
                    If IsDisposed OrElse Not IsHandleCreated Then
                        Send("Page.handleJavaScriptDialog", Cdp.Dict("accept", type <> "beforeunload"))
                        Return
                    End If
                    ' The dialog goes straight to this form; no JsDialogHandler is consulted on
                    ' this path, whereas CefSharp first offers it to the browser's
                    ' IJsDialogHandler (OnJSDialog, or OnBeforeUnloadDialog for beforeunload) when
                    ' one is set.
                    BeginInvoke(New Action(Sub() ShowJsDialog(type, message, defaultPrompt)))
                Case "Page.javascriptDialogClosed"
                    ' Closed by Chromium (the page went away): the form goes without an answer.
                    If IsHandleCreated AndAlso Not IsDisposed Then
                        BeginInvoke(New Action(Sub()
                                                   Dim f = JsDialog
                                                   JsDialog = Nothing
                                                   If f IsNot Nothing Then f.Close()
                                               End Sub))
                    End If
            End Select
        End Sub

        ''' <summary>On the UI thread: a modeless form (so a caller pumping messages can press its buttons).</summary>
        Private Sub ShowJsDialog(type As String, message As String, defaultPrompt As String)
            Dim f As New Form With {.Name = "CefSharpJsDialog", .FormBorderStyle = FormBorderStyle.FixedDialog, .MinimizeBox = False,
                .MaximizeBox = False, .ShowInTaskbar = False, .StartPosition = FormStartPosition.CenterScreen, .ClientSize = New Size(380, 150),
                .Text = If(type = "beforeunload", "Leave this page?", "JavaScript " & type)}
            Dim label As New Label With {.Text = If(type = "beforeunload" AndAlso message = "", "Changes you made may not be saved.", message),
                .Location = New Point(12, 12), .Size = New Size(356, 60), .AutoEllipsis = True}
            Dim prompt As New TextBox With {.Name = "Prompt", .Text = defaultPrompt, .Location = New Point(12, 78), .Width = 356, .Visible = type = "prompt"}
            Dim ok As New Button With {.Name = "OK", .Text = If(type = "beforeunload", "Leave", "OK"), .Location = New Point(212, 112), .Width = 75}
            Dim cancel As New Button With {.Name = "Cancel", .Text = If(type = "beforeunload", "Stay", "Cancel"), .Location = New Point(293, 112), .Width = 75,
                .Visible = type <> "alert"}
            f.Controls.AddRange(New Control() {label, prompt, ok, cancel})
            f.AcceptButton = ok
            f.CancelButton = If(type = "alert", ok, cancel)
            Dim accept = type = "alert"
            AddHandler ok.Click, Sub()
                                     accept = True
                                     f.Close()
                                 End Sub
            AddHandler cancel.Click, Sub()
                                         accept = False
                                         f.Close()
                                     End Sub
            AddHandler f.FormClosed, Sub()
                                         If JsDialog IsNot f Then Return
                                         JsDialog = Nothing
                                         Dim answer = Cdp.Dict("accept", accept)
                                         If type = "prompt" Then answer("promptText") = prompt.Text
                                         Send("Page.handleJavaScriptDialog", answer)
                                     End Sub
            JsDialog = f
            f.Show(FindForm())
            If type = "prompt" Then prompt.Focus() Else ok.Focus()
        End Sub
    End Class
End Namespace
