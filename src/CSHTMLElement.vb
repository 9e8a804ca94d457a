''' <summary>A page element, evaluated in its own frame with $0 standing for the element. Proxies of the
''' same element are Equal.</summary>
Public Class CSHTMLElement

    ''' <summary>
    ''' Raised by Fire, which CSDOMHost runs from its queue on the UI thread.
    ''' </summary>
    Public Event DOMEventAsync(Type As String, e As CSEvent)

    Friend ReadOnly Window As CSWindow
    Friend ReadOnly ElementId As Long
    ''' <summary>
    ''' 0 until AddEventHandler first registers this proxy; from then on, the key under which
    ''' DOMHost.Handlers finds it.
    ''' </summary>
    Private Key As Integer

    Friend Sub New(Window As CSWindow, Id As Long)
        Me.Window = Window : ElementId = Id
    End Sub

    Public Function Evaluate(Script As String) As Object
        ' The script is quoted with JsString and eval'd inside a function whose $0 is
        ' DOM.el(ElementId), so its last expression is the result; e.g. "$0.type" gives the
        ' element's type. Window.Eval throws on failure.
        Return Window.Eval($"(function($0){{return eval({DOMBase.JsString(Script)})}})(DOM.el({ElementId}))")
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        Dim e = TryCast(obj, CSHTMLElement)
        ' Same element id in the same frame id, so two proxies made by separate lookups compare
        ' equal.
        Return e IsNot Nothing AndAlso e.ElementId = ElementId AndAlso e.Window.FrameId = Window.FrameId
    End Function

    Public Sub click()
        Evaluate("$0.click()")
    End Sub

    Public Function querySelector(Query As String) As CSHTMLElement
        ' Builds on DOM.el directly because Window.Element wraps the whole expression in DOM.ref.
        Return Window.Element($"DOM.el({ElementId}).querySelector({DOMBase.JsString(Query)})")
    End Function

    Public Function getBoundingClientRect() As Rectangle
        ' The page joins the rounded left, top, width and height with commas; e.g. "10,20,300,40"
        ' becomes Rectangle(10, 20, 300, 40).
        Dim r = CStr(Evaluate("var r=$0.getBoundingClientRect();[r.left,r.top,r.width,r.height].map(Math.round).join()")).Split(","c)
        Return New Rectangle(r(0), r(1), r(2), r(3))
    End Function

    ''' <summary>The page reports Type events of this element to DOMEventAsync, on the UI thread.</summary>
    Public Sub AddEventHandler(Type As String)
        ' One key per proxy, taken once from the shared counter and kept for every event type it
        ' listens to.
        If Key = 0 Then Key = Threading.Interlocked.Increment(LastKey) : Window.Base.DOMHost.Handlers(Key) = Me
        ' The last argument to DOM.Listen is true to add a listener and false to remove it.
        Evaluate($"DOM.Listen({ElementId},'{Type}',{Key},true)")
    End Sub

    Public Sub RemoveEventHandler(Type As String)
        Evaluate($"DOM.Listen({ElementId},'{Type}',{Key},false)")
    End Sub

    Private Shared LastKey As Integer

    Friend Sub Fire(Type As String, RefName As String)
        ' CSEvent's constructor takes the main window; With replaces it with this element's
        ' window, so the event is read in the element's frame.
        RaiseEvent DOMEventAsync(Type, New CSEvent(Window.Base, RefName) With {.Window = Window})
    End Sub

End Class
