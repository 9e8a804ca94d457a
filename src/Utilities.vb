Public Module Utilities

    ''' <summary>The task's result, or the default after ms milliseconds or when the task failed. WinForms
    ''' messages keep running meanwhile, so Invoke calls from CEF threads are not blocked.</summary>
    Public Function Await(Of T)(Task As Task(Of T), ms As Integer) As T
        If Pump(Task, ms) AndAlso Task.Status = TaskStatus.RanToCompletion Then Return Task.Result
        Return Nothing
    End Function

    Public Sub Await(Task As Task, ms As Integer)
        Pump(Task, ms)
    End Sub

    Private Function Pump(Task As Task, ms As Integer) As Boolean
        If Task Is Nothing Then Return False
        Dim sw = Stopwatch.StartNew, h = CType(Task, IAsyncResult).AsyncWaitHandle
        Do Until Task.IsCompleted OrElse sw.ElapsedMilliseconds >= ms
            Application.DoEvents()
            h.WaitOne(5)
        Loop
        Return Task.IsCompleted
    End Function

    Public ReadOnly Property CookieManager As CefSharp.ICookieManager
        Get
            Return CefSharp.Cef.GetGlobalCookieManager()
        End Get
    End Property

    ''' <summary>The element as an input proxy, Nothing for Nothing.</summary>
    Public Function CSInput(Element As CSHTMLElement) As CSInput
        If Element Is Nothing Then Return Nothing
        Return New CSInput(Element)
    End Function

End Module
