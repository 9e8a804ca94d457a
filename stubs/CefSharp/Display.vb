' Stand-in for what CEF tells the handlers of the shown page, on the CEF thread: find results (the
' page's window.find), page dialogs, the SslStatus of its navigation entry, its favicon URLs.
Imports System.Security.Cryptography.X509Certificates

Namespace CefSharp.WinForms

    Partial Public Class ChromiumWebBrowser

        Private PageSsl As New SslStatus(False, CertStatus.None, SslContentStatus.NormalContent, Nothing)
        Private FindKey As String = "", FindIndex As Integer

        Public Sub Find(searchText As String, forward As Boolean, matchCase As Boolean, findNext As Boolean)
            Dim j = Cdp.Json, First = FindKey <> matchCase & searchText
            FindKey = matchCase & searchText
            Cdp.Instance.Post(
                Sub()
                    Dim r = Call_("Runtime.evaluate", New With {.returnByValue = True, .expression = $"(function(t,c,x,n,i){{if({j.Serialize(First)})getSelection().removeAllRanges();" &
                        $"if(!c){{x=x.toLowerCase();t=t.toLowerCase()}}while(t&&(i=x.indexOf(t,i+1))>=0)n++;if(n)find(t,c,{j.Serialize(Not forward)},true);return n}})" &
                        $"({j.Serialize(searchText)},{j.Serialize(matchCase)},document.body.innerText,0,-1)"})
                    Dim n = If(r?("result")("value"), 0)
                    FindIndex = If(n = 0, 0, If(First, 1, (FindIndex + If(forward, 0, n - 2)) Mod n + 1))
                    FindHandler?.OnFindResult(Me, Me, 1, n, Nothing, FindIndex, True)
                    RequestPaint()
                End Sub)
        End Sub

        Public Sub StopFinding(clearSelection As Boolean)
            FindKey = ""
            If clearSelection Then Send("Runtime.evaluate", New With {.expression = "getSelection().removeAllRanges()"}) : RequestPaint()
        End Sub

        Private Class DialogCallback : Implements IJsDialogCallback
            Friend Browser As ChromiumWebBrowser
            Public Sub [Continue](success As Boolean, Optional userInput As String = "") Implements IJsDialogCallback.Continue
                Browser.Send("Page.handleJavaScriptDialog", New With {.accept = success, .promptText = If(userInput, "")})
                Browser.RequestPaint()
            End Sub
        End Class

        Private Sub OnDisplay(Method As String, P As Dictionary(Of String, Object)) Handles Me.CdpEvent
            If Method = "Page.javascriptDialogOpening" Then
                Dim Cb As New DialogCallback With {.Browser = Me}, Suppress As Boolean, Type = Array.IndexOf({"alert", "confirm", "prompt"}, P("type"))
                If Type < 0 OrElse JsDialogHandler Is Nothing OrElse Not JsDialogHandler.OnJSDialog(Me, Me, P("url"), Type, P("message"), If(P.ContainsKey("defaultPrompt"), P("defaultPrompt"), ""), Cb, Suppress) Then Cb.Continue(Not Suppress)
            ElseIf Method = "Network.responseReceived" Then
                Dim r = P("response"), u As String = r("url"), Cert As X509Certificate2 = Nothing, Status = CertStatus.None
                If P("type") = "Document" AndAlso P("frameId") = TargetId Then
                    If r.ContainsKey("securityDetails") Then
                        Dim c = Cdp.Instance.Call_("Network.getCertificate", New With {.origin = New Uri(u).GetLeftPart(UriPartial.Authority)}, SessionId, 3000)
                        If c IsNot Nothing AndAlso c("tableNames").Length Then Cert = New X509Certificate2(Convert.FromBase64String(c("tableNames")(0)))
                        If r("securityState") <> "secure" Then Status = If(Cert?.NotAfter < Now, CertStatus.DateInvalid, CertStatus.AuthorityInvalid)
                    End If
                    PageSsl = New SslStatus(u.StartsWith("https:") And (r("securityState") = "secure" Or Cert IsNot Nothing), Status, SslContentStatus.NormalContent, Cert)
                ElseIf PageSsl.IsSecureConnection And u.StartsWith("http:") Then
                    PageSsl = New SslStatus(True, PageSsl.CertStatus, SslContentStatus.DisplayedInsecureContent, PageSsl.X509Certificate)
                End If
            ElseIf Method = "Page.loadEventFired" AndAlso DisplayHandler IsNot Nothing Then
                Dim r = Cdp.Instance.Call_("Runtime.evaluate", New With {.returnByValue = True, .expression = "[].map.call(document.querySelectorAll('link[rel~=icon i]'),function(l){return l.href})" &
                    ".concat(/^http/.test(location.protocol)?[location.origin+'/favicon.ico']:[])"}, SessionId, 3000)
                Dim Urls As Object() = If(r?("result")("value"), {})
                If Urls.Length Then DisplayHandler.OnFaviconUrlChange(Me, Me, Urls.Cast(Of String).ToList)
            End If
        End Sub

    End Class

End Namespace
