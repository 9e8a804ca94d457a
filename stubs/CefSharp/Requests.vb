' Stand-in for CEF's request context and browser life span in the WinForms control: HTTP auth
' (Fetch.authRequired) to the RequestHandler, folder schemes (served through Fetch under an http
' host only this file answers), window.open / window.close to the LifeSpanHandler, the right click
' to the page and the MenuHandler.
Imports System.IO
Imports System.Text.RegularExpressions

Namespace CefSharp.WinForms

    Partial Public Class ChromiumWebBrowser : Implements IRequestContext

        ' "name://domain" -> folder; chromium loads it as http://name.domain.cefscheme.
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

        ''' <summary>Between a scheme address and the http address chromium loads for it.</summary>
        Friend Shared Function MapUrl(Url As String, ToChromium As Boolean) As String
            Dim m = Regex.Match(If(Url, ""), If(ToChromium, "^(\w[\w+.-]*)://([^/?#]+)(.*)$", "^http://(.+)\.([^./]+)\.cefscheme(.*)$"), RegexOptions.IgnoreCase)
            If Not m.Success OrElse Not Schemes.ContainsKey($"{m.Groups(1)}://{m.Groups(2)}") Then Return Url
            Return If(ToChromium, $"http://{m.Groups(1)}.{m.Groups(2)}.cefscheme", $"{m.Groups(1)}://{m.Groups(2)}") & m.Groups(3).Value
        End Function

        ''' <summary>Answers a scheme request from its folder; False for any other address.</summary>
        Private Function SchemeFile(Url As String, Id As String) As Boolean
            Dim m = Regex.Match(Url, "^([^:]+://[^/?#]+)/?([^?#]*)"), Folder As String = Nothing
            If Not m.Success OrElse Not Schemes.TryGetValue(m.Groups(1).Value, Folder) Then Return False
            Dim f = Path.GetFullPath(Path.Combine(Folder, Uri.UnescapeDataString(m.Groups(2).Value)))
            Dim Ok = f.StartsWith(Path.GetFullPath(Folder)) AndAlso File.Exists(f)
            Dim Ext = Path.GetExtension(f).TrimStart("."c).ToLower, Types = "html text/html htm text/html js text/javascript mjs text/javascript css text/css json application/json svg image/svg+xml png image/png gif image/gif jpg image/jpeg pdf application/pdf wasm application/wasm".Split(" "c)
            Dim i = Array.IndexOf(Types, Ext)
            Send("Fetch.fulfillRequest", New With {.requestId = Id, .responseCode = If(Ok, 200, 404), .body = If(Ok, Convert.ToBase64String(File.ReadAllBytes(f)), ""),
                 .responseHeaders = {New With {.name = "Content-Type", .value = If(i >= 0 And i Mod 2 = 0, Types(i + 1), "application/octet-stream")}}})
            Return True
        End Function

        Private Class AuthCallback : Implements IAuthCallback
            Friend Owner As ChromiumWebBrowser, Id As String
            Public Sub [Continue](username As String, password As String) Implements IAuthCallback.Continue
                Owner.Send("Fetch.continueWithAuth", New With {.requestId = Id, .authChallengeResponse = New With {.response = "ProvideCredentials", username, password}})
            End Sub
            Public Sub Cancel() Implements IAuthCallback.Cancel
                Owner.Send("Fetch.continueWithAuth", New With {.requestId = Id, .authChallengeResponse = New With {.response = "CancelAuth"}})
            End Sub
        End Class

        Private Class PopupFeatures : Implements IPopupFeatures
            Public ReadOnly Property X As Integer? Implements IPopupFeatures.X
            Public ReadOnly Property Y As Integer? Implements IPopupFeatures.Y
            Public ReadOnly Property Width As Integer? Implements IPopupFeatures.Width
            Public ReadOnly Property Height As Integer? Implements IPopupFeatures.Height
            Sub New(List As Object())
                Dim F As New Dictionary(Of String, Integer), v As Integer
                For Each s As String In List
                    Dim p = s.Split("="c)
                    If p.Length = 2 AndAlso Integer.TryParse(p(1), v) Then F(p(0).Trim.ToLower) = v
                Next
                Dim G = Function(k As String) If(F.ContainsKey(k), F(k), New Integer?)
                _X = G("left") : _Y = G("top") : _Width = G("width") : _Height = G("height")
            End Sub
        End Class

        Private Sub Requests_CdpEvent(Method As String, P As Dictionary(Of String, Object)) Handles Me.CdpEvent
            If Not Hooked Then Hooked = True : AddHandler Cdp.Instance.BrowserEvent, AddressOf OnBrowserEvent
            Select Case Method
                Case "Fetch.authRequired"
                    Dim a = P("authChallenge"), u As New Uri(a("origin")), cb As New AuthCallback With {.Owner = Me, .Id = P("requestId")}
                    If RequestHandler Is Nothing OrElse Not RequestHandler.GetAuthCredentials(Me, Me, a("origin"), a.ContainsKey("source") AndAlso a("source") = "Proxy", u.Host, u.Port, If(a.ContainsKey("realm"), a("realm"), ""), a("scheme"), cb) Then cb.Cancel()
                Case "Page.frameNavigated"
                    P("frame")("url") = MapUrl(P("frame")("url"), False)
                Case "Page.navigatedWithinDocument"
                    P("url") = MapUrl(P("url"), False)
                Case "Fetch.requestPaused"
                    P("request")("url") = MapUrl(P("request")("url"), False)
                Case "Page.windowOpen"
                    PopupOpen = P : Popup()
            End Select
        End Sub

        Private Shared Sub OnBrowserEvent(Method As String, P As Dictionary(Of String, Object))
            If Not Method.StartsWith("Target.target") Then Return
            Dim Info = If(P.ContainsKey("targetInfo"), P("targetInfo"), P), Id = If(Info.ContainsKey("openerId"), Info("openerId"), Info("targetId"))
            Dim b = Cdp.Instance.Sessions.Values.Select(Function(s) TryCast(s.Target, ChromiumWebBrowser)).FirstOrDefault(Function(x) x?.TargetId = Id)
            If b Is Nothing OrElse b.IsDisposed Then Return
            If Method = "Target.targetCreated" And Info.ContainsKey("openerId") AndAlso Info("type") = "page" Then b.PopupTarget = Info("targetId") : b.Popup()
            If Method = "Target.targetDestroyed" Then b.LifeSpanHandler?.DoClose(b, b)
        End Sub

        ''' <summary>Once window.open and its new target are both seen: the LifeSpanHandler's browser
        ''' attaches to that target; a cancelled popup is closed.</summary>
        Private Sub Popup()
            If PopupOpen Is Nothing Or PopupTarget Is Nothing Then Return
            Dim o = PopupOpen, Id = PopupTarget, NewBrowser As IWebBrowser = Nothing
            PopupOpen = Nothing : PopupTarget = Nothing
            Dim f As New PopupFeatures(o("windowFeatures"))
            Dim Kind = If(f.Width.HasValue Or f.Height.HasValue, WindowOpenDisposition.NewPopup, WindowOpenDisposition.NewForegroundTab)
            If LifeSpanHandler IsNot Nothing AndAlso LifeSpanHandler.OnBeforePopup(Me, Me, GetMainFrame, o("url"), o("windowName"), Kind, o("userGesture"), f, Nothing, Nothing, False, NewBrowser) Then
                Cdp.Instance.Send("Target.closeTarget", New With {.targetId = Id})
            ElseIf TypeOf NewBrowser Is ChromiumWebBrowser Then
                CType(NewBrowser, ChromiumWebBrowser).PopupTargetId = Id : CType(NewBrowser, ChromiumWebBrowser).StartUrl = o("url")
            End If
        End Sub

        ''' <summary>The page gets the right click (its contextmenu event), then the MenuHandler.</summary>
        Private Sub RightClick(e As MouseEventArgs)
            If SessionId Is Nothing Then Return
            Send("Input.dispatchMouseEvent", New With {.type = "mousePressed", .x = e.X, .y = e.Y, .button = "right", .buttons = 2, .clickCount = 1})
            Send("Input.dispatchMouseEvent", New With {.type = "mouseReleased", .x = e.X, .y = e.Y, .button = "right", .buttons = 0, .clickCount = 1}).ContinueWith(
                Sub(t) Cdp.Instance.Post(Sub() MenuHandler?.OnBeforeContextMenu(Me, Me, GetMainFrame, Nothing, Nothing)))
        End Sub

    End Class

End Namespace
