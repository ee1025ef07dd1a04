''' <summary>
''' The renderer of the tab strip and the navigation strip: flat, in the strip's back colour, without the tool strip's
''' border (CSTabStrip draws its own divider line).
''' </summary>
Friend Module ViewRenderer
    Friend ReadOnly ViewRender As New StripRenderer

    Friend Class StripRenderer : Inherits ToolStripSystemRenderer
        Protected Overrides Sub OnRenderToolStripBorder(e As ToolStripRenderEventArgs)
        End Sub
    End Class
End Module

''' <summary>
''' The renderer of the drop-down menus (address suggestions, autofill logins): outlined with Utilities.MenuPath.
''' </summary>
Friend Module AutoRenderer
    Friend ReadOnly AutoRender As New MenuRenderer

    Friend Class MenuRenderer : Inherits ToolStripProfessionalRenderer
        Protected Overrides Sub OnRenderToolStripBorder(e As ToolStripRenderEventArgs)
            e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            e.Graphics.DrawPath(Pens.Gainsboro, MenuPath(e.ToolStrip.Size))
        End Sub
    End Class
End Module
