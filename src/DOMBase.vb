' Hosts a CefSharp Chromium browser inside a WinForms control and wraps navigation, script
' evaluation, page-side fetches, screenshots, printing, cookies and dev tools. Chromium callbacks
' can arrive on threads other than the control's, so the RaiseXxxOnMain methods marshal them with
' Invoke or BeginInvoke before raising the public events. The RaiseXxxOnCEF methods raise
' synchronously so that handlers can set Cancel. A tree of CSWindow objects rooted at _window is
' built by AddFrame and searched by GetParentFrame. Page script called through "DOM." functions
' reports back through RaiseDOMEventOnMain, and FetchRes and FetchWait form a single result slot
' shared by the Fetch methods, NavigateWait and document completion.
Imports CefSharp
Imports CefSharp.DevTools
Imports CefSharp.DevTools.Page
Imports CefSharp.WinForms
Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Web.Script.Serialization
''' <summary>
''' Most members expect Browser to exist, so call CreateAsBrowser or CreateAsPopup first, or let the
''' first Navigate or LoadHTML create it.
''' </summary>
Public Class DOMBase : Inherits Control

    Public Event ConsoleMessage(Sender As DOMBase, Message As String)
    Public Event DocumentLoading(Sender As DOMBase, e As Structures.WindowLoadingArgs)
    Public Event DocumentComplete(Sender As DOMBase, e As Structures.WindowLoadingArgs)
    Public Event DOMContentLoaded(Sender As DOMBase)
    Public Event DocumentUpdated(Sender As DOMBase)
    Public Event FrameLoading(Sender As DOMBase, e As Structures.WindowLoadingArgs)
    Public Event FrameComplete(Sender As DOMBase, e As Structures.WindowLoadingArgs)
    Public Event JavascriptObjectChange(Sender As DOMBase, Bound As Boolean, Name As String)
    ''' <summary>
    ''' Raised synchronously on the calling thread so a handler can set Cancel, and a True value
    ''' goes back to RaiseResourceRequestedOnCEF's caller.
    ''' </summary>
    Public Event ResourceRequested(Request As Structures.RequestArgs, ByRef Cancel As Boolean)
    Public Event BeforeNavigate(Sender As DOMBase, e As Structures.RequestArgs, ByRef Cancel As Boolean)
    Public Event BrowserClosing(Reason As CloseReason)
    ''' <summary>
    ''' JavascriptMessageArgs is passed ByRef so a handler can set Response, which
    ''' RaiseDOMEventOnMain copies back to the page-side caller.
    ''' </summary>
    Public Event JavascriptMessage(Sender As DOMBase, ByRef e As Structures.JavascriptMessageArgs)
    Public Event BrowserCreated(Sender As DOMBase)
    Public Event AddressChanged(Sender As DOMBase, Address As String)
    Public Event TitleChanged(Sender As DOMBase, Title As String)

    Public Property ImagesEnabled As Boolean = True
    Public Property FramesEnabled As Boolean = True
    Public Property ScriptEnabled As Boolean = True

    ''' <summary>
    ''' Raised for any DOM event name that RaiseDOMEventOnMain does not handle itself.
    ''' </summary>
    Friend Event DOMEvent(EventName As String)

    Friend WithEvents Browser As ChromiumWebBrowser
    ''' <summary>
    ''' Holds the method, headers, body and credentials flag set by the Navigate overloads;
    ''' Browser_LoadingStateChanged sets it back to Nothing when a load starts.
    ''' </summary>
    Friend ResHandler As ResourceHandler
    Friend DOMHost As CSDOMHost
    Friend _window As CSWindow
    ''' <summary>
    ''' Set when ShowDevTools is called before the browser is initialized, so that
    ''' Browser_IsBrowserInitializedChanged can open the tools later.
    ''' </summary>
    Private DeferDevTools As Boolean
    Private DevToolsFrm As DevToolsFrm
    ''' <summary>
    ''' Result slot for FetchDataUrl and FetchText, filled by the "Fetch" case of
    ''' RaiseDOMEventOnMain.
    ''' </summary>
    Dim FetchRes As String
    ''' <summary>
    ''' A single wait object shared by the Fetch methods and NavigateWait; both the "Fetch" DOM
    ''' event and RaiseDocumentCompleteOnMain call Continue on it.
    ''' </summary>
    Dim FetchWait As New WaitEvent
    ''' <summary>
    ''' Restores a minimized dev tools form one tick after ShowDevToolsOnMain starts it, then stops
    ''' itself.
    ''' </summary>
    Friend WithEvents DevToolsTimer As New Timer


    Friend ReadOnly Property BrowserHost As CefSharp.IBrowserHost
        Get
            ' Returns Nothing instead of throwing when GetBrowserHost fails, so callers must
            ' handle a missing host.
            Try
                Return Browser.GetBrowserHost
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property IsLoading As Boolean
        Get
            If Locals.IsAvailable(Browser) Then Return Browser.IsLoading
            Return False
        End Get
    End Property

    Public ReadOnly Property Url As Uri
        Get
            ' An empty Address cannot be parsed as an absolute Uri, so before the first navigation
            ' this gives about:blank.
            Try : Return New Uri(Address) : Catch : Return New Uri("about:blank") : End Try
        End Get
    End Property

    Public Sub [Stop]()
        If Locals.IsAvailable(Browser) Then Browser.Stop
    End Sub

    ''' <summary>
    ''' Returns False when the parent frame is not yet in the tree, so the caller can tell that the
    ''' frame was not recorded.
    ''' </summary>
    Friend Function AddFrame(FrameId As Long, ParentId As Long) As Boolean

        ' A parent id of 0 marks the main frame, and assigning it replaces the whole previous
        ' frame tree with a new root.
        If ParentId = 0 Then
            _window = New CSWindow(Me, Nothing, FrameId)
            Return True
        End If

        Dim Parent = GetParentFrame(_window, ParentId)
        If Parent Is Nothing Then Return False

        ' A frame id that is already registered keeps its existing CSWindow, so repeated calls for
        ' the same frame are ignored.
        If Not Parent._frames.ContainsKey(FrameId) Then Parent._frames.Add(FrameId, New CSWindow(Me, Parent, FrameId))

        Return True

    End Function

    Public ReadOnly Property Address As String
        Get
            If Locals.IsAvailable(Browser) Then Return Browser.Address Else Return ""
        End Get
    End Property


    Private Sub Browser_AddressChanged(Sender As Object, e As AddressChangedEventArgs) Handles Browser.AddressChanged
        RaiseAddressChangedOnMain(e.Address)
    End Sub

    Private Sub Browser_ConsoleMessage(Sender As Object, e As ConsoleMessageEventArgs) Handles Browser.ConsoleMessage
        ' BeginInvoke moves the event onto the control's thread without blocking the browser
        ' callback.
        If Locals.IsAvailable(Me) Then BeginInvoke(Sub() RaiseEvent ConsoleMessage(Me, e.Message))
    End Sub

    Private Sub Browser_Disposed(sender As Object, e As EventArgs) Handles Browser.Disposed
        Console.WriteLine("Browser_Disposed")
    End Sub

    Private Sub Browser_FrameLoadEnd(Sender As Object, e As FrameLoadEndEventArgs) Handles Browser.FrameLoadEnd
        ' Shows the error page only for the main frame, when there was no HTTP response (status 0)
        ' or the status is 400 or higher.
        If e.Frame.IsMain And (e.HttpStatusCode = 0 Or e.HttpStatusCode >= 400) Then ShowErrorPage(e)
    End Sub

    Private Sub Browser_IsBrowserInitializedChanged(Sender As Object, e As EventArgs) Handles Browser.IsBrowserInitializedChanged
        ' Completes a ShowDevTools call that was made before initialization.
        If DeferDevTools Then ShowDevToolsOnMain()
    End Sub

    Private Sub Browser_LoadingStateChanged(Sender As Object, e As LoadingStateChangedEventArgs) Handles Browser.LoadingStateChanged
        If e.IsLoading Then ResHandler = Nothing

    End Sub

    Friend ReadOnly Property CanExecuteScript As Boolean
        Get
            ' Script runs only when Chromium can execute JavaScript in the main frame and DOMHost
            ' reports its page-side script as connected.
            If Not Browser.CanExecuteJavascriptInMainFrame Then Return False
            Return DOMHost.IsDOMConnected
        End Get
    End Property

    Public Sub CloseDevTools()
        BrowserHost.CloseDevTools
    End Sub

    Friend Sub CreateAsBrowser(Url As String)

        Browser = New ChromiumWebBrowser(Url)
        InitializeBrowser()

    End Sub

    Friend Sub CreateAsPopup()
        Browser = New ChromiumWebBrowser()
        Browser.Name = "Popup"
        Browser.SetAsPopup()
        InitializeBrowser()
    End Sub

    Public ReadOnly Property DevTools As CefSharp.DevTools.DevToolsClient
        Get
            ' A Static local is initialized only on the first read for each instance, so every
            ' later read returns that same client.
            Static client As CefSharp.DevTools.DevToolsClient = Browser.GetDevToolsClient
            Return client
        End Get
    End Property

    Private Sub DevToolsTimer_Tick(sender As Object, e As EventArgs) Handles DevToolsTimer.Tick
        DevToolsTimer.Stop()
        DevToolsFrm.WindowState = FormWindowState.Normal
    End Sub

    Public ReadOnly Property document As CSDocument
        Get
            Return window?.document
        End Get
    End Property

    Public ReadOnly Property DocumentHTML As String
        Get
            Return Utilities.Await(Browser.GetSourceAsync, 5000)
        End Get
    End Property

    Public Function DownloadBytes(Url As String) As Byte()

        ' The download runs in the main frame; the 5000 passed to Utilities.Await is the wait
        ' limit in milliseconds.
        Return Utilities.Await(Browser.GetMainFrame.DownloadUrlAsync(Url), 5000)

    End Function

    Public Function DownloadText(Url As String) As String

        ' ASCII decoding turns each byte above 127 into "?".
        Return Encoding.ASCII.GetString(DownloadBytes(Url))

    End Function

    Public Function Evaluate(Method As String, ParamArray Args() As Object) As Object

        ' Returns Nothing when the awaited response is Nothing; when script cannot run,
        ' EvaluateAsync supplies an empty response instead.
        Return Utilities.Await(EvaluateAsync(Method, Args), 5000)?.Result

    End Function

    Public Function Evaluate(Script As String) As Object

        Return Utilities.Await(EvaluateAsync(Script), 5000)?.Result

    End Function


    Public Function EvaluateAsync(Method As String, ParamArray Args() As Object) As Task(Of JavascriptResponse)

        ' When script cannot run or the call throws, this returns an already completed empty
        ' response, so callers never receive a failed task from here.
        If CanExecuteScript Then
            Try
                Return Browser.EvaluateScriptAsync(Method, Args)
            Catch ex As Exception
                Console.WriteLine(ex.Message)
            End Try
        End If

        Return Task.FromResult(New JavascriptResponse)

    End Function

    Public Function EvaluateAsync(Script As String) As Task(Of JavascriptResponse)

        If CanExecuteScript Then
            Try
                Return Browser.EvaluateScriptAsync(Script)
            Catch ex As Exception
                Console.WriteLine(ex.Message)
            End Try
        End If

        Return Task.FromResult(New JavascriptResponse)

    End Function

    Public Sub ExecuteAsync(Method As String, ParamArray Args() As Object)

        Try
            ' Unlike EvaluateAsync, this does not check CanExecuteScript; exceptions are only
            ' written to the console.
            Browser.ExecuteScriptAsync(Method, Args)
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try

    End Sub

    Public Sub ExecuteAsync(Script As String)

        Try
            Browser.ExecuteScriptAsync(Script)
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try

    End Sub

    Public Sub ExecuteOnLoad(Script As String)

        Browser.ExecuteScriptAsyncWhenPageLoaded(Script, True)

    End Sub

    Public Function FetchBase64(Url As String, Optional Method As String = "GET", Optional Headers() As String = Nothing,
                                Optional Post As String = "", Optional TimeOut As Integer = 5000) As String

        ' Keeps the text after the last comma: "data:image/png;base64,AAAA" gives "AAAA", and an
        ' empty result gives "".
        Return FetchDataUrl(Url, Method, Headers, Post, TimeOut).Split(",").Last

    End Function

    Public Function FetchBytes(Url As String, Optional Method As String = "GET", Optional Headers() As String = Nothing,
                                Optional Post As String = "", Optional TimeOut As Integer = 5000) As Byte()

        Return Locals.FromBase64(FetchBase64(Url, Method, Headers, Post, TimeOut))

    End Function

    Public Function FetchDataUrl(Url As String, Optional Method As String = "GET", Optional Headers() As String = Nothing,
                                 Optional Post As String = "", Optional TimeOut As Integer = 5000) As String

        ' Returns "" right away when the page-side script is not connected, because no "Fetch"
        ' reply could arrive.
        If Not DOMHost.IsDOMConnected Then Return ""

        ' FetchRes is cleared first, so a wait that ends with no reply returns "" instead of the
        ' previous result.
        FetchRes = "" : FetchWait.TimeOut = TimeOut
        ExecuteAsync($"DOM.FetchData({JsString(Url)},{Params(Method, Headers, Post)})")
        ' The reply arrives through the "Fetch" case of RaiseDOMEventOnMain, which sets FetchRes
        ' and calls Continue; a document completion also calls Continue and leaves FetchRes empty.
        If Not FetchWait.Wait Then Return ""

        Return FetchRes

    End Function

    Public Function FetchText(Url As String, Optional Method As String = "GET", Optional Headers() As String = Nothing,
                                Optional Post As String = "", Optional TimeOut As Integer = 5000) As String

        If Not DOMHost.IsDOMConnected Then Return ""

        FetchRes = "" : FetchWait.TimeOut = TimeOut
        ' Same request and wait as FetchDataUrl, but calls the page-side FetchText function.
        ExecuteAsync($"DOM.FetchText({JsString(Url)},{Params(Method, Headers, Post)})")
        If Not FetchWait.Wait Then Return ""

        Return FetchRes

    End Function

    Public ReadOnly Property GetCookies As CookieCollection
        Get
            Dim c As New CookieCollection

            ' Reads the cookies for the current address and copies only name, value, path and
            ' domain into System.Net cookies.
            For Each k In Utilities.Await(Utilities.CookieManager.VisitUrlCookiesAsync(Browser.Address, False), 5000)
                c.Add(New Net.Cookie(k.Name, k.Value, k.Path, k.Domain))
            Next

            Return c
        End Get

    End Property

    ''' <summary>
    ''' Depth-first search from Window through each window's frames, returning the first window
    ''' whose FrameId matches, or Nothing.
    ''' </summary>
    Private Function GetParentFrame(Window As CSWindow, ParentId As Long) As CSWindow
        If Window.FrameId = ParentId Then Return Window
        For Each w In Window.frames
            Dim c = GetParentFrame(w, ParentId)
            If c IsNot Nothing Then Return c
        Next
        Return Nothing
    End Function

    Public Function GetScreenshot() As Image

        ' Captures the visible page as PNG through the DevTools protocol.
        Dim s = Utilities.Await(DevTools.Page.CaptureScreenshotAsync(CaptureScreenshotFormat.Png), 5000)

        Try
            ' Kept inside the Try so that a Nothing response or unreadable data returns Nothing
            ' rather than throwing.
            Dim m As New MemoryStream(s.Data)
            Return Image.FromStream(m)
        Catch
            Return Nothing
        End Try

    End Function

    Public Function GetScreenshot(Left As Integer, Top As Integer, Width As Integer, Height As Integer) As Image

        Dim s = ScreenshotData(Left, Top, Width, Height)

        Try
            Dim m As New MemoryStream(s.Data)
            Return Image.FromStream(m)
        Catch
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Entries before the current one, with the nearest first: for A, B, C (current), D this gives
    ''' B, A.
    ''' </summary>
    Friend ReadOnly Property HistoryBackEntries As List(Of NavigationEntry)
        Get
            Dim e As New List(Of NavigationEntry)
            For Each n In Utilities.Await(BrowserHost.GetNavigationEntriesAsync, 5000)
                If n.IsCurrent Then Exit For
                ' Inserting at index 0 reverses the order in which the entries were read.
                e.Insert(0, n)
            Next
            Return e
        End Get

    End Property

    ''' <summary>
    ''' Entries after the current one, in their original order: for A, B, C (current), D this gives
    ''' D.
    ''' </summary>
    Friend ReadOnly Property HistoryForwardEntries As List(Of NavigationEntry)
        Get
            Dim e As New List(Of NavigationEntry), b As Boolean
            For Each n In Utilities.Await(BrowserHost.GetNavigationEntriesAsync, 5000)
                If n.IsCurrent Then
                    b = True
                ElseIf b Then
                    e.Add(n)
                End If
            Next
            Return e
        End Get

    End Property

    Private Sub InitializeBrowser()

        ' Invoke and BeginInvoke need a window handle, so one is created here when it does not yet
        ' exist.
        If Not IsHandleCreated Then CreateControl() : Size = New Size(100, 100)
        Browser.RequestHandler = Locals.RequestHandler
        Browser.LifeSpanHandler = Locals.LifeSpanHandler
        Browser.BrowserSettings = Settings()
        Browser.Dock = DockStyle.Fill
        ' DOMHost is created before Browser joins Controls, and CanExecuteScript and the monitor
        ' methods read it afterwards.
        DOMHost = New CSDOMHost(Me)
        Controls.Add(Browser)
        RaiseEvent BrowserCreated(Me)

    End Sub

    Public ReadOnly Property IsInitialized As Boolean
        Get
            Return If(Browser?.IsBrowserInitialized, False)
        End Get
    End Property

    ''' <summary>
    ''' Assigning an object binds it to the page under Name and tells the page through
    ''' DOM.AddObject; assigning Nothing unregisters it and calls DOM.RemoveObject.
    ''' </summary>
    Default Public WriteOnly Property JavascriptObject(Name As String) As Object
        Set
            ' Assignments made before the browser is initialized are dropped, not queued.
            If Not IsInitialized Then Return
            If Value Is Nothing Then
                Browser.JavascriptObjectRepository.UnRegister(Name)
                Browser.ExecuteScriptAsync($"DOM.RemoveObject('{Name}')")
                Return
            End If
            ' A name that is already bound keeps its first object, so the new value is ignored
            ' until Nothing is assigned.
            If Browser.JavascriptObjectRepository.IsBound(Name) Then Return
            Browser.JavascriptObjectRepository.Register(Name, Value, True)
            Browser.ExecuteScriptAsync($"DOM.AddObject('{Name}')")
        End Set
    End Property

    Public Sub LoadHTML(Html As String, Optional Url As String = "")
        ' A missing browser is created with Url as its start address, and the HTML is loaded right
        ' after.
        If Browser Is Nothing Then CreateAsBrowser(Url)

        ' With no Url, the HTML is loaded without a base address.
        If Url > "" Then Browser.LoadHtml(Html, Url) Else Browser.LoadHtml(Html)
    End Sub

    Friend Sub LogEvent(Text As String)
        Try
            Console.WriteLine($"{Now} {Me.Url.Host}: {Text}")
        Catch
        End Try
    End Sub

    Public Sub Navigate(Url As String)
        ' When no browser exists yet, Url becomes the start address of the new browser and LoadUrl
        ' is not called.
        If Browser Is Nothing Then CreateAsBrowser(Url) : Return
        Browser.LoadUrl(Url)
    End Sub

    Public Sub Navigate(Url As String, Headers() As String, Optional WithCredentials As Boolean = False)

        ' ResHandler is filled before Navigate(Url) runs, so its method, headers and credentials
        ' flag are in place for the new load.
        ResHandler = New ResourceHandler
        ResHandler.Method = "GET"
        ResHandler.Headers = Headers
        ResHandler.Creds = WithCredentials
        Navigate(Url)

    End Sub

    Public Sub Navigate(Url As String, Headers() As String, PostData As String, Optional WithCredentials As Boolean = False)

        ' The post text is sent as its UTF-8 bytes.
        Navigate(Url, Headers, Encoding.UTF8.GetBytes(PostData), WithCredentials)

    End Sub

    Public Sub Navigate(Url As String, Headers() As String, PostData() As Byte, WithCredentials As Boolean)

        ResHandler = New ResourceHandler
        ResHandler.Method = "POST"
        ResHandler.Bytes = PostData
        ResHandler.Headers = Headers
        ResHandler.Creds = WithCredentials
        Navigate(Url)

    End Sub

    Public Sub NavigateWait(Url As String, Optional TimeOut As Integer = 5000)

        Navigate(Url)
        FetchWait.TimeOut = TimeOut
        ' The wait ends when RaiseDocumentCompleteOnMain or a "Fetch" event calls Continue, or
        ' when TimeOut runs out; the result is not reported.
        FetchWait.Wait()

    End Sub

    Public Sub New()

        ' In the design environment, a centered label with an image and the file version fills the
        ' control; otherwise, if Licensing.IsUnlocked is False, a version notice is docked at the
        ' bottom.
        If Licensing.IsDevEnv Then
            Licensing.GetVersionInfo()
            Dim l As New Label() With {.Dock = DockStyle.Fill,
                    .Image = My.Resources.domview,
                    .ImageAlign = ContentAlignment.MiddleCenter,
                    .Font = New Font(Font.Name, 14),
                    .ForeColor = Color.DimGray}
            l.TextAlign = ContentAlignment.MiddleCenter
            l.Text = $"{vbLf}{vbLf}{vbLf}Version: {Licensing.Info.FileVersion}"
            SuspendLayout()
            Controls.Add(l)
            ResumeLayout()
        ElseIf Not Licensing.IsUnlocked Then
            Dim l As New Label() With {.Dock = DockStyle.Bottom,
                    .Font = New Font(Font.Name, 12),
                    .ForeColor = Color.OrangeRed}
            l.TextAlign = ContentAlignment.MiddleCenter
            l.BackColor = Color.Transparent
            l.Text = $"Unlicenced DOMView Version: {Licensing.Info.FileVersion}"
            SuspendLayout()
            Controls.Add(l)
            ResumeLayout()
        End If


    End Sub

    ''' <summary>
    ''' Builds a JavaScript object literal for the page-side fetch calls: POST, {"Accept:
    ''' text/html"} and "a=1" give {headers:{"Accept": " text/html"},body: "a=1",method: "POST"}.
    ''' </summary>
    Private Function Params(Method As String, Headers() As String, Post As String) As String

        Dim m As String = "{"
        ' A Nothing array and an empty array both skip the headers block.
        If Headers?.Count Then
            m &= "headers:{"
            For Each h In Headers
                ' Splits only at the first colon, so a value may contain colons and keeps its
                ' leading space; a header with no colon is used for both key and value.
                Dim p = h.Split({":"c}, 2)
                m &= $"{JsString(p.First)}: {JsString(p.Last)},"
            Next
            ' In the interpolated string "}}" is a single brace, so this trims the last comma,
            ' closes the headers object and adds a comma.
            m = $"{m.TrimEnd(",")}}},"
        End If

        ' Only a non-empty body is sent.
        If Post > "" Then m &= $"body: {JsString(Post)},"

        Return $"{m}method: {JsString(Method)}}}"

    End Function

    Friend Shared Function JsString(Value As String) As String

        ' Produces a quoted and escaped JavaScript string, so a"b gives "a\"b" and Nothing gives
        ' "".
        Return New JavaScriptSerializer().Serialize(If(Value, ""))

    End Function

    Public Sub Print()

        Browser.Print()

    End Sub

    Public Sub PrintToPDF(Path As String, Optional PrintBackground As Boolean = True)

        Dim Settings As New PdfPrintSettings With {.PrintBackground = PrintBackground}
        ' Waits through Utilities.Await with 5000 as its limit and does not report whether the PDF
        ' was written.
        Utilities.Await(Browser.PrintToPdfAsync(Path, Settings), 5000)

    End Sub

    Friend Sub RaiseAddressChangedOnMain(Address As String)
        ' Public so that handlers elsewhere in the program can raise AddressChanged on the
        ' control's thread.
        If Locals.IsAvailable(Me) Then BeginInvoke(Sub() RaiseEvent AddressChanged(Me, Address))
    End Sub

    Friend Sub RaiseBeforeNavigateOnCEF(Request As IRequest, ByRef Cancel As Boolean)
        ' Raised synchronously so that handlers can set Cancel; once this control is unavailable,
        ' every navigation is cancelled.
        If Locals.IsAvailable(Me) Then
            Dim e As New Structures.RequestArgs With {.Url = Request.Url, .Method = Request.Method, .ResourceType = Request.ResourceType, .RequestFlags = Request.Flags}
            RaiseEvent BeforeNavigate(Me, e, Cancel)
        Else
            Cancel = True
        End If
    End Sub

    Friend Sub RaiseBrowserCloseOnMain(Reason As CloseReason)
        ' Invoke runs the BrowserClosing handlers to completion before Dispose is queued with
        ' BeginInvoke.
        Invoke(Sub() RaiseEvent BrowserClosing(Reason))
        BeginInvoke(Sub() Dispose())
    End Sub

    Friend Sub RaiseDocumentCompleteOnMain(Args As Structures.WindowLoadingArgs)

        ' Releases FetchWait first, which ends a NavigateWait and also any pending Fetch wait.
        FetchWait.Continue()
        If Locals.IsAvailable(Me) Then
            BeginInvoke(Sub()
                            ' The window is read inside the delegate so that handlers receive the
                            ' frame tree as it stands when they run.
                            Args.Window = _window
                            RaiseEvent DocumentComplete(Me, Args)
                        End Sub)
        End If

    End Sub

    Friend Sub RaiseDocumentLoadingOnMain(FrameId As Long, Args As Structures.WindowLoadingArgs)

        If Locals.IsAvailable(Me) Then
            BeginInvoke(Sub()
                            Args.Window = _window
                            RaiseEvent DocumentLoading(Me, Args)
                        End Sub)
        End If

    End Sub

    Friend Sub RaiseDOMEventOnMain(EventName As String, ByRef Data As Object)

        If Locals.IsAvailable(Me) Then
            ' A lambda cannot capture a ByRef parameter, so the value travels through this local
            ' and is written back after the delegate.
            Dim Value As Object = Data
            ' Invoke is used rather than BeginInvoke because the "Message" case must set Value
            ' before it is copied back into Data.
            Invoke(Sub()

                       Console.WriteLine(EventName)
                       Select Case EventName
                           Case "ContentLoaded"
                               RaiseEvent DOMContentLoaded(Me)
                           Case "Updated"
                               RaiseEvent DocumentUpdated(Me)
                               ' Raises DocumentUpdated first, then calls ResetMonitor through the
                               ' page-side script.
                               ResetMonitor()
                           Case "ObjectAdded"
                               RaiseEvent JavascriptObjectChange(Me, True, Value)
                           Case "ObjectRemoved"
                               RaiseEvent JavascriptObjectChange(Me, False, Value)
                           Case "Message"
                               Dim m As New Structures.JavascriptMessageArgs() With {.Message = Value}
                               RaiseEvent JavascriptMessage(Me, m)
                               ' Whatever a handler put in Response becomes the reply sent back
                               ' through Data.
                               Value = m.Response
                           Case "Fetch"
                               FetchRes = Value
                               FetchWait.Continue()
                           Case Else
                               RaiseEvent DOMEvent(EventName)

                       End Select

                   End Sub)
            Data = Value
        End If

    End Sub

    Friend Sub RaiseFrameCompleteOnMain(FrameId As Long, ParentId As Long, Args As Structures.WindowLoadingArgs)

        If Locals.IsAvailable(Me) Then BeginInvoke(Sub()
                                                       ' Expects AddFrame to have recorded both the parent
                                                       ' and FrameId before this delegate runs.
                                                       Dim p = GetParentFrame(_window, ParentId)
                                                       Args.Window = p._frames(FrameId)
                                                       RaiseEvent FrameComplete(Me, Args)
                                                   End Sub)

    End Sub

    Friend Sub RaiseFrameLoadingOnMain(FrameId As Long, ParentId As Long, Args As Structures.WindowLoadingArgs)

        If Locals.IsAvailable(Me) Then BeginInvoke(Sub()
                                                       Dim p = GetParentFrame(_window, ParentId)
                                                       Args.Window = p._frames(FrameId)
                                                       RaiseEvent FrameLoading(Me, Args)
                                                   End Sub)

    End Sub

    Friend Sub RaiseResourceRequestedOnCEF(Request As IRequest, ByRef Cancel As Boolean)
        If Locals.IsAvailable(Me) Then
            ' Same rule as RaiseBeforeNavigateOnCEF: synchronous so that Cancel can be set, and
            ' cancelled when the control is unavailable.
            Dim e As New Structures.RequestArgs With {.Url = Request.Url, .Method = Request.Method, .ResourceType = Request.ResourceType, .RequestFlags = Request.Flags}
            RaiseEvent ResourceRequested(e, Cancel)
        Else
            Cancel = True
        End If

    End Sub

    Public Sub RegisterScheme(Name As String, Domain As String, Folder As String)

        ' Files under Folder are served for the Name scheme and Domain through the browser's
        ' request context.
        BrowserHost.RequestContext.RegisterSchemeHandlerFactory(Name, Domain, New CefSharp.SchemeHandler.FolderSchemeHandlerFactory(Folder, Name))

    End Sub

    Public Sub Reload(Optional IgnoreCache As Boolean = True)

        ' Bypasses the cache unless IgnoreCache is False.
        If Locals.IsAvailable(Browser) Then Browser.Reload(IgnoreCache)

    End Sub

    Public Sub ResetMonitor()

        If DOMHost.IsDOMConnected Then Browser.ExecuteScriptAsync("DOM.ResetMonitor()")

    End Sub

    Public Function SaveScreenshot(Path As String) As Boolean

        ' Saves the whole visible page as PNG and returns False if the response is Nothing or the
        ' write fails.
        Dim s = Utilities.Await(DevTools.Page.CaptureScreenshotAsync(CaptureScreenshotFormat.Png), 5000)

        Try
            File.WriteAllBytes(Path, s.Data)
            ' Success is judged by the file existing after the write.
            Return File.Exists(Path)
        Catch
            Return False
        End Try

    End Function

    Public Function SaveScreenshot(Path As String, Left As Integer, Top As Integer, Width As Integer, Height As Integer) As Boolean

        Dim s = ScreenshotData(Left, Top, Width, Height)

        Try
            File.WriteAllBytes(Path, s.Data)
            Return File.Exists(Path)
        Catch
            Return False
        End Try

    End Function

    Private Function ScreenshotData(Left As Integer, Top As Integer, Width As Integer, Height As Integer) As CaptureScreenshotResponse

        ' The viewport is measured in page coordinates at scale 1.
        Dim v As New Page.Viewport With {.X = Left, .Y = Top, .Width = Width, .Height = Height, .Scale = 1}

        Return Utilities.Await(DevTools.Page.CaptureScreenshotAsync(CaptureScreenshotFormat.Png, 100, v), 5000)

    End Function

    Private Function Settings() As BrowserSettings

        ' A VB function name can serve as its return variable; these settings are returned without
        ' an explicit Return.
        Settings = New BrowserSettings(False)
        Settings.Javascript = [State](ScriptEnabled)
        Settings.ImageLoading = [State](ImagesEnabled)

    End Function

    Public Sub ShowDevTools()

        If IsInitialized Then
            DeferDevTools = False
            ShowDevToolsOnMain()
        Else
            DeferDevTools = True
        End If

    End Sub

    Friend Sub ShowDevToolsOnMain()

        If Locals.IsAvailable(Me) Then BeginInvoke(Sub()
                                                       ' Creates and docks a new form when Locals.NeedsNew
                                                       ' reports that one is needed; otherwise it reuses
                                                       ' the existing form.
                                                       If Locals.NeedsNew(DevToolsFrm) Then
                                                           DevToolsFrm = New DevToolsFrm()
                                                           DevToolsFrm.Show()
                                                           Browser.ShowDevToolsDocked(DevToolsFrm)
                                                       Else
                                                           ' The restore is delayed by one DevToolsTimer tick
                                                           ' instead of setting WindowState here.
                                                           If DevToolsFrm.WindowState = FormWindowState.Minimized Then DevToolsTimer.Start()
                                                       End If
                                                       DevToolsFrm.Activate()
                                                   End Sub)
    End Sub

    Private Sub ShowErrorPage(e As FrameLoadEndEventArgs)

        ' A code with no enum name, such as 0, gives just "0 - ".
        Dim m As String = $"{e.HttpStatusCode} - {[Enum].GetName(GetType(HttpStatusCode), e.HttpStatusCode)}"
        ' The URL is HTML-encoded and then JSON-escaped, and the outer quotes are stripped so it
        ' can be placed inside the double-quoted script strings below.
        Dim q As String = JsString(WebUtility.HtmlEncode(e.Url))
        Dim u As String = q.Substring(1, q.Length - 2)
        ' Only 0 or 400 and above reach here, so this branch handles the no-response case and
        ' leaves out the reload button.
        If e.HttpStatusCode < 200 Then
            e.Frame.ExecuteJavaScriptAsync(
                $"document.head.innerHTML=""<title>{m}</title><style>*{{font-family:sans-serif}}</style>"";" &
                $"document.body.outerHTML=""<body><div style='padding:10pt 20pt'><h2>Cannot contact this site</h2><h4>{u}</h4><h3>HTTP Status: {m}</h3></div></body>""", "about:blank", 1)
        Else
            e.Frame.ExecuteJavaScriptAsync(
                $"document.head.innerHTML=""<title>{m}</title><style>*{{font-family:sans-serif}}</style>"";" &
                $"document.body.outerHTML=""<body><div style='padding:10pt 20pt'><h2>This page has a problem</h2><h4>{u}</h4><h3>HTTP Status: {m}</h3><h1><button onclick='location.reload()'>RELOAD</button></h1></div></body>""", "about:blank", 1)
        End If

    End Sub

    Public Sub StartMonitor()
        StartMonitor("body", 1000)
    End Sub

    Public Sub StartMonitor(Query As String)
        StartMonitor(Query, 1000)
    End Sub

    Public Sub StartMonitor(Query As String, TimeOut As Integer)

        ' The query goes into a JavaScript template literal after Locals.EscapeB; the defaults are
        ' "body" and 1000.
        If DOMHost.IsDOMConnected Then ExecuteAsync($"DOM.StartMonitor(`{Locals.EscapeB(Query)}`,{TimeOut})")

    End Sub

    Public Sub StartMonitor(TimeOut As Integer)
        StartMonitor("body", TimeOut)
    End Sub

    Private Function [State](Enabled As Boolean) As CefState
        Return If(Enabled, CefState.Enabled, CefState.Disabled)
    End Function

    Public Sub StopMonitor()

        If DOMHost.IsDOMConnected Then ExecuteAsync("DOM.StopMonitor()")

    End Sub

    Public Sub TerminateRenderProcess()

        ' ProcessId is treated as a Boolean in the And, so the process is killed only when the id
        ' is non-zero.
        If Locals.IsAvailable(Me) And DOMHost.ProcessId Then Process.GetProcessById(DOMHost.ProcessId).Kill()

    End Sub

    Public ReadOnly Property TextContent As String
        Get
            Try
                ' If Evaluate returns Nothing, ToString throws and the Catch returns "".
                Return Evaluate("document.body.textContent").ToString
            Catch
                Return ""
            End Try
        End Get
    End Property

    Public ReadOnly Property window As CSWindow
        Get
            Return _window
        End Get
    End Property

End Class
