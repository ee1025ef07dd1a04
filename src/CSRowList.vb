''' <summary>
''' Wraps a script-side collection of table rows as an enumerable of CSTableRow. It is built like
''' the general element list, but it casts every wrapper to a row and turns lookup failures into
''' Nothing or an early end.
''' </summary>
Public Class CSRowList
    Inherits CSScript
    Implements IEnumerable(Of CSTableRow)

#Region "Constructors"
    Friend Sub New(browser As DOMBase)
        MyBase.New(browser)
    End Sub
#End Region

#Region "Methods"
    Friend Function GetDOMList(Script As String) As CSRowList
        If Val(Eval($"{Script};{JSRef}.length")) >= 0 Then
            Return Me
        Else
            Return Nothing
        End If
    End Function
    Public Function GetEnumerator() As IEnumerator(Of CSTableRow) Implements IEnumerable(Of CSTableRow).GetEnumerator
        Return Enumerator
    End Function
    Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

    Private ReadOnly Iterator Property Enumerator As IEnumerator(Of CSTableRow)
        Get
            ' Any exception, from the script or from the CSTableRow cast, ends the enumeration
            ' quietly, so callers may receive fewer rows than length reported.
            Try
                For Element = 0 To length - 1
                    Yield CType(DOMHost.NewElement($"={JSRef}[{Element}]"), CSTableRow)
                Next
            Catch
            End Try
        End Get
    End Property

#End Region

#Region "Properties"
    Default Public ReadOnly Property Item(Index As Integer) As CSTableRow
        Get
            Try
                ' Uses the collection's item method. A failed lookup, or a wrapper that is not a
                ' CSTableRow, gives Nothing.
                Return CType(DOMHost.NewElement($"={JSRef}.item({Index})"), CSTableRow)
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property length As Integer
        Get
            Return Int("length")
        End Get
    End Property
    Public ReadOnly Property namedItem(Id As String) As CSTableRow
        Get
            Try
                Return CType(DOMHost.NewElement($"={JSRef}.namedItem('{Utilities.EscapeS(Id)}')"), CSTableRow)
            Catch
                Return Nothing
            End Try
        End Get
    End Property
#End Region

End Class
