''' <summary>A flat look for the SearchBar: its own back colour and no border.</summary>
Public Class ViewRenderer
    Inherits ToolStripProfessionalRenderer

    Public Shared ReadOnly ViewRender As New ViewRenderer

    Public Sub New()
        RoundedEdges = False
    End Sub

    Protected Overrides Sub OnRenderToolStripBackground(e As ToolStripRenderEventArgs)
        e.Graphics.Clear(e.ToolStrip.BackColor)
    End Sub

    Protected Overrides Sub OnRenderToolStripBorder(e As ToolStripRenderEventArgs)
    End Sub

End Class

''' <summary>A plain menu look for the AutoFill and status menus: white, a grey frame, a blue selection.</summary>
Public Class AutoRenderer
    Inherits ViewRenderer

    Public Shared ReadOnly AutoRender As New AutoRenderer

    Protected Overrides Sub OnRenderToolStripBackground(e As ToolStripRenderEventArgs)
        e.Graphics.Clear(Color.White)
    End Sub

    Protected Overrides Sub OnRenderToolStripBorder(e As ToolStripRenderEventArgs)
        e.Graphics.DrawRectangle(Pens.Silver, 0, 0, e.ToolStrip.Width - 1, e.ToolStrip.Height - 1)
    End Sub

    Protected Overrides Sub OnRenderMenuItemBackground(e As ToolStripItemRenderEventArgs)
        If e.Item.Selected And e.Item.Enabled Then e.Graphics.FillRectangle(Brushes.AliceBlue, 1, 0, e.Item.Width - 2, e.Item.Height)
    End Sub

End Class
