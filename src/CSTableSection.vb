''' <summary>
''' Wraps a table section, exposing its rows as a CSRowList and adding or removing rows by script
''' calls on JSRef.
''' </summary>
Public Class CSTableSection
    Inherits CSHTMLElement
#Region "Constructors"
    Public Sub New(NewBrowser As DOMBase, id As ULong)
        MyBase.New(NewBrowser, id)
    End Sub
#End Region

#Region "Methods"
    Public Sub deleteRow(Index As Integer)
        Exec($".deleteRow({Index})")
    End Sub
    Public Function insertRow(Optional Index As Integer = -1) As CSTableRow
        ' The default index of -1 appends the row after the section's last row.
        Return CType(DOMHost.NewElement($"={JSRef}.insertRow({Index})"), CSTableRow)
    End Function

#End Region
#Region "Properties"
    Public ReadOnly Property rows As CSRowList
        Get
            Return DOMHost.NewRowList($"={JSRef}.rows")
        End Get
    End Property

#End Region
End Class
