' Wraps several browser objects (console, mutation records, record lists, mutation observers,
' image elements and locations) for use from .NET through CSScript. Properties map to Txt, Int or
' Bool under the JavaScript name. Members that return other objects ask DOMHost for a new wrapper
' around an "=" expression built from this object's JSRef. A mutation observer's constructor
' registers its callback with DOMHost under a key. It then creates a JavaScript observer whose
' callback stores the records under that key in DOM.Ref and calls DOMHost.observeHandler with the
' key. The records are handled as a CSMutationList that can be indexed or enumerated.
Imports CefSharp.ModelBinding
Imports System.ComponentModel

Partial Public Class CSConsole
    Inherits CSScript

    ''' <summary>
    ''' Text is escaped because it is placed inside single quotes in the generated log call.
    ''' </summary>
    Public Sub log(Text As String)
        Exec(".log('" + Utilities.EscapeS(Text) + "')")
    End Sub

    Sub New(Browser As DOMBase)
        MyBase.New(Browser)
    End Sub
End Class

Public Class CSMutationRecord
    Inherits CSScript
    ''' <summary>
    ''' Each read builds a new CSNodeList wrapper through DOMHost and nothing is kept between reads.
    ''' The node properties below work the same way.
    ''' </summary>
    Public ReadOnly Property addedNodes() As CSNodeList
        Get
            Return DOMHost.NewNodeList("=" + JSRef + ".addedNodes")
        End Get
    End Property

    Public ReadOnly Property attributeName() As String
        Get
            Return Txt("attributeName")
        End Get
    End Property

    Public ReadOnly Property attributeNamespace() As String
        Get
            Return Txt("attributeNamespace")
        End Get
    End Property

    Public Sub New(Browser As DOMBase)
        MyBase.New(Browser)
    End Sub

    Public ReadOnly Property nextSibling() As CSNode
        Get
            Return DOMHost.NewNode("=" + JSRef + ".nextSibling")
        End Get
    End Property

    Public ReadOnly Property oldValue() As String
        Get
            Return Txt("oldValue")
        End Get
    End Property

    Public ReadOnly Property previousSibling() As CSNode
        Get
            Return DOMHost.NewNode("=" + JSRef + ".previousSibling")
        End Get
    End Property

    Public ReadOnly Property removedNodes() As CSNodeList
        Get
            Return DOMHost.NewNodeList("=" + JSRef + ".removedNodes")
        End Get
    End Property

    Public ReadOnly Property target() As CSNode
        Get
            Return DOMHost.NewNode("=" + JSRef + ".target")
        End Get
    End Property

    Public ReadOnly Property type() As String
        Get
            Return Txt("type")
        End Get
    End Property
End Class

Public Class CSMutationList
    Inherits CSScript
    Implements IEnumerable(Of CSMutationRecord)

    ''' <summary>
    ''' Enumeration is handed to the Enumerator iterator, which produces one record wrapper per
    ''' index.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator(Of CSMutationRecord) Implements System.Collections.Generic.IEnumerable(Of CSMutationRecord).GetEnumerator
        Return Enumerator
    End Function

    Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

    ''' <summary>
    ''' Builds an indexed expression of the form JSRef[2]; the index is not compared with length
    ''' here.
    ''' </summary>
    Default Public ReadOnly Property Item(Index As Integer) As CSMutationRecord
        Get
            Return DOMHost.NewMutationRecord("=" + JSRef + "[" + Index.ToString + "]")
        End Get
    End Property

    Private ReadOnly Iterator Property Enumerator As IEnumerator(Of CSMutationRecord)
        Get
            ' The For bound is evaluated once, so length is read from the script a single time per
            ' enumeration. A length of 0 gives 0 To -1 and yields nothing. Each record wrapper is
            ' created only when the caller advances to it.
            For I = 0 To Me.length - 1
                Yield DOMHost.NewMutationRecord("=" & JSRef & "[" & I & "]")
            Next
        End Get
    End Property

    Public ReadOnly Property length() As Integer
        Get
            Return Me.Int("length")
        End Get
    End Property

    Public Sub New(Browser As DOMBase, RefId As String)
        MyBase.New(Browser, RefId)
    End Sub
End Class

Public Class CSMutationObserver
    Inherits CSScript

    ''' <summary>
    ''' Field names match the JavaScript observe options. Fields left unset stay False, because a
    ''' new Structure value starts with every field at its default. observe serializes it with
    ''' Utilities.ToJson.
    ''' </summary>
    Structure MutationObserverInit
        Dim subtree, childList, attributes, characterData As Boolean
    End Structure

    ''' <summary>
    ''' Receives the list of records delivered by one notification.
    ''' </summary>
    Delegate Sub MutationObserverCallBack(List As CSMutationList)

    Public Sub disconnect()
        Exec(".disconnect()")
    End Sub

    ''' <summary>
    ''' Registers the callback with DOMHost before the JavaScript observer exists, so ListRef (JRef
    ''' plus "_list") is known before any notification names it. The JavaScript callback stores its
    ''' records array r under that key in DOM.Ref, replacing the previous batch, and then calls
    ''' DOMHost.observeHandler with the key; its observer argument o is unused. No notifications
    ''' arrive until observe is called.
    ''' </summary>
    Public Sub New(Browser As DOMBase, Callback As MutationObserverCallBack)
        MyBase.New(Browser)
        Dim ListRef = JRef & "_list"
        Browser.DOMHost.AddMutationObserver(ListRef, Callback)
        Exec("=new MutationObserver(function(r,o){DOM.Ref['" + ListRef + "']=r;DOMHost.observeHandler('" + ListRef + "')})")
    End Sub

    ''' <summary>
    ''' The target is passed by JSRef and the options as JSON. Calling observe again adds another
    ''' node to watch.
    ''' </summary>
    Public Sub observe(targetNode As CSNode, Options As MutationObserverInit)
        Exec(".observe(" + targetNode.JSRef + "," + Utilities.ToJson(Options) + ")")
    End Sub
End Class

Public Class CSImage
    Inherits CSHTMLElement

    ''' <summary>
    ''' The Id is passed unchanged to CSHTMLElement.
    ''' </summary>
    Public Sub New(NewBrowser As DOMBase, Id As UInt64)
        MyBase.New(NewBrowser, Id)
    End Sub

    Public Property alt As String
        Get
            Return MyBase.Txt("alt")
        End Get
        Set(value As String)
            MyBase.Txt("alt") = value
        End Set
    End Property

    ''' <summary>
    ''' Read as text and converted with CBool, while isMap below reads through Bool.
    ''' </summary>
    Public ReadOnly Property complete() As Boolean
        Get
            Return CBool(MyBase.Txt("complete"))
        End Get
    End Property

    Public Property crossOrigin() As String
        Get
            Return MyBase.Txt("crossOrigin")
        End Get
        Set(value As String)
            MyBase.Txt("crossOrigin") = value
        End Set
    End Property

    Public ReadOnly Property currentSrc As String
        Get
            Return MyBase.Txt("currentSrc")
        End Get
    End Property

    Public Property decoding() As String
        Get
            Return MyBase.Txt("decoding")
        End Get
        Set(value As String)
            MyBase.Txt("decoding") = value
        End Set
    End Property

    Public Property height() As Integer
        Get
            Return MyBase.Int("height")
        End Get
        Set(value As Integer)
            MyBase.Int("height") = value
        End Set
    End Property

    Public Property isMap As Boolean
        Get
            Return Bool("isMap")
        End Get
        Set(value As Boolean)
            Bool("isMap") = value
        End Set
    End Property

    Public Property loading() As String
        Get
            Return MyBase.Txt("loading")
        End Get
        Set(value As String)
            MyBase.Txt("loading") = value
        End Set
    End Property

    ''' <summary>
    ''' naturalHeight and naturalWidth report the image's intrinsic size and have no setters. height
    ''' and width, by contrast, write through Int.
    ''' </summary>
    Public ReadOnly Property naturalHeight As Integer
        Get
            Return MyBase.Int("naturalHeight")
        End Get
    End Property

    Public ReadOnly Property naturalWidth As Integer
        Get
            Return MyBase.Int("naturalWidth")
        End Get
    End Property

    Public Property referrerPolicy As String
        Get
            Return MyBase.Txt("referrerPolicy")
        End Get
        Set(value As String)
            MyBase.Txt("referrerPolicy") = value
        End Set
    End Property

    Public Property sizes As String
        Get
            Return MyBase.Txt("sizes")
        End Get
        Set(value As String)
            MyBase.Txt("sizes") = value
        End Set
    End Property

    Public Property src As String
        Get
            Return MyBase.Txt("src")
        End Get
        Set(value As String)
            MyBase.Txt("src") = value
        End Set
    End Property

    Public Property srcset As String
        Get
            Return MyBase.Txt("srcset")
        End Get
        Set(value As String)
            MyBase.Txt("srcset") = value
        End Set
    End Property

    Public Property useMap As String
        Get
            Return MyBase.Txt("useMap")
        End Get
        Set(value As String)
            MyBase.Txt("useMap") = value
        End Set
    End Property

    Public Property width As Integer
        Get
            Return MyBase.Int("width")
        End Get
        Set(value As Integer)
            MyBase.Int("width") = value
        End Set
    End Property

    ''' <summary>
    ''' x and y are read-only and report the image's position as given by the browser.
    ''' </summary>
    Public ReadOnly Property x As Integer
        Get
            Return MyBase.Int("x")
        End Get
    End Property

    Public ReadOnly Property y As Integer
        Get
            Return MyBase.Int("y")
        End Get
    End Property
End Class

Public Class CSLocation
    Inherits CSScript

    ''' <summary>
    ''' Each CSLocation property reads or writes the matching JavaScript property through Txt;
    ''' origin has no setter.
    ''' </summary>
    Public Property hash() As String
        Get
            Return Txt("hash")
        End Get
        Set(value As String)
            Txt("hash") = value
        End Set
    End Property

    Public Property host() As String
        Get
            Return Txt("host")
        End Get
        Set(value As String)
            Txt("host") = value
        End Set
    End Property

    Public Property hostname() As String
        Get
            Return Txt("hostname")
        End Get
        Set(value As String)
            Txt("hostname") = value
        End Set
    End Property

    Public Property href() As String
        Get
            Return Txt("href")
        End Get
        Set(value As String)
            Txt("href") = value
        End Set
    End Property

    Public Sub New(Browser As DOMBase)
        MyBase.New(Browser)
    End Sub

    Public ReadOnly Property origin() As String
        Get
            Return Txt("origin")
        End Get
    End Property

    Public Property pathname() As String
        Get
            Return Txt("pathname")
        End Get
        Set(value As String)
            Txt("pathname") = value
        End Set
    End Property

    Public Property port() As String
        Get
            Return Txt("port")
        End Get
        Set(value As String)
            Txt("port") = value
        End Set
    End Property

    Public Property protocol() As String
        Get
            Return Txt("protocol")
        End Get
        Set(value As String)
            Txt("protocol") = value
        End Set
    End Property

    Public Property search() As String
        Get
            Return Txt("search")
        End Get
        Set(value As String)
            Txt("search") = value
        End Set
    End Property
End Class
