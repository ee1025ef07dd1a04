''' <summary>
''' Wraps a table row: its indexes are read as numbers, its cells come back as a CSHTMLList, and
''' cells are added or removed by script calls on JSRef.
''' </summary>
Public Class CSTableRow
    Inherits CSHTMLElement
#Region "Constructors"
    Public Sub New(NewBrowser As DOMBase, id As ULong)
        MyBase.New(NewBrowser, id)
    End Sub
#End Region

#Region "Properties"
    Public ReadOnly Property rowIndex As Integer
        Get
            Return Int("rowIndex")
        End Get
    End Property
    Public ReadOnly Property sectionRowIndex As Integer
        Get
            Return Int("sectionRowIndex")
        End Get
    End Property
    Public ReadOnly Property cells() As CSHTMLList
        Get
            Return DOMHost.NewHTMLList($"={JSRef}.cells")
        End Get
    End Property
#End Region

#Region "Methods"
    Public Sub deleteCell(Index As Integer)
        Exec($".deleteCell({Index})")
    End Sub
    Public Function insertCell(Optional Index As Integer = -1) As CSTableCell
        ' The default index of -1 tells the DOM to append the new cell at the end of the row, and
        ' the result is cast to CSTableCell.
        Return CType(DOMHost.NewElement($"={JSRef}.insertCell({Index})"), CSTableCell)
    End Function

#End Region
End Class
