' Entry point for the browser subprocess: Main builds a render-process handler and passes it,
' along with the command-line arguments, to WcfBrowserSubprocessExecutable, returning that call's
' integer result as the process exit code.
Imports CefSharp
Imports CefSharp.BrowserSubprocess
Imports CefSharp.RenderProcess

Namespace CefSharp.BrowserSubprocess
Public Class Program
    <STAThread>
    Public Shared Function Main(args() As String) As Integer

        Dim renderProcessHandler As IRenderProcessHandler = New V8Context()

        Return New WcfBrowserSubprocessExecutable().Main(args, renderProcessHandler)
    End Function

End Class

''' <summary>
''' Every callback body is empty, so context creation, context release and WebKit initialization
''' trigger no action here.
''' </summary>
Public Class V8Context
    Implements IRenderProcessHandler
    Public Sub OnContextCreated(browser As IBrowser, frame As IFrame, context As IV8Context) Implements IRenderProcessHandler.OnContextCreated
    End Sub

    Public Sub OnContextReleased(browser As IBrowser, frame As IFrame, context As IV8Context) Implements IRenderProcessHandler.OnContextReleased
    End Sub

    Public Sub OnWebKitInitialized() Implements IRenderProcessHandler.OnWebKitInitialized
    End Sub
End Class
End Namespace
