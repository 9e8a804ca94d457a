Partial Public Class ConfirmDlg
    Inherits AlertDlg

    Friend WithEvents CancelBtn As Button

    ''' <summary>
    ''' Builds on AlertDlg's layout, moving OKBtn left to make room for Cancel.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Me.CancelBtn = New Button()
        Me.SuspendLayout()
        Me.OKBtn.Location = New Point(232, 104)
        Me.CancelBtn.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        Me.CancelBtn.DialogResult = DialogResult.Cancel
        Me.CancelBtn.Location = New Point(313, 104)
        Me.CancelBtn.Name = "CancelBtn"
        Me.CancelBtn.Size = New Size(75, 26)
        Me.CancelBtn.TabIndex = 2
        Me.CancelBtn.Text = "Cancel"
        Me.CancelButton = Me.CancelBtn
        Me.Controls.Add(Me.CancelBtn)
        Me.Name = "ConfirmDlg"
        Me.ResumeLayout(False)

    End Sub

End Class
