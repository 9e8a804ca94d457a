''' <summary>Saves a DOMView's downloads to DownloadFolder and shows their progress. The host places it,
''' e.g. docked at the bottom of its form, and sets DOMView.DownloadBar. Called on CEF threads.</summary>
Partial Public Class DownloadBar
    Inherits ToolStrip

    Friend WithEvents LblFile As ToolStripLabel
    Friend WithEvents Progress As ToolStripProgressBar
    Friend WithEvents BtnCancel As ToolStripButton
    ''' <summary>
    ''' Replaced on each update, so Cancel acts on the download that reported most recently.
    ''' </summary>
    Private Callback As CefSharp.IDownloadItemCallback
    ''' <summary>
    ''' Written only on the UI thread; decides whether the button cancels or hides the bar.
    ''' </summary>
    Private InProgress As Boolean
    ''' <summary>
    ''' Captured when the bar is constructed, so that thread is the one OnUI posts to.
    ''' </summary>
    Private ReadOnly UI As Threading.SynchronizationContext = Threading.SynchronizationContext.Current

    ''' <summary>The user's Downloads folder unless set otherwise.</summary>
    Public Property DownloadFolder As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "Downloads")

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    ''' <summary>Saves under the suggested name, numbered when that file exists, with no dialog.</summary>
    Public Sub OnBeforeDownload(Item As CefSharp.DownloadItem, Callback As CefSharp.IBeforeDownloadCallback)
        ' Does nothing when the folder already exists.
        IO.Directory.CreateDirectory(DownloadFolder)
        ' GetFileName drops any path from the suggested name; a missing name falls back to
        ' "download".
        Dim Name = If(Item.SuggestedFileName > "", IO.Path.GetFileName(Item.SuggestedFileName), "download")
        Dim File = IO.Path.Combine(DownloadFolder, Name), n = 1
        ' Each try is built from the original Name, so with "report.pdf" present the tries go
        ' "report (1).pdf", "report (2).pdf", with no stacked numbers.
        Do While IO.File.Exists(File)
            File = IO.Path.Combine(DownloadFolder, $"{IO.Path.GetFileNameWithoutExtension(Name)} ({n}){IO.Path.GetExtension(Name)}")
            n += 1
        Loop
        ' False asks CEF for no save dialog.
        Callback.Continue(File, False)
    End Sub

    Public Sub OnDownloadUpdate(Item As CefSharp.DownloadItem, Callback As CefSharp.IDownloadItemCallback)
        Me.Callback = Callback
        Dim Name = IO.Path.GetFileName(If(Item.FullPath > "", Item.FullPath, Item.SuggestedFileName))
        ' Read here on the CEF thread, so the posted code uses these values rather than Item.
        Dim Done = Item.IsComplete, Cancelled = Item.IsCancelled, Percent = Item.PercentComplete
        OnUI(Sub()
                 InProgress = Not (Done Or Cancelled)
                 Visible = True
                 ' Clamped because a ProgressBar throws for a value outside 0 to 100; e.g. -1
                 ' shows as 0.
                 Progress.Value = If(Done, 100, Math.Max(0, Math.Min(100, Percent)))
                 ' E.g. "report.pdf 42%" while running, then "report.pdf saved" or "report.pdf
                 ' cancelled".
                 LblFile.Text = If(Done, $"{Name} saved", If(Cancelled, $"{Name} cancelled", $"{Name} {Math.Max(0, Percent)}%"))
                 BtnCancel.Text = If(InProgress, "Cancel", "✕")
             End Sub)
    End Sub

    ''' <summary>Runs on the UI thread that made the bar.</summary>
    Private Sub OnUI(Action As Action)
        ' Post returns at once, so CEF's thread never waits on the UI.
        UI.Post(Sub(s) Action(), Nothing)
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click
        ' While running, the button cancels through CEF's callback; after that it only dismisses
        ' the bar.
        If InProgress Then Callback?.Cancel() Else Hide()
    End Sub

    Private Sub InitializeComponent()
        Me.LblFile = New ToolStripLabel()
        Me.Progress = New ToolStripProgressBar()
        Me.BtnCancel = New ToolStripButton()
        Me.SuspendLayout()
        Me.LblFile.Name = "LblFile"
        Me.Progress.Name = "Progress"
        Me.Progress.Size = New Size(150, 16)
        Me.BtnCancel.Alignment = ToolStripItemAlignment.Right
        Me.BtnCancel.Name = "BtnCancel"
        Me.BtnCancel.Text = "Cancel"
        Me.Dock = DockStyle.Bottom
        Me.GripStyle = ToolStripGripStyle.Hidden
        Me.Items.AddRange(New ToolStripItem() {Me.LblFile, Me.Progress, Me.BtnCancel})
        Me.Name = "DownloadBar"
        Me.Visible = False
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
