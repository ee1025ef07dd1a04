' Stand-in for CefSharp: the JavascriptObjectRepository. Page script calls bound .NET objects through a DevTools binding
' (Runtime.addBinding "__csbCall"); window.CefSharp.BindObjectAsync makes the proxies, .NET methods run on worker threads.
Imports System.Collections.Concurrent
Imports System.Reflection
Imports System.Threading

Namespace CefSharp.Internals
    Public NotInheritable Class JavascriptObjectRepository
        Implements IJavascriptObjectRepository

        ''' <summary>
        ''' In the page script below, IsObjectCached always gives false and RemoveObjectFromCache
        ''' always gives true, whereas CefSharp tracks which bound objects its render process has
        ''' cached.
        ''' </summary>
        Friend Const BindingName As String = "__csbCall"

        ''' <summary>Installed in every document (and evaluated into each new default context; it runs once per window).</summary>
        Friend Const PageScript As String =
"(function(){
if (window.CefSharp && window.CefSharp.__csb) return;
var seq = 0, pending = {};
function send(msg){ return new Promise(function(res, rej){ var id = ++seq; pending[id] = [res, rej]; msg.id = id; window.__csbCall(JSON.stringify(msg)); }); }
Object.defineProperty(window, '__csbDone', {configurable: true, value: function(id, ok, v){ var p = pending[id]; if (!p) return; delete pending[id]; if (ok) p[0](v); else p[1](new Error(v)); }});
function proxy(name, methods){ var o = {}; methods.forEach(function(m){ o[m] = function(){ return send({kind: 'call', obj: name, method: m, args: Array.prototype.slice.call(arguments)}); }; }); return o; }
function bind(){
  var names = Array.prototype.slice.call(arguments).filter(function(n){ return typeof n === 'string'; });
  return send({kind: 'bind', names: names}).then(function(objs){
    objs.forEach(function(o){ window[o.name] = proxy(o.name, o.methods); });
    return {Success: objs.length > 0, Count: objs.length, Message: objs.length > 0 ? 'OK' : 'Object(s) not registered'};
  });
}
function del(n){ var had = Object.prototype.hasOwnProperty.call(window, n); delete window[n]; return had; }
window.CefSharp = {__csb: true, BindObjectAsync: bind, DeleteBoundObject: del, RemoveObjectFromCache: function(n){ return true; }, IsObjectCached: function(n){ return false; }};
window.cefSharp = {__csb: true, bindObjectAsync: bind, deleteBoundObject: del, removeObjectFromCache: function(n){ return true; }, isObjectCached: function(n){ return false; }};
})();"

        Private ReadOnly Owner As WinForms.ChromiumWebBrowser
        Private ReadOnly Objects As New ConcurrentDictionary(Of String, Object)
        Private ReadOnly Calls As New BlockingCollection(Of Action)
        Private Worker As Thread

        Friend Sub New(owner As WinForms.ChromiumWebBrowser)
            Me.Owner = owner
        End Sub

        ''' <summary>
        ''' isAsync and options are ignored in this stub: every method is reached through a promise,
        ''' and its name is always camel-cased. In CefSharp, isAsync = False selects synchronous
        ''' binding, and BindingOptions sets the name conversion and the binder.
        ''' </summary>
        Public Sub Register(name As String, objectToBind As Object, Optional isAsync As Boolean = True, Optional options As Object = Nothing) Implements IJavascriptObjectRepository.Register
            If objectToBind Is Nothing Then Throw New ArgumentNullException(NameOf(objectToBind))
            If Not Objects.TryAdd(name, objectToBind) Then Throw New ArgumentException("Object already bound: " & name, NameOf(name))
        End Sub

        Public Function UnRegister(name As String) As Boolean Implements IJavascriptObjectRepository.UnRegister
            Return Objects.TryRemove(name, Nothing)
        End Function

        Public Function IsBound(name As String) As Boolean Implements IJavascriptObjectRepository.IsBound
            Return Objects.ContainsKey(name)
        End Function

        Private Shared Function CamelCase(name As String) As String
            Return Char.ToLowerInvariant(name(0)) & name.Substring(1)
        End Function

        Private Shared Function MethodsOf(o As Object) As IEnumerable(Of MethodInfo)
            Return o.GetType().GetMethods(BindingFlags.Instance Or BindingFlags.Public).
                Where(Function(m) Not m.IsSpecialName AndAlso m.DeclaringType IsNot GetType(Object) AndAlso Not m.IsGenericMethodDefinition)
        End Function

        ''' <summary>A Runtime.bindingCalled payload, on the socket reader: it only sends or queues.</summary>
        Friend Sub OnBindingCalled(payload As String, contextId As Integer)
            Dim msg As Dictionary(Of String, Object)
            Try
                msg = Cdp.NewSerializer().Deserialize(Of Dictionary(Of String, Object))(payload)
            Catch
                Return
            End Try
            Dim id = CInt(msg("id"))
            Select Case CStr(Cdp.Val(msg, "kind"))
                Case "bind"
                    Dim names = DirectCast(If(Cdp.Val(msg, "names"), New ArrayList), IEnumerable).Cast(Of Object).Select(Function(n) CStr(n)).ToList()
                    If names.Count = 0 Then names = Objects.Keys.ToList()
                    Dim result As New List(Of Object)
                    For Each n In names
                        Dim o As Object = Nothing
                        ' A requested name that is not registered is simply left out of the reply;
                        ' CefSharp first raises its ResolveObject event, so the host can register
                        ' the object on demand.
                        If Objects.TryGetValue(n, o) Then
                            result.Add(New Dictionary(Of String, Object) From {{"name", n},
                                       {"methods", MethodsOf(o).Select(Function(m) CamelCase(m.Name)).Distinct().ToList()}})
                        End If
                    Next
                    Reply(contextId, id, True, result)
                Case "call"
                    EnsureWorker()
                    If Not Calls.IsAddingCompleted Then Calls.Add(Sub() RunCall(msg, contextId, id))
            End Select
        End Sub

        Friend Sub Close()
            Calls.CompleteAdding()
        End Sub

        ''' <summary>Calls start in the page's order, each on its own thread; the next one waits for the one before it at
        ''' most a quarter second, so a method blocked (say on Invoke to a UI thread that waits for another call) stalls nothing.</summary>
        Private Sub EnsureWorker()
            If Worker IsNot Nothing Then Return
            Worker = New Thread(Sub()
                                    For Each a In Calls.GetConsumingEnumerable()
                                        Dim done As New ManualResetEventSlim
                                        Dim t As New Thread(Sub()
                                                                Try
                                                                    a()
                                                                Catch ex As Exception
                                                                    Console.Error.WriteLine("Bound method call: " & ex.Message)
                                                                Finally
                                                                    done.Set()
                                                                End Try
                                                            End Sub) With {.IsBackground = True, .Name = "Bound method call"}
                                        t.Start()
                                        done.Wait(250)
                                    Next
                                End Sub) With {.IsBackground = True, .Name = "JavascriptObjectRepository calls"}
            Worker.Start()
        End Sub

        ''' <summary>Runs one bound method (on the worker thread) and settles the page's promise.</summary>
        Private Sub RunCall(msg As Dictionary(Of String, Object), contextId As Integer, id As Integer)
            Dim target As Object = Nothing
            Dim objName = CStr(Cdp.Val(msg, "obj"))
            Dim methodName = CStr(Cdp.Val(msg, "method"))
            If Not Objects.TryGetValue(objName, target) Then
                Reply(contextId, id, False, "Object not bound: " & objName)
                Return
            End If
            Dim args = If(TryCast(Cdp.Val(msg, "args"), IList), New ArrayList)
            Dim candidates = MethodsOf(target).Where(Function(m) String.Equals(m.Name, methodName, StringComparison.OrdinalIgnoreCase)).ToList()
            Dim method = candidates.FirstOrDefault(Function(m) m.GetParameters().Length = args.Count)
            If method Is Nothing Then method = candidates.FirstOrDefault(Function(m) m.GetParameters().Length >= args.Count AndAlso
                m.GetParameters().Skip(args.Count).All(Function(pp) pp.IsOptional))
            ' Missing arguments are passed as the parameter's default (Nothing for script's undefined).
            If method Is Nothing Then method = candidates.Where(Function(m) m.GetParameters().Length > args.Count).
                OrderBy(Function(m) m.GetParameters().Length).FirstOrDefault()
            If method Is Nothing Then
                Reply(contextId, id, False, "No method " & methodName & " with " & args.Count & " argument(s) on " & objName)
                Return
            End If
            Try
                Dim ps = method.GetParameters()
                Dim values(ps.Length - 1) As Object
                For i = 0 To ps.Length - 1
                    values(i) = If(i < args.Count, JsValues.ToParameter(args(i), ps(i).ParameterType), If(ps(i).HasDefaultValue, ps(i).DefaultValue, JsValues.ToParameter(Nothing, ps(i).ParameterType)))
                Next
                Dim result = method.Invoke(target, values)
                Dim t = TryCast(result, Task)
                If t IsNot Nothing Then
                    t.Wait()
                    Dim rp = t.GetType().GetProperty("Result")
                    result = If(rp IsNot Nothing AndAlso t.GetType().IsGenericType, rp.GetValue(t), Nothing)
                End If
                Reply(contextId, id, True, result)
            Catch ex As Exception
                Dim inner = ex
                While (TypeOf inner Is TargetInvocationException OrElse TypeOf inner Is AggregateException) AndAlso inner.InnerException IsNot Nothing
                    inner = inner.InnerException
                End While
                Reply(contextId, id, False, inner.Message)
            End Try
        End Sub

        Private Sub Reply(contextId As Integer, id As Integer, ok As Boolean, value As Object)
            Dim json As String
            Try
                json = JsValues.ToJson(value)
            Catch ex As Exception
                ok = False
                json = JsValues.ToJson("The result could not be sent to script: " & ex.Message)
            End Try
            Owner.Send("Runtime.evaluate", Cdp.Dict("expression", "window.__csbDone&&window.__csbDone(" & id & "," & If(ok, "true", "false") & "," & json & ")",
                                                    "contextId", contextId))
        End Sub
    End Class
End Namespace
