' Stand-in for what CEF tells handlers of the page: find results (window.find), page dialogs, the
' SslStatus of its navigation entry, its favicon URLs.
Imports System.Security.Cryptography.X509Certificates

Namespace CefSharp.WinForms

    Partial Public Class ChromiumWebBrowser : Implements IJsDialogCallback

        Private PageSsl As New SslStatus(False, CertStatus.None, SslContentStatus.NormalContent, Nothing)
        Private FindKey As String = "", FindIndex As Integer

        Public Sub Find(searchText As String, forward As Boolean, matchCase As Boolean, findNext As Boolean)
            Dim j = Cdp.Json, First = FindKey <> matchCase & searchText
            FindKey = matchCase & searchText
            Cdp.Instance.Post(
                Sub()
                    Dim r = Call_("Runtime.evaluate", New With {.returnByValue = True, .expression = $"(function(t,c){{if({j.Serialize(First)})getSelection().removeAllRanges();" &
                        $"var n=t?(document.body.innerText.match(RegExp(t.replace(/\W/g,'\\$&'),c?'g':'gi'))||[]).length:0;if(n)find(t,c,{j.Serialize(Not forward)},true);return n}})({j.Serialize(searchText)},{j.Serialize(matchCase)})"})
                    Dim n = If(r?("result")("value"), 0)
                    ' The active match ordinal is worked out here by stepping through the count
                    ' and wrapping around, not read back from the engine as CEF reports it; the
                    ' identifier is always 1 and the selection rectangle is left empty.
                    FindIndex = If(n = 0, 0, If(First, 1, (FindIndex + If(forward, 0, n - 2)) Mod n + 1))
                    FindHandler?.OnFindResult(Me, Me, 1, n, Nothing, FindIndex, True)
                    RequestPaint()
                End Sub)
        End Sub

        Public Sub StopFinding(clearSelection As Boolean)
            FindKey = ""
            If clearSelection Then Send("Runtime.evaluate", New With {.expression = "getSelection().removeAllRanges()"}) : RequestPaint()
        End Sub

        ''' <summary>The answer to the page's dialog (one at a time).</summary>
        Private Sub DialogContinue(success As Boolean, Optional userInput As String = "") Implements IJsDialogCallback.Continue
            Send("Page.handleJavaScriptDialog", New With {.accept = success, .promptText = If(userInput, "")}) : RequestPaint()
        End Sub

        Private Sub OnDisplay(Method As String, P As Dictionary(Of String, Object)) Handles Me.CdpEvent
            If Method = "Page.javascriptDialogOpening" Then
                Dim Suppress As Boolean, Type = Array.IndexOf({"alert", "confirm", "prompt"}, P("type"))
                ' A dialog that no handler takes is answered at once, accepted unless Suppress was
                ' set, where CEF would show its default modal dialog instead.
                If Type < 0 OrElse JsDialogHandler Is Nothing OrElse Not JsDialogHandler.OnJSDialog(Me, Me, P("url"), Type, P("message"), If(P.ContainsKey("defaultPrompt"), P("defaultPrompt"), ""), Me, Suppress) Then DialogContinue(Not Suppress)
            ElseIf Method = "Network.responseReceived" Then
                Dim r = P("response"), u As String = r("url"), Cert As X509Certificate2 = Nothing, Status = CertStatus.None
                If P("type") = "Document" AndAlso P("frameId") = TargetId Then
                    If r.ContainsKey("securityDetails") Then
                        Dim c = Cdp.Instance.Call_("Network.getCertificate", New With {.origin = New Uri(u).GetLeftPart(UriPartial.Authority)}, SessionId, 3000)
                        If c IsNot Nothing AndAlso c("tableNames").Length Then Cert = New X509Certificate2(Convert.FromBase64String(c("tableNames")(0)))
                        If r("securityState") <> "secure" Then Status = If(Cert?.NotAfter < Now, CertStatus.DateInvalid, CertStatus.AuthorityInvalid)
                    End If
                    PageSsl = New SslStatus(u.StartsWith("https:") And (r("securityState") = "secure" Or Cert IsNot Nothing), Status, SslContentStatus.NormalContent, Cert)
                End If
            ElseIf Method = "Page.frameStartedLoading" AndAlso P("frameId") = TargetId Then
                PageSsl = New NavigationEntry().SslStatus
            ElseIf Method = "Page.loadEventFired" AndAlso DisplayHandler IsNot Nothing Then
                Dim r = Cdp.Instance.Call_("Runtime.evaluate", New With {.returnByValue = True, .expression = "[].map.call(document.querySelectorAll('link[rel~=icon i]'),function(l){return l.href})" &
                    ".concat(/^http/.test(location.protocol)?[location.origin+'/favicon.ico']:[])"}, SessionId, 3000)
                Dim Urls As Object() = If(r?("result")("value"), {})
                If Urls.Length Then DisplayHandler.OnFaviconUrlChange(Me, Me, Urls.Cast(Of String).ToList)
            End If
        End Sub

    End Class

End Namespace
