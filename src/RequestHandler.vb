Imports CefSharp

''' <summary>One instance serves every browser (Locals.RequestHandler). It runs on the CEF thread and reaches
''' the owning DOMBase through the browser control's Parent.</summary>
Friend Class RequestHandler
    Implements IRequestHandler, IResourceRequestHandler

    ''' <summary>
    ''' Works only when the browser is a Control placed directly in a DOMBase; any other parent
    ''' gives Nothing, and each caller below handles that differently.
    ''' </summary>
    Private Function Owner(Browser As IWebBrowser) As DOMBase
        Return TryCast(CType(Browser, Control).Parent, DOMBase)
    End Function

    ''' <summary>
    ''' Only main-frame navigations reach the owner, so subframes always proceed; with no owner
    ''' Cancel stays False and the navigation also goes ahead.
    ''' </summary>
    Private Function OnBeforeBrowse(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame, request As IRequest, userGesture As Boolean, isRedirect As Boolean) As Boolean Implements IRequestHandler.OnBeforeBrowse
        Dim Cancel As Boolean
        If frame.IsMain Then Owner(chromiumWebBrowser)?.RaiseBeforeNavigateOnCEF(request, Cancel)
        Return Cancel
    End Function

    Private Function GetResourceRequestHandler(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame, request As IRequest, isNavigation As Boolean, isDownload As Boolean, requestInitiator As String, ByRef disableDefaultHandling As Boolean) As IResourceRequestHandler Implements IRequestHandler.GetResourceRequestHandler
        ' Returning this same instance sends every resource request to OnBeforeResourceLoad below.
        Return Me
    End Function

    ''' <summary>The main frame's request takes the method, headers and body of a pending ResHandler.</summary>
    Private Function OnBeforeResourceLoad(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame, request As IRequest, callback As IRequestCallback) As CefReturnValue Implements IResourceRequestHandler.OnBeforeResourceLoad
        Dim Base = Owner(chromiumWebBrowser), Cancel As Boolean
        ' Unlike OnBeforeBrowse, a browser without an owner has its resource loads cancelled.
        If Base Is Nothing Then Return CefReturnValue.Cancel
        Dim Res = Base.ResHandler
        ' ResHandler is read but not cleared here, so it is applied to each main-frame load while
        ' it is set.
        If Res IsNot Nothing And request.ResourceType = ResourceType.MainFrame Then
            request.Method = Res.Method
            For Each h In If(Res.Headers, {})
                ' Splits at the first colon only: "X-Time: 12:30" gives name X-Time and value
                ' 12:30, while a line without a colon gives one part that serves as both name and
                ' value.
                Dim p = h.Split({":"c}, 2)
                request.Headers(p.First.Trim) = p.Last.Trim
            Next
            request.PostData = Res.Bytes
        End If
        ' Handlers run after the rewrite, so they see the method and headers taken from
        ' ResHandler.
        Base.RaiseResourceRequestedOnCEF(request, Cancel)
        Return If(Cancel, CefReturnValue.Cancel, CefReturnValue.Continue)
    End Function

    Private Function GetAuthCredentials(chromiumWebBrowser As IWebBrowser, browser As IBrowser, originUrl As String, isProxy As Boolean, host As String, port As Integer, realm As String, scheme As String, callback As IAuthCallback) As Boolean Implements IRequestHandler.GetAuthCredentials
        Dim View = TryCast(Owner(chromiumWebBrowser), DOMView)
        ' True tells CEF the callback will be continued or cancelled later, so ShowAuthDialog has
        ' to answer it.
        If Not IsAvailable(View) Then Return False
        ' The view's AuthDlg answers later, on the UI thread.
        View.BeginInvoke(Sub() View.ShowAuthDialog(host, callback))
        Return True
    End Function

End Class
