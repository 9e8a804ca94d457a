''' <summary>Event arguments. They travel ByRef to the handlers, so a handler's changes come back.</summary>
Public Module Structures

    Public Structure WindowLoadingArgs
        Public Window As CSWindow
    End Structure

    Public Structure RequestArgs
        Public Url, Method As String
        Public ResourceType As CefSharp.ResourceType
        Public RequestFlags As CefSharp.UrlRequestFlags
    End Structure

    Public Structure JavascriptMessageArgs
        Public Message As Object
        ''' <summary>Returned to the script that sent the message.</summary>
        Public Response As Object
    End Structure

    Public Structure CSKeyEventArgs
        Public Alt, Ctrl, Shift As Boolean
        Public Keycode As Integer
        Public KeyType As CefSharp.KeyType
        ''' <summary>True keeps the key from the page.</summary>
        Public Cancel As Boolean
    End Structure

    Public Structure CSChangeEventArgs
        Public Type As String
        Public ChangeEvent As CSEvent
    End Structure

    Public Structure CSMouseEventArgs
        ''' <summary>True for the "_after" events, raised after the page has seen the event.</summary>
        Public After As Boolean
        Public Type As String
        Public MouseEvent As CSEvent
        Public Cancel As Boolean
    End Structure

    Public Structure CSContextMenuArgs
        Public MouseEvent As CSEvent
        ''' <summary>True stops the host's ContextMenuStrip from showing.</summary>
        Public Cancel As Boolean
    End Structure

    Public Structure CSDialogOpeningArgs
        Public Type As CefSharp.CefJsDialogType
        Public Message, Prompt As String
        Public Status As ReturnStatus
        Public Response As String
    End Structure

    Public Structure NewWindowRequestedArgs
        ''' <summary>A handler may supply the DOMView that shows the popup.</summary>
        Public Browser As DOMView
        Public Type As PopupType
        Public Rect As Rectangle
    End Structure

    ' A stored login; PassValue is set by SetPassword and read by GetPassword.
    Public Structure AutoFillItem
        Public Domain, UserName, UserValue, PassName, PassValue As String
    End Structure

End Module
