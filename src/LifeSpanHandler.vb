Imports CefSharp

''' <summary>One instance serves every browser (Locals.LifeSpanHandler). A page's window.open asks the view
''' for the DOMView that shows the popup (NewWindowRequested, else a PopupFrm); window.close closes
''' the view.</summary>
Friend Class LifeSpanHandler
    Implements ILifeSpanHandler

    Private Function OnBeforePopup(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame, targetUrl As String, targetFrameName As String, targetDisposition As WindowOpenDisposition, userGesture As Boolean, popupFeatures As IPopupFeatures, windowInfo As IWindowInfo, browserSettings As IBrowserSettings, ByRef noJavascriptAccess As Boolean, ByRef newBrowser As IWebBrowser) As Boolean Implements ILifeSpanHandler.OnBeforePopup
        ' The browser control sits inside its DOMView, so the parent is the view.
        Dim View = TryCast(CType(chromiumWebBrowser, Control).Parent, DOMView)
        ' Returning False lets CEF go ahead with the popup itself.
        If Not IsAvailable(View) Then Return False
        ' NewPopup and NewWindow keep their kind, and any other disposition counts as a tab;
        ' missing features become 0, e.g. window.open with only width=400 gives (0, 0, 400, 0).
        Dim e As New NewWindowRequestedArgs With {
            .Type = If(targetDisposition = WindowOpenDisposition.NewPopup, PopupType.NewPopup, If(targetDisposition = WindowOpenDisposition.NewWindow, PopupType.NewWindow, PopupType.NewTab)),
            .Rect = New Rectangle(If(popupFeatures.X, 0), If(popupFeatures.Y, 0), If(popupFeatures.Width, 0), If(popupFeatures.Height, 0))}
        ' Invoke, not BeginInvoke, because newBrowser can only be set once the handler on the UI
        ' thread has filled in e.
        View.Invoke(Sub() View.RaiseNewWindowEvent(e))
        ' Nothing when the handler supplied no view.
        newBrowser = e.Browser?.Browser
        Return False
    End Function

    Private Function DoClose(chromiumWebBrowser As IWebBrowser, browser As IBrowser) As Boolean Implements ILifeSpanHandler.DoClose
        ' Taken as DOMBase, so any view built on it is told.
        Dim Base = TryCast(CType(chromiumWebBrowser, Control).Parent, DOMBase)
        If IsAvailable(Base) Then Base.RaiseBrowserCloseOnMain(CloseReason.None)
        ' False leaves CEF to go on closing the browser.
        Return False
    End Function

End Class
