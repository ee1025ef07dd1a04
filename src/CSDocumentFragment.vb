Partial Public Class CSDocumentFragment
#Region "Constructors"
    ''' <summary>
    ''' CSRange creates these from its cloneContents, extractContents and createContextualFragment
    ''' results.
    ''' </summary>

#End Region

#Region "Properties"

#End Region

End Class
