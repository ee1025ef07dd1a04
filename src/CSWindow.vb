''' <summary>
''' Wraps a browser window or frame. Script-side properties are read and written through JSRef,
''' while top, owner, document and the frame table live in .NET fields that the constructor sets up.
''' Dialogs go through ExecuteWait and return its reply, animation requests pass through one
''' callback slot on DOMHost, and windows from open and opener are built by DOMHost from script
''' expressions.
''' </summary>
Public Class CSWindow
    Inherits CSEventTarget

#Region "Delegates"
    Public Delegate Sub RequestAnimationFrameCallBack(TimeStamp As Double)
#End Region

#Region "Variables"
    Friend FrameId As Long
    Friend _top As CSWindow
    Friend _owner As CSWindow
    Friend _document As CSDocument
    ''' <summary>
    ''' Child windows keyed by Long; frames hands out a copy of its values.
    ''' </summary>
    Friend _frames As Dictionary(Of Long, CSWindow)

#End Region

#Region "Constructors"
    ''' <summary>
    ''' Leaves FrameId at 0 and the window fields at Nothing, so document, top and owner return
    ''' Nothing for a window built this way.
    ''' </summary>
    Public Sub New(Browser As DOMBase)
        MyBase.New(Browser)
    End Sub

    Public Sub New(Browser As DOMBase, Owner As CSWindow, Identifier As Long)
        MyBase.New(Browser, $"win_{Identifier}")
        ' An Owner of Nothing marks a root, which is its own top and owner. Otherwise top comes
        ' from the owner: with root A, frame B under A and frame C under B, C.top is B.top, which
        ' is A.
        If Owner Is Nothing Then
            _top = Me
            _owner = Me
        Else
            _top = Owner.top
            _owner = Owner
        End If
        _frames = New Dictionary(Of Long, CSWindow)
        ' The document shares this window's DOMBase and takes the same identifier, so an
        ' Identifier of 3 gives win_3 and doc_3.
        _document = New CSDocument(Me.DOMBase, $"doc_{Identifier}")
        FrameId = Identifier
    End Sub

#End Region

#Region "Methods"

    Public Sub alert(Optional Message As String = "")
        ExecuteWait($"alert('{EscapeS(Message)}')")
    End Sub

    Public Sub cancelAnimationFrame(RequestId As Object)
        Exec($".cancelAnimationFrame({RequestId})")
    End Sub

    Public Function confirm(Optional Message As String = "") As Boolean
        ' Only the exact reply text "True" counts as confirmed; any other text, including "true",
        ' gives False.
        Return ExecuteWait($"confirm('{EscapeS(Message)}')") = "True"
    End Function

    Public Sub moveBy(xDelta As Integer, yDelta As Integer)
        Exec($".moveBy({xDelta},{yDelta})")
    End Sub
    Public Sub moveTo(width As Integer, height As Integer)
        Exec($".moveTo({width},{height})")
    End Sub
    Public Function open(Url As String, Optional Name As String = "", Optional Features As String = "") As CSWindow
        Return DOMHost.NewWindow($"=open('{EscapeS(Url)}','{EscapeS(Name)}','{EscapeS(Features)}')")
    End Function
    Public Sub print()
        Execute($"print()")
    End Sub
    Public Function prompt(Optional Message As String = "", Optional DefaultText As String = "") As String
        Return ExecuteWait($"prompt('{EscapeS(Message)}','{EscapeS(DefaultText)}')")
    End Function

    Public Function requestAnimationFrame(CallBack As RequestAnimationFrameCallBack) As Long
        ' DOMHost.CallBack holds one delegate, so each call replaces whatever the previous call
        ' stored. The returned id is the script's request number, which cancelAnimationFrame
        ' accepts.
        DOMHost.CallBack = CallBack
        Return CLng(Eval($".requestAnimationFrame(DOMHost.animationHandler)"))
    End Function
    Public Sub resizeBy(xDelta As Integer, yDelta As Integer)
        Exec($".resizeBy({xDelta},{yDelta})")
    End Sub

    Public Sub resizeTo(width As Integer, height As Integer)
        Exec($".resizeTo({width},{height})")
    End Sub
#End Region

#Region "Properties"
    Public ReadOnly Property closed As Boolean
        Get
            Return Bool("closed")
        End Get
    End Property
    Public ReadOnly Property console As CSConsole
        Get
            ' A Static local in an instance property is kept per instance, so the console wrapper
            ' is built on the first read and reused after that.
            Static pConsole As CSConsole = New CSConsole(DOMBase).CreateJSRef($"={JSRef}.console")
            Return pConsole
        End Get
    End Property

    Public ReadOnly Property document As CSDocument
        Get
            Return _document
        End Get
    End Property
    Public ReadOnly Property frames As CSWindow()
        Get
            ' ToArray gives a new array on each read, so changes to the array do not reach the
            ' frame table.
            Return _frames.Values.ToArray
        End Get
    End Property

    Default Public ReadOnly Property getComputedStyle(Element As CSHTMLElement) As CSStyle
        Get
            ' Delegates to ComputedStyle, which builds a new CSStyle each time; an Element of
            ' Nothing raises NullReferenceException.
            Return Element.ComputedStyle
        End Get
    End Property

    Public Property name As String
        Get
            Return Txt("name")
        End Get
        Set(value As String)
            Txt("name") = value
        End Set
    End Property
    Public ReadOnly Property opener As CSWindow
        Get
            Return DOMHost.NewWindow($"={JSRef}.opener")
        End Get
    End Property
    Public ReadOnly Property outerHeight As Integer
        Get
            Return Int("outerHeight")
        End Get
    End Property
    Public ReadOnly Property outerWidth As Integer
        Get
            Return Int("outerWidth")
        End Get
    End Property
    Public ReadOnly Property owner As CSWindow
        Get
            Return _owner
        End Get
    End Property

    Public ReadOnly Property pageOffsetX As Integer
        Get
            Return Int("pageXOffset")
        End Get
    End Property
    Public ReadOnly Property pageOffsetY As Integer
        Get
            Return Int("pageYOffset")
        End Get
    End Property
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
    Public ReadOnly Property scrollX As Integer
        Get
            Return Int("scrollX")
        End Get
    End Property
    Public ReadOnly Property scrollY As Integer
        Get
            Return Int("scrollY")
        End Get
    End Property
    Public Property status As String
        Get
            Return Txt("status")
        End Get
        Set(value As String)
            Txt("status") = value
        End Set
    End Property
    Public ReadOnly Property top As CSWindow
        Get
            Return _top
        End Get
    End Property
    Public ReadOnly Property Address As Uri
        Get
            ' Reads the current location on each call. New Uri throws UriFormatException when the
            ' text is not an absolute URI.
            Return New Uri(url)
        End Get
    End Property

    Public ReadOnly Property url As String
        Get
            Return Txt("location.href")
        End Get
    End Property

#End Region

End Class
