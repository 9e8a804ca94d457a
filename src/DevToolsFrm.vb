''' <summary>The window that DOMBase.ShowDevTools docks the page's DevTools into.</summary>
Partial Public Class DevToolsFrm
    Inherits Form

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Me.SuspendLayout()
        Me.ClientSize = New Size(1000, 640)
        Me.Name = "DevToolsFrm"
        Me.Text = "DevTools"
        Me.ResumeLayout(False)
    End Sub

End Class
