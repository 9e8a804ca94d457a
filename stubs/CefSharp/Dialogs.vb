' Stand-in for CEF's page dialogs: alert, confirm and prompt (Page.javascriptDialogOpening) go to
' the JsDialogHandler on the CEF thread; its callback answers the page (Page.handleJavaScriptDialog).
Namespace CefSharp.WinForms

    Partial Public Class ChromiumWebBrowser

        Private Class DialogCallback : Implements IJsDialogCallback
            Friend Browser As ChromiumWebBrowser
            Public Sub [Continue](success As Boolean, Optional userInput As String = "") Implements IJsDialogCallback.Continue
                Browser.Send("Page.handleJavaScriptDialog", New With {.accept = success, .promptText = If(userInput, "")})
                Browser.RequestPaint()
            End Sub
        End Class

        Private Sub OnDialog(Method As String, P As Dictionary(Of String, Object)) Handles Me.CdpEvent
            If Method <> "Page.javascriptDialogOpening" Then Return
            Dim Cb As New DialogCallback With {.Browser = Me}, Suppress As Boolean
            If P("type") = "beforeunload" Then Cb.Continue(True) : Return
            Dim Type = If(P("type") = "confirm", CefJsDialogType.Confirm, If(P("type") = "prompt", CefJsDialogType.Prompt, CefJsDialogType.Alert))
            If JsDialogHandler Is Nothing OrElse Not JsDialogHandler.OnJSDialog(Me, Me, P("url"), Type, P("message"), If(P.ContainsKey("defaultPrompt"), P("defaultPrompt"), ""), Cb, Suppress) Then Cb.Continue(Not Suppress)
        End Sub

    End Class

End Namespace
