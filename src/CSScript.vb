''' <summary>
''' Wraps a JavaScript object that the page keeps in DOM.Ref under the key JRef, so that .NET code
''' can read and write its members through generated script strings. Reads build an expression that
''' starts with JSRef and pass it through Eval, Execute and ExecuteAsync. ExecuteAsync wraps the
''' script with This and evaluates it through DOMBase, and the caller blocks on a per-instance
''' WaitTask for a string result. Writes go through Exec, which runs the statement at once or queues
''' it. It queues into this object's Deferred buffer when DeferObj is set, or into the host's buffer
''' when DOMHost.DeferDOM is set. CSStyle maps each inline style property by name onto Txt, and
''' CSTableCell reads and writes its cell members as integers through Int.
''' </summary>
Public Class CSScript
    ''' <summary>
    ''' Key of this object in the page's DOM.Ref table; JSRef embeds it between single quotes, and
    ''' CanClean inspects its "doc_" and "win_" prefixes.
    ''' </summary>
    Friend ReadOnly Property JRef As String
    ''' <summary>
    ''' Set once in a constructor and used for every evaluation: ExecuteAsync checks
    ''' CanExecuteScript on it, and RemoteObject uses its DevTools client.
    ''' </summary>
    Friend ReadOnly Property DOMBase As DOMBase
    ''' <summary>
    ''' Read from DOMBase on every access rather than stored; Exec consults its DeferDOM flag and
    ''' its Deferred buffer.
    ''' </summary>
    Friend ReadOnly Property DOMHost As CSDOMHost
        Get
            Return DOMBase.DOMHost
        End Get
    End Property
    ''' <summary>
    ''' When True, Exec queues writes in Deferred instead of running them. This check comes before
    ''' the host-wide DeferDOM one, so deferral at object level wins. Reads through Eval ignore the
    ''' flag and run at once, so they do not see writes still waiting in a buffer.
    ''' </summary>
    Friend DeferObj As Boolean
    ''' <summary>
    ''' Holds statements queued by Exec, each as JSRef plus the script plus a trailing semicolon, so
    ''' the text is a ready sequence of statements. They are stored as built, without the try/catch
    ''' wrapper or the "$0" substitution that This applies on execution.
    ''' </summary>
    Friend Deferred As New Text.StringBuilder()
    Private ReadOnly Property ExecuteWaiter As WaitTask
        Get
            ' A Static local in an instance member belongs to that instance, so each CSScript gets
            ' its own waiter, created on first use. Execute uses this one and ExecuteSync uses
            ' SyncWaiter, so the two never share a WaitTask.
            Static Waiter As New WaitTask(Nothing)
            Return Waiter
        End Get
    End Property
    ''' <summary>
    ''' Second per-instance waiter, used only by ExecuteSync.
    ''' </summary>
    Private ReadOnly Property SyncWaiter As WaitTask
        Get
            Static Waiter As New WaitTask(Nothing)
            Return Waiter
        End Get
    End Property

    ''' <summary>
    ''' Default property, so obj("disabled") reads or writes a boolean member. The getter gives True
    ''' only when the returned string is exactly "True"; any other result, including an empty one,
    ''' gives False. The setter lowercases .NET's "True"/"False" into JavaScript literals, e.g.
    ''' obj("hidden") = True sends DOM.Ref['id'].hidden=true through Exec.
    ''' </summary>
    Default Friend Property Bool(ByVal Name As String) As Boolean
        Get
            Return Eval(String.Format(".{0}", Name)) = "True"
        End Get
        Set(ByVal Value As Boolean)
            Exec(String.Format(".{0}={1}", Name, Value.ToString().ToLower()))
        End Set
    End Property
    ''' <summary>
    ''' A Static local in an instance member, so each object gets its own dictionary, created on
    ''' first access and kept for the object's lifetime.
    ''' </summary>
    Public ReadOnly Property Cache As Dictionary(Of String, Object)
        Get
            Static CacheDict As New Dictionary(Of String, Object)
            Return CacheDict
        End Get
    End Property
    ''' <summary>
    ''' True for every key that starts with neither "doc_" nor "win_". For those two prefixes it is
    ''' True only when another underscore follows the prefix. For example, "doc_1" has its last
    ''' underscore at index 3 and gives False, while "doc_1_2" has it at 5 and gives True. Or does
    ''' not short-circuit, so both StartsWith tests always run.
    ''' </summary>
    Private ReadOnly Property CanClean As Boolean
        Get
            If JRef.StartsWith("doc_") Or JRef.StartsWith("win_") Then Return JRef.LastIndexOf("_") > 3 Else Return True
        End Get
    End Property
    ''' <summary>
    ''' Eval puts JSRef in front of Script, so Script must continue that expression, typically as an
    ''' assignment. For example, "=document.body" becomes
    ''' DOM.Ref['id']=document.body;DOM.Ref['id']!=null. Because != treats null and undefined alike,
    ''' this instance is returned only when the stored value is neither; any result other than
    ''' "True" returns Nothing.
    ''' </summary>
    Friend Function CreateJSRef(ByVal Script As String) As CSScript
        If Eval(String.Format("{0};{1}!=null", Script, JSRef)) = "True" Then
            Return Me
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' The getter converts the returned string to Decimal implicitly. The setter formats with the
    ''' invariant culture so the page always gets a period as decimal separator: 2.5 gives
    ''' ".width=2.5" whatever the thread culture is.
    ''' </summary>
    Friend Property Dec(ByVal Name As String) As Decimal
        Get
            Return Eval(String.Format(".{0}", Name))
        End Get
        Set(ByVal Value As Decimal)
            Exec(String.Format(CultureInfo.InvariantCulture, ".{0}={1}", Name, Value))
        End Set
    End Property
    ''' <summary>
    ''' Unlike Eval and Json, Script gets no JSRef prefix, so it must be a complete expression; This
    ''' still replaces any "$0" in it with JSRef. The page's JSON text is turned into a dictionary
    ''' by Utilities.FromJson.
    ''' </summary>
    Friend Function Dict(ByVal Script As String) As Dictionary(Of String, Object)
        Return Utilities.FromJson(Execute(String.Format("JSON.stringify({0})", Script)))
    End Function
    ''' <summary>
    ''' Compares the two page-side objects with strict equality, e.g. DOM.Ref['a']===DOM.Ref['b'],
    ''' so two wrappers with different keys that hold the same node compare equal. This overload
    ''' takes a CSScript; Object.Equals(Object) is left as it is.
    ''' </summary>
    Public Overloads Function Equals(ByVal Other As CSScript) As Boolean
        Return Eval(String.Format("==={0}", Other?.JSRef)) = "True"
    End Function
    ''' <summary>
    ''' Getters build Script as "." plus a member name, or as an operator and operand, so the text
    ''' sent is JSRef followed by Script. The answer comes back as a string through Execute.
    ''' </summary>
    Friend Function Eval(ByVal Script As String) As String
        Return Execute(String.Format("{0}{1}", JSRef, Script))
    End Function
    ''' <summary>
    ''' Public path for arbitrary script, with no JSRef prefix. Instead of a WaitTask, the task is
    ''' handed to Utilities.Await with 5000, and its Result is returned as Object rather than as a
    ''' string.
    ''' </summary>
    Public Function Evaluate(ByVal Script As String) As Object
        Return Utilities.Await(ExecuteAsync(Script), 5000).Result
    End Function
    ''' <summary>
    ''' Used for writes only. The object's own DeferObj is checked first, then the host's DeferDOM,
    ''' and the statement runs at once only when neither is set. A deferred write returns without
    ''' touching the page: with DeferObj set, Txt("title") = "x" only appends
    ''' DOM.Ref['id'].title='x'; to Deferred.
    ''' </summary>
    Friend Sub Exec(ByVal Script As String)
        If DeferObj Then
            Deferred.AppendFormat("{0}{1};", JSRef, Script)
            Return
        End If
        If DOMHost.DeferDOM Then
            DOMHost.Deferred.AppendFormat("{0}{1};", JSRef, Script)
            Return
        End If
        Execute(String.Format("{0}{1}", JSRef, Script))
    End Sub
    ''' <summary>
    ''' Blocks the calling thread on this object's ExecuteWaiter until the task from ExecuteAsync
    ''' ends, and returns its outcome as a string. Execute itself adds no JSRef prefix, so Eval and
    ''' Json add it where needed.
    ''' </summary>
    Friend Function Execute(ByVal Script As String) As String
        Return ExecuteWaiter.Wait(ExecuteAsync(Script))
    End Function
    ''' <summary>
    ''' Returns Nothing without running anything when DOMBase reports it cannot execute script. The
    ''' Try only catches exceptions thrown while the evaluation is being started; those are printed
    ''' to the console and also yield Nothing. Failures inside the returned task reach only whoever
    ''' waits on it, and errors thrown by the page script itself are caught by the wrapper from
    ''' This.
    ''' </summary>
    Friend Function ExecuteAsync(ByVal Script As String) As Task(Of CefSharp.JavascriptResponse)
        If DOMBase.CanExecuteScript Then
            Try
                Return DOMBase.EvaluateAsync(This(Script))
            Catch Ex As Exception
                Console.WriteLine(Ex.Message)
            End Try
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Takes the same path as Execute but waits on SyncWaiter, so it does not use ExecuteWaiter.
    ''' </summary>
    Friend Function ExecuteSync(ByVal Script As String) As String
        Return SyncWaiter.Wait(ExecuteAsync(Script))
    End Function
    ''' <summary>
    ''' Like Evaluate, but passes -1 instead of 5000 to Utilities.Await and returns the Result as a
    ''' string.
    ''' </summary>
    Friend Function ExecuteWait(ByVal Script As String) As String
        Return Utilities.Await(ExecuteAsync(Script), -1).Result
    End Function
    ''' <summary>
    ''' Stored and read through Dec, so writes get the invariant-culture formatting. On reads the
    ''' Decimal is narrowed to Integer with Visual Basic's round-half-to-even rule, so "2.5" becomes
    ''' 2 and "3.5" becomes 4. A value outside the Integer range throws OverflowException.
    ''' </summary>
    Friend Property Int(ByVal Name As String) As Integer
        Get
            Return Dec(Name)
        End Get
        Set(ByVal Value As Integer)
            Dec(Name) = Value
        End Set
    End Property
    ''' <summary>
    ''' Serialises JSRef plus Script in the page and returns the JSON text without parsing it; for
    ''' example, Json(".dataset") runs JSON.stringify(DOM.Ref['id'].dataset).
    ''' </summary>
    Friend Function Json(ByVal Script As String) As String
        Return Execute(String.Format("JSON.stringify({0}{1})", JSRef, Script))
    End Function
    ''' <summary>
    ''' Page-side expression for this object; the key "el_5" gives DOM.Ref['el_5']. The key is
    ''' placed between single quotes without escaping, so it must not contain a single quote.
    ''' </summary>
    Friend ReadOnly Property JSRef As String
        Get
            Return String.Format("DOM.Ref['{0}']", JRef)
        End Get
    End Property
    ''' <summary>
    ''' Takes its key from Browser.DOMHost.Ref, read once here; CSStyle builds itself through this
    ''' constructor.
    ''' </summary>
    Sub New(Browser As DOMBase)
        _DOMBase = Browser
        _JRef = Browser.DOMHost.Ref
    End Sub
    ''' <summary>
    ''' Wraps an object already registered in the page under RefId.
    ''' </summary>
    Sub New(Browser As DOMBase, RefId As String)
        _DOMBase = Browser
        _JRef = RefId
    End Sub
    ''' <summary>
    ''' Runs Script as given, with no JSRef prefix but with "$0" still replaced, and deserialises
    ''' the returned string as T. The script must therefore produce JSON text itself, for instance
    ''' with JSON.stringify.
    ''' </summary>
    Friend Function Obj(Of T)(ByVal Script As String) As T
        Return Utilities.FromJson(Of T)(Execute(Script))
    End Function
    ''' <summary>
    ''' Evaluated only on first access, because the Static local keeps the first result for this
    ''' instance; later reads return that result even if the entry under this key changes. The bare
    ''' JSRef goes straight to the DevTools Runtime domain without the wrapper from This, and the
    ''' wait uses the same ExecuteWaiter as Execute.
    ''' </summary>
    Public ReadOnly Property RemoteObject As CefSharp.DevTools.Runtime.RemoteObject
        Get
            Static robj As Object = ExecuteWaiter.Wait(DOMBase.DevTools.Runtime.EvaluateAsync(JSRef)).Result
            Return robj
        End Get
    End Property
    ''' <summary>
    ''' Applied to every script that ExecuteAsync sends. Each "$0" becomes JSRef, then the whole
    ''' script is wrapped so that a page-side exception is logged with console.log instead of
    ''' failing the evaluation; the doubled braces are literal braces in String.Format. For example,
    ''' "$0.focus()" becomes try{DOM.Ref['id'].focus()}catch(e){console.log(e)}.
    ''' </summary>
    Private Function This(ByVal Script As String) As String
        Return String.Format("try{{{0}}}catch(e){{console.log(e)}}", Script.Replace("$0", JSRef))
    End Function
    ''' <summary>
    ''' The getter returns the member's value as the string produced by Execute; the setter goes
    ''' through Exec, so it obeys both deferral flags.
    ''' </summary>
    Friend Property Txt(ByVal Name As String) As String
        Get
            Return Eval(String.Format(".{0}", Name))
        End Get
        Set(ByVal Value As String)
            ' Values that Utilities.IsClass accepts are written as raw script, and all others go
            ' in single quotes after Utilities.EscapeS. For example, Txt("color") = "red" sends
            ' DOM.Ref['id'].color='red'.
            If Utilities.IsClass(Value) Then
                Exec(String.Format(".{0}={1}", Name, Value))
            Else
                Exec(String.Format(".{0}='{1}'", Name, Utilities.EscapeS(Value)))
            End If
        End Set
    End Property
End Class
''' <summary>
''' Inline style of an element, with each property passed by name to Txt. Getters therefore run at
''' once through Eval, and setters are quoted or raw and may be deferred exactly as Txt decides.
''' Names use the camel-case CSSOM form, such as backgroundColor for background-color.
''' </summary>
Public Class CSStyle
    Inherits CSScript
    Public Property azimuth As String
        Get
            Return Txt("azimuth")
        End Get
        Set(ByVal Value As String)
            Txt("azimuth") = Value
        End Set
    End Property
    Public Property background As String
        Get
            Return Txt("background")
        End Get
        Set(ByVal Value As String)
            Txt("background") = Value
        End Set
    End Property
    Public Property backgroundAttachment As String
        Get
            Return Txt("backgroundAttachment")
        End Get
        Set(ByVal Value As String)
            Txt("backgroundAttachment") = Value
        End Set
    End Property
    Public Property backgroundColor As String
        Get
            Return Txt("backgroundColor")
        End Get
        Set(ByVal Value As String)
            Txt("backgroundColor") = Value
        End Set
    End Property
    Public Property backgroundImage As String
        Get
            Return Txt("backgroundImage")
        End Get
        Set(ByVal Value As String)
            Txt("backgroundImage") = Value
        End Set
    End Property
    Public Property backgroundPosition As String
        Get
            Return Txt("backgroundPosition")
        End Get
        Set(ByVal Value As String)
            Txt("backgroundPosition") = Value
        End Set
    End Property
    Public Property backgroundRepeat As String
        Get
            Return Txt("backgroundRepeat")
        End Get
        Set(ByVal Value As String)
            Txt("backgroundRepeat") = Value
        End Set
    End Property
    Public Property border As String
        Get
            Return Txt("border")
        End Get
        Set(ByVal Value As String)
            Txt("border") = Value
        End Set
    End Property
    Public Property borderBottom As String
        Get
            Return Txt("borderBottom")
        End Get
        Set(ByVal Value As String)
            Txt("borderBottom") = Value
        End Set
    End Property
    Public Property borderBottomColor As String
        Get
            Return Txt("borderBottomColor")
        End Get
        Set(ByVal Value As String)
            Txt("borderBottomColor") = Value
        End Set
    End Property
    Public Property borderBottomStyle As String
        Get
            Return Txt("borderBottomStyle")
        End Get
        Set(ByVal Value As String)
            Txt("borderBottomStyle") = Value
        End Set
    End Property
    Public Property borderBottomWidth As String
        Get
            Return Txt("borderBottomWidth")
        End Get
        Set(ByVal Value As String)
            Txt("borderBottomWidth") = Value
        End Set
    End Property
    Public Property borderCollapse As String
        Get
            Return Txt("borderCollapse")
        End Get
        Set(ByVal Value As String)
            Txt("borderCollapse") = Value
        End Set
    End Property
    Public Property borderColor As String
        Get
            Return Txt("borderColor")
        End Get
        Set(ByVal Value As String)
            Txt("borderColor") = Value
        End Set
    End Property
    Public Property borderLeft As String
        Get
            Return Txt("borderLeft")
        End Get
        Set(ByVal Value As String)
            Txt("borderLeft") = Value
        End Set
    End Property
    Public Property borderLeftColor As String
        Get
            Return Txt("borderLeftColor")
        End Get
        Set(ByVal Value As String)
            Txt("borderLeftColor") = Value
        End Set
    End Property
    Public Property borderLeftStyle As String
        Get
            Return Txt("borderLeftStyle")
        End Get
        Set(ByVal Value As String)
            Txt("borderLeftStyle") = Value
        End Set
    End Property
    Public Property borderLeftWidth As String
        Get
            Return Txt("borderLeftWidth")
        End Get
        Set(ByVal Value As String)
            Txt("borderLeftWidth") = Value
        End Set
    End Property
    Public Property borderRight As String
        Get
            Return Txt("borderRight")
        End Get
        Set(ByVal Value As String)
            Txt("borderRight") = Value
        End Set
    End Property
    Public Property borderRightColor As String
        Get
            Return Txt("borderRightColor")
        End Get
        Set(ByVal Value As String)
            Txt("borderRightColor") = Value
        End Set
    End Property
    Public Property borderRightStyle As String
        Get
            Return Txt("borderRightStyle")
        End Get
        Set(ByVal Value As String)
            Txt("borderRightStyle") = Value
        End Set
    End Property
    Public Property borderRightWidth As String
        Get
            Return Txt("borderRightWidth")
        End Get
        Set(ByVal Value As String)
            Txt("borderRightWidth") = Value
        End Set
    End Property
    Public Property borderSpacing As String
        Get
            Return Txt("borderSpacing")
        End Get
        Set(ByVal Value As String)
            Txt("borderSpacing") = Value
        End Set
    End Property
    Public Property borderStyle As String
        Get
            Return Txt("borderStyle")
        End Get
        Set(ByVal Value As String)
            Txt("borderStyle") = Value
        End Set
    End Property
    Public Property borderTop As String
        Get
            Return Txt("borderTop")
        End Get
        Set(ByVal Value As String)
            Txt("borderTop") = Value
        End Set
    End Property
    Public Property borderTopColor As String
        Get
            Return Txt("borderTopColor")
        End Get
        Set(ByVal Value As String)
            Txt("borderTopColor") = Value
        End Set
    End Property
    Public Property borderTopStyle As String
        Get
            Return Txt("borderTopStyle")
        End Get
        Set(ByVal Value As String)
            Txt("borderTopStyle") = Value
        End Set
    End Property
    Public Property borderTopWidth As String
        Get
            Return Txt("borderTopWidth")
        End Get
        Set(ByVal Value As String)
            Txt("borderTopWidth") = Value
        End Set
    End Property
    Public Property borderWidth As String
        Get
            Return Txt("borderWidth")
        End Get
        Set(ByVal Value As String)
            Txt("borderWidth") = Value
        End Set
    End Property
    Public Property bottom As String
        Get
            Return Txt("bottom")
        End Get
        Set(ByVal Value As String)
            Txt("bottom") = Value
        End Set
    End Property
    Public Property captionSide As String
        Get
            Return Txt("captionSide")
        End Get
        Set(ByVal Value As String)
            Txt("captionSide") = Value
        End Set
    End Property
    Public Property clear As String
        Get
            Return Txt("clear")
        End Get
        Set(ByVal Value As String)
            Txt("clear") = Value
        End Set
    End Property
    Public Property clip As String
        Get
            Return Txt("clip")
        End Get
        Set(ByVal Value As String)
            Txt("clip") = Value
        End Set
    End Property
    Public Property color As String
        Get
            Return Txt("color")
        End Get
        Set(ByVal Value As String)
            Txt("color") = Value
        End Set
    End Property
    Public Property content As String
        Get
            Return Txt("content")
        End Get
        Set(ByVal Value As String)
            Txt("content") = Value
        End Set
    End Property
    Public Property counterIncrement As String
        Get
            Return Txt("counterIncrement")
        End Get
        Set(ByVal Value As String)
            Txt("counterIncrement") = Value
        End Set
    End Property
    Public Property counterReset As String
        Get
            Return Txt("counterReset")
        End Get
        Set(ByVal Value As String)
            Txt("counterReset") = Value
        End Set
    End Property
    ''' <summary>
    ''' The CSSOM exposes the float property under the name cssFloat, so that is the member read and
    ''' written here.
    ''' </summary>
    Public Property cssFloat As String
        Get
            Return Txt("cssFloat")
        End Get
        Set(ByVal Value As String)
            Txt("cssFloat") = Value
        End Set
    End Property
    ''' <summary>
    ''' cssText holds the whole inline declaration block, so assigning it replaces every inline
    ''' property at once rather than adding one.
    ''' </summary>
    Public Property cssText As String
        Get
            Return Txt("cssText")
        End Get
        Set(ByVal Value As String)
            Txt("cssText") = Value
        End Set
    End Property
    Public Property cue As String
        Get
            Return Txt("cue")
        End Get
        Set(ByVal Value As String)
            Txt("cue") = Value
        End Set
    End Property
    Public Property cueAfter As String
        Get
            Return Txt("cueAfter")
        End Get
        Set(ByVal Value As String)
            Txt("cueAfter") = Value
        End Set
    End Property
    Public Property cueBefore As String
        Get
            Return Txt("cueBefore")
        End Get
        Set(ByVal Value As String)
            Txt("cueBefore") = Value
        End Set
    End Property
    Public Property cursor As String
        Get
            Return Txt("cursor")
        End Get
        Set(ByVal Value As String)
            Txt("cursor") = Value
        End Set
    End Property
    Public Property direction As String
        Get
            Return Txt("direction")
        End Get
        Set(ByVal Value As String)
            Txt("direction") = Value
        End Set
    End Property
    Public Property display As String
        Get
            Return Txt("display")
        End Get
        Set(ByVal Value As String)
            Txt("display") = Value
        End Set
    End Property
    Public Property elevation As String
        Get
            Return Txt("elevation")
        End Get
        Set(ByVal Value As String)
            Txt("elevation") = Value
        End Set
    End Property
    Public Property emptyCells As String
        Get
            Return Txt("emptyCells")
        End Get
        Set(ByVal Value As String)
            Txt("emptyCells") = Value
        End Set
    End Property
    Public Property font As String
        Get
            Return Txt("font")
        End Get
        Set(ByVal Value As String)
            Txt("font") = Value
        End Set
    End Property
    Public Property fontFamily As String
        Get
            Return Txt("fontFamily")
        End Get
        Set(ByVal Value As String)
            Txt("fontFamily") = Value
        End Set
    End Property
    Public Property fontSize As String
        Get
            Return Txt("fontSize")
        End Get
        Set(ByVal Value As String)
            Txt("fontSize") = Value
        End Set
    End Property
    Public Property fontSizeAdjust As String
        Get
            Return Txt("fontSizeAdjust")
        End Get
        Set(ByVal Value As String)
            Txt("fontSizeAdjust") = Value
        End Set
    End Property
    Public Property fontStretch As String
        Get
            Return Txt("fontStretch")
        End Get
        Set(ByVal Value As String)
            Txt("fontStretch") = Value
        End Set
    End Property
    Public Property fontStyle As String
        Get
            Return Txt("fontStyle")
        End Get
        Set(ByVal Value As String)
            Txt("fontStyle") = Value
        End Set
    End Property
    Public Property fontVariant As String
        Get
            Return Txt("fontVariant")
        End Get
        Set(ByVal Value As String)
            Txt("fontVariant") = Value
        End Set
    End Property
    Public Property fontWeight As String
        Get
            Return Txt("fontWeight")
        End Get
        Set(ByVal Value As String)
            Txt("fontWeight") = Value
        End Set
    End Property
    ''' <summary>
    ''' The name goes between single quotes as given, without EscapeS, and the call runs at once
    ''' through Eval; the CSSOM method answers "important" or an empty string.
    ''' </summary>
    Public Function getPropertyPriority(ByVal name As String) As String
        Return Eval(String.Format(".getPropertyPriority('{0}')", name))
    End Function
    ''' <summary>
    ''' Takes the hyphenated CSS name, such as "background-color", unlike the camel-case properties;
    ''' it is read at once through Eval.
    ''' </summary>
    Public Function getPropertyValue(ByVal name As String) As String
        Return Eval(String.Format(".getPropertyValue('{0}')", name))
    End Function
    Public Property height As String
        Get
            Return Txt("height")
        End Get
        Set(ByVal Value As String)
            Txt("height") = Value
        End Set
    End Property
    ''' <summary>
    ''' The index form reads .item(n) of the declaration, which names the nth inline property;
    ''' style(0) sends DOM.Ref['id'].item(0).
    ''' </summary>
    Default Public Property item(ByVal Index As Integer) As String
        Get
            Return Txt(String.Format("item({0})", Index))
        End Get
        Set(ByVal Value As String)
            Txt(String.Format("item({0})", Index)) = Value
        End Set
    End Property
    ''' <summary>
    ''' The name form is the same as Txt(Name), so style("color") and the color property reach the
    ''' same member.
    ''' </summary>
    Default Public Property item(ByVal Name As String) As String
        Get
            Return Txt(Name)
        End Get
        Set(ByVal Value As String)
            Txt(Name) = Value
        End Set
    End Property
    Public Property left As String
        Get
            Return Txt("left")
        End Get
        Set(ByVal Value As String)
            Txt("left") = Value
        End Set
    End Property
    Public Property letterSpacing As String
        Get
            Return Txt("letterSpacing")
        End Get
        Set(ByVal Value As String)
            Txt("letterSpacing") = Value
        End Set
    End Property
    Public Property lineHeight As String
        Get
            Return Txt("lineHeight")
        End Get
        Set(ByVal Value As String)
            Txt("lineHeight") = Value
        End Set
    End Property
    Public Property listStyle As String
        Get
            Return Txt("listStyle")
        End Get
        Set(ByVal Value As String)
            Txt("listStyle") = Value
        End Set
    End Property
    Public Property listStyleImage As String
        Get
            Return Txt("listStyleImage")
        End Get
        Set(ByVal Value As String)
            Txt("listStyleImage") = Value
        End Set
    End Property
    Public Property listStylePosition As String
        Get
            Return Txt("listStylePosition")
        End Get
        Set(ByVal Value As String)
            Txt("listStylePosition") = Value
        End Set
    End Property
    Public Property listStyleType As String
        Get
            Return Txt("listStyleType")
        End Get
        Set(ByVal Value As String)
            Txt("listStyleType") = Value
        End Set
    End Property
    Public Property margin As String
        Get
            Return Txt("margin")
        End Get
        Set(ByVal Value As String)
            Txt("margin") = Value
        End Set
    End Property
    Public Property marginBottom As String
        Get
            Return Txt("marginBottom")
        End Get
        Set(ByVal Value As String)
            Txt("marginBottom") = Value
        End Set
    End Property
    Public Property marginLeft As String
        Get
            Return Txt("marginLeft")
        End Get
        Set(ByVal Value As String)
            Txt("marginLeft") = Value
        End Set
    End Property
    Public Property marginRight As String
        Get
            Return Txt("marginRight")
        End Get
        Set(ByVal Value As String)
            Txt("marginRight") = Value
        End Set
    End Property
    Public Property marginTop As String
        Get
            Return Txt("marginTop")
        End Get
        Set(ByVal Value As String)
            Txt("marginTop") = Value
        End Set
    End Property
    Public Property markerOffset As String
        Get
            Return Txt("markerOffset")
        End Get
        Set(ByVal Value As String)
            Txt("markerOffset") = Value
        End Set
    End Property
    Public Property marks As String
        Get
            Return Txt("marks")
        End Get
        Set(ByVal Value As String)
            Txt("marks") = Value
        End Set
    End Property
    Public Property maxHeight As String
        Get
            Return Txt("maxHeight")
        End Get
        Set(ByVal Value As String)
            Txt("maxHeight") = Value
        End Set
    End Property
    Public Property maxWidth As String
        Get
            Return Txt("maxWidth")
        End Get
        Set(ByVal Value As String)
            Txt("maxWidth") = Value
        End Set
    End Property
    Public Property minHeight As String
        Get
            Return Txt("minHeight")
        End Get
        Set(ByVal Value As String)
            Txt("minHeight") = Value
        End Set
    End Property
    Public Property minWidth As String
        Get
            Return Txt("minWidth")
        End Get
        Set(ByVal Value As String)
            Txt("minWidth") = Value
        End Set
    End Property

    ''' <summary>
    ''' Only the element's DOMBase is passed on; the key comes from DOMHost.Ref through the first
    ''' CSScript constructor, not from the element's own key.
    ''' </summary>
    Sub New(ByVal Element As CSHTMLElement)
        MyBase.New(Element.DOMBase)
    End Sub
    Public Property opacity As String
        Get
            Return Txt("opacity")
        End Get
        Set(ByVal Value As String)
            Txt("opacity") = Value
        End Set
    End Property
    Public Property orphans As String
        Get
            Return Txt("orphans")
        End Get
        Set(ByVal Value As String)
            Txt("orphans") = Value
        End Set
    End Property
    Public Property outline As String
        Get
            Return Txt("outline")
        End Get
        Set(ByVal Value As String)
            Txt("outline") = Value
        End Set
    End Property
    Public Property outlineColor As String
        Get
            Return Txt("outlineColor")
        End Get
        Set(ByVal Value As String)
            Txt("outlineColor") = Value
        End Set
    End Property
    Public Property outlineStyle As String
        Get
            Return Txt("outlineStyle")
        End Get
        Set(ByVal Value As String)
            Txt("outlineStyle") = Value
        End Set
    End Property
    Public Property outlineWidth As String
        Get
            Return Txt("outlineWidth")
        End Get
        Set(ByVal Value As String)
            Txt("outlineWidth") = Value
        End Set
    End Property
    Public Property overflow As String
        Get
            Return Txt("overflow")
        End Get
        Set(ByVal Value As String)
            Txt("overflow") = Value
        End Set
    End Property
    Public Property padding As String
        Get
            Return Txt("padding")
        End Get
        Set(ByVal Value As String)
            Txt("padding") = Value
        End Set
    End Property
    Public Property paddingBottom As String
        Get
            Return Txt("paddingBottom")
        End Get
        Set(ByVal Value As String)
            Txt("paddingBottom") = Value
        End Set
    End Property
    Public Property paddingLeft As String
        Get
            Return Txt("paddingLeft")
        End Get
        Set(ByVal Value As String)
            Txt("paddingLeft") = Value
        End Set
    End Property
    Public Property paddingRight As String
        Get
            Return Txt("paddingRight")
        End Get
        Set(ByVal Value As String)
            Txt("paddingRight") = Value
        End Set
    End Property
    Public Property paddingTop As String
        Get
            Return Txt("paddingTop")
        End Get
        Set(ByVal Value As String)
            Txt("paddingTop") = Value
        End Set
    End Property
    Public Property page As String
        Get
            Return Txt("page")
        End Get
        Set(ByVal Value As String)
            Txt("page") = Value
        End Set
    End Property
    Public Property pageBreakAfter As String
        Get
            Return Txt("pageBreakAfter")
        End Get
        Set(ByVal Value As String)
            Txt("pageBreakAfter") = Value
        End Set
    End Property
    Public Property pageBreakBefore As String
        Get
            Return Txt("pageBreakBefore")
        End Get
        Set(ByVal Value As String)
            Txt("pageBreakBefore") = Value
        End Set
    End Property
    Public Property pageBreakInside As String
        Get
            Return Txt("pageBreakInside")
        End Get
        Set(ByVal Value As String)
            Txt("pageBreakInside") = Value
        End Set
    End Property
    Public Property pause As String
        Get
            Return Txt("pause")
        End Get
        Set(ByVal Value As String)
            Txt("pause") = Value
        End Set
    End Property
    Public Property pauseAfter As String
        Get
            Return Txt("pauseAfter")
        End Get
        Set(ByVal Value As String)
            Txt("pauseAfter") = Value
        End Set
    End Property
    Public Property pauseBefore As String
        Get
            Return Txt("pauseBefore")
        End Get
        Set(ByVal Value As String)
            Txt("pauseBefore") = Value
        End Set
    End Property
    Public Property pitch As String
        Get
            Return Txt("pitch")
        End Get
        Set(ByVal Value As String)
            Txt("pitch") = Value
        End Set
    End Property
    Public Property pitchRange As String
        Get
            Return Txt("pitchRange")
        End Get
        Set(ByVal Value As String)
            Txt("pitchRange") = Value
        End Set
    End Property
    Public Property playDuring As String
        Get
            Return Txt("playDuring")
        End Get
        Set(ByVal Value As String)
            Txt("playDuring") = Value
        End Set
    End Property
    Public Property position As String
        Get
            Return Txt("position")
        End Get
        Set(ByVal Value As String)
            Txt("position") = Value
        End Set
    End Property
    Public Property quotes As String
        Get
            Return Txt("quotes")
        End Get
        Set(ByVal Value As String)
            Txt("quotes") = Value
        End Set
    End Property
    ''' <summary>
    ''' Goes through Eval rather than Exec, so it runs at once even while DeferObj or DeferDOM is
    ''' set, ahead of any setters still queued.
    ''' </summary>
    Public Function removeProperty(ByVal name As String) As String
        Return Eval(String.Format(".removeProperty('{0}')", name))
    End Function
    Public Property richness As String
        Get
            Return Txt("richness")
        End Get
        Set(ByVal Value As String)
            Txt("richness") = Value
        End Set
    End Property
    Public Property right As String
        Get
            Return Txt("right")
        End Get
        Set(ByVal Value As String)
            Txt("right") = Value
        End Set
    End Property
    Public Overloads Sub setProperty(ByVal name As String, ByVal value As String, Optional ByVal priority As String = "")
        ' Name, value and priority go into single quotes; the value is escaped by EscapeS, as in
        ' the Txt setters. An empty priority sets a normal declaration, and "important" sets a
        ' !important one.
        Exec(String.Format(".setProperty('{0}','{1}','{2}')", name, Utilities.EscapeS(value), priority))
    End Sub
    Public Property size As String
        Get
            Return Txt("size")
        End Get
        Set(ByVal Value As String)
            Txt("size") = Value
        End Set
    End Property
    Public Property speak As String
        Get
            Return Txt("speak")
        End Get
        Set(ByVal Value As String)
            Txt("speak") = Value
        End Set
    End Property
    Public Property speakHeader As String
        Get
            Return Txt("speakHeader")
        End Get
        Set(ByVal Value As String)
            Txt("speakHeader") = Value
        End Set
    End Property
    Public Property speakNumeral As String
        Get
            Return Txt("speakNumeral")
        End Get
        Set(ByVal Value As String)
            Txt("speakNumeral") = Value
        End Set
    End Property
    Public Property speakPunctuation As String
        Get
            Return Txt("speakPunctuation")
        End Get
        Set(ByVal Value As String)
            Txt("speakPunctuation") = Value
        End Set
    End Property
    Public Property speechRate As String
        Get
            Return Txt("speechRate")
        End Get
        Set(ByVal Value As String)
            Txt("speechRate") = Value
        End Set
    End Property
    Public Property stress As String
        Get
            Return Txt("stress")
        End Get
        Set(ByVal Value As String)
            Txt("stress") = Value
        End Set
    End Property
    Public Property tableLayout As String
        Get
            Return Txt("tableLayout")
        End Get
        Set(ByVal Value As String)
            Txt("tableLayout") = Value
        End Set
    End Property
    Public Property textAlign As String
        Get
            Return Txt("textAlign")
        End Get
        Set(ByVal Value As String)
            Txt("textAlign") = Value
        End Set
    End Property
    Public Property textDecoration As String
        Get
            Return Txt("textDecoration")
        End Get
        Set(ByVal Value As String)
            Txt("textDecoration") = Value
        End Set
    End Property
    Public Property textIndent As String
        Get
            Return Txt("textIndent")
        End Get
        Set(ByVal Value As String)
            Txt("textIndent") = Value
        End Set
    End Property
    Public Property textShadow As String
        Get
            Return Txt("textShadow")
        End Get
        Set(ByVal Value As String)
            Txt("textShadow") = Value
        End Set
    End Property
    Public Property textTransform As String
        Get
            Return Txt("textTransform")
        End Get
        Set(ByVal Value As String)
            Txt("textTransform") = Value
        End Set
    End Property
    Public Property top As String
        Get
            Return Txt("top")
        End Get
        Set(ByVal Value As String)
            Txt("top") = Value
        End Set
    End Property
    Public Property unicodeBidi As String
        Get
            Return Txt("unicodeBidi")
        End Get
        Set(ByVal Value As String)
            Txt("unicodeBidi") = Value
        End Set
    End Property
    Public Property verticalAlign As String
        Get
            Return Txt("verticalAlign")
        End Get
        Set(ByVal Value As String)
            Txt("verticalAlign") = Value
        End Set
    End Property
    Public Property visibility As String
        Get
            Return Txt("visibility")
        End Get
        Set(ByVal Value As String)
            Txt("visibility") = Value
        End Set
    End Property
    Public Property voiceFamily As String
        Get
            Return Txt("voiceFamily")
        End Get
        Set(ByVal Value As String)
            Txt("voiceFamily") = Value
        End Set
    End Property
    Public Property volume As String
        Get
            Return Txt("volume")
        End Get
        Set(ByVal Value As String)
            Txt("volume") = Value
        End Set
    End Property
    Public Property whiteSpace As String
        Get
            Return Txt("whiteSpace")
        End Get
        Set(ByVal Value As String)
            Txt("whiteSpace") = Value
        End Set
    End Property
    Public Property widows As String
        Get
            Return Txt("widows")
        End Get
        Set(ByVal Value As String)
            Txt("widows") = Value
        End Set
    End Property
    Public Property width As String
        Get
            Return Txt("width")
        End Get
        Set(ByVal Value As String)
            Txt("width") = Value
        End Set
    End Property
    Public Property wordSpacing As String
        Get
            Return Txt("wordSpacing")
        End Get
        Set(ByVal Value As String)
            Txt("wordSpacing") = Value
        End Set
    End Property
    ''' <summary>
    ''' Kept as String like every property here, unlike CSTableCell's Int members, so no culture
    ''' formatting or rounding applies to it.
    ''' </summary>
    Public Property zIndex As String
        Get
            Return Txt("zIndex")
        End Get
        Set(ByVal Value As String)
            Txt("zIndex") = Value
        End Set
    End Property
End Class
''' <summary>
''' Table cell whose span and row members are read and written as integers through Int.
''' </summary>
Public Class CSTableCell
    Inherits CSHTMLElement
    ''' <summary>
    ''' Reads rowIndex from the parent element, which is the cell's row, as
    ''' DOM.Ref['id'].parentElement.rowIndex; it is read-only because the index comes from the row's
    ''' position.
    ''' </summary>
    Public ReadOnly Property rowIndex As Integer
        Get
            Return Int("parentElement.rowIndex")
        End Get
    End Property
    ''' <summary>
    ''' Goes through Int, so colSpan = 2 sends .colSpan=2 through Exec and can be deferred under the
    ''' same flags as any other write.
    ''' </summary>
    Public Property colSpan As Integer
        Get
            Return Int("colSpan")
        End Get
        Set(ByVal Value As Integer)
            Int("colSpan") = Value
        End Set
    End Property
    ''' <summary>
    ''' Passes the numeric Id on to CSHTMLElement unchanged.
    ''' </summary>
    Public Sub New(ByVal NewBrowser As DOMBase, ByVal Id As ULong)
        MyBase.New(NewBrowser, Id)
    End Sub
    ''' <summary>
    ''' Takes the same Int path as colSpan, so reads round half to even and writes use invariant
    ''' formatting.
    ''' </summary>
    Public Property rowSpan As Integer
        Get
            Return Int("rowSpan")
        End Get
        Set(ByVal Value As Integer)
            Int("rowSpan") = Value
        End Set
    End Property
End Class
