' Hosts a CefSharp WinForms browser as a control and acts as its keyboard, dialog, JavaScript
' dialog, download, display and find handler, attaching itself when the browser's handle is
' created. CEF callbacks are passed to the control's thread through Invoke or BeginInvoke, and
' then raised as this class's events. A navigation calls StartLoading and a main-frame load end
' calls StopLoading; these drive ProgressTimer, which animates ProgressBar toward the target width
' stored in its Tag. PDF downloads are saved to a cache folder and then opened in a pdfjs viewer
' scheme, so Address, DocumentTitle and Reload translate viewer URLs back to the document's own
' URL. Search settings are kept in FindInfo, and a pending JavaScript dialog's callback is kept in
' DlgCallback until the matching dialog form answers it.
Imports System.ComponentModel
Imports System.IO
Imports CefSharp
Imports CefSharp.WinForms

Partial Public Class DOMView
    Implements IKeyboardHandler, IDialogHandler, IJsDialogHandler, IDownloadHandler, IDisplayHandler, IFindHandler

    Public Event Activated(Sender As DOMView)
    ''' <summary>
    ''' Passed ByRef so a handler can supply e.Browser; RaiseNewWindowEvent creates a popup form
    ''' only when no handler has done so.
    ''' </summary>
    Public Event NewWindowRequested(Sender As DOMView, ByRef e As NewWindowRequestedArgs)
    Public Event ProgressChanged(Progress As Double)
    Public Event AddressChanged(Sender As DOMView, Address As String)
    Public Event FaviconChanged()
    Public Event TitleChanged(Sender As DOMView, Title As String)
    ''' <summary>
    ''' Raised synchronously from OnKeyEvent, so a handler that sets Cancel stops the built-in
    ''' shortcuts and tells CEF the key was handled.
    ''' </summary>
    Public Event DOMKeyEvent(Sender As DOMView, ByRef e As CSKeyEventArgs)
    Public Event DOMKeyPreview(Sender As DOMView, ByRef e As CSKeyEventArgs)
    Public Event DOMChangeEvent(Sender As DOMView, ByRef e As CSChangeEventArgs)
    Public Event DOMMouseEvent(Sender As DOMView, ByRef e As CSMouseEventArgs)
    Public Event DOMContextMenu(Sender As DOMView, ByRef e As CSContextMenuArgs)
    Public Event DOMActivated(Sender As DOMView)
    Public Event DOMDeactivated(Sender As Object)
    Public Event DialogOpening(Sender As DOMView, ByRef e As CSDialogOpeningArgs)
    Public Event StatusTextChanged(Sender As DOMView, Text As String)
    Public Event ContentStatusChanged(Sender As DOMView, PageStatus As PageContentStatus)
    ''' <summary>
    ''' A handler that sets Cancel to True stops RaiseFindOnMain from showing the built-in
    ''' SearchBar.
    ''' </summary>
    Public Event FindRequested(ByRef Cancel As Boolean)
    ''' <summary>
    ''' Raised by UpdateFind only while SearchBar is hidden; note the argument order is count first,
    ''' then index.
    ''' </summary>
    Public Event FindUpdated(Count As Integer, Index As Integer)
    Public Event AutoListChanged(AutoItem As AutoFillItem, ChangeType As AutoListChangedType)

    ''' <summary>
    ''' Added to Controls in the constructor and kept right-aligned by DOMView_Resize.
    ''' </summary>
    Public ReadOnly Property SearchBar As SearchBar = New SearchBar

    ''' <summary>
    ''' Written by OnStatusMessage on the CEF thread before StatusTextChanged is posted to the
    ''' control's thread.
    ''' </summary>
    Private _StatusText As String = ""
    Public ReadOnly Property StatusText As String
        Get
            Return _StatusText
        End Get
    End Property

    ''' <summary>
    ''' Holds the last search so that FindNext and FindPrevious can repeat it with the same case
    ''' setting.
    ''' </summary>
    Private Structure FindStruct
        Dim Text As String
        Dim MatchCase As Boolean
    End Structure

    ''' <summary>
    ''' These six flags are copied into DOMHost.ListenerArgs by GetListenerArgs when each http frame
    ''' starts loading, so a change takes effect on the next load. Only click listening is on by
    ''' default.
    ''' </summary>
    Public Property AddMouseDownListener As Boolean = False
    Public Property AddMouseUpListener As Boolean = False
    Public Property AddClickListener As Boolean = True
    Public Property AddDblClickListener As Boolean = False
    Public Property AddInputListener As Boolean = False
    Public Property AddChangeListener As Boolean = False
    Public Property ShowProgressBar As Boolean = False
    ''' <summary>
    ''' Navigate replaces {0} with the escaped search text, and CanSaveAutoUrl uses this pattern to
    ''' keep search result pages out of the auto URL list.
    ''' </summary>
    Public Property SearchUrl As String = "https://google.co.uk/search?q={0}"
    ''' <summary>
    ''' Loaded when Navigate is given "about:tab".
    ''' </summary>
    Public Property NewTabUrl As String = "https://google.co.uk"
    ''' <summary>
    ''' Starts as a built-in resource; UpdateFavIcon later replaces it through the backing field.
    ''' </summary>
    Public ReadOnly Property FavImage As Bitmap = My.Resources.Internet_24
    ''' <summary>
    ''' Built from FavImage's icon handle. Initializers run in declaration order, so FavImage is
    ''' already set at this point. UpdateFavIcon rebuilds it whenever the image changes.
    ''' </summary>
    Private _FavIcon As Icon = Icon.FromHandle(FavImage.GetHicon)
    Public ReadOnly Property FavIcon As Icon
        Get
            Return _FavIcon
        End Get
    End Property
    Public Property AutoFillEnabled As Boolean = False
    Public Property AutoLoginEnabled As Boolean = False
    Public Property AllowDevTools As Boolean = True

    Public Property ContentStatus As PageContentStatus

    Public Property DownloadBar As DownloadBar

    Private TrimChars As Char() = " ?'"""
    Private FindInfo As FindStruct
    ''' <summary>
    ''' Set when the main frame finishes loading; read by ShowStatusMenu and MenCertificate_Click.
    ''' </summary>
    Private PageStatus As SslStatus
    ''' <summary>
    ''' Captured on the first update of a PDF download so that Stop and BeforeNavigate can cancel
    ''' it.
    ''' </summary>
    Private PDFCallback As IDownloadItemCallback
    ''' <summary>
    ''' Holds the JavaScript dialog callback between OnJSDialog and the dialog shown later on the
    ''' control's thread. Only one pending dialog is held at a time.
    ''' </summary>
    Private DlgCallback As IJsDialogCallback
    ''' <summary>
    ''' The escaped suggested file name. It is passed to the viewer as the "name" parameter and read
    ''' back as the title by OnTitleChanged.
    ''' </summary>
    Private PDFSuggested As String
    Private PDFLoadFile As String

    Public ReadOnly Property CanGoBack As Boolean
        Get
            If IsAvailable(Browser) Then Return Browser.CanGoBack
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Set to True by StartLoading and to False by StopLoading; IsLoading exposes it.
    ''' </summary>
    Private Loading As Boolean
    Private Complete As Boolean
    Public ReadOnly Property IsLoading As Boolean
        Get
            Return Loading
        End Get
    End Property

    ''' <summary>
    ''' Reads and writes the progress bar's own BackColor, so there is no separate stored value.
    ''' </summary>
    Public Property ProgressBarColor As Color
        Get
            Return ProgressBar.BackColor
        End Get
        Set
            ProgressBar.BackColor = Value
        End Set
    End Property

    ''' <summary>
    ''' The pending PDF download is cancelled first, so it cannot go on to the completion branch
    ''' that loads the viewer.
    ''' </summary>
    Overloads Sub [Stop]()
        ClosePDFDownload()
        StopLoading()
        MyBase.[Stop]()
    End Sub

    ''' <summary>
    ''' The raw browser address goes through PDFAmendedUrl, the same mapping used for
    ''' AddressChanged. Returns an empty string while the browser is unavailable.
    ''' </summary>
    Public ReadOnly Property [Address] As String
        Get
            If IsAvailable(Browser) Then Return PDFAmendedUrl(Browser.Address)
            Return ""
        End Get
    End Property

    Sub AddWordToDictionary(Word As String)
        Browser.AddWordToDictionary(Word)
    End Sub

    Public Sub ApplyDocumentLayout()
        DOMHost.ApplyLayout()
    End Sub

    ''' <summary>
    ''' Hidden from the designer because the value lives in the browser host, not in the form file.
    ''' </summary>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property AudioMuted As Boolean
        Get
            Dim Muted As Boolean
            ' Reads the mute state as a task on CEF's UI thread and waits through Await with a
            ' limit of 5000; the setter below queues its change without waiting.
            Await(Cef.UIThreadTaskFactory.StartNew(
                Sub()
                    Muted = BrowserHost.IsAudioMuted
                End Sub), 5000)
            Return Muted
        End Get
        Set(value As Boolean)
            Cef.UIThreadTaskFactory.StartNew(
                Sub()
                    BrowserHost.SetAudioMuted(value)
                End Sub)
        End Set
    End Property

    Private ReadOnly Property AuthHandler As RequestHandler
        Get
            Return CType(Browser.RequestHandler, RequestHandler)
        End Get
    End Property

    ''' <summary>
    ''' Content status is worked out only for the main frame. Any SslContentStatus above
    ''' NormalContent means insecure content was shown or run, so Mixed is checked before
    ''' IsSecureConnection.
    ''' </summary>
    Private Sub Browser_FrameLoadEnd(Sender As Object, e As FrameLoadEndEventArgs) Handles Browser.FrameLoadEnd
        If e.Frame.IsMain Then
            StopLoading()
            ' The visible navigation entry of the viewer belongs to the pdfjs scheme, so the SSL
            ' status is looked up for the document's translated Address instead.
            If IsPDFUrl(Browser.Address) Then
                PageStatus = GetSSLStatus(Address)
            Else
                PageStatus = BrowserHost.GetVisibleNavigationEntry.SslStatus
            End If
            If PageStatus.ContentStatus > SslContentStatus.NormalContent Then
                ContentStatus = PageContentStatus.Mixed
            ElseIf PageStatus.IsSecureConnection Then
                ContentStatus = PageContentStatus.Secure
            Else
                ContentStatus = PageContentStatus.Insecure
            End If
            RaiseContentStatusChangeOnMain()
        End If
    End Sub

    ''' <summary>
    ''' The main frame resets the status to Unknown. Each https frame then sets Secure, and a
    ''' non-https frame after a known status sets Mixed. For example, an https page followed by an
    ''' http subframe goes Unknown, then Secure, then Mixed; an http main page stays Unknown.
    ''' </summary>
    Private Sub Browser_FrameLoadStart(Sender As Object, e As FrameLoadStartEventArgs) Handles Browser.FrameLoadStart
        If IsAvailable(Me) Then
            If e.Frame.IsMain Then ContentStatus = PageContentStatus.Unknown
            If IsHttpFrame(e.Frame) Then
                GetListenerArgs()
                BeginInvoke(Sub() Visible = True)
            End If
            If e.Frame.Url.StartsWith("https") Then
                ContentStatus = PageContentStatus.Secure
            ElseIf Not ContentStatus = PageContentStatus.Unknown Then
                ContentStatus = PageContentStatus.Mixed
            End If
        End If
    End Sub

    ''' <summary>
    ''' This control registers itself for every handler interface it implements, so the CEF
    ''' callbacks below reach it. The pdfjs scheme serves files from the parent of PDFCachePath, and
    ''' the viewer URLs built in OnDownloadUpdated address files under that root.
    ''' </summary>
    Private Sub Browser_HandleCreated(Sender As Object, e As EventArgs) Handles Browser.HandleCreated
        Browser.MenuHandler = MenuHandler
        Browser.KeyboardHandler = Me
        Browser.DownloadHandler = Me
        Browser.DialogHandler = Me
        Browser.JsDialogHandler = Me
        Browser.DisplayHandler = Me
        Browser.FindHandler = Me
        SetSecurityProtocol()
        RegisterScheme("pdfjs", "viewer", PDFCachePath & "..")
    End Sub

    Private Sub DOMView_Resize(Sender As Object, e As EventArgs) Handles MyClass.Resize
        ' Keeps the search bar 24 pixels in from the right edge.
        SearchBar.Left = ClientSize.Width - SearchBar.Width - 24
    End Sub

    Private Function IDownloadHandlerCanDownload(chromiumWebBrowser As IWebBrowser, browser As IBrowser, url As String, requestMethod As String) As Boolean Implements IDownloadHandler.CanDownload
        ' Every download is allowed here; OnBeforeDownload decides whether it goes to the PDF
        ' cache or to the DownloadBar.
        Return True
    End Function

    Private ReadOnly Property CanSaveAutoUrl As Boolean
        Get
            ' Requires a cache folder, a non-empty title and an http or https address that is not
            ' a search results page. In VB a Nothing string compares equal to "", so a missing
            ' title also fails.
            Return CacheFolder > "" And DocumentTitle > "" And Address.StartsWith("http") AndAlso Not IsSearch(Address, SearchUrl)
        End Get
    End Property

    Private Sub ClosePDFDownload()
        ' The field is cleared so that the next PDF download captures its own callback.
        If PDFCallback IsNot Nothing Then
            PDFCallback.Cancel()
            PDFCallback = Nothing
        End If
    End Sub

    Public Sub DeferDocumentLayout()
        DOMHost.DeferLayout()
    End Sub

    Private _DocumentTitle As String
    Public ReadOnly Property DocumentTitle As String
        Get
            Return _DocumentTitle
        End Get
    End Property

    Public Sub SaveAutoUrlItem()
        If CanSaveAutoUrl Then
            Dim FrmUrl As New AutoUrlItem
            FrmUrl.Url = Address
            FrmUrl.Title = DocumentTitle
            FrmUrl.Search = $"{Address}~{DocumentTitle}".ToLower
            FrmUrl.Icon = FavImage
            Dim Index = AutoUrlList.IndexOf(FrmUrl)
            If Index >= 0 Then
                AutoUrlList.Item(Index) = FrmUrl
            Else
                AutoUrlList.Add(FrmUrl)
            End If
            AutoUrlList.Sort()
        End If
    End Sub

    ''' <summary>
    ''' Progress runs from 0 to 1. The target bar width goes into ProgressTimer.Tag, which the next
    ''' tick applies; for example, a control 800 pixels wide at 0.25 gives 200. Invoke blocks the
    ''' CEF thread until the handlers have run.
    ''' </summary>
    Private Sub SetProgressOnMain(Progress As Double)
        If IsAvailable(Me) Then
            Invoke(Sub()
                       If ShowProgressBar Then ProgressTimer.Tag = Width * Progress
                       RaiseEvent ProgressChanged(Progress)
                   End Sub)
        End If
    End Sub

    Private Sub ShowAlertDlg(Message As String)
        ' An alert has only one answer, so the callback always continues with True after the form
        ' closes.
        Using Frm As New AlertDlg
            Frm.LblTitle.Text = Url.Host
            Frm.LblMessage.Text = Message
            ShowDialog(Frm)
            DlgCallback.Continue(True)
        End Using
    End Sub

    ''' <summary>
    ''' Before prompting, it resets the favicon and, when script can run, empties the current
    ''' document. OK passes the typed credentials to the callback; any other result cancels it.
    ''' </summary>
    Friend Sub ShowAuthDialog(Host As String, Callback As IAuthCallback)
        RaiseFaviconOnMain("")
        If CanExecuteScript Then Evaluate("document.open();document.write('');document.close()")

        Using Frm As New AuthDlg
            Frm.Host = Host
            Frm.LblTitle.Text = $"Sign in to: {Host}"
            If ShowDialog(Frm) = DialogResult.OK Then
                Callback.Continue(Frm.TxtUser.Text, Frm.TxtPass.Text)
            Else
                Callback.Cancel()
            End If
        End Using
    End Sub

    Private Sub ShowConfirmDlg(Message As String)
        Using Frm As New ConfirmDlg
            Frm.LblTitle.Text = Url.Host
            Frm.LblMessage.Text = Message
            ' OK answers the page's confirm with True; any other result answers False.
            If ShowDialog(Frm) = DialogResult.OK Then
                DlgCallback.Continue(True)
            Else
                DlgCallback.Continue(False)
            End If
        End Using
    End Sub

    Private Function ShowDialog(Dlg As Form) As DialogResult
        ' Centres the dialog across the control, 2 pixels below its top. For example, with a width
        ' of 800 and a dialog width of 300, it opens at x = 250.
        Dlg.Location = PointToScreen(New Point((Width - Dlg.Width) / 2, 2))
        Return Dlg.ShowDialog(Me)
    End Function

    Private Sub ShowPromptDlg(Message As String, Prompt As String)
        Using Frm As New PromptDlg
            Frm.LblTitle.Text = Url.Host
            Frm.LblMessage.Text = Message
            Frm.TxtResult.Text = Prompt
            ' OK returns the edited text to the page's prompt; cancelling returns False with no
            ' text.
            If ShowDialog(Frm) = DialogResult.OK Then
                DlgCallback.Continue(True, Frm.TxtResult.Text)
            Else
                DlgCallback.Continue(False)
            End If
        End Using
    End Sub

    Sub ShowSearch()
        SearchBar.Show()
        SearchBar.TxtFind.Text = ""
        ' Uses the same index\count format that UpdateFind writes.
        SearchBar.LblCount.Text = "0\0"
        SearchBar.TxtFind.Focus()
    End Sub

    ''' <summary>
    ''' The menu text comes from ContentStatus. Only Insecure looks further: on a secure connection,
    ''' the certificate error picks the message, with CommonNameInvalid and AuthorityInvalid both
    ''' reported as untrusted. The certificate item is enabled only when PageStatus has a
    ''' certificate.
    ''' </summary>
    Sub ShowStatusMenu()
        Select Case ContentStatus
            Case PageContentStatus.Unknown
                MenStatus.Image = My.Resources.shield_yellow
                MenStatus.Text = "This page content may not be secure"
            Case PageContentStatus.Mixed
                MenStatus.Image = My.Resources.shield_yellow
                MenStatus.Text = "This page has mixed content"
            Case PageContentStatus.Secure
                MenStatus.Image = My.Resources.shield_green
                MenStatus.Text = "This page content is secure"
            Case PageContentStatus.Insecure
                MenStatus.Image = My.Resources.shield_red
                If PageStatus.IsSecureConnection Then
                    Select Case PageStatus.CertStatus
                        Case CertStatus.DateInvalid
                            MenStatus.Text = "The SSL certificate has expired"
                        Case CertStatus.Revoked
                            MenStatus.Text = "The SSL certificate is revoked"
                        Case CertStatus.CommonNameInvalid, CertStatus.AuthorityInvalid
                            MenStatus.Text = "The SSL certificate is untrusted"
                        Case Else
                            MenStatus.Text = "The SSL certificate is invalid"
                    End Select
                Else
                    MenStatus.Text = "This page content is not secure"
                End If
        End Select
        If PageStatus.X509Certificate Is Nothing Then
            MenCertificate.Text = "No SSL Certificate for this page"
            MenCertificate.Enabled = False
        Else
            MenCertificate.Text = "View SSL Certificate for this page"
            MenCertificate.Enabled = True
        End If
        StatusMenu.Show(Cursor.Position)
    End Sub

    ReadOnly Property SourceHTML As String
        Get
            ' Blocks the caller on the page source task through Await with a limit of 5000.
            Return Await(Browser.GetSourceAsync, 5000)
        End Get
    End Property

    ''' <summary>
    ''' Event names come from the page. Mouse names, including their "_after" forms, go to
    ''' RaiseMouseEvent; "input" and "change" go to RaiseChangeEvent. "ViewerLoaded" is matched and
    ''' ignored.
    ''' </summary>
    Private Sub DOMView_DOMEvent(EventName As String) Handles MyClass.DOMEvent
        Select Case EventName
            Case "mousedown", "mouseup", "click", "mousedown_after", "mouseup_after", "click_after"
                RaiseMouseEvent(EventName)
            Case "input", "change"
                RaiseChangeEvent(EventName)
            Case "HideMenu"
                If ContextMenuStrip IsNot Nothing Then ContextMenuStrip.Hide()
                StatusMenu.Hide()
            Case "Activated"
                RaiseEvent DOMActivated(Me)
            Case "Deactivated"
                RaiseEvent DOMDeactivated(Me)
            Case "ViewerLoaded"
        End Select
    End Sub

    Private Sub DOMView_BeforeNavigate(Sender As DOMBase, e As RequestArgs, ByRef Cancel As Boolean) Handles MyClass.BeforeNavigate
        ' A new navigation cancels any pending PDF download and restarts the progress animation.
        ClosePDFDownload()
        StartLoading()
    End Sub

    Private Sub DOMView_DocumentComplete(Sender As DOMBase, e As WindowLoadingArgs) Handles MyClass.DocumentComplete
        ' Once the document is complete, a cached favicon is applied and the page is recorded in
        ' the auto URL list.
        If Address > "" Then
            UpdateFavIcon(GetCachedFavicon(Address))
            SaveAutoUrlItem()
        End If
    End Sub

    Private Sub DOMView_DOMActivated(Sender As DOMView) Handles MyClass.DOMActivated
        ' Auto-fill attaches to this browser only while AutoFillEnabled is set.
        If AutoFillEnabled Then InstanceAuto.AttachBrowser(Me)
    End Sub

    Sub EditCopy()
        Browser.Copy()
    End Sub

    Sub EditCut()
        Browser.Cut()
    End Sub

    Sub EditPaste()
        Browser.Paste()
    End Sub

    Sub EditReplaceWord(Word As String)
        Browser.ReplaceMisspelling(Word)
    End Sub

    Sub EditSelectAll()
        Browser.SelectAll()
    End Sub

    Public ReadOnly Property CanGoForward As Boolean
        Get
            If IsAvailable(Browser) Then Return Browser.CanGoForward
            Return False
        End Get
    End Property

    ''' <summary>
    ''' The search is stored before it runs so FindNext and FindPrevious can repeat it. The second
    ''' True argument searches forward. An empty text stops finding and resets the count to 0 of 0.
    ''' </summary>
    Sub Find(Text As String, MatchCase As Boolean)
        FindInfo.Text = Text
        FindInfo.MatchCase = MatchCase
        If Text > "" Then
            Browser.Find(Text, True, MatchCase, True)
        Else
            Browser.StopFinding(True)
            UpdateFind(0, 0)
        End If
    End Sub

    Sub FindNext()
        Browser.Find(FindInfo.Text, True, FindInfo.MatchCase, True)
    End Sub

    Sub FindPrevious()
        ' Same as FindNext but with forward set to False, so it steps back through the matches.
        Browser.Find(FindInfo.Text, False, FindInfo.MatchCase, True)
    End Sub

    Private Sub GetListenerArgs()
        With DOMHost.ListenerArgs
            .Up = AddMouseUpListener
            .Down = AddMouseDownListener
            .Click = AddClickListener
            .DblClick = AddDblClickListener
            .Input = AddInputListener
            .Change = AddChangeListener
        End With
    End Sub

    ''' <summary>
    ''' The index is relative to the current entry, as in the page's history.go; for example, -2
    ''' goes back two pages.
    ''' </summary>
    Sub Go(Index As Integer)
        ExecuteAsync($"history.go({Index})")
    End Sub

    Sub GoBack()
        ' Back and forward run as page script rather than through the browser control's own
        ' navigation methods.
        Browser.ExecuteScriptAsync("history.back()")
    End Sub

    Sub GoForward()
        Browser.ExecuteScriptAsync("history.forward()")
    End Sub

    Sub HideSearch()
        ' Stopping the search with True clears the highlighted matches before the bar hides.
        Browser.StopFinding(True)
        SearchBar.Hide()
    End Sub

    Private Function IsBrowser(iBrowser As IBrowser) As Boolean
        ' A reference comparison with this control's own browser; display callbacks for any other
        ' IBrowser are ignored.
        Return Browser.GetBrowser Is iBrowser
    End Function

    Private Sub MenCertificate_Click(Sender As Object, e As EventArgs) Handles MenCertificate.Click
        Security.Cryptography.X509Certificates.X509Certificate2UI.DisplayCertificate(PageStatus.X509Certificate, Handle)
    End Sub

    Overloads Sub Navigate(Url As String)
        ' Routing by shape: "about:tab" opens NewTabUrl; other about: URLs, file: URLs and
        ' existing file paths load as given. Text with a space, or with neither a dot nor "//",
        ' becomes a search: "news" loads SearchUrl with q=news, while "example.com" loads
        ' directly.
        If Url.StartsWith("about:") Then
            If Url = "about:tab" Then
                MyBase.Navigate(NewTabUrl)
            Else
                MyBase.Navigate(Url)
            End If
        ElseIf Url.StartsWith("file:") Or File.Exists(Url) Then
            MyBase.Navigate(Url)
        ElseIf Url.Contains(" ") Or Not (Url.Contains(".") Or Url.Contains("//")) Then
            MyBase.Navigate(SearchUrl.Replace("{0}", Uri.EscapeDataString(Url)))
        Else
            MyBase.Navigate(Url.Trim)
        End If
    End Sub

    Sub New()
        InitializeComponent()
        ' Custom renderers are set before the search bar is added to Controls.
        SearchBar.Renderer = ViewRenderer.ViewRender
        StatusMenu.Renderer = AutoRenderer.AutoRender
        Controls.Add(SearchBar)
    End Sub

    Private Sub IDisplayHandlerOnAddressChanged(chromiumWebBrowser As IWebBrowser, addressChangedArgs As AddressChangedEventArgs) Implements IDisplayHandler.OnAddressChanged
        If IsBrowser(addressChangedArgs.Browser) Then
            ' Viewer addresses are mapped back to the document URL before listeners see them.
            RaiseAddressChangedOnMain(PDFAmendedUrl(addressChangedArgs.Address))
        End If
    End Sub

    Private Function IDisplayHandlerOnAutoResize(chromiumWebBrowser As IWebBrowser, browser As IBrowser, newSize As CefSharp.Structs.Size) As Boolean Implements IDisplayHandler.OnAutoResize
        ' Returning False leaves resizing to CEF's default handling.
        Return False
    End Function

    Private Sub IDownloadHandlerOnBeforeDownload(chromiumWebBrowser As IWebBrowser, browser As IBrowser, downloadItem As DownloadItem, callback As IBeforeDownloadCallback) Implements IDownloadHandler.OnBeforeDownload
        ' A PDF is saved silently (False means no save dialog) into the cache, named by the MD5 of
        ' its URL, so the same URL always maps to the same file. Other downloads go to the
        ' DownloadBar when one is set; otherwise the callback is left untouched.
        If PDFIsDownload(downloadItem) Then
            PDFSuggested = Uri.EscapeDataString(downloadItem.SuggestedFileName)
            callback.Continue($"{PDFCachePath}{ToMD5(downloadItem.Url)}", False)
        ElseIf _DownloadBar IsNot Nothing Then
            _DownloadBar.OnBeforeDownload(downloadItem, callback)
        End If
    End Sub

    Private Function IJsDialogHandlerOnBeforeUnloadDialog(chromiumWebBrowser As IWebBrowser, browser As IBrowser, messageText As String, isReload As Boolean, callback As IJsDialogCallback) As Boolean Implements IJsDialogHandler.OnBeforeUnloadDialog
        ' False leaves the unload prompt to CEF's default handling.
        Return False
    End Function

    Private Function IDisplayHandlerOnConsoleMessage(chromiumWebBrowser As IWebBrowser, consoleMessageArgs As ConsoleMessageEventArgs) As Boolean Implements IDisplayHandler.OnConsoleMessage
        Return False
    End Function

    Private Function IDisplayHandlerOnCursorChange(chromiumWebBrowser As IWebBrowser, browser As IBrowser, cursor As IntPtr, type As CefSharp.Enums.CursorType, customCursorInfo As CefSharp.Structs.CursorInfo) As Boolean Implements IDisplayHandler.OnCursorChange
        Return False
    End Function

    Private Sub IJsDialogHandlerOnDialogClosed(chromiumWebBrowser As IWebBrowser, browser As IBrowser) Implements IJsDialogHandler.OnDialogClosed
    End Sub

    Private Sub IDownloadHandlerOnDownloadUpdated(chromiumWebBrowser As IWebBrowser, iBrowser As IBrowser, downloadItem As DownloadItem, callback As IDownloadItemCallback) Implements IDownloadHandler.OnDownloadUpdated
        ' PercentComplete runs from 0 to 100, so 40 becomes a progress of 0.4. When the download
        ' completes, the viewer page is loaded with the cached file, the escaped name and the
        ' original URL. The favicon is then taken from Google's favicon service for that URL.
        If PDFIsDownload(downloadItem) Then
            If PDFCallback Is Nothing Then PDFCallback = callback
            SetProgressOnMain(downloadItem.PercentComplete / 100)
            If downloadItem.IsComplete Then
                Dim FileName = $"pdfjs://viewer/cache/{Path.GetFileName(downloadItem.FullPath)}"
                Browser.LoadUrl($"pdfjs://viewer/web/viewer.html?file={FileName}&name={PDFSuggested}&url={downloadItem.Url}")
                RaiseFaviconOnMain($"https://www.google.com/s2/favicons?sz=24&domain={downloadItem.Url}")
            End If
        ElseIf _DownloadBar IsNot Nothing Then
            _DownloadBar.OnDownloadUpdate(downloadItem, callback)
        End If
    End Sub

    Private Sub IDisplayHandlerOnFaviconUrlChange(chromiumWebBrowser As IWebBrowser, iBrowser As IBrowser, urls As IList(Of String)) Implements IDisplayHandler.OnFaviconUrlChange
        ' Only the first reported favicon URL is used, and only once the browser is initialized.
        If IsBrowser(iBrowser) AndAlso Browser.IsBrowserInitialized Then
            RaiseFaviconOnMain(urls.First)
        End If
    End Sub

    Private Function IDialogHandlerOnFileDialog(chromiumWebBrowser As IWebBrowser, browser As IBrowser, mode As CefFileDialogMode, title As String, defaultFilePath As String, acceptFilters As List(Of String), callback As IFileDialogCallback) As Boolean Implements IDialogHandler.OnFileDialog
        ' False leaves file pickers to CEF's default dialog.
        Return False
    End Function

    Private Sub IFindHandlerOnFindResult(chromiumWebBrowser As IWebBrowser, browser As IBrowser, identifier As Integer, count As Integer, selectionRect As CefSharp.Structs.Rect, activeMatchOrdinal As Integer, finalUpdate As Boolean) Implements IFindHandler.OnFindResult
        ' Intermediate results are skipped; only the final count and active match are passed to
        ' UpdateFind on the control's thread.
        If finalUpdate Then BeginInvoke(Sub() UpdateFind(activeMatchOrdinal, count))
    End Sub

    Private Sub IDisplayHandlerOnFullscreenModeChange(chromiumWebBrowser As IWebBrowser, browser As IBrowser, fullscreen As Boolean) Implements IDisplayHandler.OnFullscreenModeChange
    End Sub

    ''' <summary>
    ''' Always returns True, so CEF waits for the callback instead of showing its own dialog. A
    ''' handler can answer at once by setting Status to True or False with a Response. Otherwise the
    ''' built-in form is shown later through BeginInvoke, and that form answers through DlgCallback.
    ''' </summary>
    Private Function IJsDialogHandlerOnJSDialog(chromiumWebBrowser As IWebBrowser, browser As IBrowser, originUrl As String, dialogType As CefJsDialogType, messageText As String, defaultPromptText As String, callback As IJsDialogCallback, ByRef suppressMessage As Boolean) As Boolean Implements IJsDialogHandler.OnJSDialog
        If Not IsDisposed Then
            DlgCallback = callback
            Dim Evt As New CSDialogOpeningArgs
            Evt.Type = dialogType
            Evt.Message = messageText
            Evt.Prompt = defaultPromptText
            Evt.Status = ReturnStatus.UseDefault
            Evt.Response = ""
            RaiseEvent DialogOpening(Me, Evt)
            Select Case Evt.Status
                Case ReturnStatus.True
                    DlgCallback.Continue(True, Evt.Response)
                Case ReturnStatus.False
                    DlgCallback.Continue(False, Evt.Response)
                Case Else
                    Select Case dialogType
                        Case CefJsDialogType.Alert
                            BeginInvoke(Sub() ShowAlertDlg(messageText))
                        Case CefJsDialogType.Confirm
                            BeginInvoke(Sub() ShowConfirmDlg(messageText))
                        Case CefJsDialogType.Prompt
                            BeginInvoke(Sub() ShowPromptDlg(messageText, defaultPromptText))
                    End Select
            End Select
        End If
        Return True
    End Function

    Private Function IKeyboardHandlerOnKeyEvent(chromiumWebBrowser As IWebBrowser, browser As IBrowser, type As KeyType, windowsKeyCode As Integer, nativeKeyCode As Integer, modifiers As CefEventFlags, isSystemKey As Boolean) As Boolean Implements IKeyboardHandler.OnKeyEvent

        Dim Evt As New CSKeyEventArgs
        Evt.Alt = (modifiers And CefEventFlags.AltDown) <> 0
        Evt.Ctrl = (modifiers And CefEventFlags.ControlDown) <> 0
        Evt.Shift = (modifiers And CefEventFlags.ShiftDown) <> 0
        Evt.Keycode = windowsKeyCode
        Evt.KeyType = type

        Invoke(Sub() RaiseEvent DOMKeyEvent(Me, Evt))

        If Not Evt.Cancel And type = KeyType.RawKeyDown Then
            If AllowDevTools And Evt.Ctrl And Evt.Shift And windowsKeyCode = Keys.I Then
                ShowDevToolsOnMain()
                Return True
            ElseIf Evt.Ctrl And windowsKeyCode = Keys.F Then
                RaiseFindOnMain()
                Return True
            ElseIf windowsKeyCode = Keys.F3 Then
                If Evt.Shift Then FindPrevious() Else FindNext()
                Return True
            End If
        End If

        Return Evt.Cancel
    End Function

    Private Sub IDisplayHandlerOnLoadingProgressChange(chromiumWebBrowser As IWebBrowser, iBrowser As IBrowser, progress As Double) Implements IDisplayHandler.OnLoadingProgressChange
        If IsBrowser(iBrowser) Then SetProgressOnMain(progress)
    End Sub

    ''' <summary>
    ''' Gives listeners a first look at each key before the page does; returning True stops it
    ''' there. If the Invoke throws, for example when the control's handle is gone, it returns False
    ''' and the key goes to the page.
    ''' </summary>
    Private Function IKeyboardHandlerOnPreKeyEvent(chromiumWebBrowser As IWebBrowser, browser As IBrowser, type As KeyType, windowsKeyCode As Integer, nativeKeyCode As Integer, modifiers As CefEventFlags, isSystemKey As Boolean, ByRef isKeyboardShortcut As Boolean) As Boolean Implements IKeyboardHandler.OnPreKeyEvent
        Dim Evt As New CSKeyEventArgs
        Evt.Alt = (modifiers And CefEventFlags.AltDown) <> 0
        Evt.Ctrl = (modifiers And CefEventFlags.ControlDown) <> 0
        Evt.Shift = (modifiers And CefEventFlags.ShiftDown) <> 0
        Evt.Keycode = windowsKeyCode
        Evt.KeyType = type
        Try
            Invoke(Sub() RaiseEvent DOMKeyPreview(Me, Evt))
            Return Evt.Cancel
        Catch
            Return False
        End Try
    End Function

    Private Sub IJsDialogHandlerOnResetDialogState(chromiumWebBrowser As IWebBrowser, browser As IBrowser) Implements IJsDialogHandler.OnResetDialogState
    End Sub

    Private Sub IDisplayHandlerOnStatusMessage(chromiumWebBrowser As IWebBrowser, statusMessageArgs As StatusMessageEventArgs) Implements IDisplayHandler.OnStatusMessage
        If IsBrowser(statusMessageArgs.Browser) Then
            ' Stored before posting so StatusText already holds the new value when
            ' StatusTextChanged fires.
            _StatusText = statusMessageArgs.Value
            If IsAvailable(Me) Then BeginInvoke(Sub() RaiseEvent StatusTextChanged(Me, _StatusText))
        End If
    End Sub

    Private Sub IDisplayHandlerOnTitleChanged(chromiumWebBrowser As IWebBrowser, titleChangedArgs As TitleChangedEventArgs) Implements IDisplayHandler.OnTitleChanged
        If IsBrowser(titleChangedArgs.Browser) Then
            ' In the viewer, the title comes from the "name" parameter and is unescaped, reversing
            ' OnBeforeDownload; "my report.pdf" travels as "my%20report.pdf" and comes back
            ' unchanged.
            If IsPDFUrl(Browser.Address) Then
                _DocumentTitle = Uri.UnescapeDataString(UrlValue(Browser.Address, "name"))
            Else
                _DocumentTitle = titleChangedArgs.Title
            End If
            If IsAvailable(Me) Then BeginInvoke(Sub() RaiseEvent TitleChanged(Me, _DocumentTitle))
        End If
    End Sub

    Private Function IDisplayHandlerOnTooltipChanged(chromiumWebBrowser As IWebBrowser, ByRef text As String) As Boolean Implements IDisplayHandler.OnTooltipChanged
        Return False
    End Function

    Private Function PDFIsDownload(Item As DownloadItem) As Boolean
        ' True only when PDF viewing is on, the MIME type is application/pdf and the URL is not a
        ' blob URL. Every condition is evaluated, because And does not short-circuit.
        Return PDFEnabled And Item.MimeType = "application/pdf" And Not Item.Url.StartsWith("blob")
    End Function

    ''' <summary>
    ''' Each tick moves the bar straight to the width in Tag. Once StopLoading sets Tag to the full
    ''' width, one tick fills the bar and the next resets it to zero and stops the timer. For
    ''' example, at a width of 800, the bar goes to 800, then back to 0.
    ''' </summary>
    Private Sub ProgressTimer_Tick(sender As Object, e As EventArgs) Handles ProgressTimer.Tick
        If ProgressBar.Width = Width Then
            ProgressBar.Width = 0
            ProgressTimer.Stop()
        Else
            ProgressBar.Width = ProgressTimer.Tag
        End If
    End Sub

    Sub RaiseAddressChangedOnMain(Url As String)
        If IsAvailable(Me) Then BeginInvoke(Sub() RaiseEvent AddressChanged(Me, Url))
    End Sub

    ''' <summary>
    ''' Lets other code in this project raise AutoListChanged through this view.
    ''' </summary>
    Friend Sub RaiseAutoListChange(Item As AutoFillItem, ChangeType As AutoListChangedType)
        RaiseEvent AutoListChanged(Item, ChangeType)
    End Sub

    Friend Sub RaiseChangeEvent(Type As String)
        Dim Evt As New CSChangeEventArgs
        Evt.Type = Type
        ' "beforeInput" gets an input-specific wrapper; every other type gets a plain event
        ' wrapper.
        If Type = "beforeInput" Then
            Evt.ChangeEvent = New CSInputEvent(Me, "change_event")
        Else
            Evt.ChangeEvent = New CSEvent(Me, "change_event")
        End If
        RaiseEvent DOMChangeEvent(Me, Evt)
    End Sub

    Sub RaiseContentStatusChangeOnMain()
        ' Posted with BeginInvoke because FrameLoadEnd runs on the CEF thread.
        BeginInvoke(Sub() RaiseEvent ContentStatusChanged(Me, ContentStatus))
    End Sub

    Friend Sub RaiseFaviconOnMain(Url As String)
        ' The favicon is fetched and applied on the control's thread, then cached under the
        ' current Address, so DocumentComplete can later find it through GetCachedFavicon.
        BeginInvoke(Sub()
                        UpdateFavIcon(FetchFavicon(Url))
                        SaveCache(_FavImage, Address)
                    End Sub)
    End Sub

    Private Sub RaiseFindOnMain()
        ' Posted so the FindRequested handlers and ShowSearch run on the control's thread rather
        ' than inside the key callback.
        BeginInvoke(Sub()
                        Dim Cancel As Boolean
                        RaiseEvent FindRequested(Cancel)
                        If Not Cancel Then ShowSearch()
                    End Sub)
    End Sub

    Friend Sub RaiseMenuEvent(Evt As CSContextMenuArgs)
        Evt.MouseEvent = New CSEvent(Me, "menu_event")
        RaiseEvent DOMContextMenu(Me, Evt)
        ' The context menu opens at the cursor unless there is none or a handler cancelled the
        ' event.
        If ContextMenuStrip IsNot Nothing And Not Evt.Cancel Then ContextMenuStrip.Show(Cursor.Position)
    End Sub

    Private Sub RaiseMouseEvent(Type As String)

        Dim Evt As New CSMouseEventArgs
        ' "click_after" splits into After = True and Type = "click". Only events without the
        ' suffix reach the re-dispatch below, so the script always receives a plain event name.
        Evt.After = Type.EndsWith("_after")
        Evt.Type = Type.Split("_"c).First
        Evt.MouseEvent = New CSEvent(Me, "mouse_event")

        RaiseEvent DOMMouseEvent(Me, Evt)

        ' The held event is dispatched again in the page unless a handler cancelled it. An _after
        ' event has already reached the page.
        If Not Evt.After And Not Evt.Cancel Then
            Browser.ExecuteScriptAsync(
                $"ev=new MouseEvent('{Type}',DOM.Ref.mouse_event);DOM.Ref.mouse_event.target.dispatchEvent(ev)")
        End If

    End Sub

    Sub RaiseNewWindowEvent(ByRef e As NewWindowRequestedArgs)
        RaiseEvent NewWindowRequested(Me, e)
        ' A popup form is created only for NewPopup requests that no handler answered. Whichever
        ' view ends up in e.Browser is then turned into a popup; other unanswered requests do
        ' nothing.
        If e.Browser Is Nothing And e.Type = PopupType.NewPopup Then
            Dim Frm As New PopupFrm
            e.Browser = Frm.DomView
            Frm.Bounds = e.Rect
            Frm.Show()
        End If
        If e.Browser IsNot Nothing Then
            e.Browser.CreateAsPopup()
        End If
    End Sub

    Sub Reload(Optional IgnoreCache As Boolean = True)
        If IsAvailable(Browser) Then
            ' A forced reload of the viewer goes back to the document's original URL from the
            ' "url" parameter, which fetches the PDF again. Every other reload goes to the
            ' browser, bypassing the cache by default.
            If IgnoreCache And IsPDFUrl(Browser.Address) Then
                document.location.replace(UrlValue(Browser.Address, "url"))
            Else
                Browser.Reload(IgnoreCache)
            End If
        End If
    End Sub

    Private Sub StartLoading()
        ' Invoke is synchronous, so the progress bar restarts from zero and Loading is True before
        ' navigation continues.
        Invoke(Sub()
                   ProgressTimer.Start()
                   ProgressTimer.Tag = 0
                   Loading = True
               End Sub)
    End Sub

    Private Sub StopLoading()
        Invoke(Sub()
                   ' Setting Tag to the full width lets ProgressTimer_Tick fill the bar and then
                   ' reset and stop it.
                   ProgressTimer.Tag = Width
                   Loading = False
               End Sub)
    End Sub

    Private Sub UpdateFavIcon(Image As Image)
        ' The image must be a Bitmap. A new icon is built from its handle each time, and
        ' FaviconChanged is then raised.
        _FavImage = CType(Image, Bitmap)
        _FavIcon = Icon.FromHandle(FavImage.GetHicon)
        RaiseEvent FaviconChanged()
    End Sub

    Private Sub UpdateFind(Index As Integer, Count As Integer)
        If SearchBar.Visible Then
            ' Writes index\count into the visible bar; otherwise listeners receive FindUpdated
            ' with the count first.
            SearchBar.LblCount.Text = $"{Index}\{Count}"
        Else
            RaiseEvent FindUpdated(Count, Index)
        End If
    End Sub

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property ZoomLevel As Integer
        Get
            ' CEF zoom levels map to percentages at 25 per step around 100: level 1 reads as 125,
            ' and setting 150 sends (150 - 100) / 25 = 2. Reading blocks through Await with a
            ' limit of 5000.
            Return Await(Browser.GetZoomLevelAsync, 5000) * 25 + 100
        End Get
        Set(value As Integer)
            Browser.SetZoomLevel((value - 100) / 25)
        End Set
    End Property

End Class
