' Stand-in for CEF's browser process: one headless Debian chromium for the application, driven
' over the Chrome DevTools Protocol (a WebSocket). A reader thread completes command replies; events
' run in order on one event thread, like CEF's own threads, never on the UI thread.
Imports System.Collections.Concurrent
Imports System.Net.WebSockets
Imports System.Text
Imports System.Threading
Imports System.Web.Script.Serialization

Namespace CefSharp

    Friend Class Cdp
        Private Shared _Instance As Cdp
        Private Shared ReadOnly Lock As New Object
        Private ReadOnly Ws As New ClientWebSocket
        Private ReadOnly Pending As New ConcurrentDictionary(Of Integer, TaskCompletionSource(Of Dictionary(Of String, Object)))
        Private ReadOnly Events As New BlockingCollection(Of Action)
        Private ReadOnly SendLock As New Object
        Private NextId As Integer
        Private Proc As Process
        Friend ReadOnly Sessions As New ConcurrentDictionary(Of String, Action(Of String, Dictionary(Of String, Object)))
        Private ReadOnly Attached As New ConcurrentDictionary(Of String, String)
        Friend Event BrowserEvent(Method As String, Params As Dictionary(Of String, Object))
        Friend Port As Integer
        Friend ReadOnly ProfileDir As String = Path.Combine(Path.GetTempPath(), "cefstub-" & Guid.NewGuid.ToString("N"))

        Friend Shared ReadOnly Property Instance As Cdp
            Get
                SyncLock Lock
                    If _Instance Is Nothing Then _Instance = New Cdp
                    Return _Instance
                End SyncLock
            End Get
        End Property

        Friend Shared ReadOnly Property Json As JavaScriptSerializer
            Get
                Return New JavaScriptSerializer With {.MaxJsonLength = Integer.MaxValue}
            End Get
        End Property

        Private Sub New()
            Directory.CreateDirectory(Path.Combine(ProfileDir, "Default"))
            ' CEF here shows no PDF viewer of its own: a PDF downloads like any other file.
            File.WriteAllText(Path.Combine(ProfileDir, "Default", "Preferences"), "{""plugins"":{""always_open_pdf_externally"":true}}")
            Dim Exe = If(Environment.GetEnvironmentVariable("CHROMIUM_PATH"), "/usr/bin/chromium")
            ' Chromium runs headless here, so it opens no window of its own, and site isolation is
            ' switched off, so a cross-site frame can share its page's renderer. That differs from
            ' CEF, where a WinForms ChromiumWebBrowser paints into the control and Chromium's
            ' default site-per-process gives each cross-site frame its own render process.
            Proc = Process.Start(New ProcessStartInfo(Exe, "--headless --no-sandbox --disable-gpu --remote-debugging-port=0 " &
                $"--user-data-dir={ProfileDir} --no-first-run --disable-background-networking --disable-component-update --disable-sync --disable-features=BackForwardCache,IsolateOrigins,site-per-process --disable-site-isolation-trials about:blank") With {
                .UseShellExecute = False, .RedirectStandardError = True, .RedirectStandardOutput = True})
            AddHandler Proc.ErrorDataReceived, Sub(s, e)
                                               End Sub
            Proc.BeginErrorReadLine()
            AddHandler AppDomain.CurrentDomain.ProcessExit, Sub(s, e) Shutdown()
            Dim PortFile = Path.Combine(ProfileDir, "DevToolsActivePort"), Lines As String() = {}
            For i = 1 To 300
                If File.Exists(PortFile) Then Lines = File.ReadAllLines(PortFile)
                If Lines.Length >= 2 Then Exit For
                Thread.Sleep(100)
            Next
            Port = CInt(Lines(0))
            Ws.ConnectAsync(New Uri($"ws://127.0.0.1:{Port}{Lines(1)}"), CancellationToken.None).Wait()
            Dim Reader As New Thread(AddressOf ReadLoop) With {.IsBackground = True, .Name = "CEF IO"}
            Reader.Start()
            Dim Worker As New Thread(Sub()
                                         For Each a In Events.GetConsumingEnumerable()
                                             Try
                                                 a()
                                             Catch ex As Exception
                                                 Console.WriteLine($"CEF event: {ex}")
                                             End Try
                                         Next
                                     End Sub) With {.IsBackground = True, .Name = "CEF UI"}
            Worker.Start()
            Send("Target.setDiscoverTargets", New With {.discover = True})
            Send("Target.setAutoAttach", New With {.autoAttach = True, .waitForDebuggerOnStart = True, .flatten = True, .filter = {New With {.type = "page"}}})
        End Sub

        Friend Sub Shutdown()
            Try
                Call_("Browser.close", TimeOut:=3000)
                Proc.WaitForExit(5000)
                Directory.Delete(ProfileDir, True)
            Catch
            End Try
        End Sub

        ''' <summary>A page target's session, on which a new page waits to run.</summary>
        Friend Function SessionOf(TargetId As String) As String
            Dim s As String = Nothing
            SpinWait.SpinUntil(Function() Attached.TryGetValue(TargetId, s), 5000)
            Return s
        End Function

        ''' <summary>Queues work on the event thread (CEF's UI thread here).</summary>
        Friend Sub Post(Work As Action)
            Events.Add(Work)
        End Sub

        Friend Function Send(Method As String, Optional Params As Object = Nothing, Optional SessionId As String = Nothing) As Task(Of Dictionary(Of String, Object))
            Dim Id = Interlocked.Increment(NextId)
            Dim Tcs As New TaskCompletionSource(Of Dictionary(Of String, Object))(TaskCreationOptions.RunContinuationsAsynchronously)
            Pending(Id) = Tcs
            Dim Msg As New Dictionary(Of String, Object) From {{"id", Id}, {"method", Method}, {"params", If(Params, New Object)}}
            If SessionId IsNot Nothing Then Msg("sessionId") = SessionId
            Dim Bytes = Encoding.UTF8.GetBytes(Json.Serialize(Msg))
            Try
                SyncLock SendLock
                    Ws.SendAsync(New ArraySegment(Of Byte)(Bytes), WebSocketMessageType.Text, True, CancellationToken.None).Wait()
                End SyncLock
            Catch ex As Exception
                Pending.TryRemove(Id, Nothing)
                Tcs.TrySetException(ex)
            End Try
            Return Tcs.Task
        End Function

        ''' <summary>Sends and waits for the reply; Nothing on an error or after the timeout.</summary>
        Friend Function Call_(Method As String, Optional Params As Object = Nothing, Optional SessionId As String = Nothing, Optional TimeOut As Integer = 10000) As Dictionary(Of String, Object)
            Dim t = Send(Method, Params, SessionId)
            Try
                If t.Wait(TimeOut) Then Return t.Result
            Catch
            End Try
            Return Nothing
        End Function

        Private Sub ReadLoop()
            Dim Buffer(65535) As Byte, Message As New MemoryStream
            Do While Ws.State = WebSocketState.Open
                Dim r As WebSocketReceiveResult
                Try
                    r = Ws.ReceiveAsync(New ArraySegment(Of Byte)(Buffer), CancellationToken.None).Result
                Catch
                    Exit Do
                End Try
                Message.Write(Buffer, 0, r.Count)
                If Not r.EndOfMessage Then Continue Do
                Dim m As Dictionary(Of String, Object) = Json.DeserializeObject(Encoding.UTF8.GetString(Message.ToArray))
                Message.SetLength(0)
                If m.ContainsKey("id") Then
                    Dim Tcs As TaskCompletionSource(Of Dictionary(Of String, Object)) = Nothing
                    If Pending.TryRemove(CInt(m("id")), Tcs) Then
                        If m.ContainsKey("error") Then
                            Tcs.TrySetException(New Exception(Json.Serialize(m("error"))))
                        Else
                            Tcs.TrySetResult(m("result"))
                        End If
                    End If
                Else
                    Dim Method As String = m("method"), Params As Dictionary(Of String, Object) = If(m.ContainsKey("params"), m("params"), New Dictionary(Of String, Object))
                    Dim Session As String = If(m.ContainsKey("sessionId"), m("sessionId"), Nothing)
                    If Method = "Target.attachedToTarget" Then Attached(Params("targetInfo")("targetId")) = Params("sessionId")
                    Post(Sub()
                             Dim Handler As Action(Of String, Dictionary(Of String, Object)) = Nothing
                             If Session Is Nothing Then
                                 RaiseEvent BrowserEvent(Method, Params)
                             ElseIf Sessions.TryGetValue(Session, Handler) Then
                                 Handler(Method, Params)
                             End If
                         End Sub)
                End If
            Loop
            For Each t In Pending.Values
                t.TrySetCanceled()
            Next
        End Sub

    End Class

End Namespace
