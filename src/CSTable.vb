Public Class CSTable
    Inherits CSHTMLElement
#Region "Constructors"
    Public Sub New(NewBrowser As DOMBase, id As ULong)
        MyBase.New(NewBrowser, id)
    End Sub
#End Region

#Region "Methods"
    Public Sub deleteRow(Index As Integer)
        ' Index counts over all rows of the table; in the DOM, -1 removes the last row.
        Exec($".deleteRow({Index})")
    End Sub
    Public Function insertRow(Optional Index As Integer = -1) As CSTableRow
        ' The default -1 appends the row to the last body (a new one if the table has none).
        Return CType(DOMHost.NewElement($"={JSRef}.insertRow({Index})"), CSTableRow)
    End Function

#End Region
#Region "Properties"
    Public ReadOnly Property rows As CSRowList
        Get
            Return DOMHost.NewRowList($"={JSRef}.rows")
        End Get
    End Property
    Public ReadOnly Property tBodies As CSSectionList
        Get
            Return DOMHost.NewSectionList($"={JSRef}.tBodies")
        End Get
    End Property
    Public ReadOnly Property tFoot As CSTableSection
        Get
            Return CType(DOMHost.NewElement($"={JSRef}.tFoot"), CSTableSection)
        End Get
    End Property
    Public ReadOnly Property tHead As CSTableSection
        Get
            Return CType(DOMHost.NewElement($"={JSRef}.tHead"), CSTableSection)
        End Get
    End Property

#End Region
End Class
