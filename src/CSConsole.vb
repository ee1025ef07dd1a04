Partial Public Class CSConsole
#Region "Constructors"
    ''' <summary>
    ''' Its constructor and log are in CSInterop.vb; everything else comes from CSScript.
    ''' </summary>

#End Region

#Region "Methods"

#End Region

End Class
