''' <summary>A page's alert. ConfirmDlg and PromptDlg build on it.</summary>
Partial Public Class AlertDlg
    Inherits Form

    Friend WithEvents LblTitle As Label
    Friend WithEvents LblMessage As Label
    ''' <summary>
    ''' OKBtn is both AcceptButton and CancelButton, so Enter and Esc both close with OK.
    ''' </summary>
    Friend WithEvents OKBtn As Button

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Me.LblTitle = New Label()
        Me.LblMessage = New Label()
        Me.OKBtn = New Button()
        Me.SuspendLayout()
        Me.LblTitle.Font = New Font("Segoe UI", 10.0!, FontStyle.Bold)
        Me.LblTitle.Location = New Point(12, 9)
        Me.LblTitle.Name = "LblTitle"
        Me.LblTitle.Size = New Size(376, 22)
        Me.LblMessage.Location = New Point(12, 36)
        Me.LblMessage.Name = "LblMessage"
        Me.LblMessage.Size = New Size(376, 60)
        Me.OKBtn.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        Me.OKBtn.DialogResult = DialogResult.OK
        Me.OKBtn.Location = New Point(313, 104)
        Me.OKBtn.Name = "OKBtn"
        Me.OKBtn.Size = New Size(75, 26)
        Me.OKBtn.TabIndex = 1
        Me.OKBtn.Text = "OK"
        Me.AcceptButton = Me.OKBtn
        Me.CancelButton = Me.OKBtn
        Me.BackColor = Color.White
        Me.ClientSize = New Size(400, 140)
        Me.Controls.AddRange(New Control() {Me.LblTitle, Me.LblMessage, Me.OKBtn})
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "AlertDlg"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.Manual
        Me.ResumeLayout(False)

    End Sub

End Class
