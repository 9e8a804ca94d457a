' Stand-in for what CEF tells of the shown page: the SslStatus of its navigation entry (from
' Network.responseReceived and Network.getCertificate) and its favicon URLs once it has loaded.
Imports System.Security.Cryptography.X509Certificates

Namespace CefSharp.WinForms

    Partial Public Class ChromiumWebBrowser

        Private PageSsl As New SslStatus(False, CertStatus.None, SslContentStatus.NormalContent, Nothing)

        Private Sub OnDisplay(Method As String, P As Dictionary(Of String, Object)) Handles Me.CdpEvent
            If Method = "Network.responseReceived" Then
                Dim r = P("response"), u As String = r("url"), Cert As X509Certificate2 = Nothing, Status = CertStatus.None
                If P("type") = "Document" AndAlso P("frameId") = TargetId Then
                    Dim Tls = u.StartsWith("https:") And (r("securityState") = "secure" Or r.ContainsKey("securityDetails"))
                    If r.ContainsKey("securityDetails") Then
                        Dim c = Cdp.Instance.Call_("Network.getCertificate", New With {.origin = New Uri(u).GetLeftPart(UriPartial.Authority)}, SessionId, 3000)
                        If c IsNot Nothing AndAlso c("tableNames").Length Then Cert = New X509Certificate2(Convert.FromBase64String(c("tableNames")(0)))
                        If r("securityState") <> "secure" Then Status = If(Cert IsNot Nothing AndAlso Cert.NotAfter < Now, CertStatus.DateInvalid, CertStatus.AuthorityInvalid)
                    End If
                    PageSsl = New SslStatus(Tls, Status, SslContentStatus.NormalContent, Cert)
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
