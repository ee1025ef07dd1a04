Imports CefSharp

''' <summary>
''' Waits for a task with a time limit in ms (-1 waits without limit). On a UI thread the window
''' messages keep pumping meanwhile, so events, Invoke calls and dialogs raised during the wait still run.
''' </summary>
Public Class WaitTask
    Public Property TimeOut As Integer = 5000

    Public Sub New(Owner As Object)
    End Sub

    Public Sub Wait(Task As Task)
        Finished(Task)
    End Sub

    ''' <summary>
    ''' The task's result, or Nothing when there is no task, it failed or the time ran out.
    ''' </summary>
    Public Function Wait(Of T)(Task As Task(Of T)) As T
        If Finished(Task) AndAlso Task.Status = TaskStatus.RanToCompletion Then Return Task.Result
        Return Nothing
    End Function

    ''' <summary>
    ''' The script's result as text: "True"/"False" for booleans, numbers in the current culture,
    ''' "" for null or undefined, when there is no task, the script failed or the time ran out.
    ''' </summary>
    Public Function Wait(Task As Task(Of JavascriptResponse)) As String
        Dim Response = Wait(Of JavascriptResponse)(Task)
        If Response Is Nothing OrElse Not Response.Success OrElse Response.Result Is Nothing Then Return ""
        Return Response.Result.ToString
    End Function

    Private Function Finished(Task As Task) As Boolean
        If Task Is Nothing Then Return False
        Return WaitEvent.WaitOne(CType(Task, IAsyncResult).AsyncWaitHandle, TimeOut)
    End Function
End Class

''' <summary>
''' A signal that one side waits for (Wait, at most TimeOut ms) and another gives (Continue).
''' Each Continue releases one Wait.
''' </summary>
Public Class WaitEvent
    Public Property TimeOut As Integer = 5000
    Private ReadOnly Signal As New Threading.AutoResetEvent(False)

    ''' <summary>
    ''' True when Continue came in time.
    ''' </summary>
    Public Function Wait() As Boolean
        Return WaitOne(Signal, TimeOut)
    End Function

    Public Sub [Continue]()
        Signal.Set()
    End Sub

    Friend Shared Function WaitOne(Handle As Threading.WaitHandle, TimeOut As Integer) As Boolean
        ' Only a thread with a WinForms message queue pumps; any other thread just blocks.
        If Not (Application.MessageLoop OrElse TypeOf Threading.SynchronizationContext.Current Is WindowsFormsSynchronizationContext) Then
            Return Handle.WaitOne(TimeOut)
        End If
        Dim Watch = Diagnostics.Stopwatch.StartNew()
        Do
            Application.DoEvents()
            If Handle.WaitOne(5) Then Return True
        Loop Until TimeOut >= 0 AndAlso Watch.ElapsedMilliseconds >= TimeOut
        Return False
    End Function
End Class
