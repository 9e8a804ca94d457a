Partial Public Class DOMView
    Inherits DOMBase

    Friend WithEvents StatusMenu As System.Windows.Forms.ContextMenuStrip
    Private components As System.ComponentModel.IContainer
    Friend WithEvents MenStatus As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Sep1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents MenCertificate As System.Windows.Forms.ToolStripMenuItem
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DOMView))
        Me.StatusMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.MenStatus = New System.Windows.Forms.ToolStripMenuItem()
        Me.Sep1 = New System.Windows.Forms.ToolStripSeparator()
        Me.MenCertificate = New System.Windows.Forms.ToolStripMenuItem()
        Me.ProgressBar = New System.Windows.Forms.Label()
        Me.ProgressTimer = New System.Windows.Forms.Timer(Me.components)
        Me.StatusMenu.SuspendLayout()
        Me.SuspendLayout()
        '
        'StatusMenu
        '
        Me.StatusMenu.BackColor = System.Drawing.Color.White
        Me.StatusMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MenStatus, Me.Sep1, Me.MenCertificate})
        Me.StatusMenu.Name = "StatusMenu"
        Me.StatusMenu.Size = New System.Drawing.Size(162, 62)
        '
        'MenStatus
        '
        Me.MenStatus.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.MenStatus.Name = "MenStatus"
        Me.MenStatus.Size = New System.Drawing.Size(161, 26)
        Me.MenStatus.Text = "Secure Status"
        '
        'Sep1
        '
        Me.Sep1.Name = "Sep1"
        Me.Sep1.Size = New System.Drawing.Size(158, 6)
        '
        'MenCertificate
        '
        Me.MenCertificate.Image = CType(resources.GetObject("MenCertificate.Image"), System.Drawing.Image)
        Me.MenCertificate.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.MenCertificate.Name = "MenCertificate"
        Me.MenCertificate.Size = New System.Drawing.Size(161, 26)
        Me.MenCertificate.Text = "View Certificate"
        '
        'ProgressBar
        '
        Me.ProgressBar.BackColor = System.Drawing.Color.FromArgb(CType(CType(60, Byte), Integer), CType(CType(125, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.ProgressBar.Location = New System.Drawing.Point(0, 0)
        Me.ProgressBar.Name = "ProgressBar"
        Me.ProgressBar.Size = New System.Drawing.Size(0, 2)
        Me.ProgressBar.TabIndex = 0
        '
        'ProgressTimer
        '
        Me.ProgressTimer.Interval = 500
        '
        'DOMView
        '
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.ProgressBar)
        Me.Dock = System.Windows.Forms.DockStyle.Fill
        Me.StatusMenu.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ProgressBar As System.Windows.Forms.Label
    Friend WithEvents ProgressTimer As System.Windows.Forms.Timer

End Class
