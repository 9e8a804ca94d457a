''' <summary>HTTP sign-in. AutoFill offers stored logins for Host while it is shown.</summary>
Partial Public Class AuthDlg
    Inherits Form

    ''' <summary>
    ''' Set by the caller before showing; AutoFill reads it after AttachAuthDlg.
    ''' </summary>
    Public Host As String
    Friend WithEvents LblTitle As Label
    Friend WithEvents LblUser As Label
    Friend WithEvents TxtUser As TextBox
    Friend WithEvents LblPass As Label
    Friend WithEvents TxtPass As TextBox
    Friend WithEvents OKBtn As Button
    Friend WithEvents CancelBtn As Button

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub AuthDlg_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' Attaching on Shown, not in the constructor, means AutoFill only sees a dialog that is on
        ' screen.
        InstanceAuto.AttachAuthDlg(Me)
        ' The user box had focus before AutoFill listened, so focus moves to give it GotFocus.
        TxtPass.Select() : TxtUser.Select()
    End Sub

    Private Sub AuthDlg_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' Pairs with the attach in AuthDlg_Shown, so AutoFill lets go of the dialog once it
        ' closes, whichever button closed it.
        InstanceAuto.DetachAuthDlg(Me)
    End Sub

    Private Sub InitializeComponent()
        Me.LblTitle = New Label()
        Me.LblUser = New Label()
        Me.TxtUser = New TextBox()
        Me.LblPass = New Label()
        Me.TxtPass = New TextBox()
        Me.OKBtn = New Button()
        Me.CancelBtn = New Button()
        Me.SuspendLayout()
        Me.LblTitle.Font = New Font("Segoe UI", 10.0!, FontStyle.Bold)
        Me.LblTitle.Location = New Point(12, 9)
        Me.LblTitle.Name = "LblTitle"
        Me.LblTitle.Size = New Size(336, 22)
        Me.LblUser.Location = New Point(12, 42)
        Me.LblUser.Name = "LblUser"
        Me.LblUser.Size = New Size(80, 23)
        Me.LblUser.Text = "Username"
        Me.TxtUser.Location = New Point(98, 40)
        Me.TxtUser.Name = "TxtUser"
        Me.TxtUser.Size = New Size(250, 23)
        Me.TxtUser.TabIndex = 0
        Me.LblPass.Location = New Point(12, 74)
        Me.LblPass.Name = "LblPass"
        Me.LblPass.Size = New Size(80, 23)
        Me.LblPass.Text = "Password"
        Me.TxtPass.Location = New Point(98, 72)
        Me.TxtPass.Name = "TxtPass"
        Me.TxtPass.Size = New Size(250, 23)
        Me.TxtPass.TabIndex = 1
        Me.TxtPass.UseSystemPasswordChar = True
        Me.OKBtn.DialogResult = DialogResult.OK
        Me.OKBtn.Location = New Point(192, 110)
        Me.OKBtn.Name = "OKBtn"
        Me.OKBtn.Size = New Size(75, 26)
        Me.OKBtn.TabIndex = 2
        Me.OKBtn.Text = "Sign in"
        Me.CancelBtn.DialogResult = DialogResult.Cancel
        Me.CancelBtn.Location = New Point(273, 110)
        Me.CancelBtn.Name = "CancelBtn"
        Me.CancelBtn.Size = New Size(75, 26)
        Me.CancelBtn.TabIndex = 3
        Me.CancelBtn.Text = "Cancel"
        Me.AcceptButton = Me.OKBtn
        Me.CancelButton = Me.CancelBtn
        Me.BackColor = Color.White
        Me.ClientSize = New Size(360, 148)
        Me.Controls.AddRange(New Control() {Me.LblTitle, Me.LblUser, Me.TxtUser, Me.LblPass, Me.TxtPass, Me.OKBtn, Me.CancelBtn})
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "AuthDlg"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.Manual
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
