''' <summary>
''' Wraps a select element: list operations and option lookups are sent as script calls on JSRef,
''' and options come back as CSOption or CSOptionList objects created by DOMHost.
''' </summary>
Public Class CSSelect
    Inherits CSHTMLElement

#Region "Constructors"
    Public Sub New(NewBrowser As DOMBase, id As ULong)
        MyBase.New(NewBrowser, id)
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Index is sent as given. The default of -1 matches no existing option, so the DOM appends the
    ''' new option at the end.
    ''' </summary>
    Public Sub add(Element As CSOption, Optional Index As Integer = -1)
        Exec($".add({Element?.JSRef},{Index})")
    End Sub
    Public Sub remove(Index As Integer)
        Exec($".remove({Index})")
    End Sub

#End Region

#Region "Properties"
    Public Property disabled As Boolean
        Get
            Return Bool("disabled")
        End Get
        Set(value As Boolean)
            Bool("disabled") = value
        End Set
    End Property
    Public ReadOnly Property form As CSForm
        Get
            Return CType(DOMHost.NewElement($"={JSRef}.form"), CSForm)
        End Get
    End Property
    Default Public ReadOnly Property item(Index As Integer) As CSOption
        Get
            ' The wrapper from DOMHost is cast to CSOption. CType throws if it is another type,
            ' and a Nothing result passes through as Nothing.
            Return CType(DOMHost.NewElement($"={JSRef}.item({Index})"), CSOption)
        End Get
    End Property
    Public ReadOnly Property length As Integer
        Get
            Return Int("length")
        End Get
    End Property
    Public Property multiple As Boolean
        Get
            Return Bool("multiple")
        End Get
        Set(value As Boolean)
            Bool("multiple") = value
        End Set
    End Property
    Public ReadOnly Property namedItem(Name As String) As CSOption
        Get
            ' Name is escaped and put inside single quotes before it enters the script text.
            Return CType(DOMHost.NewElement($"={JSRef}.namedItem('{EscapeS(Name)}')"), CSOption)
        End Get
    End Property
    Public ReadOnly Property options As CSOptionList
        Get
            Return DOMHost.NewOptionList($"={JSRef}.options")
        End Get
    End Property
    Public Property required As Boolean
        Get
            Return Bool("required")
        End Get
        Set(value As Boolean)
            Bool("required") = value
        End Set
    End Property
    Public Property selectedIndex As Integer
        Get
            Return Int("selectedIndex")
        End Get
        Set(value As Integer)
            ' The value is written as its decimal text through Txt, e.g. 2 as "2", while reading
            ' goes through Int.
            Txt("selectedIndex") = CStr(value)
        End Set
    End Property
    Public ReadOnly Property selectedOptions As CSOptionList
        Get
            ' Each read builds a new option list from the script's selectedOptions, so it reflects
            ' the selection at that moment.
            Return DOMHost.NewOptionList($"={JSRef}.selectedOptions")
        End Get
    End Property

    Public Property size As Integer
        Get
            Return Int("size")
        End Get
        Set(value As Integer)
            Int("size") = value
        End Set
    End Property
    Public ReadOnly Property type As String
        Get
            Return Txt("type")
        End Get
    End Property
    Public ReadOnly Property validity As String
        Get
            ' validity is read as text through Txt, not as an object.
            Return Txt("validity")
        End Get
    End Property
    Public Property value As String
        Get
            Return Txt("value")
        End Get
        Set(value As String)
            Txt("value") = value
        End Set
    End Property

#End Region

End Class
