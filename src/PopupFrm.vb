''' <summary>Shows a page's popup when no NewWindowRequested handler supplied a DOMView.</summary>
Partial Public Class PopupFrm
    Inherits Form

    Public WithEvents DomView As DOMView

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub PopupFrm_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' A popup opened without a size gets a default one, centred.
        If Width < 200 Or Height < 150 Then
            Size = New Size(800, 600)
            CenterToScreen()
        End If
    End Sub

    Private Sub DomView_TitleChanged(Sender As DOMView, Title As String) Handles DomView.TitleChanged
        Text = Title
    End Sub

    Private Sub DomView_BrowserClosing(Reason As CloseReason) Handles DomView.BrowserClosing
        ' Queued, so the view finishes its own closing first.
        BeginInvoke(Sub() Close())
    End Sub

    Private Sub InitializeComponent()
        Me.DomView = New DOMView()
        Me.SuspendLayout()
        Me.DomView.Dock = DockStyle.Fill
        Me.DomView.Name = "DomView"
        Me.ClientSize = New Size(800, 600)
        Me.Controls.Add(Me.DomView)
        Me.Name = "PopupFrm"
        Me.StartPosition = FormStartPosition.Manual
        Me.ResumeLayout(False)

    End Sub

End Class
