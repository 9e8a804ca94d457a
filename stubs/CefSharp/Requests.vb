' Stand-in for CEF's request context (folder schemes, served by Fetch as http://name.domain.cefscheme),
' HTTP auth, popups, window.close and the right click, handed to the browser's handlers.
Imports System.Text.RegularExpressions

Namespace CefSharp.WinForms

    Partial Public Class ChromiumWebBrowser : Implements IRequestContext

        Private Shared ReadOnly Schemes As New Concurrent.ConcurrentDictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Private Shared Hooked As Boolean
        Friend PopupTargetId As String
        Private PopupOpen As Dictionary(Of String, Object), PopupTarget As String

        Private ReadOnly Property RequestContext As IRequestContext Implements IBrowserHost.RequestContext
            Get
                Return Me
            End Get
        End Property

        Private Function RegisterSchemeHandlerFactory(schemeName As String, domainName As String, factory As SchemeHandler.FolderSchemeHandlerFactory) As Boolean Implements IRequestContext.RegisterSchemeHandlerFactory
            Schemes($"{schemeName}://{domainName}") = factory.RootFolder
            Return True
        End Function

        ' Every scheme address in Url, its query included (a viewer's file=), in chromium's form or back.
        Friend Shared Function MapUrl(Url As String, ToChromium As Boolean) As String
            For Each k In Schemes.Keys
                ' Custom schemes are served under an http host ending in .cefscheme, so pages see
                ' that origin rather than the registered scheme as they would in CEF.
                Dim c = Regex.Replace(k, "^([^:]+)://(.+)$", "http://$1.$2.cefscheme")
                Url = If(ToChromium, Url?.Replace(k, c), Url?.Replace(c, k))
            Next
            Return Url
        End Function

        Private Function SchemeFile(Url As String, Id As String) As Boolean
            Dim m = Regex.Match(Url, "^([^:]+://[^/?#]+)/?([^?#]*)"), Dir As String = Nothing
            If Not m.Success OrElse Not Schemes.TryGetValue(m.Groups(1).Value, Dir) Then Return False
            Dim f = Path.GetFullPath(Path.Combine(Dir, Uri.UnescapeDataString(m.Groups(2).Value))), Ok = f.StartsWith(Path.GetFullPath(Dir)) AndAlso File.Exists(f)
            Dim t = " .html text/html .js text/javascript .mjs text/javascript .css text/css .json application/json .svg image/svg+xml .png image/png .pdf application/pdf".Split(" "c), i = Array.IndexOf(t, Path.GetExtension(f).ToLower)
            Send("Fetch.fulfillRequest", New With {.requestId = Id, .responseCode = If(Ok, 200, 404), .body = Convert.ToBase64String(If(Ok, File.ReadAllBytes(f), System.Text.Encoding.UTF8.GetBytes("Not found"))),
                 .responseHeaders = {New With {.name = "Content-Type", .value = If(i > 0, t(i + 1), "application/octet-stream")}}})
            Return True
        End Function

        Private Class AuthCallback : Implements IAuthCallback
            Friend Reply As Action(Of Object)
            Public Sub [Continue](username As String, password As String) Implements IAuthCallback.Continue
                Reply(New With {.response = "ProvideCredentials", username, password})
            End Sub
            Public Sub Cancel() Implements IAuthCallback.Cancel
                Reply(New With {.response = "CancelAuth"})
            End Sub
        End Class

        Private Class PopupFeatures : Implements IPopupFeatures
            Public Property X As Integer? Implements IPopupFeatures.X
            Public Property Y As Integer? Implements IPopupFeatures.Y
            Public Property Width As Integer? Implements IPopupFeatures.Width
            Public Property Height As Integer? Implements IPopupFeatures.Height
        End Class

        Private Sub Requests_CdpEvent(Method As String, P As Dictionary(Of String, Object)) Handles Me.CdpEvent
            If Not Hooked Then Hooked = True : AddHandler Cdp.Instance.BrowserEvent, AddressOf OnTarget
            Select Case Method
                Case "Fetch.authRequired"
                    Dim a = P("authChallenge"), u As New Uri(a("origin")), cb As New AuthCallback With {.Reply = Sub(r) Send("Fetch.continueWithAuth", New With {.requestId = P("requestId"), .authChallengeResponse = r})}
                    If RequestHandler Is Nothing OrElse Not RequestHandler.GetAuthCredentials(Me, Me, a("origin"), a("source") = "Proxy", u.Host, u.Port, a("realm"), a("scheme"), cb) Then cb.Cancel()
                Case "Page.frameNavigated"
                    P("frame")("url") = MapUrl(P("frame")("url"), False)
                Case "Page.navigatedWithinDocument"
                    P("url") = MapUrl(P("url"), False)
                Case "Fetch.requestPaused"
                    P("request")("url") = MapUrl(P("request")("url"), False)
                Case "Page.windowOpen"
                    ' Only popups with a user gesture reach OnBeforePopup, whereas CEF calls it
                    ' for every popup and passes the gesture as a flag.
                    If P("userGesture") Then PopupOpen = P : Popup()
            End Select
        End Sub

        Private Shared Sub OnTarget(Method As String, P As Dictionary(Of String, Object))
            Dim i = If(P.ContainsKey("targetInfo"), P("targetInfo"), P), Opener = Method = "Target.targetCreated" AndAlso i.ContainsKey("openerId") AndAlso i("type") = "page"
            If Not Opener And Method <> "Target.targetDestroyed" Then Return
            Dim b = Cdp.Instance.Sessions.Values.Select(Function(s) TryCast(s.Target, ChromiumWebBrowser)).FirstOrDefault(Function(x) x?.TargetId = i(If(Opener, "openerId", "targetId")))
            If b Is Nothing OrElse b.IsDisposed Then Return
            ' DoClose is told only after the page target is already gone, so its return value
            ' cannot keep the browser open as it can in CEF.
            If Opener Then b.PopupTarget = i("targetId") : b.Popup() Else b.LifeSpanHandler?.DoClose(b, b)
        End Sub

        ' After window.open and its target: the handler's new browser attaches to that waiting target.
        Private Sub Popup()
            If PopupOpen Is Nothing Or PopupTarget Is Nothing Then Return
            Dim o = PopupOpen, Id = PopupTarget, NewBrowser As IWebBrowser = Nothing, f As New PopupFeatures
            PopupOpen = Nothing : PopupTarget = Nothing
            For Each s As String In o("windowFeatures")
                Dim p = s.Split("="c), v = If(p.Length = 2 AndAlso IsNumeric(p(1)), CInt(p(1)), New Integer?)
                Select Case p(0).Trim.ToLower : Case "left" : f.X = v : Case "top" : f.Y = v : Case "width" : f.Width = v : Case "height" : f.Height = v : End Select
            Next
            Dim Kind = If(f.Width.HasValue Or f.Height.HasValue, WindowOpenDisposition.NewPopup, WindowOpenDisposition.NewForegroundTab)
            ' windowInfo and browserSettings are passed as Nothing, where CEF hands the handler
            ' objects it may change.
            If LifeSpanHandler IsNot Nothing AndAlso LifeSpanHandler.OnBeforePopup(Me, Me, GetMainFrame, o("url"), o("windowName"), Kind, o("userGesture"), f, Nothing, Nothing, False, NewBrowser) Then
                Cdp.Instance.Send("Target.closeTarget", New With {.targetId = Id})
            ElseIf TypeOf NewBrowser Is ChromiumWebBrowser Then
                CType(NewBrowser, ChromiumWebBrowser).PopupTargetId = Id
            Else
                Cdp.Instance.Send("Runtime.runIfWaitingForDebugger", , Cdp.Instance.SessionOf(Id))
            End If
        End Sub

        Private Sub RightClick(e As MouseEventArgs)
            If SessionId Is Nothing Then Return
            For Each t In {"mousePressed", "mouseReleased"}
                Send("Input.dispatchMouseEvent", New With {.type = t, .x = e.X, .y = e.Y, .button = "right", .clickCount = 1})
            Next
        End Sub

        ' The menu comes through the page (Binding.vb), not WinForms' WM_CONTEXTMENU.
        Protected Overrides Sub WndProc(ByRef m As Message)
            If m.Msg <> &H7B Then MyBase.WndProc(m)
        End Sub

    End Class

End Namespace
