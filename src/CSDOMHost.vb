Imports CefSharp
Imports CefSharp.WinForms

''' <summary>Joins a DOMBase to its pages. It puts the page script (Resources/DOM.js) into every frame as
''' the frame starts loading, keeps the frame tree, raises the loading events, and is the object the
''' page script calls.</summary>
Public Class CSDOMHost

    Friend Structure Listeners
        Dim Up, Down, Click, DblClick, Input, Change As Boolean
    End Structure

    ' The listeners the next page gets; a field, so a With block can assign its members.
    Friend ListenerArgs As Listeners

    Private Shared ReadOnly Script As String = New IO.StreamReader(GetType(CSDOMHost).Assembly.GetManifestResourceStream("DOM.js")).ReadToEnd
    Private ReadOnly Base As DOMBase
    Private WithEvents Browser As ChromiumWebBrowser
    ' Set when the main frame has finished loading before its page script connected.
    Private CompletePending As Boolean

    Friend Sub New(Base As DOMBase)
        Me.Base = Base
        Browser = Base.Browser
        Browser.JavascriptObjectRepository.Register("DOMHost", Me, True)
    End Sub

    Private _IsDOMConnected As Boolean
    Friend ReadOnly Property IsDOMConnected As Boolean
        Get
            Return _IsDOMConnected
        End Get
    End Property

    ''' <summary>The page's render process: the renderer whose CPU time grows most while the page is kept
    ''' busy, against as long a time idle before. 0 when it cannot be told.</summary>
    Friend ReadOnly Property ProcessId As Integer
        Get
            Dim Cpu = Function() Utilities.Await(Base.DevTools.SystemInfo.GetProcessInfoAsync, 5000)?.ProcessInfo.Where(Function(p) p.Type = "renderer").ToDictionary(Function(p) p.Id, Function(p) p.CpuTime)
            Dim Idle = Cpu()
            Threading.Thread.Sleep(300)
            Dim Before = Cpu()
            If Idle Is Nothing OrElse Before Is Nothing OrElse Not IsDOMConnected Then Return 0
            Base.Evaluate("for(var t=Date.now();Date.now()-t<300;);")
            Dim After = Cpu()
            If After Is Nothing Then Return 0
            Dim Gain = Function(k As Integer) After(k) - 2 * Before(k) + Idle(k)
            Dim Busy = Idle.Keys.Where(Function(k) Before.ContainsKey(k) And After.ContainsKey(k)).OrderBy(Function(k) -Gain(k)).FirstOrDefault
            Return If(Busy <> 0 AndAlso Gain(Busy) > 0.1, Busy, 0)
        End Get
    End Property

    ' Proxies whose page listeners report here, by key.
    Friend ReadOnly Handlers As New Concurrent.ConcurrentDictionary(Of Integer, CSHTMLElement)

    Friend Sub ApplyLayout()
        Base.ExecuteAsync("document.documentElement.style.visibility=''")
    End Sub

    ' Hides the page until ApplyLayout, so a host's changes show at once.
    Friend Sub DeferLayout()
        Base.ExecuteAsync("document.documentElement.style.visibility='hidden'")
    End Sub

    Private Function ParentId(Frame As IFrame) As Long
        Return If(Frame.IsMain, 0, Frame.Parent.Identifier)
    End Function

    Private Sub Browser_FrameLoadStart(Sender As Object, e As FrameLoadStartEventArgs) Handles Browser.FrameLoadStart
        e.Frame.ExecuteJavaScriptAsync($"{Script}({New Web.Script.Serialization.JavaScriptSerializer().Serialize(ListenerArgs)})")
        Base.AddFrame(e.Frame.Identifier, ParentId(e.Frame))
        If e.Frame.IsMain Then
            _IsDOMConnected = False : CompletePending = False
            Base.RaiseDocumentLoadingOnMain(e.Frame.Identifier, New WindowLoadingArgs)
        Else
            Base.RaiseFrameLoadingOnMain(e.Frame.Identifier, ParentId(e.Frame), New WindowLoadingArgs)
        End If
    End Sub

    ''' <summary>DocumentComplete waits for the page script to connect, so script can run in its handlers.
    ''' A view without script completes at once.</summary>
    Private Sub Browser_FrameLoadEnd(Sender As Object, e As FrameLoadEndEventArgs) Handles Browser.FrameLoadEnd
        If Not e.Frame.IsMain Then
            Base.RaiseFrameCompleteOnMain(e.Frame.Identifier, ParentId(e.Frame), New WindowLoadingArgs)
        ElseIf IsDOMConnected Or Not Base.ScriptEnabled Then
            Base.RaiseDocumentCompleteOnMain(New WindowLoadingArgs)
        Else
            CompletePending = True
        End If
    End Sub

    ''' <summary>Called by the page script once it is bound.</summary>
    Public Sub Connect(IsMain As Boolean)
        If Not IsMain Then Return
        _IsDOMConnected = True
        If CompletePending Then
            CompletePending = False
            Base.RaiseDocumentCompleteOnMain(New WindowLoadingArgs)
        End If
    End Sub

    ''' <summary>Called by the page script with a page event. The host's answer goes back to the page.</summary>
    Public Function PageEvent(EventName As String, Data As Object) As Object
        Base.RaiseDOMEventOnMain(EventName, Data)
        Return Data
    End Function

    ''' <summary>Called by a page listener that a proxy added; the event is kept in DOM.Ref under RefName.
    ''' The page's call ends when the handler has run.</summary>
    Public Function ListenerEvent(Key As Integer, Type As String, RefName As String) As Task
        Dim Proxy As CSHTMLElement = Nothing, Fire As New Task(Sub() Proxy.Fire(Type, RefName))
        If Handlers.TryGetValue(Key, Proxy) And Locals.IsAvailable(Base) Then Waiting.Enqueue(Fire) : Base.BeginInvoke(New Action(AddressOf FireNext)) : Return Fire
        Return Task.CompletedTask
    End Function

    ' Listener events in turn, not within a proxy's wait: the next after the handler before returned.
    Private ReadOnly Waiting As New Concurrent.ConcurrentQueue(Of Task)
    Private WithEvents Turn As New Timer With {.Interval = 10}
    Private Firing As Boolean

    Private Sub FireNext() Handles Turn.Tick
        Dim a As Task = Nothing
        Turn.Enabled = CSWindow.Waits > 0 ' held: try again
        If Turn.Enabled Or Firing Then Return
        Firing = True
        While Waiting.TryDequeue(a)
            a.RunSynchronously()
        End While
        Firing = False
    End Sub

End Class
