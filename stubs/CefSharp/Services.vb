' Stand-in for CEF's browser services (downloads to memory, cookies, PDF and print, zoom, muting, edit
' commands, link status text, docked DevTools, process info), done over the DevTools protocol.

Namespace CefSharp

    Partial Public NotInheritable Class Cef
        Public Shared Function GetGlobalCookieManager() As ICookieManager
            Return New CookieManager
        End Function

        ''' <summary>All pages share one store: any page session answers.</summary>
        Private Class CookieManager : Implements ICookieManager
            Public Function VisitUrlCookiesAsync(url As String, includeHttpOnly As Boolean) As Task(Of List(Of Cookie)) Implements ICookieManager.VisitUrlCookiesAsync
                ' Cookies here carry only Name, Value, Path and Domain; CefSharp's Cookie also
                ' fills Secure, HttpOnly, Expires and its other fields.
                Return Cdp.Instance.Send("Network.getCookies", New With {.urls = {url}}, Cdp.Instance.Sessions.Keys.FirstOrDefault).ContinueWith(
                    Function(t) CType(t.Result("cookies"), Object()).Where(Function(c) includeHttpOnly OrElse Not c("httpOnly")).Select(
                        Function(c) New Cookie With {.Name = c("name"), .Value = c("value"), .Path = c("path"), .Domain = c("domain")}).ToList)
            End Function
        End Class
    End Class

    Partial Friend Class Frame
        ''' <summary>Loads url with this frame's cookies; an HTTP error gives its body too.</summary>
        Public Function DownloadUrlAsync(url As String) As Task(Of Byte()) Implements IFrame.DownloadUrlAsync
            Return Task.Run(Function()
                                Dim q = Net.WebRequest.Create(url), r As Net.WebResponse, m As New MemoryStream
                                q.Headers("Cookie") = String.Join("; ", CType(Owner.Send("Network.getCookies", New With {.urls = {url}}).Result("cookies"), Object()).Select(Function(c) $"{c("name")}={c("value")}"))
                                Try
                                    r = q.GetResponse
                                Catch ex As Net.WebException When ex.Response IsNot Nothing
                                    r = ex.Response
                                End Try
                                Using r
                                    r.GetResponseStream.CopyTo(m)
                                End Using
                                Return m.ToArray
                            End Function)
        End Function
    End Class

End Namespace

Namespace CefSharp.WinForms

    Partial Public Class ChromiumWebBrowser
        Private Zoom As Double = 1, MuteScript As String, DevToolsView As ChromiumWebBrowser

        Private Sub StartServices(s As Object, e As EventArgs) Handles Me.IsBrowserInitializedChanged
            Call_("Runtime.addBinding", New With {.name = "cefStatus"})
            Call_("Page.addScriptToEvaluateOnNewDocument", New With {.source = "addEventListener('mouseover',function(e){var a=e.target.closest&&e.target.closest('a[href]'),h=a?a.href:'';if(h!==window.cefHover)cefStatus(cefHover=h)},true)"})
            If Zoom <> 1 Then SetZoom()
        End Sub

        Private Sub OnServiceEvent(Method As String, P As Dictionary(Of String, Object)) Handles Me.CdpEvent
            If Method = "Runtime.bindingCalled" AndAlso P("name") = "cefStatus" Then DisplayHandler?.OnStatusMessage(Me, New StatusMessageEventArgs(Me, P("payload")))
        End Sub

        Public Function PrintToPdfAsync(path As String, Optional settings As PdfPrintSettings = Nothing) As Task(Of Boolean)
            ' Only PrintBackground is read from the settings. CefSharp's PrintToPdfAsync also
            ' applies the orientation, margins, scale and page ranges set in PdfPrintSettings.
            Return Send("Page.printToPDF", New With {.printBackground = If(settings?.PrintBackground, False)}).ContinueWith(
                Function(t)
                    File.WriteAllBytes(path, Convert.FromBase64String(t.Result("data")))
                    Return True
                End Function)
        End Function

        Public Sub Print()
            ' CefSharp's Print opens the print dialog. This stub shows no dialog and writes a PDF
            ' to the path Printer.NextJob gives.
            PrintToPdfAsync(Printer.NextJob)
        End Sub

        ''' <summary>Zoom as chromium does it: more device pixels per CSS pixel.</summary>
        Public Function GetZoomLevelAsync() As Task(Of Double)
            Return Send("Runtime.evaluate", New With {.expression = "devicePixelRatio", .returnByValue = True}).ContinueWith(Function(t) Math.Round(Math.Log(t.Result("result")("value")) / Math.Log(1.2), 6))
        End Function

        Public Sub SetZoomLevel(zoomLevel As Double)
            Zoom = 1.2 ^ zoomLevel
            SetZoom()
        End Sub

        Private Sub SetZoom()
            SyncLock CaptureLock
                If SessionId > "" Then Send("Emulation.setDeviceMetricsOverride", New With {.width = Math.Max(CInt(Width / Zoom), 1), .height = Math.Max(CInt(Height / Zoom), 1), .deviceScaleFactor = Zoom, .mobile = False})
            End SyncLock
            RequestPaint()
        End Sub

        Private Sub KeepZoom(s As Object, e As EventArgs) Handles Me.SizeChanged
            If Zoom <> 1 And IsHandleCreated Then BeginInvoke(New Action(AddressOf SetZoom))
        End Sub

        Private ReadOnly Property IsAudioMuted As Boolean Implements IBrowserHost.IsAudioMuted
            Get
                Return Call_("Runtime.evaluate", New With {.expression = "window.cefMuted===true", .returnByValue = True})?("result")("value")
            End Get
        End Property

        ''' <summary>The media elements of this and later documents follow the page's cefMuted.</summary>
        Private Sub SetAudioMuted(mute As Boolean) Implements IBrowserHost.SetAudioMuted
            Dim s = $"window.cefMuted={mute.ToString.ToLower};document.querySelectorAll('audio,video').forEach(function(m){{m.muted=cefMuted}});" &
                "window.cefMute||addEventListener('play',cefMute=function(e){e.target.muted=cefMuted},true)"
            If MuteScript > "" Then Send("Page.removeScriptToEvaluateOnNewDocument", New With {.identifier = MuteScript})
            MuteScript = Call_("Page.addScriptToEvaluateOnNewDocument", New With {.source = s})?("identifier")
            Send("Runtime.evaluate", New With {.expression = s})
        End Sub

        Private Sub Exec(Command As String, Optional Value As String = Nothing)
            Send("Runtime.evaluate", New With {.expression = $"document.execCommand('{Command}',false,{Cdp.Json.Serialize(Value)})", .userGesture = True})
            RequestPaint()
        End Sub

        ''' <summary>The selection, if any, to the system clipboard.</summary>
        Public Sub Copy()
            Dim s As String = Call_("Runtime.evaluate", New With {.returnByValue = True, .expression = "(function(a){return a&&a.selectionStart!=null?a.value.slice(a.selectionStart,a.selectionEnd):''+getSelection()})(document.activeElement)"})?("result")("value")
            If s > "" Then Clipboard.SetText(s)
        End Sub

        Public Sub Cut()
            Copy()
            Exec("delete")
        End Sub

        Public Sub Paste()
            Exec("insertText", Clipboard.GetText)
        End Sub

        Public Sub SelectAll()
            Exec("selectAll")
        End Sub

        Public Sub ReplaceMisspelling(word As String)
            Exec("insertText", word)
        End Sub

        ''' <summary>Chromium's custom dictionary file in the profile.</summary>
        Public Sub AddWordToDictionary(word As String)
            File.AppendAllText(Path.Combine(Cdp.Instance.ProfileDir, "Default", "Custom Dictionary.txt"), word & vbLf)
        End Sub

        ''' <summary>Chromium's DevTools front end for this page, in a docked browser.</summary>
        Public Sub ShowDevToolsDocked(parentControl As Control)
            Dim Host = $"127.0.0.1:{Cdp.Instance.Port}"
            DevToolsView = New ChromiumWebBrowser($"http://{Host}/devtools/inspector.html?ws={Host}/devtools/page/{TargetId}") With {.Dock = DockStyle.Fill}
            parentControl.Controls.Add(DevToolsView)
        End Sub

        ''' <summary>Closes the DevTools browser and the form it was docked in.</summary>
        Private Sub CloseDevTools() Implements IBrowserHost.CloseDevTools
            If DevToolsView Is Nothing OrElse DevToolsView.IsDisposed Then Return
            Dim Frm = TryCast(DevToolsView.Parent, Form)
            DevToolsView.Dispose()
            Frm?.Close()
        End Sub

    End Class

End Namespace

Namespace CefSharp.DevTools.SystemInfo

    Public Class ProcessInfo
        Public Property Type As String
        Public Property Id As Integer
        Public Property CpuTime As Double
    End Class

    Public Class GetProcessInfoResponse
        Public Property ProcessInfo As List(Of ProcessInfo)
    End Class

    Public Class SystemInfoClient
        Friend CaptureLock As Object
        Public Function GetProcessInfoAsync() As Task(Of GetProcessInfoResponse)
            ' Chromium falls if the renderer ends during a capture: let it finish.
            SyncLock CaptureLock : End SyncLock
            Return Cdp.Instance.Send("SystemInfo.getProcessInfo").ContinueWith(Function(t) New GetProcessInfoResponse With {
                .ProcessInfo = CType(t.Result("processInfo"), Object()).Select(Function(p) New ProcessInfo With {.Type = p("type"), .Id = p("id"), .CpuTime = p("cpuTime")}).ToList})
        End Function
    End Class

End Namespace
