' Stand-in for CEF's input: keys pass the KeyboardHandler (CEF thread) and, unless handled, reach the
' page (Input.dispatchKeyEvent), as the mouse does (Input.dispatchMouseEvent).
Namespace CefSharp.WinForms

    Partial Public Class ChromiumWebBrowser

        Protected Overrides Function IsInputKey(keyData As Keys) As Boolean
            Return True
        End Function

        Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
            MyBase.OnKeyDown(e) : SendKey(KeyType.RawKeyDown, e.KeyCode, e.Modifiers)
        End Sub

        Protected Overrides Sub OnKeyUp(e As KeyEventArgs)
            MyBase.OnKeyUp(e) : SendKey(KeyType.KeyUp, e.KeyCode, e.Modifiers)
        End Sub

        Protected Overrides Sub OnKeyPress(e As KeyPressEventArgs)
            MyBase.OnKeyPress(e)
            If e.KeyChar >= " "c Or e.KeyChar = vbCr Then SendKey(KeyType.Char, AscW(e.KeyChar), ModifierKeys, e.KeyChar)
        End Sub

        Private Sub SendKey(Type As KeyType, Code As Integer, Mods As Keys, Optional Text As String = "")
            Dim m = CInt(Mods) >> 16 ' Shift 1, Ctrl 2, Alt 4: CEF's flags are twice that
            Dim n = CType(Code, Keys).ToString, i = Array.IndexOf("Back Left Up Right Down Prior Next Menu ControlKey ShiftKey Return".Split, n)
            If i >= 0 Then n = "Backspace ArrowLeft ArrowUp ArrowRight ArrowDown PageUp PageDown Alt Control Shift Enter".Split()(i)
            Dim Dom = If(n.Length = 1, "Key" & n, If(n Like "D#", "Digit" & n(1), n)), Key = If(Text > "", Text, If(n.Length = 1, If(m And 1, n, n.ToLower), If(n Like "D#", n(1), n)))
            Cdp.Instance.Post(
                Sub()
                    Dim h = KeyboardHandler, Shortcut As Boolean
                    ' OnKeyEvent runs here before the page sees the key, whereas CEF calls it only
                    ' after the page has had its chance. A true from either call keeps the key
                    ' from the page, and the native key code only repeats the Windows one.
                    If h IsNot Nothing AndAlso (h.OnPreKeyEvent(Me, Me, Type, Code, Code, m * 2, False, Shortcut) OrElse h.OnKeyEvent(Me, Me, Type, Code, Code, m * 2, False)) Then Return
                    Send("Input.dispatchKeyEvent", New With {.type = {"rawKeyDown", "keyDown", "keyUp", "char"}(Type), .windowsVirtualKeyCode = Code, .key = Key, .code = Dom,
                         .modifiers = (m And 2) Or (m And 1) * 8 Or m \ 4, .text = Text})
                    RequestPaint()
                End Sub)
        End Sub

        Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
            MyBase.OnMouseMove(e) : SendMouse("mouseMoved", e)
        End Sub

        Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
            MyBase.OnMouseDown(e) : Focus() : SendMouse("mousePressed", e)
        End Sub

        Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
            MyBase.OnMouseUp(e)
            If e.Button = MouseButtons.Right Then RightClick(e) Else SendMouse("mouseReleased", e)
        End Sub

        Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
            MyBase.OnMouseWheel(e) : SendMouse("mouseWheel", e)
        End Sub

        ''' <summary>The right click to the page (Requests.vb).</summary>
        Partial Private Sub RightClick(e As MouseEventArgs)
        End Sub

        Private Sub SendMouse(Type As String, e As MouseEventArgs)
            If SessionId Is Nothing Or e.Button = MouseButtons.Right Then Return
            Dim Left = e.Button = MouseButtons.Left
            Send("Input.dispatchMouseEvent", New With {.type = Type, .x = e.X, .y = e.Y, .button = If(Left, "left", "none"), .clickCount = If(Left, 1, 0), .deltaX = 0, .deltaY = -e.Delta})
            If Type <> "mouseMoved" Then RequestPaint()
        End Sub

    End Class

End Namespace
