''' <summary>The find bar of a DOMView. It drives its parent's Find, FindNext and FindPrevious.</summary>
Partial Public Class SearchBar
    Inherits ToolStrip

    Friend WithEvents TxtFind As ToolStripTextBox
    Friend WithEvents LblCount As ToolStripLabel
    Friend WithEvents BtnPrevious As ToolStripButton
    Friend WithEvents BtnNext As ToolStripButton
    Friend WithEvents BtnClose As ToolStripButton

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Nothing unless the bar's direct parent is a DOMView, which CanFind checks before any search.
    ''' </summary>
    Private ReadOnly Property View As DOMView
        Get
            Return TryCast(Parent, DOMView)
        End Get
    End Property

    ''' <summary>Before the browser exists there is nothing to search.</summary>
    Private ReadOnly Property CanFind As Boolean
        Get
            Return View IsNot Nothing AndAlso View.IsInitialized
        End Get
    End Property

    Private Sub TxtFind_TextChanged(sender As Object, e As EventArgs) Handles TxtFind.TextChanged
        ' Every edit searches again for the whole current text.
        If CanFind Then View.Find(TxtFind.Text, False)
    End Sub

    Private Sub TxtFind_KeyDown(sender As Object, e As KeyEventArgs) Handles TxtFind.KeyDown
        Select Case e.KeyCode
            Case Keys.Enter
                ' Suppressing the key press keeps Enter and Escape from reaching the text box.
                e.SuppressKeyPress = True
                ' Enter steps forward and Shift+Enter steps backward through the matches.
                If CanFind Then If e.Shift Then View.FindPrevious() Else View.FindNext()
            Case Keys.Escape
                e.SuppressKeyPress = True
                ' Escape goes through the close button, so both share one closing path.
                BtnClose.PerformClick()
        End Select
    End Sub

    Private Sub BtnPrevious_Click(sender As Object, e As EventArgs) Handles BtnPrevious.Click
        If CanFind Then View.FindPrevious()
    End Sub

    Private Sub BtnNext_Click(sender As Object, e As EventArgs) Handles BtnNext.Click
        If CanFind Then View.FindNext()
    End Sub

    Private Sub BtnClose_Click(sender As Object, e As EventArgs) Handles BtnClose.Click
        ' Before the browser exists, the bar only hides itself; afterwards the view's HideSearch
        ' does the closing.
        If CanFind Then View.HideSearch() Else Hide()
    End Sub

    Private Sub InitializeComponent()
        Me.TxtFind = New ToolStripTextBox()
        Me.LblCount = New ToolStripLabel()
        Me.BtnPrevious = New ToolStripButton()
        Me.BtnNext = New ToolStripButton()
        Me.BtnClose = New ToolStripButton()
        Me.SuspendLayout()
        Me.TxtFind.Name = "TxtFind"
        Me.TxtFind.Size = New Size(170, 23)
        Me.TxtFind.TextBox.MinimumSize = New Size(170, 0) ' Mono lays out by the preferred size
        Me.LblCount.Name = "LblCount"
        Me.LblCount.Text = "0\0"
        Me.BtnPrevious.Name = "BtnPrevious"
        Me.BtnPrevious.Text = "▲"
        Me.BtnNext.Name = "BtnNext"
        Me.BtnNext.Text = "▼"
        Me.BtnClose.Alignment = ToolStripItemAlignment.Right
        Me.BtnClose.Name = "BtnClose"
        Me.BtnClose.Text = "✕"
        Me.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        Me.AutoSize = False
        Me.Dock = DockStyle.None
        Me.GripStyle = ToolStripGripStyle.Hidden
        Me.Items.AddRange(New ToolStripItem() {Me.TxtFind, Me.LblCount, Me.BtnPrevious, Me.BtnNext, Me.BtnClose})
        Me.Location = New Point(0, 2)
        Me.Name = "SearchBar"
        Me.Size = New Size(300, 28)
        Me.Visible = False
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
