Public Class CSHTMLElement
    Inherits CSElement

#Region "Variables"
    Private Defer As String
#End Region

#Region "Constructors"
    Public Sub New(NewBrowser As DOMBase)
        MyBase.New(NewBrowser)
    End Sub
    Public Sub New(NewBrowser As DOMBase, Id As ULong)
        MyBase.New(NewBrowser, CStr(Id))
    End Sub

#End Region

#Region "Methods"
    Public ReadOnly Property AbsoluteRect As Rectangle
        Get
            ' Width and height are read before the loop reassigns e. The offsets are summed up the
            ' offsetParent chain, so the result is relative to the document, not the viewport;
            ' scrolling is not subtracted. For example, offsetTop 10 inside a parent with
            ' offsetTop 40 gives y = 50.
            Dim Script = $"e={JSRef};w=e.offsetWidth;h=e.offsetHeight;t=0;l=0;do{{t+=e.offsetTop;l+=e.offsetLeft;e=e.offsetParent}}while(e);JSON.stringify({{x:l,y:t,width:w,height:h}})"
            Return Obj(Of Rectangle)(Script)
        End Get
    End Property
    Public Sub ApplyElementLayout()
        ' Only valid after DeferElementLayout, which sets Defer. Puts the element back in place of
        ' its clone, then deletes the stored clone reference.
        Execute($"{Defer}.replaceWith({JSRef});delete {Defer}")
    End Sub
    Public Sub blur()
        Exec(".blur()")
    End Sub
    Public Sub DeferElementLayout()
        ' Defer holds a script path into DOM.Ref keyed by DOMHost.Ref. ApplyElementLayout depends
        ' on it being set here first.
        Defer = $"DOM.Ref[{DOMHost.Ref}]"
        ' A deep clone takes the element's place in the page, so the detached original can be
        ' changed without reflowing the page until ApplyElementLayout swaps it back.
        Execute($"{Defer}={JSRef}.cloneNode(true);{JSRef}.replaceWith({Defer})")
    End Sub
    Public Sub focus()
        Exec(".focus()")
    End Sub
    ''' <summary>The computed styles for this element</summary>
    Public ReadOnly Property ComputedStyle As CSStyle
        Get
            ' A new wrapper is built on every read, so it reflects the computed values at that
            ' moment.
            Return CType(New CSStyle(Me).CreateJSRef($"=getComputedStyle({JSRef})"), CSStyle)
        End Get
    End Property

#End Region

#Region "Properties"
    ''' <summary>The height including padding and border but not margin or scrolling</summary>
    Public ReadOnly Property offsetHeight As Integer
        Get
            Return Int("offsetHeight")
        End Get
    End Property
    ''' <summary>The number of pixels the top left corner of the element is to the right of the left of its offsetParent</summary>
    Public ReadOnly Property offsetLeft As Integer
        Get
            Return Int("offsetLeft")
        End Get
    End Property
    Public ReadOnly Property offsetParent As CSHTMLElement
        Get
            ' The DOM gives null here for the body element and for elements that are not rendered.
            Return DOMHost.NewElement($"={JSRef}.offsetParent")
        End Get
    End Property
    ''' <summary>The number of pixels the top left corner of the element is below the top of its offsetParent</summary>
    Public ReadOnly Property offsetTop As Integer
        Get
            Return Int("offsetTop")
        End Get
    End Property
    Public ReadOnly Property offsetWidth As Integer
        Get
            Return Int("offsetWidth")
        End Get
    End Property

    Public Sub scrollBy(X As Integer, Y As Integer)
        Exec($".scrollBy({X},{Y})")
    End Sub
    ''' <summary>The current height of the contents (including those that aren’t visible due to the element’s current size)</summary>
    Public ReadOnly Property scrollHeight As Integer
        Get
            Return Int("scrollHeight")
        End Get
    End Property
    ''' <summary>The read-only scrollLeft property gets the number of pixels that an element's content is scrolled to the left</summary>
    Public ReadOnly Property scrollLeft As Integer
        Get
            Return Int("scrollLeft")
        End Get
    End Property
    Public Sub scrollTo(X As Integer, Y As Integer)
        Exec($".scrollTo({X},{Y})")
    End Sub
    ''' <summary>The number of pixels the top of the element is scrolled below the top of the element’s content.</summary>
    Public ReadOnly Property scrollTop As Integer
        Get
            Return Int("scrollTop")
        End Get
    End Property
    ''' <summary>The read-only scrollWidth property gets the width of the element's content, including content not visible due to overflow</summary>
    Public ReadOnly Property scrollWidth As Integer
        Get
            Return Int("scrollWidth")
        End Get
    End Property
    ''' <summary>The inline styles for this element</summary>
    Public ReadOnly Property style As CSStyle
        Get
            ' A Static local in an instance member is created once per instance, so every later
            ' read returns the same wrapper of the element's live style object.
            Static pStyle As CSStyle = New CSStyle(Me).CreateJSRef($"={JSRef}.style")
            Return pStyle
        End Get
    End Property
    ''' <summary>The textContent property of the Node interface represents the text content of the node and its descendants</summary>
    Public Property textContent As String
        Get
            Return Txt("textContent")
        End Get
        Set(value As String)
            Txt("textContent") = value
        End Set
    End Property

#End Region

End Class
