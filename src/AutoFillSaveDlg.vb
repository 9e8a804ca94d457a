''' <summary>Asks whether to save or update a login. AutoFill shows it modeless and reuses it, so
''' closing only hides it.</summary>
Partial Public Class AutoFillSaveDlg
    Inherits Form

    Public AutoItem As AutoFillItem
    ''' <summary>Called with AutoItem when OK is clicked.</summary>
    Public Callback As Action(Of AutoFillItem, EventArgs)
    Friend WithEvents LblTitle As Label
    Friend WithEvents LblInfo As Label
    Friend WithEvents OKBtn As Button
    Friend WithEvents CancelBtn As Button

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>A dialog still open from an earlier prompt is hidden first, then shown again.</summary>
    Public Shadows Sub Show(Owner As IWin32Window)
        If Visible Then Hide()
        RecreateHandle() ' Mono draws no form again whose owner was dropped while it was hidden
        MyBase.Show(Owner)
    End Sub

    Private Sub OKBtn_Click(sender As Object, e As EventArgs) Handles OKBtn.Click
        Callback?.Invoke(AutoItem, e)
        HideDlg()
    End Sub

    Private Sub CancelBtn_Click(sender As Object, e As EventArgs) Handles CancelBtn.Click
        HideDlg()
    End Sub

    ''' <summary>The owner is dropped, so it may close while the dialog waits hidden.</summary>
    Private Sub HideDlg()
        Hide()
        Owner = Nothing
    End Sub

    Private Sub AutoFillSaveDlg_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Only the user's close becomes a Hide: cancelling an owner's close would keep it open.
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            HideDlg()
        End If
    End Sub

    Private Sub InitializeComponent()
        Me.LblTitle = New Label()
        Me.LblInfo = New Label()
        Me.OKBtn = New Button()
        Me.CancelBtn = New Button()
        Me.SuspendLayout()
        Me.LblTitle.Font = New Font("Segoe UI", 10.0!, FontStyle.Bold)
        Me.LblTitle.Location = New Point(12, 9)
        Me.LblTitle.Name = "LblTitle"
        Me.LblTitle.Size = New Size(296, 22)
        Me.LblInfo.Location = New Point(12, 36)
        Me.LblInfo.Name = "LblInfo"
        Me.LblInfo.Size = New Size(296, 40)
        Me.OKBtn.Location = New Point(152, 84)
        Me.OKBtn.Name = "OKBtn"
        Me.OKBtn.Size = New Size(75, 26)
        Me.OKBtn.TabIndex = 0
        Me.OKBtn.Text = "Save"
        Me.CancelBtn.Location = New Point(233, 84)
        Me.CancelBtn.Name = "CancelBtn"
        Me.CancelBtn.Size = New Size(75, 26)
        Me.CancelBtn.TabIndex = 1
        Me.CancelBtn.Text = "Not now"
        Me.BackColor = Color.White
        Me.ClientSize = New Size(320, 120)
        Me.Controls.AddRange(New Control() {Me.LblTitle, Me.LblInfo, Me.OKBtn, Me.CancelBtn})
        Me.FormBorderStyle = FormBorderStyle.FixedToolWindow
        Me.Name = "AutoFillSaveDlg"
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.Manual
        Me.ResumeLayout(False)

    End Sub

End Class
