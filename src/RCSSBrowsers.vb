''' <summary>
''' Wraps browser DOM objects as .NET classes: documents, elements, nodes, events and event targets.
''' Each class holds a script reference and turns every member into a JavaScript expression string
''' on that reference. Inherited helpers such as Txt, Int, Bool, Eval, Exec and Dict run these
''' strings, and the DOMHost factories wrap object results in new wrappers. The chain runs
''' CSDocument → CSElement → CSNode → CSEventTarget → CSScript, and CSEvent derives from CSScript
''' directly. Text placed in single-quoted script literals passes through Utilities.EscapeS and text
''' in double-quoted literals through EscapeD, with markup converted by Utilities.ToHTML first.
''' AddEventHandler installs a script listener that stores the event and calls the host; the host
''' calls HandleEvent, which raises DOMEventAsync with a CSEvent over the stored event.
''' </summary>
Public Class CSDocument
  Inherits CSElement
  ''' <summary>
  ''' New Uri throws on empty, relative or malformed text, and the catch turns any such failure into
  ''' about:blank, so callers always get a Uri object.
  ''' </summary>
  Public ReadOnly Property uri As Uri
    Get
      Try
        Return New Uri(url)
      Catch ex As Exception
        Return New Uri("about:blank")
      End Try
    End Get
  End Property
  Public ReadOnly Property url As String
    Get
      Return Txt("URL")
    End Get
  End Property

  Public ReadOnly Property activeElement As CSHTMLElement
    Get
      ' Built on the global document rather than this object's JSRef, so it reports focus in the
      ' page's document whichever CSDocument it is called on.
      Return DOMHost.NewElement("=document.activeElement")
    End Get
  End Property
  Public ReadOnly Property all As CSHTMLList
    Get
      Return DOMHost.NewHTMLList($"={JSRef}.all")
    End Get
  End Property
  Public ReadOnly Property body As CSHTMLElement
    Get
      Return DOMHost.NewElement($"={JSRef}.body")
    End Get
  End Property
  Public Sub close()
    Exec(".close()")
  End Sub
  Public Function createDocumentFragment() As CSDocumentFragment
    ' The fragment comes from the DocumentFragment constructor, not from this document's
    ' reference, and is wrapped through CreateJSRef like createRange and getSelection.
    Return New CSDocumentFragment(DOMBase).CreateJSRef($"=new DocumentFragment")
  End Function

  ''' <summary>
  ''' Default property, so doc("div") creates an element; the tag name is placed inside single
  ''' quotes as given.
  ''' </summary>
  Default Public ReadOnly Property createElement(TagName As String) As CSHTMLElement
    Get
      Return DOMHost.NewElement($"={JSRef}.createElement('{TagName}')")
    End Get
  End Property

  Public ReadOnly Property createRange As CSRange
    Get
      Return New CSRange(DOMBase).CreateJSRef($"={JSRef}.createRange()")
    End Get
  End Property
  Public ReadOnly Property doctype As String
    Get
      Return Txt("doctype.name")
    End Get
  End Property
  Public ReadOnly Property documentElement As CSElement
    Get
      Return DOMHost.NewElement($"={JSRef}.documentElement")

    End Get
  End Property
  Public ReadOnly Property elementFromPoint(Point As Point) As CSElement
    Get
      ' The coordinates go into the call as integers, so Point (10,20) gives
      ' elementFromPoint(10,20), measured against the viewport as the DOM defines it.
      Return DOMHost.NewElement($"={JSRef}.elementFromPoint({Point.X},{Point.Y})")
    End Get
  End Property
  Public ReadOnly Property elementsFromPoint(Point As Point) As CSHTMLList
    Get
      Return DOMHost.NewHTMLList($"={JSRef}.elementsFromPoint({Point.X},{Point.Y})")
    End Get
  End Property

  Public ReadOnly Property getElementById(Id As String) As CSHTMLElement
    Get
      Return DOMHost.NewElement($"={JSRef}.getElementById('{Id}')")
    End Get
  End Property

  Public ReadOnly Property getSelection As CSSelection
    Get
      Return New CSSelection(DOMBase).CreateJSRef($"={JSRef}.getSelection()")
    End Get
  End Property
  Public Sub New(Browser As DOMBase)
    MyBase.New(Browser)
  End Sub
  Public Sub New(Browser As DOMBase, RefId As String)
    MyBase.New(Browser, RefId)
  End Sub


  Public Sub open()
    Exec(".open()")
  End Sub

  Public ReadOnly Property title As String
    Get
      Return Txt("title")
    End Get
  End Property
  Public Sub write(Markup As String)
    ' ToHTML runs first and EscapeS second, so whatever ToHTML produces is also escaped for the
    ' single-quoted literal; swapping the order would leave that output unescaped.
    Exec($".write('{Utilities.EscapeS(Utilities.ToHTML(Markup))}')")
  End Sub

  Public ReadOnly Property readyState As String
    Get
      Return Txt("readyState")
    End Get
  End Property

End Class


''' <summary>
''' Element-specific methods 
''' </summary>
Public Class CSElement
  Inherits CSNode
  ''' <summary>
  ''' String overloads escape text for a single-quoted literal, while node overloads pass the other
  ''' wrapper's JSRef so the live node itself is inserted.
  ''' </summary>
  Public Sub after(DOMString As String)
    Exec($".after('{Utilities.EscapeS(DOMString)}')")
  End Sub
  Public Sub after(Node As CSNode)
    Exec($".after({Node.JSRef})")
  End Sub

  Public Sub append(DOMString As String)
    Exec($".append('{Utilities.EscapeS(DOMString)}')")
  End Sub
  Public Sub append(Node As CSNode)
    Exec($".append({Node.JSRef})")
  End Sub
  ''' <summary>
  ''' Default property on elements: el(0) returns a wrapper for the first attribute, built by
  ''' DOMHost from this element's JSRef and the index.
  ''' </summary>
  Default Public ReadOnly Property attribute(Index As Integer) As CSAttribute
    Get
      Return DOMHost.NewAttribute(JSRef, Index)
    End Get
  End Property
  Public Sub before(DOMString As String)
    Exec($".before('{Utilities.EscapeS(DOMString)}')")
  End Sub
  Public Sub before(Node As CSNode)
    Exec($".before({Node.JSRef})")
  End Sub
  Public ReadOnly Property childElementCount As Integer
    Get
      Return Int("childElementCount")
    End Get
  End Property
  Public ReadOnly Property children As CSHTMLList
    Get
      ' A Static local in an instance member lives per instance, so the list wrapper is built on
      ' the first read and the same object is returned on every later read.
      Static List = DOMHost.NewHTMLList($"={JSRef}.children")
      Return List
    End Get
  End Property
  Public Property className As String
    Get
      Return Txt("className")
    End Get
    Set(value As String)
      Txt("className") = value

    End Set
  End Property


  Public Sub click()
    Exec(".click()")
  End Sub
  Public ReadOnly Property clientHeight As Integer
    Get
      Return Int("clientHeight")
    End Get
  End Property
  Public ReadOnly Property clientLeft As Integer
    Get
      Return Int("clientLeft")
    End Get
  End Property
  Public ReadOnly Property clientTop As Integer
    Get
      Return Int("clientTop")
    End Get
  End Property
  Public ReadOnly Property clientWidth As Integer
    Get
      Return Int("clientWidth")
    End Get
  End Property
  Public ReadOnly Property closest(Selector As String) As CSHTMLElement
    Get
      ' The selector sits inside a double-quoted literal, hence EscapeD rather than the EscapeS
      ' used for single-quoted text.
      Return DOMHost.NewElement($"={JSRef}.closest(""{Utilities.EscapeD(Selector)}"")")
    End Get
  End Property

  Public ReadOnly Property firstElementChild As CSHTMLElement
    Get
      Return DOMHost.NewElement($"={JSRef}.firstElementChild")
    End Get
  End Property
  Public ReadOnly Property getAttribute(Name As String) As String
    Get
      Return Eval($".getAttribute('{Name}')")
    End Get
  End Property
  Public ReadOnly Property getBoundingClientRect As Rectangle
    Get
      ' Dict receives the full expression including JSRef, unlike Txt and Int, which take only the
      ' member name.
      Dim Values = Dict($"{JSRef}.getBoundingClientRect()")
      ' Rectangle is a structure, so Nothing here yields an empty Rectangle with all four fields
      ' zero rather than a null reference.
      If Values Is Nothing Then Return Nothing
      Return New Rectangle(Values("x"), Values("y"), Values("width"), Values("height"))
    End Get
  End Property

  Public ReadOnly Property getElementsByTagName(TagName As String) As CSHTMLList
    Get
      Return DOMHost.NewHTMLList($"={JSRef}.getElementsByTagName('{TagName}')")
    End Get
  End Property
  Public Property id As String
    Get
      Return Txt("id")
    End Get
    Set(value As String)
      Txt("id") = value

    End Set
  End Property
  Public Property innerHTML As String
    Get
      Return Txt("innerHTML")
    End Get
    Set(value As String)
      ' The setter converts the value through ToHTML while the getter returns the raw text;
      ' innerText below stores its value unchanged.
      Txt("innerHTML") = Utilities.ToHTML(value)
    End Set
  End Property
  Public Property innerText As String
    Get
      Return Txt("innerText")
    End Get
    Set(value As String)
      Txt("innerText") = value
    End Set
  End Property
  Public Sub insertAdjacentElement(Where As String, Element As CSElement)
    ' When Element is Nothing, ?. yields Nothing, which interpolates as empty text, so the script
    ' call gets only the position argument.
    Exec($".insertAdjacentElement(""{Where}"",{Element?.JSRef})")
  End Sub
  Public Sub insertAdjacentHTML(Where As String, HTML As String)
    Exec($".insertAdjacentHTML('{Where}','{Utilities.EscapeS(Utilities.ToHTML(HTML))}')")
  End Sub

  ''' <summary>
  ''' Appends Action after a dot to this object's reference and returns the evaluated result as
  ''' text, e.g. Invoke("focus()").
  ''' </summary>
  Public Function Invoke(Action As String) As String
    Return Eval($".{Action}")
  End Function
  Public ReadOnly Property lastElementChild As CSHTMLElement
    Get
      Return DOMHost.NewElement($"={JSRef}.lastElementChild")
    End Get
  End Property
  Public Function matches(selector As String) As Boolean
    Return Bool($"matches('{selector}')")
  End Function
  Public Property name As String
    Get
      Return Txt("name")
    End Get
    Set(value As String)
      Txt("name") = value
    End Set
  End Property
  Public Sub New(Browser As DOMBase)
    MyBase.New(Browser)
  End Sub
  Public Sub New(Browser As DOMBase, RefId As String)
    MyBase.New(Browser, RefId)
  End Sub

  Public ReadOnly Property nextElementSibling As CSElement
    Get
      Return DOMHost.NewElement($"={JSRef}.nextElementSibling")
    End Get
  End Property
  Public Property outerHTML As String
    Get
      Return Txt("outerHTML")
    End Get
    Set(value As String)
      Txt("outerHTML") = Utilities.ToHTML(value)
    End Set
  End Property

  Public Property outerText As String
    Get
      Return Txt("outerText")
    End Get
    Set(value As String)
      Txt("outerText") = value
    End Set
  End Property

  Public ReadOnly Property parentElement As CSHTMLElement
    Get
      Return DOMHost.NewElement($"={JSRef}.parentElement")
    End Get
  End Property
  Public Sub prepend(DOMString As String)
    Exec($".prepend('{Utilities.EscapeS(DOMString)}')")
  End Sub
  Public ReadOnly Property previousElementSibling As CSElement
    Get
      Return DOMHost.NewElement($"={JSRef}.previousElementSibling")
    End Get
  End Property
  Public ReadOnly Property querySelector(Query As String) As CSHTMLElement
    Get
      Return DOMHost.NewElement($"={JSRef}.querySelector(""{Utilities.EscapeD(Query)}"")")
    End Get
  End Property
  Public ReadOnly Property querySelectorAll(Query As String) As CSHTMLList
    Get
      Return DOMHost.NewHTMLList($"={JSRef}.querySelectorAll(""{Utilities.EscapeD(Query)}"")")
    End Get
  End Property
  Public ReadOnly Property QueryXPath(XPath As String) As CSHTMLElement
    Get
      ' The XPath is evaluated by the global document with this element as the context node, and
      ' iterateNext returns the first matching node.
      Return DOMHost.NewElement($"=document.evaluate(""{Utilities.EscapeD(XPath)}"",{JSRef}).iterateNext()")
    End Get
  End Property
  Public ReadOnly Property QueryXPathAll(XPath As String) As CSEvaluateList
    Get
      ' Same evaluation with a null namespace resolver and a numeric result type, wrapped as a
      ' CSEvaluateList.
      Return DOMHost.NewEvaluateList($"=document.evaluate(""{Utilities.EscapeD(XPath)}"",{JSRef},null,7)")
    End Get
  End Property

  Public Sub remove()
    Exec(".remove()")
  End Sub
  Public Sub removeAttribute(Name As String)
    Exec($".removeAttribute('{Name}')")
  End Sub
  Public Sub replaceChildren(DOMString As String)
    Exec($".replaceChildren('{Utilities.EscapeS(DOMString)}')")
  End Sub
  Public Sub replaceWith(DOMString As String)
    Exec($".replaceWith('{Utilities.EscapeS(DOMString)}')")
  End Sub
  Public Sub replaceWith(Node As CSNode)
    Exec($".replaceWith({Node.JSRef})")
  End Sub
  Public Sub setAttribute(Name As String, Value As String)
    Exec($".setAttribute('{Name}','{Utilities.EscapeS(Value)}')")
  End Sub
  Public ReadOnly Property tagName As String
    Get
      Return Txt("tagName")
    End Get
  End Property
  Public ReadOnly Iterator Property attributes As IEnumerable(Of CSAttribute)
    Get
      ' The upper bound is read once when the loop starts. With three attributes, indices 0, 1 and
      ' 2 are yielded; with none, the body never runs. Each wrapper is built only when the caller
      ' reaches it.
      For index = 0 To Int("attributes.length") - 1
        Yield DOMHost.NewAttribute(JSRef, index)
      Next
    End Get
  End Property

End Class

''' <summary>
''' Reads the script event object stored under the reference name given to the constructor, and each
''' property queries it at call time.
''' </summary>
Public Class CSEvent
  Inherits CSScript
  Public ReadOnly Property clientX As Integer
    Get
      Return Int("clientX")
    End Get
  End Property
  Public ReadOnly Property clientY As Integer
    Get
      Return Int("clientY")
    End Get
  End Property
  Public ReadOnly Property keyCode As Integer

    Get
      Return Int("keyCode")
    End Get
  End Property
  Public ReadOnly Property buttons As Integer
    Get
      Return Int("buttons")
    End Get
  End Property
  Public Sub New(Browser As DOMBase, Ref As String)
    MyBase.New(Browser, Ref)
  End Sub

  Public ReadOnly Property offsetX As Integer
    Get
      Return Int("offsetX")
    End Get
  End Property
  Public ReadOnly Property offsetY As Integer
    Get
      Return Int("offsetY")
    End Get
  End Property
  Public ReadOnly Property pageX As Integer
    Get
      Return Int("pageX")
    End Get
  End Property
  Public ReadOnly Property pageY As Integer
    Get
      Return Int("pageY")
    End Get
  End Property
  Public Sub preventDefault()
    Exec(".preventDefault()")
  End Sub

  Public ReadOnly Property screenX As Integer
    Get
      Return Int("screenX")
    End Get
  End Property
  Public ReadOnly Property screenY As Integer
    Get
      Return Int("screenY")
    End Get
  End Property

  Public ReadOnly Property target As CSHTMLElement
    Get
      ' Cached per instance like children: the first read builds the wrapper and later reads
      ' return that same object.
      Static Element = DOMHost.NewElement($"={JSRef}.target")
      Return Element
    End Get
  End Property

  Public ReadOnly Property type As String
    Get
      Return Txt("type")
    End Get
  End Property

End Class

''' <summary>
''' Links script events to the .NET DOMEventAsync event through named slots in DOM.Ref and a host
''' callback registered under the same Id.
''' </summary>
Public Class CSEventTarget
  Inherits CSScript

  Public Event DOMEventAsync(Type As String, e As CSEvent)

  Public Delegate Sub EventHandler(Type As String)

  Public Sub AddEventHandler(Type As String, Optional Capture As Boolean = False)
    ' For JRef "el1" and Type "click", Id is "el1_click" and EventId is "el1_click_event"; the
    ' listener function and the latest event object are stored under these keys.
    Dim Id = $"{JRef}_{Type}"
    Dim EventId = $"{JRef}_{Type}_event" ' event name
    ' Host registration comes before the script runs, so the callback target exists by the time
    ' the listener can fire.
    DOMBase.DOMHost.AddEventTarget(Id, AddressOf HandleEvent)
    ' Doubled braces are literal braces in the interpolated string. The listener stores the event
    ' in DOM.Ref[EventId], then calls DOMHost.eventHandler with Id and e.type, so each firing
    ' overwrites the stored event.
    Dim JS = $"DOM.Ref['{Id}']=function(e){{DOM.Ref['{EventId}']=e;DOMHost.eventHandler('{Id}',e.type)}};{JSRef}.addEventListener('{Type}',DOM.Ref['{Id}'],{{capture:{Utilities.ToJS(Capture)}}})"
    Execute(JS)
  End Sub

  Public Sub HandleEvent(Type As String)
    ' The event is raised inside DOMBase.Invoke, so handlers run where that call dispatches them
    ' rather than directly inside the script callback.
    DOMBase.Invoke(Sub()
                     ' The slot name is rebuilt from the Type received, so it finds the stored
                     ' event only when that Type equals the one used in AddEventHandler.
                     Dim EventName = $"{JRef}_{Type}_event"
                     RaiseEvent DOMEventAsync(Type, New CSEvent(DOMBase, EventName))
                   End Sub)

  End Sub


  Public Sub RemoveEventHandler(Type As String)
    ' The ids are built exactly as in AddEventHandler, so the same host entry and script slots are
    ' removed.
    Dim Id = $"{JRef}_{Type}"
    Dim EventId = $"{JRef}_{Type}_event" 'event name
    DOMBase.DOMHost.RemoveEventTarget(Id)
    ' removeEventListener runs, for a capturing and for a bubbling listener, before the deletes
    ' because DOM.Ref[Id] holds the handler reference it has to match.
    Dim JS = $"{JSRef}.removeEventListener('{Type}',DOM.Ref['{Id}']);{JSRef}.removeEventListener('{Type}',DOM.Ref['{Id}'],true);delete DOM.Ref['{Id}'];delete DOM.Ref['{EventId}']"
    Execute(JS)
  End Sub
  Public Sub New(Browser As DOMBase)
    MyBase.New(Browser)
  End Sub
  Public Sub New(Browser As DOMBase, RefId As String)
    MyBase.New(Browser, RefId)
  End Sub


End Class


Public Class CSNode
  Inherits CSEventTarget

  Public Function appendChild(aChild As CSNode) As CSNode

    ' Returns the argument itself so calls can be chained.
    Exec($".appendChild({aChild.JSRef})")
    Return aChild
  End Function
  Public ReadOnly Property childNodes As CSNodeList
    Get
      Return DOMHost.NewNodeList($"={JSRef}.childNodes")
    End Get
  End Property
  ''' <summary>
  ''' Default indexer: node("value") reads any named property and node("value") = "x" writes it,
  ''' both through Txt.
  ''' </summary>
  Public Default Overloads Property [Property](ByVal Name As String) As String
    Get
      Return Txt(Name)
    End Get
    Set(value As String)
      Txt(Name) = value
    End Set
  End Property
  Public ReadOnly Property firstChild As CSNode
    Get
      Return DOMHost.NewNode($"={JSRef}.firstChild")
    End Get
  End Property
  Public ReadOnly Property lastChild As CSNode
    Get
      Return DOMHost.NewNode($"={JSRef}.lastChild")
    End Get
  End Property



  Public Sub New(Browser As DOMBase)
    MyBase.New(Browser)
  End Sub
  Public Sub New(Browser As DOMBase, RefId As String)
    MyBase.New(Browser, RefId)
  End Sub
  Public ReadOnly Property nextSibling As CSNode
    Get
      Return DOMHost.NewNode($"={JSRef}.nextSibling")
    End Get
  End Property

  Public ReadOnly Property nodeName As String
    Get
      Return Txt("nodeName")
    End Get
  End Property
  ''' <summary>
  ''' Returned as text, so an element node gives "1" as the DOM numbers node types.
  ''' </summary>
  Public ReadOnly Property nodeType As String
    Get
      Return Txt("nodeType")
    End Get
  End Property
  Public ReadOnly Property nodeValue As String
    Get
      Return Txt("nodeValue")
    End Get
  End Property

  ''' <summary>
  ''' Wrapped through NewDocument so the result offers CSDocument members.
  ''' </summary>
  Public ReadOnly Property ownerDocument As CSDocument
    Get
      Return DOMHost.NewDocument($"={JSRef}.ownerDocument")
    End Get
  End Property

  Public ReadOnly Property parentNode As CSNode
    Get
      Return DOMHost.NewNode($"={JSRef}.parentNode")
    End Get
  End Property

  Public ReadOnly Property previousSibling As CSNode
    Get
      Return DOMHost.NewNode($"={JSRef}.previousSibling")
    End Get
  End Property

  ''' <summary>
  ''' Like appendChild, hands back the same wrapper that was passed in.
  ''' </summary>
  Public Function removeChild(child As CSNode) As CSNode
    Exec($".removeChild({child.JSRef})")
    Return child
  End Function

End Class
