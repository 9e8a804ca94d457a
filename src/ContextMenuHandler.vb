Imports CefSharp

''' <summary>
''' One instance serves every browser (Locals.MenuHandler). The right click is joined to
''' DOMView.RaiseMenuEvent in a later step.
''' </summary>
Friend Class ContextMenuHandler
    Implements IContextMenuHandler
End Class
