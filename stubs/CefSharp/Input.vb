' Stand-in for CEF's input handling in the WinForms control: the control's keys pass the
' KeyboardHandler (OnPreKeyEvent, OnKeyEvent) on the CEF thread and, unless handled, go to the page
' (Input.dispatchKeyEvent); its mouse goes to the page (Input.dispatchMouseEvent); the picture follows.
Namespace CefSharp.WinForms

    Partial Public Class ChromiumWebBrowser

        Protected Overrides Function IsInputKey(keyData As Keys) As Boolean
            Return True
        End Function

        Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
            MyBase.OnKeyDown(e)
            SendKey(KeyType.RawKeyDown, e.KeyCode, e.Modifiers)
        End Sub

        Protected Overrides Sub OnKeyUp(e As KeyEventArgs)
            MyBase.OnKeyUp(e)
            SendKey(KeyType.KeyUp, e.KeyCode, e.Modifiers)
        End Sub

        Protected Overrides Sub OnKeyPress(e As KeyPressEventArgs)
            MyBase.OnKeyPress(e)
            If e.KeyChar >= " "c Or e.KeyChar = vbCr Then SendKey(KeyType.Char, AscW(e.KeyChar), ModifierKeys, e.KeyChar)
        End Sub

        Private Sub SendKey(Type As KeyType, Code As Integer, Mods As Keys, Optional Text As String = "")
            Dim Flags = If(Mods.HasFlag(Keys.Shift), CefEventFlags.ShiftDown, 0) Or If(Mods.HasFlag(Keys.Control), CefEventFlags.ControlDown, 0) Or If(Mods.HasFlag(Keys.Alt), CefEventFlags.AltDown, 0)
            Cdp.Instance.Post(
                Sub()
                    Dim Shortcut As Boolean, h = KeyboardHandler
                    If h IsNot Nothing AndAlso (h.OnPreKeyEvent(Me, Me, Type, Code, Code, Flags, False, Shortcut) OrElse h.OnKeyEvent(Me, Me, Type, Code, Code, Flags, False)) Then Return
                    ' CDP modifiers: Alt 1, Ctrl 2, Shift 8.
                    Send("Input.dispatchKeyEvent", New With {.type = {"rawKeyDown", "keyDown", "keyUp", "char"}(Type), .windowsVirtualKeyCode = Code, .nativeVirtualKeyCode = Code,
                         .modifiers = If(Mods.HasFlag(Keys.Alt), 1, 0) Or If(Mods.HasFlag(Keys.Control), 2, 0) Or If(Mods.HasFlag(Keys.Shift), 8, 0), .text = Text, .unmodifiedText = Text})
                    RequestPaint()
                End Sub)
        End Sub

        Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
            MyBase.OnMouseMove(e)
            SendMouse("mouseMoved", e)
        End Sub

        Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
            MyBase.OnMouseDown(e)
            Focus()
            SendMouse("mousePressed", e)
        End Sub

        Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
            MyBase.OnMouseUp(e)
            If e.Button = MouseButtons.Right Then RightClick(e) Else SendMouse("mouseReleased", e)
        End Sub

        Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
            MyBase.OnMouseWheel(e)
            SendMouse("mouseWheel", e)
        End Sub

        ''' <summary>Right click: the MenuHandler's part (context menu issue) goes here.</summary>
        Partial Private Sub RightClick(e As MouseEventArgs)
        End Sub

        Private Sub SendMouse(Type As String, e As MouseEventArgs)
            If SessionId Is Nothing Or e.Button = MouseButtons.Right Then Return
            Send("Input.dispatchMouseEvent", New With {.type = Type, .x = e.X, .y = e.Y, .button = If(e.Button = MouseButtons.Left, "left", "none"),
                 .buttons = If(e.Button = MouseButtons.Left, 1, 0), .clickCount = If(Type = "mouseMoved", 0, Math.Max(e.Clicks, 1)), .deltaX = 0, .deltaY = -e.Delta})
            If Type <> "mouseMoved" Then RequestPaint()
        End Sub

    End Class

End Namespace
