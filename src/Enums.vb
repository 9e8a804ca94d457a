Public Module Enums

    Public Enum AutoListChangedType
        Added
        Updated
    End Enum

    Public Enum PageContentStatus
        Unknown
        Insecure
        Mixed
        Secure
    End Enum

    ''' <summary>UseDefault lets the view show its own dialog. True or False answers the page at once.</summary>
    Public Enum ReturnStatus
        UseDefault
        [True]
        [False]
    End Enum

    ''' <summary>How a page asked for a new window: a popup (window.open with features), a tab or a window.</summary>
    Public Enum PopupType
        NewPopup
        NewTab
        NewWindow
    End Enum

End Module
