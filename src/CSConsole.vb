Public Class CSConsole
    Inherits CSScript
#Region "Constructors"
    ''' <summary>
    ''' Adds no members of its own; everything it can do comes from CSScript.
    ''' </summary>
    Friend Sub New(Browser As DOMBase)
        MyBase.New(Browser)
    End Sub

#End Region

#Region "Methods"

#End Region

End Class
