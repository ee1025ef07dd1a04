Public Class CSDocumentFragment
    Inherits CSElement
#Region "Constructors"
    ''' <summary>
    ''' CSRange creates these from its cloneContents, extractContents and createContextualFragment
    ''' results.
    ''' </summary>
    Public Sub New(Browser As DOMBase)
        MyBase.New(Browser)
    End Sub

#End Region

#Region "Properties"

#End Region

End Class
