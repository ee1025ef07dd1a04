Public Class CSCanvas
    Inherits CSHTMLElement
#Region "Constructors"
    Public Sub New(NewBrowser As DOMBase, id As ULong)
        MyBase.New(NewBrowser, id)
    End Sub
#End Region

#Region "Methods"
    Public Function getContext(contextId As String) As CSCanvasRenderingContext2D
        ' The context is kept under a new DOM.Ref key; Nothing when the canvas gives none.
        Return CType(New CSCanvasRenderingContext2D(DOMBase, DOMHost.Ref).CreateJSRef($"={JSRef}.getContext('{contextId}')"), CSCanvasRenderingContext2D)
    End Function

#End Region
End Class
