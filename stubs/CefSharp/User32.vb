' Stand-in for the two user32.dll calls CSBrowser makes (ShowWindow, SetWindowPos): Windows DLLs
' are not to be had, so the same is done through WinForms on the control that owns the handle.
Namespace User32

    Public Enum ShowWindowCommands
        Hide = 0
        ShowNoActivate = 4
    End Enum

    Public Module NativeMethods

        Public Function ShowWindow(hWnd As IntPtr, nCmdShow As ShowWindowCommands) As Boolean
            Dim c = Control.FromHandle(hWnd)
            If c Is Nothing Then Return False
            ShowWindow = c.Visible
            If nCmdShow = ShowWindowCommands.Hide Then c.Hide() Else c.Show()
        End Function

        ''' <summary>Moves the window to X,Y (cx or cy below 0 keeps the size); an insert-after of -1
        ''' (HWND_TOPMOST) makes a form topmost.</summary>
        Public Function SetWindowPos(hWnd As IntPtr, hWndInsertAfter As IntPtr, X As Integer, Y As Integer, cx As Integer, cy As Integer, uFlags As UInteger) As Boolean
            Dim c = Control.FromHandle(hWnd)
            If c Is Nothing Then Return False
            c.Location = New Point(X, Y)
            If cx >= 0 And cy >= 0 Then c.Size = New Size(cx, cy)
            If hWndInsertAfter = New IntPtr(-1) AndAlso TypeOf c Is Form Then CType(c, Form).TopMost = True
            Return True
        End Function

    End Module

End Namespace
