' Stand-in for CefSharp's public API (interfaces, enums, event arguments and callbacks): only the
' members that CSBrowser calls or implements, in CefSharp's shape. The work behind them is done by
' ChromiumWebBrowser.vb and Cdp.vb, which drive Debian's headless chromium.
Imports System.Security.Cryptography.X509Certificates

Namespace CefSharp

    Public Enum CefState
        [Default]
        Enabled
        Disabled
    End Enum

    Public Enum KeyType
        RawKeyDown
        KeyDown
        KeyUp
        [Char]
    End Enum

    <Flags> Public Enum CefEventFlags
        None = 0
        ShiftDown = 2
        ControlDown = 4
        AltDown = 8
    End Enum

    Public Enum CefJsDialogType
        Alert
        Confirm
        Prompt
    End Enum

    Public Enum CefFileDialogMode
        Open
    End Enum

    ''' <summary>
    ''' CefSharp also has ContinueAsync, which this stub leaves out.
    ''' </summary>
    Public Enum CefReturnValue
        Cancel
        [Continue]
    End Enum

    Public Enum ResourceType
        MainFrame
        SubFrame
        Stylesheet
        Script
        Image
        FontResource
        SubResource
        [Object]
        Media
        Xhr
        Ping
    End Enum

    <Flags> Public Enum UrlRequestFlags
        None = 0
    End Enum

    Public Enum WindowOpenDisposition
        NewForegroundTab
        NewPopup
        NewWindow
    End Enum

    Public Enum SslContentStatus
        NormalContent = 0
    End Enum

    <Flags> Public Enum CertStatus
        None = 0
        CommonNameInvalid = 1
        DateInvalid = 2
        AuthorityInvalid = 4
        Revoked = 64
    End Enum

    Public Interface IWebBrowser
        ReadOnly Property Address As String
    End Interface

    Public Interface IBrowser
        ReadOnly Property IsLoading As Boolean
        Function GetFrame(identifier As Long) As IFrame
    End Interface

    Public Interface IRequestContext
        Function RegisterSchemeHandlerFactory(schemeName As String, domainName As String, factory As SchemeHandler.FolderSchemeHandlerFactory) As Boolean
    End Interface

    Public Interface IBrowserHost
        Sub CloseDevTools()
        Function GetNavigationEntriesAsync() As Task(Of List(Of NavigationEntry))
        Function GetVisibleNavigationEntry() As NavigationEntry
        ReadOnly Property IsAudioMuted As Boolean
        Sub SetAudioMuted(mute As Boolean)
        ReadOnly Property RequestContext As IRequestContext
    End Interface

    Public Interface IFrame
        ReadOnly Property Identifier As Long
        ReadOnly Property IsMain As Boolean
        ReadOnly Property Url As String
        ReadOnly Property Parent As IFrame
        Sub ExecuteJavaScriptAsync(code As String, Optional scriptUrl As String = "about:blank", Optional startLine As Integer = 1)
        Function EvaluateScriptAsync(script As String) As Task(Of JavascriptResponse)
        Function DownloadUrlAsync(url As String) As Task(Of Byte())
    End Interface

    Public Interface IRequest
        Property Url As String
        Property Method As String
        ReadOnly Property ResourceType As ResourceType
        ReadOnly Property Flags As UrlRequestFlags
        Property Headers As Specialized.NameValueCollection
        ''' <summary>
        ''' A plain byte array in this stub, whereas CefSharp's IRequest exposes PostData as an
        ''' IPostData object made of elements.
        ''' </summary>
        Property PostData As Byte()
    End Interface

    ''' <summary>
    ''' Empty in this stub, whereas CefSharp's IRequestCallback has Continue and Cancel for resuming
    ''' a deferred request.
    ''' </summary>
    Public Interface IRequestCallback
    End Interface

    Public Interface IAuthCallback
        Sub [Continue](username As String, password As String)
        Sub Cancel()
    End Interface

    Public Interface IJsDialogCallback
        Sub [Continue](success As Boolean, Optional userInput As String = "")
    End Interface

    Public Interface IFileDialogCallback
    End Interface

    Public Interface IBeforeDownloadCallback
        Sub [Continue](downloadPath As String, showDialog As Boolean)
    End Interface

    Public Interface IDownloadItemCallback
        Sub Cancel()
    End Interface

    Public Interface IResourceRequestHandler
        Function OnBeforeResourceLoad(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame, request As IRequest, callback As IRequestCallback) As CefReturnValue
    End Interface

    Public Interface IRequestHandler
        Function OnBeforeBrowse(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame, request As IRequest, userGesture As Boolean, isRedirect As Boolean) As Boolean
        Function GetResourceRequestHandler(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame, request As IRequest, isNavigation As Boolean, isDownload As Boolean, requestInitiator As String, ByRef disableDefaultHandling As Boolean) As IResourceRequestHandler
        Function GetAuthCredentials(chromiumWebBrowser As IWebBrowser, browser As IBrowser, originUrl As String, isProxy As Boolean, host As String, port As Integer, realm As String, scheme As String, callback As IAuthCallback) As Boolean
    End Interface

    Public Interface ILifeSpanHandler
        Function OnBeforePopup(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame, targetUrl As String, targetFrameName As String, targetDisposition As WindowOpenDisposition, userGesture As Boolean, popupFeatures As IPopupFeatures, windowInfo As IWindowInfo, browserSettings As IBrowserSettings, ByRef noJavascriptAccess As Boolean, ByRef newBrowser As IWebBrowser) As Boolean
        Function DoClose(chromiumWebBrowser As IWebBrowser, browser As IBrowser) As Boolean
    End Interface

    Public Interface IPopupFeatures
        ReadOnly Property X As Integer?
        ReadOnly Property Y As Integer?
        ReadOnly Property Width As Integer?
        ReadOnly Property Height As Integer?
    End Interface

    Public Interface IWindowInfo
    End Interface

    Public Interface IBrowserSettings
    End Interface

    Public Interface IContextMenuHandler
        Sub OnBeforeContextMenu(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame, parameters As IContextMenuParams, model As IMenuModel)
    End Interface

    Public Interface IContextMenuParams
    End Interface

    Public Interface IMenuModel
    End Interface

    Public Interface IKeyboardHandler
        Function OnPreKeyEvent(chromiumWebBrowser As IWebBrowser, browser As IBrowser, type As KeyType, windowsKeyCode As Integer, nativeKeyCode As Integer, modifiers As CefEventFlags, isSystemKey As Boolean, ByRef isKeyboardShortcut As Boolean) As Boolean
        Function OnKeyEvent(chromiumWebBrowser As IWebBrowser, browser As IBrowser, type As KeyType, windowsKeyCode As Integer, nativeKeyCode As Integer, modifiers As CefEventFlags, isSystemKey As Boolean) As Boolean
    End Interface

    Public Interface IDialogHandler
        Function OnFileDialog(chromiumWebBrowser As IWebBrowser, browser As IBrowser, mode As CefFileDialogMode, title As String, defaultFilePath As String, acceptFilters As List(Of String), callback As IFileDialogCallback) As Boolean
    End Interface

    Public Interface IJsDialogHandler
        Function OnJSDialog(chromiumWebBrowser As IWebBrowser, browser As IBrowser, originUrl As String, dialogType As CefJsDialogType, messageText As String, defaultPromptText As String, callback As IJsDialogCallback, ByRef suppressMessage As Boolean) As Boolean
        Function OnBeforeUnloadDialog(chromiumWebBrowser As IWebBrowser, browser As IBrowser, messageText As String, isReload As Boolean, callback As IJsDialogCallback) As Boolean
        Sub OnResetDialogState(chromiumWebBrowser As IWebBrowser, browser As IBrowser)
        Sub OnDialogClosed(chromiumWebBrowser As IWebBrowser, browser As IBrowser)
    End Interface

    Public Interface IDownloadHandler
        Function CanDownload(chromiumWebBrowser As IWebBrowser, browser As IBrowser, url As String, requestMethod As String) As Boolean
        Sub OnBeforeDownload(chromiumWebBrowser As IWebBrowser, browser As IBrowser, downloadItem As DownloadItem, callback As IBeforeDownloadCallback)
        Sub OnDownloadUpdated(chromiumWebBrowser As IWebBrowser, browser As IBrowser, downloadItem As DownloadItem, callback As IDownloadItemCallback)
    End Interface

    Public Interface IDisplayHandler
        Sub OnAddressChanged(chromiumWebBrowser As IWebBrowser, addressChangedArgs As AddressChangedEventArgs)
        Function OnAutoResize(chromiumWebBrowser As IWebBrowser, browser As IBrowser, newSize As Structs.Size) As Boolean
        Sub OnTitleChanged(chromiumWebBrowser As IWebBrowser, titleChangedArgs As TitleChangedEventArgs)
        Sub OnFaviconUrlChange(chromiumWebBrowser As IWebBrowser, browser As IBrowser, urls As IList(Of String))
        Sub OnFullscreenModeChange(chromiumWebBrowser As IWebBrowser, browser As IBrowser, fullscreen As Boolean)
        Sub OnLoadingProgressChange(chromiumWebBrowser As IWebBrowser, browser As IBrowser, progress As Double)
        Function OnTooltipChanged(chromiumWebBrowser As IWebBrowser, ByRef text As String) As Boolean
        Sub OnStatusMessage(chromiumWebBrowser As IWebBrowser, statusMessageArgs As StatusMessageEventArgs)
        Function OnConsoleMessage(chromiumWebBrowser As IWebBrowser, consoleMessageArgs As ConsoleMessageEventArgs) As Boolean
        Function OnCursorChange(chromiumWebBrowser As IWebBrowser, browser As IBrowser, cursor As IntPtr, type As Enums.CursorType, customCursorInfo As Structs.CursorInfo) As Boolean
    End Interface

    Public Interface IFindHandler
        Sub OnFindResult(chromiumWebBrowser As IWebBrowser, browser As IBrowser, identifier As Integer, count As Integer, selectionRect As Structs.Rect, activeMatchOrdinal As Integer, finalUpdate As Boolean)
    End Interface

    Public Interface ICookieManager
        Function VisitUrlCookiesAsync(url As String, includeHttpOnly As Boolean) As Task(Of List(Of Cookie))
    End Interface

    Public Class Cookie
        Public Property Name As String
        Public Property Value As String
        Public Property Path As String
        Public Property Domain As String
    End Class

    Public Class JavascriptResponse
        Public Property Success As Boolean
        Public Property Message As String
        Public Property Result As Object
    End Class

    Public Class NavigationEntry
        Public Property IsCurrent As Boolean
        ''' <summary>
        ''' Unless set, an entry here reports an insecure connection with no certificate, whereas
        ''' CefSharp fills SslStatus from the actual connection.
        ''' </summary>
        Public Property SslStatus As SslStatus = New SslStatus(False, CertStatus.None, SslContentStatus.NormalContent, Nothing)
    End Class

    Public Class SslStatus
        Public ReadOnly Property IsSecureConnection As Boolean
        Public ReadOnly Property CertStatus As CertStatus
        Public ReadOnly Property ContentStatus As SslContentStatus
        Public ReadOnly Property X509Certificate As X509Certificate2
        Public Sub New(IsSecureConnection As Boolean, CertStatus As CertStatus, ContentStatus As SslContentStatus, X509Certificate As X509Certificate2)
            _IsSecureConnection = IsSecureConnection : _CertStatus = CertStatus : _ContentStatus = ContentStatus : _X509Certificate = X509Certificate
        End Sub
    End Class

    Public Class DownloadItem
        Public Property Url As String
        Public Property SuggestedFileName As String
        Public Property FullPath As String
        Public Property MimeType As String
        Public Property IsComplete As Boolean
        Public Property IsCancelled As Boolean
        Public Property ReceivedBytes As Long
        Public Property TotalBytes As Long
        Public ReadOnly Property PercentComplete As Integer
            Get
                ' Derived from the byte counts in this stub: 512 of 2048 gives 25, and with no
                ' total it gives 100 once complete and 0 before, where CEF reports -1 for an
                ' unknown total.
                Return If(TotalBytes > 0, CInt(ReceivedBytes * 100 \ TotalBytes), If(IsComplete, 100, 0))
            End Get
        End Property
    End Class

    Public Class BrowserSettings
        Implements IBrowserSettings
        Public Property Javascript As CefState
        Public Property ImageLoading As CefState
        ''' <summary>
        ''' autoDispose is ignored, and the class holds only these two settings, whereas CefSharp's
        ''' BrowserSettings wraps native settings with many more properties.
        ''' </summary>
        Public Sub New(Optional autoDispose As Boolean = False)
        End Sub
    End Class

    Public Class PdfPrintSettings
        Public Property PrintBackground As Boolean
    End Class

    Public Class AddressChangedEventArgs : Inherits EventArgs
        Public ReadOnly Property Browser As IBrowser
        Public ReadOnly Property Address As String
        Public Sub New(browser As IBrowser, address As String)
            _Browser = browser : _Address = address
        End Sub
    End Class

    Public Class TitleChangedEventArgs : Inherits EventArgs
        Public ReadOnly Property Browser As IBrowser
        Public ReadOnly Property Title As String
        Public Sub New(browser As IBrowser, title As String)
            _Browser = browser : _Title = title
        End Sub
    End Class

    Public Class StatusMessageEventArgs : Inherits EventArgs
        Public ReadOnly Property Browser As IBrowser
        Public ReadOnly Property Value As String
        Public Sub New(browser As IBrowser, value As String)
            _Browser = browser : _Value = value
        End Sub
    End Class

    Public Class ConsoleMessageEventArgs : Inherits EventArgs
        Public ReadOnly Property Message As String
        Public Sub New(message As String)
            _Message = message
        End Sub
    End Class

    Public Class LoadingStateChangedEventArgs : Inherits EventArgs
        Public ReadOnly Property IsLoading As Boolean
        Public Sub New(isLoading As Boolean)
            _IsLoading = isLoading
        End Sub
    End Class

    Public Class FrameLoadStartEventArgs : Inherits EventArgs
        Public ReadOnly Property Frame As IFrame
        Public Sub New(frame As IFrame)
            _Frame = frame
        End Sub
    End Class

    Public Class FrameLoadEndEventArgs : Inherits EventArgs
        Public ReadOnly Property Frame As IFrame
        Public ReadOnly Property HttpStatusCode As Integer
        Public ReadOnly Property Url As String
        Public Sub New(frame As IFrame, httpStatusCode As Integer)
            _Frame = frame : _HttpStatusCode = httpStatusCode : _Url = frame.Url
        End Sub
    End Class

End Namespace

Namespace CefSharp.Structs
    ''' <summary>
    ''' These structures are empty in this stub, whereas CefSharp's Size and Rect carry width,
    ''' height and position, so handlers here receive no dimensions.
    ''' </summary>
    Public Structure Size
    End Structure
    Public Structure Rect
    End Structure
    Public Structure CursorInfo
    End Structure
End Namespace

Namespace CefSharp.Enums
    Public Enum CursorType
        Pointer
    End Enum
End Namespace
