Imports CefSharp

''' <summary>One instance serves every browser (Locals.MenuHandler). A right click raises DOMView.RaiseMenuEvent
''' on the UI thread; CEF's own menu is not shown.</summary>
Friend Class ContextMenuHandler
    Implements IContextMenuHandler

    Private Sub OnBeforeContextMenu(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame, parameters As IContextMenuParams, model As IMenuModel) Implements IContextMenuHandler.OnBeforeContextMenu
        Dim View = TryCast(CType(chromiumWebBrowser, Control).Parent, DOMView)
        If IsAvailable(View) Then View.BeginInvoke(Sub() View.RaiseMenuEvent(New CSContextMenuArgs))
    End Sub

End Class
