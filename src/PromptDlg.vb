Partial Public Class PromptDlg
    Inherits ConfirmDlg

    ''' <summary>
    ''' Holds the text the user types in answer to the message.
    ''' </summary>
    Friend WithEvents TxtResult As TextBox

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Me.TxtResult = New TextBox()
        Me.SuspendLayout()
        Me.LblMessage.Size = New Size(376, 34)
        Me.TxtResult.Location = New Point(12, 72)
        Me.TxtResult.Name = "TxtResult"
        Me.TxtResult.Size = New Size(376, 23)
        Me.TxtResult.TabIndex = 0
        Me.Controls.Add(Me.TxtResult)
        Me.Name = "PromptDlg"
        Me.ResumeLayout(False)

    End Sub

End Class
