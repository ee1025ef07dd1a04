' Connects a CefSharp browser to .NET wrapper objects for DOM nodes, lists, windows and events,
' and binds itself into the page as the JavaScript object "DOMHost". When a frame starts loading,
' a minified script resource is injected into it, and each injection task is folded into
' Connecting. When the frame finishes loading, FrameLoadEnd waits on Connecting before raising the
' complete event, so loading events come first. Every wrapper is tied to a number from Ref that
' indexes the page's DOM.Ref table. Released numbers are queued by AddClean and deleted from the
' page every 10 s by TmrClean, which only runs after the main frame has finished loading.
Imports CefSharp
Imports CefSharp.WinForms
Imports System.Text

Friend Class CSDOMHost
    ''' <summary>
    ''' Set False when the main frame starts loading, and True only when the main script injection
    ''' succeeds; WaitDOMConnected polls this flag.
    ''' </summary>
    Friend IsDOMConnected As Boolean
    ''' <summary>
    ''' DeferLayout sets DeferDOM and empties Deferred, and ApplyLayout clears DeferDOM and runs
    ''' whatever text is in Deferred as a single evaluation.
    ''' </summary>
    Friend DeferDOM As Boolean
    Friend Deferred As New StringBuilder
    Friend CallBack As CSWindow.RequestAnimationFrameCallBack
    Friend ListenerArgs As MouseEvents
    ''' <summary>
    ''' Holds ids passed to AddClean until the next timer tick; it is emptied when the main frame
    ''' starts a new load.
    ''' </summary>
    Private DelQueue As New Queue(Of String)
    ''' <summary>
    ''' Keyed by ref id, a value may be either a CSEventTarget.EventHandler or a
    ''' CSMutationObserver.MutationObserverCallBack; eventHandler and observeHandler each cast to
    ''' their own kind, so one id must only ever be registered through the matching Add method.
    ''' </summary>
    Private Events As New Dictionary(Of String, [Delegate])
    Private WithEvents TmrClean As New Windows.Forms.Timer
    Private Waiter As New WaitTask(Nothing)
    ''' <summary>
    ''' Starts as an already finished task so the first WhenAll and the first FrameLoadEnd wait do
    ''' not block.
    ''' </summary>
    Private Connecting As Task = Task.FromResult(True)
    Private WithEvents Browser As ChromiumWebBrowser
    ''' <summary>
    ''' Ref increments before it returns, so the first id after a reset is 1000; it goes back to 999
    ''' each time a main frame injection succeeds.
    ''' </summary>
    Private RefIndex As ULong = 999
    Private DOMBase As DOMBase
    Sub New(NewBrowser As DOMBase)
        DOMBase = NewBrowser
        Browser = NewBrowser.Browser
        ' 10 s between cleanup passes; the timer is switched on and off through EnableCleanTimer,
        ' not here.
        TmrClean.Interval = 10 * 1000
    End Sub
    Friend Sub AddClean(Key As String)
        On Error Resume Next
        ' A string comparison with "" is true for any non-empty key, so Nothing and empty keys are
        ' never queued.
        If Key > "" Then DelQueue.Enqueue(Key)
    End Sub
    ''' <summary>
    ''' A second registration under the same id replaces the earlier handler.
    ''' </summary>
    Friend Sub AddEventTarget(Id As String, Target As CSEventTarget.EventHandler)
        If Events.ContainsKey(Id) Then
            Events(Id) = Target
        Else
            Events.Add(Id, Target)
        End If
    End Sub
    Friend Sub AddMutationObserver(Id As String, Target As CSMutationObserver.MutationObserverCallBack)
        If Events.ContainsKey(Id) Then
            Events(Id) = Target
        Else
            Events.Add(Id, Target)
        End If
    End Sub
    Sub animationHandler(TimeStamp As Double)
        ' Invoke marshals the callback onto the browser control's UI thread, and CallBack must
        ' already be set before the page calls this.
        If Browser.IsBrowserInitialized Then Browser.Invoke(Sub() CallBack.Invoke(TimeStamp))
    End Sub
    Friend Sub ApplyLayout()
        DeferDOM = False
        ' Length is used as a Boolean, so any non-zero length runs the buffered script.
        If Deferred.Length Then
            EvaluateAsync(Deferred.ToString)
            Deferred.Clear()
        End If
    End Sub
    Private Sub Browser_AddressChanged(sender As Object, e As AddressChangedEventArgs) Handles Browser.AddressChanged
        DOMBase.LogEvent("Address Changed")
    End Sub
    Private Sub Browser_FrameLoadEnd(sender As Object, e As FrameLoadEndEventArgs) Handles Browser.FrameLoadEnd
        ' A frame's loading event (raised once its page script ran) comes before its complete event.
        Task.WaitAny({Connecting}, 5000)
        Dim Id As Long = e.Frame.Identifier
        Dim Args = WindowArgs(e.Frame)
        If e.Frame.IsMain Then
            DOMBase.BeginInvoke(Sub() DOMBase.RaiseDocumentComplete(Args))
            EnableCleanTimer(True)
        Else
            If DOMBase.AddFrame(Id, e.Frame.Parent.Identifier) Then
                Dim ParentId = e.Frame.Parent.Identifier
                DOMBase.BeginInvoke(Sub() DOMBase.RaiseFrameComplete(Id, ParentId, Args))
            End If
        End If
    End Sub
    Private Sub Browser_FrameLoadStart(sender As Object, e As FrameLoadStartEventArgs) Handles Browser.FrameLoadStart
        If e.Frame.IsMain Then
            ' A new main document invalidates the old connection and every queued ref, so the
            ' flag, the timer and the queue are all reset before injecting again.
            IsDOMConnected = False
            EnableCleanTimer(False)
            DelQueue.Clear()
            ConnectHostToMain(e.Frame)
        Else
            ConnectHostToFrame(e.Frame)
        End If
    End Sub
    Private Sub Browser_IsBrowserInitializedChanged(sender As Object, e As EventArgs) Handles Browser.IsBrowserInitializedChanged
        If Browser.IsBrowserInitialized Then
            ' The IsBound check means the object is registered only once per browser, even if
            ' initialization state changes more than once.
            If Not Browser.JavascriptObjectRepository.IsBound("DOMHost") Then
                Browser.JavascriptObjectRepository.Register("DOMHost", Me, True)
            End If
        End If
    End Sub
    Friend Sub ConnectHostToFrame(Frame As IFrame)
        Dim Id As Long = Frame.Identifier
        Dim ParentId = Frame.Parent.Identifier
        If DOMBase.AddFrame(Id, ParentId) Then
            Dim Args = WindowArgs(Frame)
            ' The frame's numeric identifier replaces the "{id}" placeholder in the script text
            ' before evaluation.
            Dim Task = Frame.EvaluateScriptAsync(My.Resources.DOM_Frame_min.Replace("{id}", Id))
            ' The continuation runs whether or not the script faulted, so RaiseFrameLoading fires
            ' in both cases; WhenAll adds it to the chain FrameLoadEnd waits on.
            Connecting = Threading.Tasks.Task.WhenAll(Connecting, Task.ContinueWith(Sub()
                                  If Task.IsFaulted Then DOMBase.LogEvent(Task.Exception.Message)
                                  DOMBase.BeginInvoke(Sub() DOMBase.RaiseFrameLoading(Id, ParentId, Args))
                              End Sub))
        End If
    End Sub
    Friend Sub ConnectHostToMain(Frame As IFrame)
        Dim Id As Long = Frame.Identifier
        DOMBase.AddFrame(Id, 0)
        Dim Args = WindowArgs(Frame)
        Dim Task = Frame.EvaluateScriptAsync(My.Resources.DOM_Main_min.Replace("{id}", Id))  'This jumps back to new thread
        Connecting = Threading.Tasks.Task.WhenAll(Connecting, Task.ContinueWith(Sub()
                              If Task.IsFaulted Then
                                  DOMBase.LogEvent(Task.Exception.Message)
                                  IsDOMConnected = False
                              Else
                                  ' Ids restart at 1000 for each newly connected document.
                                  RefIndex = 999
                                  IsDOMConnected = True
                              End If
                              DOMBase.BeginInvoke(Sub() DOMBase.RaiseDocumentLoading(Id, Args))
                          End Sub))
    End Sub
    Friend Sub DeferLayout()
        DeferDOM = True
        Deferred.Clear()
    End Sub
    Private Sub EnableCleanTimer(Enable As Boolean)
        If Not Browser.IsDisposed Then
            Browser.Invoke(Sub() TmrClean.Enabled = Enable)
        End If
    End Sub
    Function EvaluateAsync(Script As String) As Task(Of JavascriptResponse)
        ' Returns Nothing when DOMBase cannot run scripts, so callers must allow for a Nothing
        ' task. Line breaks and tabs are removed, so every statement in Script must end with a
        ' semicolon.
        If DOMBase.CanExecuteScript Then
            Return Browser.EvaluateScriptAsync(Script.Replace(vbCrLf, "").Replace(vbTab, ""))
        Else
            Return Nothing
        End If
    End Function
    Function EvaluateSync(Script As String) As String
        ' Blocks on the asynchronous evaluation through Waiter and returns the outcome as a
        ' string.
        Return Waiter.Wait(EvaluateAsync(Script))
    End Function
    Sub eventHandler(Ref As String, Type As String)
        If Browser.IsBrowserInitialized Then
            If Events.ContainsKey(Ref) Then
                CType(Events(Ref), CSEventTarget.EventHandler).Invoke(Type)
            End If
        End If
    End Sub
    Friend Structure MouseEvents
        Dim Up, Down, Click, DblClick As Boolean
    End Structure
    Public Function listeners() As String
        ' Serializes the four MouseEvents flags to JSON for the page script.
        Return Utilities.ToJson(ListenerArgs)
    End Function
    Public ReadOnly Property Ref() As ULong
        Get
            ' Each read returns a new number, so callers read it once and keep the value, as
            ' NewElement and NewNode do.
            RefIndex += 1
            Return RefIndex
        End Get
    End Property
    Friend Sub RemoveEventTarget(Id As String)
        If Events.ContainsKey(Id) Then
            Events.Remove(Id)
        End If
    End Sub
    Function sendMessage(Data As Object) As Object
        Try
            ' Invoke is synchronous, so the DOM event has been raised before Data is echoed back;
            ' if the call throws, the message goes to the console and "" is returned.
            DOMBase.Invoke(Sub()
                               If Browser.IsBrowserInitialized Then
                                   DOMBase.RaiseDOMEvent("Message", Data)
                               End If
                           End Sub)
            Return Data
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Return ""
        End Try
    End Function
    Private Sub TmrClean_Tick(sender As Object, e As EventArgs) Handles TmrClean.Tick
        ' Count is used as a Boolean here, so an empty queue skips the whole pass.
        If DelQueue.Count Then
            Dim Scripts As New StringBuilder
            Dim Id As String, Deleted = DelQueue.Count
            Do While DelQueue.Count
                Id = DelQueue.Dequeue
                If Id > "" Then
                    If Events.ContainsKey(Id) Then Events.Remove(Id)
                    ' Each id is removed from Events and gets its own delete statement on the
                    ' page's DOM.Ref table. For example, the ids 1000 and 1001 give "delete
                    ' DOM.Ref['1000'];delete DOM.Ref['1001'];".
                    Scripts.Append($"delete DOM.Ref['{Id}'];")
                End If
            Loop
            ' The final expression becomes the evaluation's result, which is the number of refs
            ' still held by the page.
            Scripts.Append("Object.keys(DOM.Ref).length")
            If DOMBase.CanExecuteScript Then
                Dim Task = Browser.EvaluateScriptAsync(Scripts.ToString)
                Task.ContinueWith(Sub()
                                      If Task.IsFaulted Then
                                          DOMBase.LogEvent(Task.Exception.Message)
                                      Else
                                          ' Task.Result is the JavascriptResponse, and its Result
                                          ' is the key count from the last expression.
                                          Dim Stats = $"{DOMBase.Url.Host}: {Locals.ScriptsPending} scripts, {Events.Count} events, {Deleted} deleted, {Task.Result.Result} refs"
                                          DOMBase.LogEvent(Stats)
                                      End If
                                  End Sub)
            End If
        End If
    End Sub
    Friend Sub WaitDOMConnected()
        Dim Task As New Task(Sub()
                                 ' Polls every 10 ms for as long as the wait, the 1000 passed to
                                 ' Utilities.Await, so callers may continue while IsDOMConnected
                                 ' is still False.
                                 Dim Limit = Date.Now.AddMilliseconds(1000)
                                 While Not IsDOMConnected AndAlso Date.Now < Limit
                                     System.Threading.Thread.Sleep(10)
                                 End While
                             End Sub)
        Task.Start()
        Utilities.Await(Task, 1000)
    End Sub
    Private Function WindowArgs(Frame As IFrame) As Utilities.WindowLoadingArgs
        Return New Utilities.WindowLoadingArgs With {.Url = Frame.Url, .Name = Frame.Name}
    End Function
    Friend Function NewAttribute(JRef As String, Index As Integer) As CSAttribute
        ' Takes a fresh number from Ref for the new attribute wrapper.
        Return CType((New CSAttribute(DOMBase, Ref))(JRef, Index), CSAttribute)
    End Function
    Friend Function NewDocument(Script As String) As CSDocument
        Return New CSDocument(DOMBase).CreateJSRef(Script)
    End Function
    Friend Function NewElement(Script As String) As CSHTMLElement
        ' Script is appended directly after the ref name, so it must begin with an assignment. For
        ' example, with RefIndex at 999 and Script "=document.body", the evaluation is
        ' "DOM.Ref['1000']=document.body;DOM.Ref['1000'].tagName".
        Dim Id = Ref
        Dim RefName = $"DOM.Ref['{Id}']"
        Dim TagName = EvaluateSync($"{RefName}{Script};{RefName}.tagName")
        Return NewElement(TagName, Id)
    End Function
    Private Function NewElement(TagName As String, RefId As ULong) As CSHTMLElement
        Select Case TagName
            ' An empty tag name means no element was stored, so the unused id is queued for
            ' deletion and Nothing is returned.
            Case ""
                AddClean(RefId)
                Return Nothing
            Case "A"
                Return New CSAnchor(DOMBase, RefId)
            Case "CANVAS"
                Return New CSCanvas(DOMBase, RefId)
            Case "IFRAME"
                Return New CSIFrame(DOMBase, RefId)
            Case "IMG"
                Return New CSImage(DOMBase, RefId)
            Case "FORM"
                Return New CSForm(DOMBase, RefId)
            Case "INPUT"
                Return New CSInput(DOMBase, RefId)
            Case "OPTION"
                Return New CSOption(DOMBase, RefId)
            Case "SELECT"
                Return New CSSelect(DOMBase, RefId)
            Case "TABLE"
                Return New CSTable(DOMBase, RefId)
            Case "THEAD", "TFOOT", "TBODY"
                Return New CSTableSection(DOMBase, RefId)
            Case "TR"
                Return New CSTableRow(DOMBase, RefId)
            Case "TD", "TH"
                Return New CSTableCell(DOMBase, RefId)
            ' Any tag without a dedicated wrapper falls back to the general element class.
            Case Else
                Return New CSHTMLElement(DOMBase, RefId)
        End Select
    End Function
    Friend Function NewEvaluateList(Script As String) As CSEvaluateList
        Return New CSEvaluateList(DOMBase).GetSnapshot(Script)
    End Function
    Friend Function NewHTMLList(Script As String) As CSHTMLList
        Return New CSHTMLList(DOMBase).GetDOMList(Script)
    End Function
    Friend Function NewNode(Script As String) As CSNode
        Dim Id = Ref
        ' The key is not quoted here, unlike in NewElement, but JavaScript converts numeric
        ' property keys to strings, so both forms refer to the same entry.
        Dim RefName = $"DOM.Ref[{Id}]"
        ' The result is nodeType as text. "1" is an element, "2" is an attribute, and "" (reading
        ' nodeType of null throws, and a failed script gives "") means the script produced no node.
        Dim NodeType = EvaluateSync($"{RefName}{Script};{RefName}.nodeType")
        Select Case NodeType
            ' An element needs a second evaluation to read its tagName, and that value picks the
            ' wrapper class.
            Case "1"
                Dim TagName = EvaluateSync($"{RefName}.tagName")
                Return NewElement(TagName, Id)
            Case "2"
                Return New CSAttribute(DOMBase, Id)
            ' Unlike the empty tag case in NewElement, this path does not queue the id for
            ' cleanup.
            Case "null", ""
                Return Nothing
            Case Else
                ' Any other node type gets the base node wrapper.
                Return New CSNode(DOMBase, Id)
        End Select
    End Function
    Friend Function NewNodeList(Script As String) As CSNodeList
        Return New CSNodeList(DOMBase).GetDOMList(Script)
    End Function
    Friend Function NewOptionList(Script As String) As CSOptionList
        Return New CSOptionList(DOMBase).GetDOMList(Script)
    End Function
    Friend Function NewRange(Script As String) As CSRange
        Return New CSRange(DOMBase).CreateJSRef(Script)
    End Function
    Friend Function NewRowList(Script As String) As CSRowList
        Return New CSRowList(DOMBase).GetDOMList(Script)
    End Function
    Friend Function NewSectionList(Script As String) As CSSectionList
        Return New CSSectionList(DOMBase).GetDOMList(Script)
    End Function
    Friend Function NewWindow(Script As String) As CSWindow
        Return New CSWindow(DOMBase).CreateJSRef(Script)
    End Function
    Friend Function NewMutationRecord(Script As String) As CSMutationRecord
        Return New CSMutationRecord(DOMBase).CreateJSRef(Script)
    End Function
    Friend Function NewWindowList(Script As String) As CSWindowList
        Return New CSWindowList(DOMBase).GetDOMList(Script)
    End Function
    Sub observeHandler(Ref As String)
        If Browser.IsBrowserInitialized Then
            If Events.ContainsKey(Ref) Then
                ' The mutation list wrapper is built on the observer's own ref id and passed to
                ' its callback.
                Dim Args = New CSMutationList(DOMBase, Ref)
                CType(Events(Ref), CSMutationObserver.MutationObserverCallBack).Invoke(Args)
            End If
        End If
    End Sub
    Sub raiseDOMEvent(Name As String, Data As Object)
        Try
            ' Same synchronous pattern as sendMessage, but nothing is returned to the page.
            DOMBase.Invoke(Sub()
                               If Browser.IsBrowserInitialized Then
                                   DOMBase.RaiseDOMEvent(Name, Data)
                               End If
                           End Sub)
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try
    End Sub
End Class
