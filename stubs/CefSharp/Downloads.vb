' Stand-in for CEF's downloads (Browser.setDownloadBehavior allowAndName, download events,
' Browser.cancelDownload) for the DownloadHandler; the file is moved from its guid name when done.

Namespace CefSharp.WinForms

    Partial Public Class ChromiumWebBrowser

        Private Shared DownloadDir As String
        Private ReadOnly Downloads As New Concurrent.ConcurrentDictionary(Of String, DownloadCallback)
        Private ReadOnly Mimes As New Concurrent.ConcurrentDictionary(Of String, String)

        Private Class DownloadCallback : Implements IBeforeDownloadCallback, IDownloadItemCallback
            Friend Item As DownloadItem, Guid As String
            ''' <summary>
            ''' showDialog is ignored, so no save dialog appears. An empty path is not replaced by
            ''' the suggested name as it is in CEF, and such a download is deleted when it finishes
            ''' rather than kept.
            ''' </summary>
            Public Sub [Continue](downloadPath As String, showDialog As Boolean) Implements IBeforeDownloadCallback.Continue
                Item.FullPath = downloadPath
            End Sub
            Public Sub Cancel() Implements IDownloadItemCallback.Cancel
                Cdp.Instance.Send("Browser.cancelDownload", New With {.guid = Guid})
            End Sub
        End Class

        Private Sub StartDownloads(s As Object, e As EventArgs) Handles Me.IsBrowserInitializedChanged
            If DownloadDir Is Nothing Then
                DownloadDir = Path.Combine(Cdp.Instance.ProfileDir, "Downloads")
                Cdp.Instance.Call_("Browser.setDownloadBehavior", New With {.behavior = "allowAndName", .downloadPath = DownloadDir, .eventsEnabled = True})
            End If
            AddHandler Cdp.Instance.BrowserEvent, AddressOf OnDownload
        End Sub

        Private Sub EndDownloads(s As Object, e As EventArgs) Handles Me.Disposed
            If SessionId IsNot Nothing Then RemoveHandler Cdp.Instance.BrowserEvent, AddressOf OnDownload
        End Sub

        ' No download event has the MIME type: it comes from the response.
        Private Sub OnResponse(Method As String, P As Dictionary(Of String, Object)) Handles Me.CdpEvent
            If Method = "Network.responseReceived" AndAlso P("type") = "Document" Then Mimes(P("response")("url")) = P("response")("mimeType")
        End Sub

        Private Sub OnDownload(Method As String, P As Dictionary(Of String, Object))
            Dim d As DownloadCallback = Nothing, h = DownloadHandler, m As String = ""
            If Method = "Browser.downloadWillBegin" AndAlso Frames.ContainsKey(P("frameId")) Then
                Mimes.TryRemove(P("url"), m)
                d = New DownloadCallback With {.Guid = P("guid"), .Item = New DownloadItem With {.Url = P("url"), .SuggestedFileName = P("suggestedFilename"), .MimeType = If(m, "")}}
                If h Is Nothing OrElse Not h.CanDownload(Me, Me, d.Item.Url, "GET") Then d.Cancel() : Return
                Downloads(d.Guid) = d
                h.OnBeforeDownload(Me, Me, d.Item, d)
            ElseIf Method = "Browser.downloadProgress" AndAlso Downloads.TryGetValue(P("guid"), d) Then
                Dim i = d.Item, Temp = Path.Combine(DownloadDir, d.Guid)
                i.TotalBytes = P("totalBytes") : i.ReceivedBytes = P("receivedBytes")
                If P("state") <> "inProgress" Then
                    Downloads.TryRemove(d.Guid, Nothing)
                    i.IsCancelled = True
                    Try
                        If P("state") = "completed" And i.FullPath > "" Then File.Copy(Temp, i.FullPath, True) : i.IsCancelled = False : i.IsComplete = True
                        File.Delete(Temp)
                    Catch
                    End Try
                End If
                h?.OnDownloadUpdated(Me, Me, i, d)
            End If
        End Sub

    End Class

End Namespace
