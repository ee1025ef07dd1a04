''' <summary>
''' Wraps a script-side list of elements as an enumerable collection whose members are fetched on
''' demand. GetDOMList runs a setup script and checks its length, and indexing, namedItem and
''' enumeration each build a new element wrapper from a script expression on JSRef.
''' </summary>
Public Class CSHTMLList
    Inherits CSScript
    Implements IEnumerable(Of CSHTMLElement)

#Region "Constructors"
    Friend Sub New(browser As DOMBase)
        MyBase.New(browser)
    End Sub
#End Region

#Region "Methods"
    Friend Function GetDOMList(Script As String) As CSHTMLList
        ' Script runs before the length read in the same Eval. Val takes the reply's leading
        ' number, so text with no number counts as 0 and keeps the list; only a negative number
        ' yields Nothing.
        If Val(Eval($"{Script};{JSRef}.length")) >= 0 Then
            Return Me
        Else
            Return Nothing
        End If
    End Function
    Public Function GetEnumerator() As IEnumerator(Of CSHTMLElement) Implements IEnumerable(Of CSHTMLElement).GetEnumerator
        Return Enumerator
    End Function
    Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

    Private ReadOnly Iterator Property Enumerator As IEnumerator(Of CSHTMLElement)
        Get
            ' The upper bound is read once at the start, so a length of 0 yields no items.
            For Element = 0 To length - 1
                Yield DOMHost.NewElement($"={JSRef}[{Element}]")
            Next
        End Get
    End Property

#End Region

#Region "Properties"
    Default Public ReadOnly Property item(Index As Integer) As CSHTMLElement
        Get
            Return DOMHost.NewElement($"={JSRef}[{Index}]")
        End Get
    End Property

    Public ReadOnly Property length As Integer
        Get
            Return Int("length")
        End Get
    End Property
    Public ReadOnly Property namedItem(Id As String) As CSHTMLElement
        Get
            Return DOMHost.NewElement($"={JSRef}.namedItem('{Utilities.EscapeS(Id)}')")
        End Get
    End Property
#End Region

End Class
