Imports CefSharp

''' <summary>
''' One instance serves every browser (Locals.LifeSpanHandler). Popups and closing are joined to the
''' views in a later step; until then CEF's defaults apply.
''' </summary>
Friend Class LifeSpanHandler
    Implements ILifeSpanHandler

    Private Function OnBeforePopup(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame, targetUrl As String, targetFrameName As String, targetDisposition As WindowOpenDisposition, userGesture As Boolean, popupFeatures As IPopupFeatures, windowInfo As IWindowInfo, browserSettings As IBrowserSettings, ByRef noJavascriptAccess As Boolean, ByRef newBrowser As IWebBrowser) As Boolean Implements ILifeSpanHandler.OnBeforePopup
        Return False
    End Function

    Private Function DoClose(chromiumWebBrowser As IWebBrowser, browser As IBrowser) As Boolean Implements ILifeSpanHandler.DoClose
        Return False
    End Function

End Class
