' Wraps live browser DOM objects (selections, attributes, XPath snapshots, node, option and window
' lists, document fragments, forms, anchors, iframes and inputs) as .NET classes whose members
' build JavaScript text around the object's JSRef and pass it to the base helpers Exec, Eval, Txt,
' Int, Bool, Dec and Obj. No member here stores a page value; each read or call builds its script
' when invoked. Objects a member returns are made by DOMHost factory calls given an expression
' such as "=" & JSRef & ".anchorNode". The list classes pair a length with an indexer, and their
' enumerators yield one new wrapper per index, each fetched with its own script call. Text
' arguments are escaped with Utilities.EscapeS or EscapeD to match the quote they sit in, and
' inputs use DevTools commands for typing and file upload.
Imports CefSharp

''' <summary>
''' Wraps a page Selection object; methods that take a CSNode place that node's JSRef into the
''' script as the argument.
''' </summary>
Public Class CSSelection
    Inherits CSScript
    Public Sub addRange(ByVal Range As CSRange)
        Exec($".addRange({Range?.JSRef})")
    End Sub
    ''' <summary>
    ''' anchorNode and focusNode are built from the expression JSRef.anchorNode or JSRef.focusNode,
    ''' so each read makes a new wrapper rather than returning a stored one.
    ''' </summary>
    ReadOnly Property anchorNode As CSNode
        Get
            Return DOMHost.NewNode("=" & JSRef & ".anchorNode")
        End Get
    End Property
    ReadOnly Property anchorOffset As Integer
        Get
            Return Int("anchorOffset")
        End Get
    End Property
    ''' <summary>
    ''' Offset goes straight into the call; with the default 0, collapse(n) runs .collapse(ref,0)
    ''' and puts the caret at the start of the node.
    ''' </summary>
    Public Sub collapse(ByVal RefNode As CSNode, Optional ByVal Offset As Integer = 0)
        Exec($".collapse({RefNode?.JSRef},{Offset})")
    End Sub
    Public Sub collapseToEnd()
        Exec($".collapseToEnd()")
    End Sub
    Public Sub collapseToStart()
        Exec($".collapseToStart()")
    End Sub
    ''' <summary>
    ''' PartialContainment is written by Utilities.ToJS rather than interpolated directly, since VB
    ''' renders a Boolean as True or False, which are not JavaScript literals; the Eval reply is
    ''' converted by the Boolean return type.
    ''' </summary>
    Public Function containsNode(ByVal RefNode As CSNode, Optional ByVal PartialContainment As Boolean = False) As Boolean
        Return Eval($".containsNode({RefNode?.JSRef},{Utilities.ToJS(PartialContainment)})")
    End Function
    Public Sub deleteFromDocument()
        Exec($".deleteFromDocument()")
    End Sub
    ''' <summary>
    ''' empty and setPosition are aliases, as in the DOM: empty clears through removeAllRanges and
    ''' setPosition moves the caret through collapse.
    ''' </summary>
    Public Sub empty()
        removeAllRanges()
    End Sub
    Public Sub extend(ByVal RefNode As CSNode, Optional ByVal Offset As Integer = 0)
        Exec($".extend({RefNode?.JSRef},{Offset})")
    End Sub
    ReadOnly Property focusNode As CSNode
        Get
            Return DOMHost.NewNode("=" & JSRef & ".focusNode")
        End Get
    End Property
    ReadOnly Property focusOffset As Integer
        Get
            Return Int("focusOffset")
        End Get
    End Property
    ''' <summary>
    ''' Index is passed unchecked; getRangeAt accepts 0 to rangeCount - 1, so read rangeCount first.
    ''' </summary>
    Public Function getRangeAt(ByVal Index As Integer) As CSRange
        Return DOMHost.NewRange("=" & JSRef & ".getRangeAt(" & Index & ")")
    End Function
    ReadOnly Property isCollapsed As Boolean
        Get
            ' Reads through the class's default property rather than Bool, and the reply is
            ' converted by the Boolean return type.
            Return Me("isCollapsed")
        End Get
    End Property
    ''' <summary>
    ''' The three words are placed in single quotes as given; for example
    ''' modify("extend","forward","word") runs .modify('extend','forward','word').
    ''' </summary>
    Public Sub modify(ByVal Alter As String, ByVal Direction As String, ByVal Granularity As String)
        Exec($".modify('{Alter}','{Direction}','{Granularity}')")
    End Sub
    Public Sub New(ByVal Browser As DOMBase)
        MyBase.New(Browser)
    End Sub
    ReadOnly Property rangeCount As Integer
        Get
            Return Int("rangeCount")
        End Get
    End Property
    Public Sub removeAllRanges()
        Exec($".removeAllRanges()")
    End Sub
    Public Sub selectAllChildren(ByVal ParentNode As CSNode)
        Exec($".selectAllChildren({ParentNode?.JSRef})")
    End Sub
    ''' <summary>
    ''' The .NET name is setBaseAndExtend but the script calls the DOM method setBaseAndExtent; the
    ''' anchor pair fixes where the selection starts and the focus pair where it ends, which may lie
    ''' before the anchor.
    ''' </summary>
    Public Sub setBaseAndExtend(ByVal AnchorNode As CSNode, ByVal AnchorOffset As Integer, ByVal FocusNode As CSNode, ByVal FocusOffset As Integer)
        Exec($".setBaseAndExtent({AnchorNode?.JSRef},{AnchorOffset},{FocusNode?.JSRef},{FocusOffset})")
    End Sub
    Public Sub setPosition(ByVal Node As CSNode, Optional ByVal Offset As Integer = 0)
        collapse(Node, Offset)
    End Sub
    ReadOnly Property toString As String
        Get
            ' Reads the selected text by calling toString() in the page.
            Return Txt("toString()")
        End Get
    End Property
    ''' <summary>
    ''' Contains one of three values: 
    '''   None - If there is no open selection. 
    '''   Caret - The user has placed the text marker but not selected anything. This will be the case after a single click in a text area. 
    '''   Range - The user has selected a range on the page. 
    ''' </summary>
    ReadOnly Property type As String
        Get
            Return Txt("type")
        End Get
    End Property
End Class
''' <summary>
''' Wraps an Attr node; GetDOMRef is how a wrapper is pointed at one entry of an element's
''' attributes collection.
''' </summary>
Public Class CSAttribute
    Inherits CSNode

    ReadOnly Property ownerElement As CSHTMLElement
        Get
            ' The element that carries this attribute, wrapped anew on each read.
            Return DOMHost.NewElement($"={JSRef}.ownerElement")
        End Get
    End Property

    Default Friend ReadOnly Property GetDOMRef(ByVal Ref As String, ByVal Index As Integer) As Object
        Get
            ' The part before the semicolon picks entry Index of the attributes of the object
            ' named by Ref; the part after reads this wrapper's name. A non-empty name means the
            ' entry was found and this wrapper is returned, otherwise Nothing.
            If Eval($"={Ref}.attributes[{Index}];{JSRef}.name") > "" Then Return Me
            Return Nothing
        End Get
    End Property

    ReadOnly Property name As String
        Get
            Return Txt("name")
        End Get
    End Property

    Public Sub New(ByVal Browser As DOMBase, Ref As ULong)
        MyBase.New(Browser, Ref)
    End Sub
    Property value As String
        Get
            Return Txt("value")
        End Get
        Set(ByVal value As String)
            Txt("value") = value
        End Set
    End Property
End Class
''' <summary>
''' Wraps an XPathResult snapshot, which is why length and items go through snapshotLength and
''' snapshotItem; CSDocumentFragment.EvaluateAll requests that result type.
''' </summary>
Public Class CSEvaluateList
    Inherits CSScript
    Implements IEnumerable(Of CSHTMLElement)

    Public Function GetEnumerator() As IEnumerator(Of CSHTMLElement) Implements IEnumerable(Of CSHTMLElement).GetEnumerator
        Return Enumerator
    End Function

    Friend Function GetSnapshot(ByVal Script As String) As CSEvaluateList
        ' Runs Script, then reads snapshotLength; Val turns the reply into a number, so this list
        ' is returned whenever that number is zero or more and Nothing only when it is negative.
        Return If(Val(Eval($"{Script};{JSRef}.snapshotLength")) >= 0, Me, Nothing)
    End Function

    Private Iterator Function Enumerator() As IEnumerator(Of CSHTMLElement)
        ' Length is read once when the loop starts; a snapshot does not follow later DOM edits, so
        ' that count stays valid. An empty snapshot gives Length 0 and nothing is yielded.
        For I = 0 To Length - 1
            Yield DOMHost.NewElement($"={JSRef}.snapshotItem({I})")
        Next
    End Function

    Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

    Default ReadOnly Property Item(ByVal Index As Integer) As CSHTMLElement
        Get
            ' Index is not checked here; snapshotItem gives null for an index outside 0 to Length
            ' - 1.
            Return DOMHost.NewElement($"={JSRef}.snapshotItem({Index})")
        End Get
    End Property

    ReadOnly Property Length As Integer
        Get
            Return Int("snapshotLength")
        End Get
    End Property

    Friend Sub New(ByVal browser As DOMBase)
        MyBase.New(browser)
    End Sub

End Class
Partial Public Class CSDocumentFragment
    Inherits CSNode

    ''' <summary>
    ''' append, prepend and replaceChildren pass one string, which the DOM inserts as a text node,
    ''' not parsed markup; EscapeS keeps quotes in DOMString from ending the single-quoted literal.
    ''' </summary>
    Public Sub append(ByVal DOMString As String)
        Exec($".append('{Utilities.EscapeS(DOMString)}')")
    End Sub
    ReadOnly Property childElementCount As Integer
        Get
            Return Int("childElementCount")
        End Get
    End Property
    ReadOnly Property Children As CSHTMLList
        Get
            Return DOMHost.NewHTMLList($"={JSRef}.children")
        End Get
    End Property
    ''' <summary>
    ''' Retrieves and returns the CSHTMLElement matching the XPath criterion.  Or NULL if it is not found.
    ''' </summary>
    ''' <param name="XPath">A valid XPath expression.</param>
    Default ReadOnly Property Evaluate(ByVal XPath As String) As CSHTMLElement
        Get
            ' With no result type given, document.evaluate picks one by the expression, an
            ' iterator for a node set, and iterateNext() returns the first node it yields or null
            ' when nothing matches. JSRef is the context node, so a relative path such as .//div
            ' searches only inside this fragment.
            Return DOMHost.NewElement($"=document.evaluate(""{Utilities.EscapeD(XPath)}"",{JSRef}).iterateNext()")
        End Get
    End Property
    ''' <summary>
    ''' Retrieves and returns a CSEvaluateList matching the XPath criterion. 
    ''' </summary>
    ''' <param name="XPath">A valid XPath expression.</param>
    ReadOnly Property EvaluateAll(ByVal XPath As String) As CSEvaluateList
        Get
            ' Result type 7 is XPathResult.ORDERED_NODE_SNAPSHOT_TYPE, the type whose
            ' snapshotLength and snapshotItem CSEvaluateList reads; the snapshot keeps document
            ' order and does not change with later edits.
            Return DOMHost.NewEvaluateList($"=document.evaluate(""{Utilities.EscapeD(XPath)}"",{JSRef},null,7)")
        End Get
    End Property
    ReadOnly Property firstElementChild As CSHTMLElement
        Get
            Return DOMHost.NewElement($"={JSRef}.firstElementChild")
        End Get
    End Property
    ReadOnly Property lastElementChild As CSHTMLElement
        Get
            Return DOMHost.NewElement($"={JSRef}.lastElementChild")
        End Get
    End Property
    Public Sub New(ByVal Browser As DOMBase)
        MyBase.New(Browser)
    End Sub
    Public Sub prepend(ByVal DOMString As String)
        Exec($".prepend('{Utilities.EscapeS(DOMString)}')")
    End Sub
    ReadOnly Property querySelector(ByVal Query As String) As CSHTMLElement
        Get
            ' Query sits inside double quotes, hence EscapeD; querySelector gives the first match
            ' in document order or null, and querySelectorAll a static NodeList wrapped as
            ' CSHTMLList.
            Return DOMHost.NewElement($"={JSRef}.querySelector(""{Utilities.EscapeD(Query)}"")")
        End Get
    End Property
    ReadOnly Property querySelectorAll(ByVal Query As String) As CSHTMLList
        Get
            Return DOMHost.NewHTMLList($"={JSRef}.querySelectorAll(""{Utilities.EscapeD(Query)}"")")
        End Get
    End Property
    Public Sub replaceChildren(ByVal DOMString As String)
        Exec($".replaceChildren('{Utilities.EscapeS(DOMString)}')")
    End Sub
End Class
''' <summary>
''' Wraps any array-like object with length and [index]; GetDOMList is how a caller points it at a
''' script result.
''' </summary>
Public Class CSNodeList
    Inherits CSScript
    Implements IEnumerable(Of CSNode)

    Friend Function GetDOMList(ByVal Script As String) As CSNodeList
        ' Runs Script, then reads length and returns this list when the reply compares as zero or
        ' more, else Nothing; here the reply is compared without Val.
        Return If(Eval($"{Script};{JSRef}.length") >= 0, Me, Nothing)
    End Function

    Public Function GetEnumerator() As IEnumerator(Of CSNode) Implements IEnumerable(Of CSNode).GetEnumerator
        Return Enumerator
    End Function

    Private Iterator Function Enumerator() As IEnumerator(Of CSNode)
        ' length is read once at loop start, and each item is fetched by index when it is yielded,
        ' so on a live NodeList nodes added or removed during enumeration shift which node each
        ' index gives.
        For I = 0 To length - 1
            Yield DOMHost.NewNode($"={JSRef}[{I}]")
        Next
    End Function

    Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

    Default ReadOnly Property Item(ByVal Index As Integer) As CSNode
        Get
            Return DOMHost.NewNode($"={JSRef}[{Index}]")
        End Get
    End Property

    ReadOnly Property length As Integer
        Get
            Return Int("length")
        End Get
    End Property

    Friend Sub New(ByVal browser As DOMBase)
        MyBase.New(browser)
    End Sub
End Class
''' <summary>
''' Same indexed access and enumeration as CSNodeList, without a GetDOMList of its own.
''' </summary>
Public Class CSList
    Inherits CSScript
    Implements IEnumerable(Of CSNode)
    Public Function GetEnumerator() As IEnumerator(Of CSNode) Implements IEnumerable(Of CSNode).GetEnumerator
        Return Enumerator
    End Function
    Private Iterator Function Enumerator() As IEnumerator(Of CSNode)
        For I = 0 To length - 1
            Yield DOMHost.NewNode($"={JSRef}[{I}]")
        Next
    End Function
    Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function
    Default ReadOnly Property Item(ByVal Index As Integer) As CSNode
        Get
            Return DOMHost.NewNode($"={JSRef}[{Index}]")
        End Get
    End Property
    ReadOnly Property length As Integer
        Get
            Return Int("length")
        End Get
    End Property
    Friend Sub New(ByVal browser As DOMBase)
        MyBase.New(browser)
    End Sub
End Class
''' <summary>
''' Wraps an options collection; enumeration reads entries with [I] while the indexer calls
''' item(Index), both giving the option at that position.
''' </summary>
Public Class CSOptionList
    Inherits CSScript
    Implements IEnumerable(Of CSOption)

    Friend Function GetDOMList(ByVal Script As String) As CSOptionList
        ' As in CSEvaluateList.GetSnapshot: Script runs first, then the Val of length decides
        ' between this list and Nothing.
        Return If(Val(Eval($"{Script};{JSRef}.length")) >= 0, Me, Nothing)
    End Function

    Public Function GetEnumerator() As IEnumerator(Of CSOption) Implements IEnumerable(Of CSOption).GetEnumerator
        Return Enumerator
    End Function

    Private Iterator Function Enumerator() As IEnumerator(Of CSOption)
        ' The loop bound is read once, so options added while enumerating are not visited.
        For I = 0 To length - 1
            Yield DOMHost.NewElement($"={JSRef}[{I}]")
        Next
    End Function

    Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

    Default ReadOnly Property item(ByVal Index As Integer) As CSOption
        Get
            Return DOMHost.NewElement($"={JSRef}.item({Index})")
        End Get
    End Property
    ReadOnly Property length As Integer
        Get
            Return Int("length")
        End Get
    End Property

    ReadOnly Property namedItem(ByVal Id As String) As CSHTMLElement
        Get
            ' namedItem matches an option by id or name; the argument is single-quoted, hence
            ' EscapeS.
            Return DOMHost.NewElement($"={JSRef}.namedItem('{Utilities.EscapeS(Id)}')")
        End Get
    End Property
    Friend Sub New(ByVal browser As DOMBase)
        MyBase.New(browser)
    End Sub

End Class
''' <summary>
''' Wraps an option element; selected is the current state, while defaultSelected reflects the
''' selected attribute that a form reset returns to.
''' </summary>
Public Class CSOption
    Inherits CSHTMLElement
    Property defaultSelected As Boolean
        Get
            Return Bool("defaultSelected")
        End Get
        Set(ByVal value As Boolean)
            Bool("defaultSelected") = value
        End Set
    End Property
    Property disabled As Boolean
        Get
            Return Bool("disabled")
        End Get
        Set(ByVal value As Boolean)
            Bool("disabled") = value
        End Set
    End Property
    ReadOnly Property form As CSForm
        Get
            ' The form that owns the option through its select, or null when there is none.
            Return DOMHost.NewElement($"={JSRef}.form")
        End Get
    End Property
    ReadOnly Property index As Integer
        Get
            ' Position of the option in its select's options, counting from 0.
            Return Int("index")
        End Get
    End Property
    ReadOnly Property label As String
        Get
            ' The DOM gives the option's text when no label attribute is set.
            Return Txt("label")
        End Get
    End Property
    Public Sub New(ByVal NewBrowser As DOMBase, ByVal Id As ULong)
        MyBase.New(NewBrowser, Id)
    End Sub
    Property selected As Boolean
        Get
            Return Bool("selected")
        End Get
        Set(ByVal value As Boolean)
            Bool("selected") = value
        End Set
    End Property
    Property text As String
        Get
            Return Txt("text")
        End Get
        Set(ByVal value As String)
            Txt("text") = value
        End Set
    End Property
    Property value As String
        Get
            Return Txt("value")
        End Get
        Set(ByVal value As String)
            Txt("value") = value
        End Set
    End Property
End Class
''' <summary>
''' Wraps a list of windows, such as a window's frames; entries are built with DOMHost.NewWindow.
''' </summary>
Public Class CSWindowList
    Inherits CSScript
    Implements IEnumerable(Of CSWindow)

    Friend Function GetDOMList(ByVal Script As String) As CSWindowList
        Return If(Val(Eval($"{Script};{JSRef}.length")) >= 0, Me, Nothing)
    End Function

    Public Function GetEnumerator() As IEnumerator(Of CSWindow) Implements IEnumerable(Of CSWindow).GetEnumerator
        Return Enumerator
    End Function

    Private Iterator Function Enumerator() As IEnumerator(Of CSWindow)
        For I = 0 To length - 1
            ' The expression handed to NewWindow here has no leading =, unlike the element lists.
            Yield DOMHost.NewWindow($"{JSRef}[{I}]")
        Next
    End Function

    Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function


    Default ReadOnly Property item(ByVal Index As Integer) As CSWindow
        Get
            Return DOMHost.NewWindow($"{JSRef}[{Index}]")
        End Get
    End Property
    ReadOnly Property length As Integer
        Get
            Return Int("length")
        End Get
    End Property
    Friend Sub New(ByVal browser As DOMBase)
        MyBase.New(browser)
    End Sub

End Class
''' <summary>
''' Wraps a form element; autocomplete and enctype are read by their lowercase DOM names.
''' </summary>
Public Class CSForm
    Inherits CSHTMLElement
    Property acceptCharset As String
        Get
            Return Txt("acceptCharset")
        End Get
        Set(ByVal value As String)
            Txt("acceptCharset") = value
        End Set
    End Property
    Property action As String
        Get
            Return Txt("action")
        End Get
        Set(ByVal value As String)
            Txt("action") = value
        End Set
    End Property
    Property autoComplete As String
        Get
            Return Txt("autocomplete")
        End Get
        Set(ByVal value As String)
            Txt("autocomplete") = value
        End Set
    End Property
    ReadOnly Property elements As CSHTMLList
        Get
            ' The form's controls as a CSHTMLList; length reports the same count.
            Return DOMHost.NewHTMLList($"={JSRef}.elements")
        End Get
    End Property
    Property encType As String
        Get
            Return Txt("enctype")
        End Get
        Set(ByVal value As String)
            Txt("enctype") = value
        End Set
    End Property
    ReadOnly Property length As Integer
        Get
            ' Read through Eval, with the reply converted by the Integer return type.
            Return Eval(".length")
        End Get
    End Property
    Property method As String
        Get
            Return Txt("method")
        End Get
        Set(ByVal value As String)
            Txt("method") = value
        End Set
    End Property
    Public Sub New(ByVal NewBrowser As DOMBase, ByVal Id As ULong)
        MyBase.New(NewBrowser, Id)
    End Sub
    Property noValidate As Boolean
        Get
            Return Bool("noValidate")
        End Get
        Set(ByVal value As Boolean)
            Bool("noValidate") = value
        End Set
    End Property
    Public Sub submit()
        ' form.submit() sends the form without firing the submit event and without constraint
        ' validation.
        Exec($".submit()")
    End Sub
    Property target As String
        Get
            Return Txt("target")
        End Get
        Set(ByVal value As String)
            Txt("target") = value
        End Set
    End Property

End Class
''' <summary>
''' Wraps an a element; hash and host are parts of href, so setting either rewrites href.
''' </summary>
Public Class CSAnchor
    Inherits CSHTMLElement

    Property accessKey As String
        Get
            Return Txt("accessKey")
        End Get
        Set(ByVal value As String)
            Txt("accessKey") = value
        End Set
    End Property
    Property hash As String
        Get
            Return Txt("hash")
        End Get
        Set(ByVal value As String)
            Txt("hash") = value
        End Set
    End Property

    Property host As String
        Get
            Return Txt("host")
        End Get
        Set(ByVal value As String)
            Txt("host") = value
        End Set
    End Property

    Property href As String
        Get
            Return Txt("href")
        End Get
        Set(ByVal value As String)
            Txt("href") = value
        End Set
    End Property
    Public Sub New(ByVal NewBrowser As DOMBase, ByVal Id As ULong)
        MyBase.New(NewBrowser, Id)
    End Sub

    Property target As String
        Get
            Return Txt("target")
        End Get
        Set(ByVal value As String)
            Txt("target") = value
        End Set
    End Property
    Property type As String
        Get
            Return Txt("type")
        End Get
        Set(ByVal value As String)
            Txt("type") = value
        End Set
    End Property

End Class
Public Class CSIFrame
    Inherits CSHTMLElement
    ''' <summary>
    ''' Each read wraps a new document; contentDocument is null for a frame from another origin.
    ''' </summary>
    ReadOnly Property contentDocument As CSDocument
        Get
            Return DOMHost.NewDocument($"={JSRef}.contentDocument")
        End Get
    End Property
    ReadOnly Property contentWindow As CSWindow
        Get
            Return DOMHost.NewWindow($"={JSRef}.contentWindow")
        End Get
    End Property
    Public Sub New(ByVal NewBrowser As DOMBase, ByVal Id As ULong)
        MyBase.New(NewBrowser, Id)
    End Sub
    Property src As String
        Get
            Return Txt("src")
        End Get
        Set(ByVal value As String)
            Txt("src") = value
        End Set
    End Property
    Property srcDoc As String
        Get
            ' Inline HTML given through srcdoc takes precedence over src.
            Return Txt("srcdoc")
        End Get
        Set(ByVal value As String)
            Txt("srcdoc") = value
        End Set
    End Property

End Class
''' <summary>
''' Wraps an input element; besides property access it types text and sets files through the
''' DevTools protocol, which acts as user input rather than writing value.
''' </summary>
Public Class CSInput
    Inherits CSHTMLElement
    Property [readOnly] As Boolean
        Get
            Return Bool("readOnly")
        End Get
        Set(ByVal value As Boolean)
            Bool("readOnly") = value
        End Set
    End Property
    ''' <summary>
    ''' Selects all text in the field; EnterText calls it first so inserted text replaces the old
    ''' value.
    ''' </summary>
    Sub [select]()
        Exec(".select()")
    End Sub
    Property Accept As String
        Get
            Return Txt("accept")
        End Get
        Set(ByVal value As String)
            Txt("accept") = value
        End Set
    End Property
    Property Alt As String
        Get
            Return Txt("alt")
        End Get
        Set(ByVal value As String)
            Txt("alt") = value
        End Set
    End Property
    Property AutoComplete As String
        Get
            Return Txt("autocomplete")
        End Get
        Set(ByVal value As String)
            Txt("autocomplete") = value
        End Set
    End Property
    Property AutoFocus As Boolean
        Get
            Return Bool("autofocus")
        End Get
        Set(ByVal value As Boolean)
            Bool("autofocus") = value
        End Set
    End Property
    Property Checked As Boolean
        Get
            Return Bool("checked")
        End Get
        Set(ByVal value As Boolean)
            Bool("checked") = value
        End Set
    End Property
    Property DefaultChecked As Boolean
        Get
            Return Bool("defaultChecked")
        End Get
        Set(ByVal value As Boolean)
            Bool("defaultChecked") = value
        End Set
    End Property
    Property Disabled As Boolean
        Get
            Return Bool("disabled")
        End Get
        Set(ByVal value As Boolean)
            Bool("disabled") = value
        End Set
    End Property

    Public Sub EnterText(ByVal Text As String)
        ' Nothing happens when clientWidth is 0, as for an input that takes no layout space
        ' (display:none). Otherwise the text is selected and DevTools Input.insertText types Text
        ' over it, firing input events as typing would; the wait is given 5000 as its limit and
        ' the response is not inspected.
        If clientWidth <> 0 Then
            [select]()
            Utilities.Await(Of CefSharp.DevTools.DevToolsMethodResponse)(Me.DOMBase.DevTools.Input.InsertTextAsync(Text), 5000)
        End If
    End Sub
    ReadOnly Property files As Utilities.CSFileList()
        Get
            ' The script builds JSON by hand: one object per file with name, size, type and
            ' lastModified, then drops the trailing comma when at least one file exists. Two files
            ' give '[{...},{...},' trimmed to '[{...},{...}]'; none gives '[]'. Obj turns that
            ' text into the CSFileList array.
            Dim Script = "h='[';for(let x of $0.files){h+='{""name"":""'+x.name+'"",""size"":'+x.size+',""type"":""'+x.type+'"",""lastModified"":'+x.lastModified+'},'}if($0.files.length){h=h.substring(0,h.length-1)}h+']'"
            Return Obj(Of Utilities.CSFileList())(Script)
        End Get
    End Property
    ReadOnly Property form As CSForm
        Get
            ' The owning form, or null when the input belongs to none.
            Return DOMHost.NewElement($"={JSRef}.form")
        End Get
    End Property
    ''' <summary>
    ''' formAction, formEnctype, formNoValidate and formTarget override the owning form's settings
    ''' when this input submits it.
    ''' </summary>
    Property formAction As String
        Get
            Return Txt("formAction")
        End Get
        Set(ByVal value As String)
            Txt("formAction") = value
        End Set
    End Property
    Property formEncType As String
        Get
            Return Txt("formEnctype")
        End Get
        Set(ByVal value As String)
            Txt("formEnctype") = value
        End Set
    End Property
    Property formNoValidate As String
        Get
            Return Txt("formNoValidate")
        End Get
        Set(ByVal value As String)
            Txt("formNoValidate") = value
        End Set
    End Property
    Property formTarget As String
        Get
            Return Txt("formTarget")
        End Get
        Set(ByVal value As String)
            Txt("formTarget") = value
        End Set
    End Property
    Property height As Integer
        Get
            Return Int("height")
        End Get
        Set(ByVal value As Integer)
            Int("height") = value
        End Set
    End Property
    Property indeterminate As Boolean
        Get
            Return Bool("indeterminate")
        End Get
        Set(ByVal value As Boolean)
            Bool("indeterminate") = value
        End Set
    End Property
    Property max As String
        Get
            Return Txt("max")
        End Get
        Set(ByVal value As String)
            Txt("max") = value
        End Set
    End Property
    Property maxLength As Long
        Get
            ' Read as Decimal and narrowed to Long; the DOM reports -1 when no maxlength attribute
            ' is set, and minLength behaves the same.
            Return CType(Dec("maxLength"), Long)
        End Get
        Set(ByVal value As Long)
            Dec("maxLength") = value
        End Set
    End Property
    Property min As Decimal
        Get
            ' The page gives min as text, which is written with a point whatever the culture.
            Return Decimal.Parse(Txt("min"), CultureInfo.InvariantCulture)
        End Get
        Set(ByVal value As Decimal)
            Dec("min") = value
        End Set
    End Property
    Property minLength As Long
        Get
            Return CType(Dec("minLength"), Long)
        End Get
        Set(ByVal value As Long)
            Dec("minLength") = value
        End Set
    End Property
    Public Sub New(ByVal NewBrowser As DOMBase, ByVal Id As ULong)
        MyBase.New(NewBrowser, Id)
    End Sub
    Property pattern As String
        Get
            Return Txt("pattern")
        End Get
        Set(ByVal value As String)
            Txt("pattern") = value
        End Set
    End Property
    Property placeHolder As String
        Get
            Return Txt("placeholder")
        End Get
        Set(ByVal value As String)
            Txt("placeholder") = value
        End Set
    End Property
    Property required As Boolean
        Get
            Return Bool("required")
        End Get
        Set(ByVal value As Boolean)
            Bool("required") = value
        End Set
    End Property

    Property selectionDirection As String
        Get
            Return Txt("selectionDirection")
        End Get
        Set(ByVal value As String)
            Txt("selectionDirection") = value
        End Set
    End Property
    Property selectionEnd As Long
        Get
            Return CType(Dec("selectionEnd"), Long)
        End Get
        Set(ByVal value As Long)
            Dec("selectionEnd") = value
        End Set
    End Property
    Property selectionStart As Long
        Get
            Return CType(Dec("selectionStart"), Long)
        End Get
        Set(ByVal value As Long)
            Dec("selectionStart") = value
        End Set
    End Property
    Public Function SetFiles(ByVal Files As String()) As Boolean
        Try
            ' Script cannot place local files in a file input, so the paths go to the DevTools
            ' DOM.setFileInputFiles command, which finds the input by its remote object id.
            ' False when the command fails, throws (written to the console) or times out.
            Return If(Utilities.Await(Of CefSharp.DevTools.DevToolsMethodResponse)(Me.DOMBase.DevTools.DOM.SetFileInputFilesAsync(Files, Nothing, Nothing, RemoteObject.ObjectId), 5000)?.Success, False)
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Return False
        End Try
    End Function
    Public Sub setRangeText(ByVal Text As String, Optional ByVal SelectMode As Utilities.CSSelectMode = Utilities.CSSelectMode.preserve)
        ' Uses the current selectionStart and selectionEnd as the range, so Text replaces what is
        ' selected; the Long values are narrowed to Integer for the other overload.
        setRangeText(Text, selectionStart, selectionEnd, SelectMode)
    End Sub
    Public Sub setRangeText(ByVal Text As String, ByVal Start As Integer, ByVal Finish As Integer, Optional ByVal SelectMode As Utilities.CSSelectMode = Utilities.CSSelectMode.preserve)
        ' SelectMode.ToString gives the enum member's name, which becomes the selectMode word; the
        ' default, preserve, keeps the selection where it was.
        Exec($".setRangeText('{Utilities.EscapeS(Text)}',{Start},{Finish},'{SelectMode.ToString}')")
    End Sub

    Public Sub setSelectionRange(ByVal Start As Integer, ByVal Finish As Integer, Optional ByVal SelectionDirection As Utilities.CSSelectionDirection = Utilities.CSSelectionDirection.none)
        ' Start and Finish are character offsets; the enum member's name, none by default, is
        ' passed as the direction text.
        Exec($".setSelectionRange({Start},{Finish},'{SelectionDirection.ToString()}')")
    End Sub
    Property size As Long
        Get
            Return CType(Dec("size"), Long)
        End Get
        Set(ByVal value As Long)
            Dec("size") = value
        End Set
    End Property
    Property src As String
        Get
            Return Txt("src")
        End Get
        Set(ByVal value As String)
            Txt("src") = value
        End Set
    End Property
    Property type As String
        Get
            Return Txt("type")
        End Get
        Set(ByVal value As String)
            Txt("type") = value
        End Set
    End Property


    Property value As String
        Get
            Return Txt("value")
        End Get
        Set(ByVal value As String)
            Txt("value") = value
        End Set
    End Property
    Property width As Integer
        Get
            Return Int("width")
        End Get
        Set(ByVal value As Integer)
            Int("width") = value
        End Set
    End Property
End Class
