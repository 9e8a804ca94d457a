' Stand-in for CefSharp.WinForms.ChromiumWebBrowser and the CEF objects behind it (browser, host,
' frames). Each control owns one page target of the shared headless chromium (Cdp.vb) and one flat
' DevTools session; it sizes the page to itself and shows the page as a picture.
Imports System.Text
Imports System.Threading

Namespace CefSharp

    ''' <summary>
    ''' UIThreadTaskFactory runs its tasks one at a time on thread-pool threads under an exclusive
    ''' scheduler. It does not use the event thread that Cdp.Post feeds, whereas CefSharp runs them
    ''' on CEF's own UI thread.
    ''' </summary>
    Public NotInheritable Class Cef
        ''' <summary>Its tasks run one at a time, in order, as on CEF's UI thread.</summary>
        Public Shared ReadOnly Property UIThreadTaskFactory As New TaskFactory(CancellationToken.None, TaskCreationOptions.HideScheduler, 0, New ConcurrentExclusiveSchedulerPair().ExclusiveScheduler)

    End Class

    Friend Class Frame : Implements IFrame
        Private Shared LastId As Long
        Friend ReadOnly Owner As WinForms.ChromiumWebBrowser, Id As String
        Friend ParentFrame As Frame, ContextId As Integer, Status As Integer?
        Friend ReadOnly Queued As New List(Of String)
        Friend _Url As String = ""

        Friend Sub New(Owner As WinForms.ChromiumWebBrowser, Id As String, Parent As Frame)
            Me.Owner = Owner : Me.Id = Id : ParentFrame = Parent
            Identifier = Interlocked.Increment(LastId)
        End Sub

        Public ReadOnly Property Identifier As Long Implements IFrame.Identifier
        Public ReadOnly Property IsMain As Boolean Implements IFrame.IsMain
            Get
                Return ParentFrame Is Nothing
            End Get
        End Property
        Public ReadOnly Property Url As String Implements IFrame.Url
            Get
                Return _Url
            End Get
        End Property
        Public ReadOnly Property Parent As IFrame Implements IFrame.Parent
            Get
                Return ParentFrame
            End Get
        End Property

        ''' <summary>Script sent before the frame's new document has a context waits for it.</summary>
        Public Sub ExecuteJavaScriptAsync(code As String, Optional scriptUrl As String = "about:blank", Optional startLine As Integer = 1) Implements IFrame.ExecuteJavaScriptAsync
            ' scriptUrl and startLine are ignored here, while CEF passes them on for error
            ' reports.
            If Not Owner.ScriptOn Then Return
            SyncLock Queued
                If ContextId = 0 Then Queued.Add(code) : Return
            End SyncLock
            Owner.Send("Runtime.evaluate", New With {.expression = code, .contextId = ContextId, .userGesture = True})
        End Sub

        Friend Sub SetContext(Id As Integer)
            Dim Scripts As String()
            SyncLock Queued
                ContextId = Id
                Scripts = Queued.ToArray : Queued.Clear()
            End SyncLock
            For Each s In Scripts
                ExecuteJavaScriptAsync(s)
            Next
        End Sub

        Public Function EvaluateScriptAsync(script As String) As Task(Of JavascriptResponse) Implements IFrame.EvaluateScriptAsync
            If ContextId = 0 Or Not Owner.ScriptOn Then Return Task.FromResult(New JavascriptResponse With {.Message = "No script context"})
            Return Owner.Send("Runtime.evaluate", New With {.expression = script, .contextId = ContextId, .returnByValue = True, .userGesture = True}).ContinueWith(
                Function(t)
                    If t.IsFaulted Then Return New JavascriptResponse With {.Message = t.Exception.InnerException.Message}
                    If t.Result.ContainsKey("exceptionDetails") Then
                        Dim d = t.Result("exceptionDetails")
                        Return New JavascriptResponse With {.Message = If(d.ContainsKey("exception"), d("exception")("description"), d("text"))}
                    End If
                    Dim r = t.Result("result")
                    Return New JavascriptResponse With {.Success = True, .Result = ToNet(If(r.ContainsKey("value"), r("value"), Nothing))}
                End Function)
        End Function

        Private Shared Function ToNet(v As Object) As Object
            If TypeOf v Is Decimal Then Return CDbl(v)
            If TypeOf v Is Object() Then Return CType(v, Object()).Select(AddressOf ToNet).ToList
            Return v
        End Function

    End Class

    Public Class JavascriptObjectRepository
        Friend ReadOnly Objects As New Concurrent.ConcurrentDictionary(Of String, Object)
        ''' <summary>
        ''' isAsync is ignored, so every object is bound as with True and its methods return
        ''' promises in the page. Registering a name a second time silently replaces the object,
        ''' where CefSharp throws.
        ''' </summary>
        Public Sub Register(name As String, objectToBind As Object, isAsync As Boolean)
            Objects(name) = objectToBind
        End Sub
        Public Function UnRegister(name As String) As Boolean
            Return Objects.TryRemove(name, Nothing)
        End Function
        Public Function IsBound(name As String) As Boolean
            Return Objects.ContainsKey(name)
        End Function
    End Class

    Friend Class Request : Implements IRequest
        Friend Sub New(P As Dictionary(Of String, Object), Type As ResourceType)
            Dim r = P("request")
            Url = r("url") : Method = r("method") : ResourceType = Type
            For Each h In CType(r("headers"), Dictionary(Of String, Object))
                Headers.Add(h.Key, h.Value)
            Next
            Original = Shape
        End Sub
        Private ReadOnly Original As String
        Private ReadOnly Property Shape As String
            Get
                Return Method & String.Join("", Headers.AllKeys.Select(Function(k) k & Headers(k)))
            End Get
        End Property
        ' The changes a handler made, as Fetch.continueRequest takes them.
        Friend Function Changes(Id As String) As Dictionary(Of String, Object)
            Dim c As New Dictionary(Of String, Object) From {{"requestId", Id}}
            ' Shape leaves out Url, so a handler that changes a request's Url does not redirect it
            ' here, unlike CEF, where a new Url in OnBeforeResourceLoad redirects the request.
            If Shape <> Original Then c("method") = Method : c("headers") = Headers.AllKeys.Select(Function(k) New With {.name = k, .value = Headers(k)}).ToArray
            If PostData IsNot Nothing Then c("postData") = Convert.ToBase64String(PostData)
            Return c
        End Function
        Public Property Url As String Implements IRequest.Url
        Public Property Method As String Implements IRequest.Method
        Public ReadOnly Property ResourceType As ResourceType Implements IRequest.ResourceType
        ''' <summary>
        ''' Flags is never set, so it always reads the enum's default, not the request's real flags.
        ''' </summary>
        Public ReadOnly Property Flags As UrlRequestFlags Implements IRequest.Flags
        Public Property Headers As New Specialized.NameValueCollection Implements IRequest.Headers
        Public Property PostData As Byte() Implements IRequest.PostData
    End Class

End Namespace

Namespace CefSharp.WinForms

    Partial Public Class ChromiumWebBrowser : Inherits Control : Implements IWebBrowser, IBrowser, IBrowserHost

        Public Event AddressChanged As EventHandler(Of AddressChangedEventArgs)
        Public Event ConsoleMessage As EventHandler(Of ConsoleMessageEventArgs)
        Public Event LoadingStateChanged As EventHandler(Of LoadingStateChangedEventArgs)
        Public Event FrameLoadStart As EventHandler(Of FrameLoadStartEventArgs)
        Public Event FrameLoadEnd As EventHandler(Of FrameLoadEndEventArgs)
        Public Event IsBrowserInitializedChanged As EventHandler

        Public Property RequestHandler As IRequestHandler
        Public Property LifeSpanHandler As ILifeSpanHandler
        Public Property MenuHandler As IContextMenuHandler
        Public Property KeyboardHandler As IKeyboardHandler
        Public Property DownloadHandler As IDownloadHandler
        Public Property DialogHandler As IDialogHandler
        Public Property JsDialogHandler As IJsDialogHandler
        Public Property DisplayHandler As IDisplayHandler
        Public Property FindHandler As IFindHandler
        Public Property BrowserSettings As New BrowserSettings
        Public ReadOnly Property JavascriptObjectRepository As New JavascriptObjectRepository
        Public ReadOnly Property IsBrowserInitialized As Boolean
        Public ReadOnly Property Address As String = "" Implements IWebBrowser.Address
        Public ReadOnly Property IsLoading As Boolean Implements IBrowser.IsLoading
        Public ReadOnly Property CanGoBack As Boolean
        Public ReadOnly Property CanGoForward As Boolean

        Friend TargetId, SessionId As String
        Friend ReadOnly Property ScriptOn As Boolean
            Get
                Return BrowserSettings.Javascript <> CefState.Disabled
            End Get
        End Property
        Private StartUrl As String
        Private ReadOnly Frames As New Concurrent.ConcurrentDictionary(Of String, Frame)
        Private ReadOnly HtmlFor As New Concurrent.ConcurrentDictionary(Of String, String)
        Private ReadOnly OnLoadScripts As New List(Of KeyValuePair(Of String, Boolean))
        Friend Title As String, PaintPending As Integer, CaptureLock As New Object

        Public Sub New()
            Me.New("")
        End Sub

        Public Sub New(Address As String)
            StartUrl = Address
            BackColor = Color.White
            BackgroundImageLayout = ImageLayout.None
            SetStyle(ControlStyles.Selectable, True)
        End Sub

        ''' <summary>A popup's page is attached when the opener's window.open is handled.</summary>
        Public Sub SetAsPopup()
        End Sub

        Friend Function Send(Method As String, Optional Params As Object = Nothing) As Task(Of Dictionary(Of String, Object))
            Return Cdp.Instance.Send(Method, Params, SessionId)
        End Function

        Private Function Call_(Method As String, Optional Params As Object = Nothing) As Dictionary(Of String, Object)
            Return Cdp.Instance.Call_(Method, Params, SessionId)
        End Function

        Protected Overrides Sub OnHandleCreated(e As EventArgs)
            MyBase.OnHandleCreated(e)
            If TargetId Is Nothing Then TargetId = "" : Task.Run(Sub() Cdp.Instance.Post(AddressOf CreateBrowser))
        End Sub

        Private Sub CreateBrowser()
            Dim c = Cdp.Instance
            TargetId = If(PopupTargetId, c.Call_("Target.createTarget", New With {.url = "about:blank"})("targetId"))
            SessionId = c.SessionOf(TargetId)
            c.Sessions(SessionId) = AddressOf OnEvent
            Frames(TargetId) = New Frame(Me, TargetId, Nothing)
            For Each m In {"Page.enable", "Runtime.enable", "Network.enable"}
                Call_(m)
            Next
            Call_("Runtime.addBinding", New With {.name = Binding.Name})
            Call_("Page.addScriptToEvaluateOnNewDocument", New With {.source = Binding.PageScript})
            Call_("Fetch.enable", New With {.patterns = {New With {.urlPattern = "*"}}, .handleAuthRequests = True})
            If Not ScriptOn Then Call_("Emulation.setScriptExecutionDisabled", New With {.value = True})
            SizePage()
            _IsBrowserInitialized = True
            RaiseEvent IsBrowserInitializedChanged(Me, EventArgs.Empty)
            Call_("Runtime.runIfWaitingForDebugger")
            If StartUrl > "" Then LoadUrl(StartUrl)
        End Sub

        Private Sub SizePage()
            If SessionId IsNot Nothing Then Send("Emulation.setDeviceMetricsOverride", New With {.width = Math.Max(Width, 1), .height = Math.Max(Height, 1), .deviceScaleFactor = 1, .mobile = False})
            RequestPaint()
        End Sub

        ' The page has focus while the control has, as in CEF: headless chromium's own never changes.
        Protected Overrides Sub OnGotFocus(e As EventArgs)
            MyBase.OnGotFocus(e)
            PageFocus(True)
        End Sub

        Protected Overrides Sub OnLostFocus(e As EventArgs)
            MyBase.OnLostFocus(e)
            PageFocus(False)
        End Sub

        Private Sub PageFocus(Value As Boolean)
            If SessionId Is Nothing Then Return
            Send("Emulation.setFocusEmulationEnabled", New With {.enabled = Value})
            Send("Runtime.evaluate", New With {.expression = $"dispatchEvent(new FocusEvent('{If(Value, "focus", "blur")}'))"})
        End Sub

        Protected Overrides Sub OnSizeChanged(e As EventArgs)
            MyBase.OnSizeChanged(e)
            SizePage()
        End Sub

        ''' <summary>Shows the page as a picture a moment after it changed.</summary>
        Friend Sub RequestPaint()
            If SessionId Is Nothing OrElse Interlocked.Exchange(PaintPending, 1) = 1 Then Return
            Task.Delay(250).ContinueWith(
                Sub()
                    PaintPending = 0
                    Dim r = CapturePage(New With {.format = "png"})
                    If r Is Nothing OrElse IsDisposed Then Return
                    Dim Img = Image.FromStream(New MemoryStream(Convert.FromBase64String(r("data"))))
                    Try
                        BeginInvoke(Sub() BackgroundImage = Img)
                    Catch
                    End Try
                End Sub)
        End Sub

        ' One capture at a time, no zoom set during one (it puts back its metrics); given up after 3 s.
        Friend Function CapturePage(P As Object) As Dictionary(Of String, Object)
            SyncLock CaptureLock
                Return Cdp.Instance.Call_("Page.captureScreenshot", P, SessionId, 3000)
            End SyncLock
        End Function

        Public Sub LoadUrl(url As String)
            If SessionId Is Nothing Then StartUrl = url : Return
            If Path.IsPathRooted(url) AndAlso File.Exists(url) Then url = New Uri(url).AbsoluteUri
            Send("Page.navigate", New With {.url = MapUrl(url, True)})
        End Sub

        Public Sub LoadHtml(html As String)
            LoadUrl("data:text/html;base64," & Convert.ToBase64String(Encoding.UTF8.GetBytes(html)))
        End Sub

        ''' <summary>The html is served at url when the page asks for it.</summary>
        Public Sub LoadHtml(html As String, url As String)
            HtmlFor(url) = html
            LoadUrl(url)
        End Sub

        Public Function GetMainFrame() As IFrame
            If TargetId > "" Then Return Frames(TargetId)
            Return Nothing
        End Function

        Private Function FrameById(identifier As Long) As IFrame Implements IBrowser.GetFrame
            Return Frames.Values.FirstOrDefault(Function(f) f.Identifier = identifier)
        End Function

        Public Function GetBrowser() As IBrowser
            Return Me
        End Function

        Public Function GetBrowserHost() As IBrowserHost
            Return Me
        End Function

        Public ReadOnly Property CanExecuteJavascriptInMainFrame As Boolean
            Get
                Return IsBrowserInitialized AndAlso Frames(TargetId).ContextId <> 0
            End Get
        End Property

        Private Function MainFrame() As IFrame
            If Not IsBrowserInitialized Then Throw New Exception("IBrowser instance is null. Browser has likely not finished initializing.")
            Return Frames(TargetId)
        End Function

        Private Shared Function Script(Method As String, Args As Object()) As String
            Return $"{Method}({String.Join(",", Args.Select(Function(a) Cdp.Json.Serialize(a)))})"
        End Function

        Public Function EvaluateScriptAsync(Code As String) As Task(Of JavascriptResponse)
            Return MainFrame.EvaluateScriptAsync(Code)
        End Function

        Public Function EvaluateScriptAsync(Method As String, ParamArray Args() As Object) As Task(Of JavascriptResponse)
            Return MainFrame.EvaluateScriptAsync(Script(Method, Args))
        End Function

        Public Sub ExecuteScriptAsync(Code As String)
            MainFrame.ExecuteJavaScriptAsync(Code)
            RequestPaint()
        End Sub

        Public Sub ExecuteScriptAsync(Method As String, ParamArray Args() As Object)
            ExecuteScriptAsync(Script(Method, Args))
        End Sub

        ''' <summary>Runs now when the page has loaded, else at the end of the next load; with oneTime
        ''' False also at the end of every later load.</summary>
        Public Sub ExecuteScriptAsyncWhenPageLoaded(Code As String, Optional oneTime As Boolean = True)
            Dim Now = CanExecuteJavascriptInMainFrame AndAlso Not IsLoading
            If Now Then ExecuteScriptAsync(Code)
            If Not (Now And oneTime) Then SyncLock OnLoadScripts : OnLoadScripts.Add(New KeyValuePair(Of String, Boolean)(Code, oneTime)) : End SyncLock
        End Sub

        Public Function GetSourceAsync() As Task(Of String)
            ' With script off or before the main frame has a context, the response has no Result,
            ' so this gives Nothing. CefSharp's source visitor needs no script.
            Return MainFrame.EvaluateScriptAsync("document.documentElement.outerHTML").ContinueWith(Function(t) CStr(t.Result.Result))
        End Function

        Public Sub Reload(Optional ignoreCache As Boolean = False)
            Send("Page.reload", New With {ignoreCache})
        End Sub

        Public Sub [Stop]()
            Send("Page.stopLoading")
        End Sub

        Public Function GetDevToolsClient() As DevTools.DevToolsClient
            Return New DevTools.DevToolsClient(Me)
        End Function

        Private Function GetNavigationEntriesAsync() As Task(Of List(Of NavigationEntry)) Implements IBrowserHost.GetNavigationEntriesAsync
            Return Send("Page.getNavigationHistory").ContinueWith(
                Function(t)
                    Dim Entries As New List(Of NavigationEntry), i = 0
                    For Each n In t.Result("entries")
                        ' Each entry carries only IsCurrent; its Url, Title and other fields keep
                        ' their defaults, unlike CefSharp's entries.
                        Entries.Add(New NavigationEntry With {.IsCurrent = i = t.Result("currentIndex")})
                        i += 1
                    Next
                    Return Entries
                End Function)
        End Function

        Private Function GetVisibleNavigationEntry() As NavigationEntry Implements IBrowserHost.GetVisibleNavigationEntry
            ' Only IsCurrent and SslStatus are filled in; the entry's address, title and other
            ' fields stay at their defaults.
            Return New NavigationEntry With {.IsCurrent = True,
                .SslStatus = PageSsl}
        End Function

        Private Function GetFrame(Id As String, Optional ParentId As String = Nothing) As Frame
            Dim Parent As Frame = Nothing
            If ParentId IsNot Nothing Then Frames.TryGetValue(ParentId, Parent)
            Return Frames.GetOrAdd(Id, Function(k) New Frame(Me, k, Parent))
        End Function

        Private Sub SetLoading(Value As Boolean)
            If Not Value Then
                Dim h = Call_("Page.getNavigationHistory")
                ' The about:blank the page was made with leaves the history.
                If h?("currentIndex") = 1 AndAlso h("entries")(0)("url") = "about:blank" Then Call_("Page.resetNavigationHistory") : h = Call_("Page.getNavigationHistory")
                If h IsNot Nothing Then
                    _CanGoBack = h("currentIndex") > 0
                    _CanGoForward = h("currentIndex") < CType(h("entries"), Object()).Length - 1
                End If
            End If
            _IsLoading = Value
            ' Progress is reported only as 0.1 when a load starts, 0.5 at DOMContentLoaded and 1
            ' at the end, not in CEF's finer steps.
            DisplayHandler?.OnLoadingProgressChange(Me, Me, If(Value, 0.1, 1))
            RaiseEvent LoadingStateChanged(Me, New LoadingStateChangedEventArgs(Value))
        End Sub

        Private Sub SetAddress(Url As String)
            If Url = Address Then Return
            _Address = Url
            DisplayHandler?.OnAddressChanged(Me, New AddressChangedEventArgs(Me, Url))
            RaiseEvent AddressChanged(Me, New AddressChangedEventArgs(Me, Url))
        End Sub

        Friend Sub SetTitle(Value As String)
            If Value = "" Then Value = Address
            If Value = Title Then Return
            Title = Value
            DisplayHandler?.OnTitleChanged(Me, New TitleChangedEventArgs(Me, Value))
        End Sub

        ' Reads the title of a page whose own script may be off.
        Private Sub ReadTitle()
            Send("Runtime.evaluate", New With {.expression = "document.title"}).ContinueWith(
                Sub(t)
                    If Not t.IsFaulted Then Cdp.Instance.Post(Sub() SetTitle(t.Result("result")("value")))
                End Sub)
        End Sub

        ' Every event of this page's session, for the parts in other files.
        Friend Event CdpEvent(Method As String, P As Dictionary(Of String, Object))

        Private Sub OnEvent(Method As String, P As Dictionary(Of String, Object))
            Dim f As Frame = Nothing
            RaiseEvent CdpEvent(Method, P)
            Select Case Method
                Case "Page.frameAttached"
                    GetFrame(P("frameId"), P("parentFrameId"))
                Case "Page.frameDetached"
                    Frames.TryRemove(P("frameId"), f)
                Case "Page.frameNavigated"
                    Dim d = P("frame")
                    f = GetFrame(d("id"), If(d.ContainsKey("parentId"), d("parentId"), Nothing))
                    f._Url = MapUrl(If(d.ContainsKey("unreachableUrl"), d("unreachableUrl"), d("url")), False)
                    f.Status = If(d.ContainsKey("unreachableUrl"), 0, If(f.Status, 200))
                    If Not f.IsMain Then f.SetContext(0) ' a main frame's were cleared, or its window kept
                    If f.IsMain Then
                        SetAddress(f.Url)
                        If Not IsLoading Then SetLoading(True)
                    End If
                    RaiseEvent FrameLoadStart(Me, New FrameLoadStartEventArgs(f))
                Case "Page.navigatedWithinDocument"
                    If P("frameId") = TargetId Then SetAddress(P("url"))
                Case "Page.domContentEventFired"
                    DisplayHandler?.OnLoadingProgressChange(Me, Me, 0.5)
                Case "Page.frameStoppedLoading"
                    If Frames.TryGetValue(P("frameId"), f) AndAlso f.Status.HasValue Then
                        Dim Status = f.Status.Value : f.Status = Nothing
                        RaiseEvent FrameLoadEnd(Me, New FrameLoadEndEventArgs(f, Status))
                        If f.IsMain Then
                            ReadTitle()
                            If IsLoading Then SetLoading(False)
                            RunOnLoadScripts()
                            RequestPaint()
                            ' Again once the page's own script has drawn.
                            Task.Delay(1500).ContinueWith(Sub() RequestPaint())
                        End If
                    End If
                Case "Runtime.executionContextCreated"
                    Dim c = P("context"), Aux = c("auxData")
                    If Aux("isDefault") AndAlso Frames.TryGetValue(Aux("frameId"), f) Then f.SetContext(c("id"))
                Case "Runtime.executionContextDestroyed"
                    For Each f In Frames.Values.Where(Function(x) x.ContextId = P("executionContextId"))
                        f.SetContext(0)
                    Next
                Case "Runtime.executionContextsCleared", "Inspector.targetCrashed"
                    For Each f In Frames.Values
                        f.SetContext(0)
                    Next
                Case "Runtime.consoleAPICalled"
                    OnConsole(P)
                Case "Network.responseReceived"
                    If P("type") = "Document" AndAlso Frames.TryGetValue(P("frameId"), f) Then
                        f.Status = P("response")("status")
                    End If
                Case "Fetch.requestPaused"
                    OnRequest(P)
                Case "Runtime.bindingCalled"
                    If P("name") = Binding.Name Then Binding.OnCalled(Me, P)
            End Select
        End Sub

        Private Sub RunOnLoadScripts()
            Dim Scripts As KeyValuePair(Of String, Boolean)()
            SyncLock OnLoadScripts
                Scripts = OnLoadScripts.ToArray
                OnLoadScripts.RemoveAll(Function(s) s.Value)
            End SyncLock
            For Each s In Scripts
                ExecuteScriptAsync(s.Key)
            Next
        End Sub

        Private Sub OnConsole(P As Dictionary(Of String, Object))
            Dim Text = String.Join(" ", CType(P("args"), Object()).Select(Function(a) If(a.ContainsKey("value"), a("value"), If(a.ContainsKey("description"), a("description"), a("type")))))
            Dim e As New ConsoleMessageEventArgs(Text)
            If DisplayHandler IsNot Nothing AndAlso DisplayHandler.OnConsoleMessage(Me, e) Then Return
            RaiseEvent ConsoleMessage(Me, e)
        End Sub

        Private Shared Function ToResourceType(Type As String, Main As Boolean) As ResourceType
            Dim i = Array.IndexOf("Document Stylesheet Script Image Font Media XHR Fetch Ping".Split, Type)
            Return If(i < 0, ResourceType.SubResource, {If(Main, ResourceType.MainFrame, ResourceType.SubFrame), ResourceType.Stylesheet, ResourceType.Script,
                ResourceType.Image, ResourceType.FontResource, ResourceType.Media, ResourceType.Xhr, ResourceType.Xhr, ResourceType.Ping}(i))
        End Function

        ''' <summary>Every request passes the request handler; a blocked one fails, a LoadHtml address is
        ''' answered with its html.</summary>
        Private Sub OnRequest(P As Dictionary(Of String, Object))
            Dim f = GetFrame(If(P.ContainsKey("frameId"), P("frameId"), TargetId))
            Dim Type = ToResourceType(P("resourceType"), f.IsMain)
            Dim r As New Request(P, Type), Cancel As Boolean, Html As String = Nothing
            If RequestHandler IsNot Nothing Then
                ' userGesture is always passed as False here, whatever started the navigation.
                If P("resourceType") = "Document" Then Cancel = RequestHandler.OnBeforeBrowse(Me, Me, f, r, False, P.ContainsKey("redirectedRequestId"))
                Dim h = If(Cancel, Nothing, RequestHandler.GetResourceRequestHandler(Me, Me, f, r, P("resourceType") = "Document", False, "", False))
                ' The callback is Nothing, so only Cancel stops the request. A handler returning
                ' ContinueAsync does not wait for its callback here, and the request goes on at
                ' once.
                If h IsNot Nothing Then Cancel = h.OnBeforeResourceLoad(Me, Me, f, r, Nothing) = CefReturnValue.Cancel
            End If
            If Type = ResourceType.Image And BrowserSettings.ImageLoading = CefState.Disabled Then Cancel = True
            Dim Id = P("requestId")
            If Cancel Then
                Send("Fetch.failRequest", New With {.requestId = Id, .errorReason = "Aborted"})
                Return
            ElseIf SchemeFile(r.Url, Id) Then
            ElseIf HtmlFor.TryRemove(r.Url, Html) Then
                Send("Fetch.fulfillRequest", New With {.requestId = Id, .responseCode = 200, .body = Convert.ToBase64String(Encoding.UTF8.GetBytes(Html)),
                     .responseHeaders = {New With {.name = "Content-Type", .value = "text/html; charset=utf-8"}}})
            Else
                Send("Fetch.continueRequest", r.Changes(Id))
            End If
            If Type = ResourceType.MainFrame And Not IsLoading Then SetLoading(True)
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If SessionId IsNot Nothing Then
                Cdp.Instance.Send("Target.closeTarget", New With {.targetId = TargetId})
                Cdp.Instance.Sessions.TryRemove(SessionId, Nothing)
            End If
            MyBase.Dispose(disposing)
        End Sub

    End Class

End Namespace

Namespace CefSharp.DevTools

    ''' <summary>
    ''' Only the Page and SystemInfo domains exist, and Page can only take screenshots, while
    ''' CefSharp's client exposes the DevTools domains as typed clients.
    ''' </summary>
    Public Class DevToolsClient
        Public ReadOnly Property Page As Page.PageClient
        Public ReadOnly Property SystemInfo As New SystemInfo.SystemInfoClient
        Friend Sub New(Browser As WinForms.ChromiumWebBrowser)
            _Page = New Page.PageClient(Browser)
            SystemInfo.CaptureLock = Browser.CaptureLock
        End Sub
    End Class

End Namespace

Namespace CefSharp.DevTools.Page

    ''' <summary>
    ''' Only Png is offered, while CefSharp's enum also has Jpeg and Webp.
    ''' </summary>
    Public Enum CaptureScreenshotFormat
        Png
    End Enum

    Public Class Viewport
        Public Property X As Double
        Public Property Y As Double
        Public Property Width As Double
        Public Property Height As Double
        Public Property Scale As Double
    End Class

    Public Class CaptureScreenshotResponse
        Public ReadOnly Property Data As Byte()
        Friend Sub New(Data As Byte())
            _Data = Data
        End Sub
    End Class

    Public Class PageClient
        Private ReadOnly Browser As WinForms.ChromiumWebBrowser
        Friend Sub New(Browser As WinForms.ChromiumWebBrowser)
            Me.Browser = Browser
        End Sub

        Public Function CaptureScreenshotAsync(Optional format As CaptureScreenshotFormat? = Nothing, Optional quality As Integer? = Nothing, Optional clip As Viewport = Nothing) As Task(Of CaptureScreenshotResponse)
            ' format and quality are ignored: every capture is a PNG.
            Dim P As New Dictionary(Of String, Object) From {{"format", "png"}}
            If clip IsNot Nothing Then P("clip") = New With {.x = clip.X, .y = clip.Y, .width = clip.Width, .height = clip.Height, .scale = clip.Scale}
            Return Task.Run(Function() New CaptureScreenshotResponse(Convert.FromBase64String(Browser.CapturePage(P)("data"))))
        End Function
    End Class

End Namespace

Namespace CefSharp.SchemeHandler

    Public Class FolderSchemeHandlerFactory
        Public ReadOnly Property RootFolder As String
        ''' <summary>
        ''' schemeName is not kept, unlike CefSharp's factory, which stores it along with the
        ''' folder.
        ''' </summary>
        Public Sub New(rootFolder As String, schemeName As String)
            _RootFolder = rootFolder
        End Sub
    End Class

End Namespace
