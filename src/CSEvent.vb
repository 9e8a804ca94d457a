''' <summary>A page event kept by the page script in DOM.Ref under RefName, in the main frame unless
''' Window says otherwise.</summary>
Public Class CSEvent

    Friend Window As CSWindow
    Private ReadOnly Ref As String

    Friend Sub New(View As DOMBase, RefName As String)
        Window = View.window : Ref = $"DOM.Ref[{DOMBase.JsString(RefName)}]"
    End Sub

    Public ReadOnly Property target As CSHTMLElement
        Get
            Return Window.Element($"{Ref}.target")
        End Get
    End Property

    Public ReadOnly Property keyCode As Integer
        Get
            Return Window.Eval($"{Ref}.keyCode")
        End Get
    End Property

End Class
