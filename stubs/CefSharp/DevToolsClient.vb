' Stand-in for CefSharp: CefSharp.DevTools.DevToolsClient, the DevTools domains the library calls, sent on the page's session.
Imports CefSharp.Internals

Namespace CefSharp.DevTools
    Public Class DevToolsMethodResponse
        Public Property Success As Boolean
        Public Property ResponseAsJsonString As String
    End Class

    Public Class DevToolsClient
        Friend ReadOnly Owner As WinForms.ChromiumWebBrowser
        Private ReadOnly _runtime As Global.CefSharp.DevTools.Runtime.RuntimeClient
        Private ReadOnly _input As Global.CefSharp.DevTools.Input.InputClient
        Private ReadOnly _dom As Global.CefSharp.DevTools.DOM.DOMClient

        Friend Sub New(owner As WinForms.ChromiumWebBrowser)
            Me.Owner = owner
            _runtime = New Global.CefSharp.DevTools.Runtime.RuntimeClient(Me)
            _input = New Global.CefSharp.DevTools.Input.InputClient(Me)
            _dom = New Global.CefSharp.DevTools.DOM.DOMClient(Me)
        End Sub

        Public ReadOnly Property Runtime As Global.CefSharp.DevTools.Runtime.RuntimeClient
            Get
                Return _runtime
            End Get
        End Property

        Public ReadOnly Property Input As Global.CefSharp.DevTools.Input.InputClient
            Get
                Return _input
            End Get
        End Property

        Public ReadOnly Property DOM As Global.CefSharp.DevTools.DOM.DOMClient
            Get
                Return _dom
            End Get
        End Property

        ''' <summary>Sends a command; a protocol error gives Success False (the task does not fault).</summary>
        Friend Function Execute(Of T As {DevToolsMethodResponse, New})(method As String, params As Dictionary(Of String, Object), Optional fill As Action(Of T, Dictionary(Of String, Object)) = Nothing) As Task(Of T)
            Return Owner.Send(method, params).ContinueWith(
                Function(x)
                    Dim r As New T
                    ' A failed send yields a response with Success False and the error text as
                    ' JSON, whereas CefSharp's typed domain methods fault the task with a
                    ' DevToolsClientException carrying that error.
                    If x.IsFaulted Then
                        r.Success = False
                        r.ResponseAsJsonString = JsValues.ToJson(New Dictionary(Of String, Object) From {{"message", x.Exception.InnerException.Message}})
                    Else
                        r.Success = True
                        r.ResponseAsJsonString = JsValues.ToJson(x.Result)
                        If fill IsNot Nothing Then fill(r, x.Result)
                    End If
                    Return r
                End Function)
        End Function
    End Class
End Namespace

Namespace CefSharp.DevTools.Runtime
    ''' <summary>
    ''' Only four fields are kept; CefSharp's RemoteObject also has Subtype, ClassName,
    ''' UnserializableValue and Preview, among others, which have no counterpart here.
    ''' </summary>
    Public Class RemoteObject
        Public Property ObjectId As String
        Public Property Type As String
        Public Property Value As Object
        Public Property Description As String
    End Class

    Public Class EvaluateResponse
        Inherits DevToolsMethodResponse
        Public Property Result As RemoteObject
    End Class

    Public Class RuntimeClient
        Private ReadOnly Client As DevToolsClient
        Friend Sub New(client As DevToolsClient)
            Me.Client = client
        End Sub

        ''' <summary>Runtime.evaluate in the main frame's default context, the result as a remote object.</summary>
        Public Function EvaluateAsync(expression As String) As Task(Of EvaluateResponse)
            ' Only the expression can be passed; CefSharp's EvaluateAsync also takes optional
            ' arguments such as returnByValue, awaitPromise and contextId, while here the context
            ' is set to the main one whenever its id is nonzero.
            Dim p = Cdp.Dict("expression", expression)
            Dim ctx = Client.Owner.MainContextId()
            If ctx <> 0 Then p("contextId") = ctx
            Return Client.Execute(Of EvaluateResponse)("Runtime.evaluate", p,
                Sub(r, d)
                    Dim ro = TryCast(Cdp.Val(d, "result"), Dictionary(Of String, Object))
                    If ro IsNot Nothing Then
                        r.Result = New RemoteObject With {.ObjectId = CStr(Cdp.Val(ro, "objectId")), .Type = CStr(Cdp.Val(ro, "type")),
                            .Value = JsValues.ToDotNet(Cdp.Val(ro, "value")), .Description = CStr(Cdp.Val(ro, "description"))}
                    End If
                End Sub)
        End Function
    End Class
End Namespace

Namespace CefSharp.DevTools.Input
    Public Class InputClient
        Private ReadOnly Client As DevToolsClient
        Friend Sub New(client As DevToolsClient)
            Me.Client = client
        End Sub

        Public Function InsertTextAsync(text As String) As Task(Of DevToolsMethodResponse)
            Return Client.Execute(Of DevToolsMethodResponse)("Input.insertText", Cdp.Dict("text", text))
        End Function
    End Class
End Namespace

Namespace CefSharp.DevTools.DOM
    Public Class DOMClient
        Private ReadOnly Client As DevToolsClient
        Friend Sub New(client As DevToolsClient)
            Me.Client = client
        End Sub

        Public Function SetFileInputFilesAsync(files As IEnumerable(Of String), Optional nodeId As Integer? = Nothing, Optional backendNodeId As Integer? = Nothing, Optional objectId As String = Nothing) As Task(Of DevToolsMethodResponse)
            Dim p = Cdp.Dict("files", files.ToList())
            If nodeId.HasValue Then p("nodeId") = nodeId.Value
            If backendNodeId.HasValue Then p("backendNodeId") = backendNodeId.Value
            If objectId IsNot Nothing Then p("objectId") = objectId
            Return Client.Execute(Of DevToolsMethodResponse)("DOM.setFileInputFiles", p)
        End Function
    End Class
End Namespace
