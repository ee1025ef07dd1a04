''' <summary>
''' The tab strip's last item, which opens a new tab (CSTabStrip handles its Click).
''' </summary>
Friend Class AddButton : Inherits ToolStripButton
    Public Sub New()
        MyBase.New("+")
        ToolTipText = "New Tab"
    End Sub
End Class
