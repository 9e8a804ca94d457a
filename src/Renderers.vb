''' <summary>The look of the SearchBar.</summary>
Public Class ViewRenderer
    Inherits ToolStripProfessionalRenderer

    Public Shared ReadOnly ViewRender As New ViewRenderer

End Class

''' <summary>The look of the AutoFill and status menus.</summary>
Public Class AutoRenderer
    Inherits ToolStripProfessionalRenderer

    Public Shared ReadOnly AutoRender As New AutoRenderer

End Class
