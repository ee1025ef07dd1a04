''' <summary>
''' Wraps a script-side collection of table sections as an enumerable of CSTableSection. Enumeration
''' indexes by position up to a length read once at the start, while Item calls the collection's
''' item method.
''' </summary>
Public Class CSSectionList
    Inherits CSScript
    Implements IEnumerable(Of CSTableSection)

#Region "Constructors"
    Friend Sub New(browser As DOMBase)
        MyBase.New(browser)
    End Sub
#End Region

#Region "Methods"
    Friend Function GetDOMList(Script As String) As CSSectionList
        If Val(Eval($"{Script};{JSRef}.length")) >= 0 Then
            Return Me
        Else
            Return Nothing
        End If
    End Function
    Public Function GetEnumerator() As IEnumerator(Of CSTableSection) Implements IEnumerable(Of CSTableSection).GetEnumerator
        Return Enumerator
    End Function
    Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

    Private ReadOnly Iterator Property Enumerator As IEnumerator(Of CSTableSection)
        Get
            For Element = 0 To length - 1
                ' CType throws if DOMHost returns a wrapper that is not a CSTableSection, and with
                ' no handler here the error reaches the caller in the middle of the enumeration.
                Yield CType(DOMHost.NewElement($"={JSRef}[{Element}]"), CSTableSection)
            Next
        End Get
    End Property

#End Region

#Region "Properties"
    Default Public ReadOnly Property Item(Index As Integer) As CSTableSection
        Get
            Return CType(DOMHost.NewElement($"={JSRef}.item({Index})"), CSTableSection)
        End Get
    End Property

    Public ReadOnly Property length As Integer
        Get
            Return Int("length")
        End Get
    End Property
    Public ReadOnly Property namedItem(Id As String) As CSHTMLElement
        Get
            ' Unlike Item, the result stays a general CSHTMLElement and is not cast to a section.
            Return DOMHost.NewElement($"={JSRef}.namedItem('{Utilities.EscapeS(Id)}')")
        End Get
    End Property
#End Region

End Class
