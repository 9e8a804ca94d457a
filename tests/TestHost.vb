Imports System.Net
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>One UI thread (so one chromium) and a web server on 127.0.0.1 serving Pages and logging Requests.</summary>
Public Module TestHost

    ''' <summary>
    ''' The form lives on the UI thread and serves as the target of every Invoke in Run.
    ''' </summary>
    Private Ui As Form
    Public ReadOnly Pages As New Concurrent.ConcurrentDictionary(Of String, String)
    ''' <summary>
    ''' Each entry is the method followed by the path and query, for example 'GET /h1'.
    ''' </summary>
    Public ReadOnly Requests As New Concurrent.ConcurrentQueue(Of String)
    Public ReadOnly Root As String

    ''' <summary>
    ''' Runs once, on the first use of any member of the module.
    ''' </summary>
    Sub New()
        Dim Ready As New ManualResetEvent(False), Frm As Form = Nothing
        ' Locals only: the module is still being constructed.
        Dim t As New Thread(Sub()
                                Frm = New Form
                                ' Reading Handle creates the window, so Invoke from other threads
                                ' works before the message loop starts.
                                Dim h = Frm.Handle
                                Ready.Set()
                                ' With no form passed, the loop runs until the process ends.
                                ' IsBackground keeps the loop from holding the process open.
                                Application.Run()
                            End Sub) With {.IsBackground = True}
        ' WinForms controls and the clipboard need an STA thread.
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
        ' Ui must not be set until the thread has built the form.
        Ready.WaitOne()
        Ui = Frm
        Dim Port = New Sockets.TcpListener(IPAddress.Loopback, 0)
        ' Port 0 lets the OS pick a free port. The listener is stopped right away so HttpListener
        ' can bind the same port.
        Port.Start() : Root = $"http://127.0.0.1:{CType(Port.LocalEndpoint, IPEndPoint).Port}/" : Port.Stop()
        Dim Server As New HttpListener
        Server.Prefixes.Add(Root)
        Server.Start()
        ' Requests are served one at a time on this single thread.
        Call New Thread(Sub()
                            Do
                                Dim c = Server.GetContext()
                                Dim Path = c.Request.Url.AbsolutePath, Page As String = Nothing
                                Requests.Enqueue($"{c.Request.HttpMethod} {c.Request.Url.PathAndQuery}")
                                If Path = "/echo" Then
                                    ' /echo returns the method, the X-Test header and the request
                                    ' body, all on one line.
                                    Page = $"{c.Request.HttpMethod} {c.Request.Headers("X-Test")} {New IO.StreamReader(c.Request.InputStream).ReadToEnd}"
                                ElseIf Path = "/auth" And c.Request.Headers("Authorization") <> "Basic dXNlcjpwYXNz" Then
                                    ' Answers 401 with a Basic challenge unless the Authorization
                                    ' header equals the fixed value.
                                    c.Response.StatusCode = 401 : c.Response.AddHeader("WWW-Authenticate", "Basic realm=""t""") : Page = "denied"
                                ElseIf Not Pages.TryGetValue(Path, Page) Then
                                    ' On a miss, TryGetValue leaves Page as Nothing, so the 404
                                    ' body replaces it before encoding.
                                    c.Response.StatusCode = 404 : Page = "<title>Missing</title>Not found"
                                End If
                                Dim b = Text.Encoding.UTF8.GetBytes(Page)
                                ' The content type comes only from the path's extension; every
                                ' other path is served as UTF-8 HTML.
                                c.Response.ContentType = If(Path.EndsWith(".png"), "image/png", If(Path.EndsWith(".pdf"), "application/pdf", "text/html; charset=utf-8"))
                                c.Response.OutputStream.Write(b, 0, b.Length)
                                c.Response.Close()
                            Loop
                        End Sub) With {.IsBackground = True}.Start()
    End Sub

    ''' <summary>Runs a test's body on the UI thread; its failure is the test's.</summary>
    Public Sub Run(Body As Action)
        Dim Err As Exception = Nothing
        ' Invoke blocks until the body ends. Its exception is rethrown on the test thread with the
        ' original stack trace kept.
        Ui.Invoke(Sub()
                      Try
                          Body()
                      Catch ex As Exception
                          Err = ex
                      End Try
                  End Sub)
        If Err IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(Err).Throw()
    End Sub

    ''' <summary>A shown form holding a new DOMView, as a host program has it.</summary>
    Public Function NewView() As DOMView
        ' Each call makes its own form, which stays open until a test disposes of its parent.
        Dim Frm As New Form With {.Size = New Size(800, 600)}
        Dim View As New DOMView
        Frm.Controls.Add(View)
        Frm.Show()
        Return View
    End Function

    ''' <summary>Pumps messages until Done gives True; False after TimeOut ms.</summary>
    Public Function WaitFor(Done As Func(Of Boolean), Optional TimeOut As Integer = 15000) As Boolean
        Dim Until = Now.AddMilliseconds(TimeOut)
        ' Done is checked before the clock, so a condition that is already true returns at once.
        ' Pumping messages lets browser callbacks run on this UI thread while it waits.
        Do Until Done()
            If Now > Until Then Return False
            Application.DoEvents()
            Thread.Sleep(10)
        Loop
        Return True
    End Function

    ''' <summary>Serves Html at Path and gives its address.</summary>
    Public Function Serve(Path As String, Html As String) As String
        ' Serving a path again replaces its HTML. For example, "/h1" yields Root & "h1".
        Pages(Path) = Html
        Return Root & Path.TrimStart("/"c)
    End Function

    ''' <summary>Navigates and waits for DocumentComplete.</summary>
    Public Sub Load(View As DOMView, Url As String)
        Dim Done As Boolean
        ' The handler is attached before Navigate so a fast completion isn't missed, and removed
        ' afterwards so later loads don't set Done.
        Dim h As DOMBase.DocumentCompleteEventHandler = Sub(s, e) Done = True
        AddHandler View.DocumentComplete, h
        View.Navigate(Url)
        Assert.True(WaitFor(Function() Done), $"no DocumentComplete for {Url}")
        RemoveHandler View.DocumentComplete, h
    End Sub

End Module
