Imports System.Runtime.ExceptionServices
Imports System.Threading

''' <summary>
''' Runs a test body on its own UI (STA) thread and waits there for the browser's events, pumping messages
''' as a WinForms program does.
''' </summary>
Public Module TestHost
    ''' <summary>
    ''' Actions queued here run one at a time on the single UI thread. The queue also serves as the
    ''' lock that guards creating that thread.
    ''' </summary>
    Private ReadOnly Queue As New System.Collections.Concurrent.BlockingCollection(Of Action)
    ''' <summary>
    ''' Created by the first Run and reused by every later one, so all tests share one STA thread.
    ''' </summary>
    Private UiThread As Thread
    Public Sub Run(Body As Action, Optional TimeoutMs As Integer = 90000)
        ' The lock keeps two concurrent Run calls from each starting a thread.
        SyncLock Queue
            If UiThread Is Nothing Then
                UiThread = New Thread(Sub()
                                          For Each A In Queue.GetConsumingEnumerable()
                                              A()
                                          Next
                                      End Sub)
                UiThread.SetApartmentState(ApartmentState.STA)
                ' A background thread does not keep the process alive while it waits on the empty
                ' queue.
                UiThread.IsBackground = True
                UiThread.Start()
            End If
        End SyncLock
        ' Failure and Done are written on the UI thread and read here only after Done is set.
        Dim Failure As Exception = Nothing
        Dim Done As New ManualResetEventSlim
        Queue.Add(Sub()
                      Dim Culture = Thread.CurrentThread.CurrentCulture
                      Try
                          Body()
                      Catch Ex As Exception
                          Failure = Ex
                      Finally
                          Thread.CurrentThread.CurrentCulture = Culture ' a body may set its own
                          ' Every open form, including those from NewView and NewHost, is
                          ' disposed, so the next body starts with none. ToList copies first,
                          ' because disposing changes OpenForms.
                          For Each Shown As Form In Application.OpenForms.Cast(Of Form).ToList()
                              Shown.Dispose()
                          Next
                          Done.Set()
                      End Try
                  End Sub)
        ' On timeout the body may still be running on the UI thread, and later queued bodies wait
        ' behind it.
        If Not Done.Wait(TimeoutMs) Then Throw New TimeoutException("The test body did not finish in time.")
        ' Rethrows on the caller's thread with the body's original stack trace, so the test fails
        ' with the real error.
        If Failure IsNot Nothing Then ExceptionDispatchInfo.Capture(Failure).Throw()
    End Sub

    Public Function NewView(Of T As {DOMBase, New})() As T
        Dim Host As New Form With {.Width = 1000, .Height = 700}
        Dim View As New T With {.Dock = DockStyle.Fill}
        Host.Controls.Add(View)
        Host.Show()
        Return View
    End Function

    Public Sub Load(View As DOMBase, Html As String)
        Open(View, Sub() View.LoadHTML(Html))
    End Sub

    Public Sub Go(View As DOMBase, Url As String)
        Open(View, Sub() View.Navigate(Url))
    End Sub

    ''' <summary>
    ''' Handlers are attached before Start, so early events are not missed. Both a loading and a
    ''' complete event must be seen. Both handlers are removed before the timeout is thrown.
    ''' </summary>
    Private Sub Open(View As DOMBase, Start As Action)
        Dim Loading, Complete As Boolean
        Dim OnLoading = Sub(sender As DOMBase, e As Utilities.WindowLoadingArgs) Loading = True
        Dim OnComplete = Sub(sender As DOMBase, e As Utilities.WindowLoadingArgs) Complete = True
        AddHandler View.DocumentLoading, OnLoading
        AddHandler View.DocumentComplete, OnComplete
        Start()
        Dim Done = WaitFor(Function() Loading And Complete, 30000)
        RemoveHandler View.DocumentLoading, OnLoading
        RemoveHandler View.DocumentComplete, OnComplete
        If Not Done Then Throw New TimeoutException("The page did not load.")
    End Sub

    ''' <summary>
    ''' Condition is always checked at least once. Between checks DoEvents runs queued messages on
    ''' the calling thread and the loop sleeps 10 ms. The timeout is only checked between polls, so
    ''' False comes slightly after TimeoutMs.
    ''' </summary>
    Public Function WaitFor(Condition As Func(Of Boolean), Optional TimeoutMs As Integer = 15000) As Boolean
        Dim Watch = Diagnostics.Stopwatch.StartNew()
        Do Until Condition()
            If Watch.ElapsedMilliseconds > TimeoutMs Then Return False
            Application.DoEvents()
            Thread.Sleep(10)
        Loop
        Return True
    End Function

    Public Sub Pump(Ms As Integer)
        ' A condition that never holds makes WaitFor simply pump messages for Ms.
        WaitFor(Function() False, Ms)
    End Sub

    <Runtime.InteropServices.DllImport("libX11.so.6")>
    Private Function XOpenDisplay(Name As IntPtr) As IntPtr
    End Function
    <Runtime.InteropServices.DllImport("libX11.so.6")>
    Private Function XCloseDisplay(Display As IntPtr) As Integer
    End Function
    <Runtime.InteropServices.DllImport("libXtst.so.6")>
    Private Function XTestFakeButtonEvent(Display As IntPtr, Button As Integer, Press As Boolean, Delay As IntPtr) As Integer
    End Function

    ''' <summary>Presses or releases the left button of the virtual display's pointer, as a person does.</summary>
    Public Sub LeftButton(Press As Boolean)
        ' A null name opens the display named by the DISPLAY variable. Each call opens and closes
        ' its own connection, and X button 1 is the left button.
        Dim Display = XOpenDisplay(IntPtr.Zero)
        XTestFakeButtonEvent(Display, 1, Press, IntPtr.Zero)
        XCloseDisplay(Display)
    End Sub

    <Runtime.InteropServices.DllImport("libX11.so.6")>
    Private Function XStringToKeysym(Name As String) As IntPtr
    End Function
    <Runtime.InteropServices.DllImport("libX11.so.6")>
    Private Function XKeysymToKeycode(Display As IntPtr, Keysym As IntPtr) As Byte
    End Function
    <Runtime.InteropServices.DllImport("libXtst.so.6")>
    Private Function XTestFakeKeyEvent(Display As IntPtr, Keycode As Integer, Press As Boolean, Delay As IntPtr) As Integer
    End Function

    ''' <summary>Types lower-case letters on the virtual display's keyboard, as a person does.</summary>
    Public Sub TypeKeys(Letters As String)
        Dim Display = XOpenDisplay(IntPtr.Zero)
        For Each Letter In Letters
            ' Each letter is looked up by keysym name, which for lower-case letters is the letter
            ' itself. Each key is pressed and released before the next.
            Dim Code = XKeysymToKeycode(Display, XStringToKeysym(Letter))
            XTestFakeKeyEvent(Display, Code, True, IntPtr.Zero)
            XTestFakeKeyEvent(Display, Code, False, IntPtr.Zero)
        Next
        XCloseDisplay(Display)
    End Sub
End Module

''' <summary>
''' A web server on a free port of 127.0.0.1 that answers each request with the test's handler.
''' </summary>
Public Class TestServer
    Implements IDisposable
    Private ReadOnly Listener As New HttpListener()
    Public ReadOnly Url As String

    Public Sub New(Handler As Action(Of HttpListenerContext))
        Dim Probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        Probe.Start()
        Url = $"http://127.0.0.1:{CType(Probe.LocalEndpoint, IPEndPoint).Port}/"
        Probe.Stop()
        Listener.Prefixes.Add(Url)
        Listener.Start()
        Dim Accept As AsyncCallback = Nothing
        Accept = Sub(Result)
                     Dim Context As HttpListenerContext
                     Try
                         Context = Listener.EndGetContext(Result)
                         Listener.BeginGetContext(Accept, Nothing)
                     Catch
                         Return
                     End Try
                     Try
                         Handler(Context)
                     Finally
                         Context.Response.Close()
                     End Try
                 End Sub
        Listener.BeginGetContext(Accept, Nothing)
    End Sub

    ''' <summary>Writes Text as the response body with the given content type.</summary>
    Public Shared Sub Reply(Context As HttpListenerContext, Text As String, Optional Type As String = "text/html")
        Dim Bytes = System.Text.Encoding.UTF8.GetBytes(Text)
        Context.Response.ContentType = Type
        Context.Response.OutputStream.Write(Bytes, 0, Bytes.Length)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Listener.Close()
    End Sub
End Class
