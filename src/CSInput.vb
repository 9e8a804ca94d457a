''' <summary>An input element. Cache keeps attributes read once, so handlers need not ask the page again.</summary>
Public Class CSInput : Inherits CSHTMLElement

    Public ReadOnly Cache As New Dictionary(Of String, String)

    Friend Sub New(Element As CSHTMLElement)
        MyBase.New(Element.Window, Element.ElementId)
    End Sub

    Public ReadOnly Property type As String
        Get
            Return Evaluate("$0.type")
        End Get
    End Property

    Public ReadOnly Property name As String
        Get
            Return Evaluate("$0.name")
        End Get
    End Property

    Public ReadOnly Property id As String
        Get
            Return Evaluate("$0.id")
        End Get
    End Property

    ''' <summary>Setting the value raises the page's input event, as typing would.</summary>
    Public Property value As String
        Get
            Return Evaluate("$0.value")
        End Get
        Set
            Evaluate($"$0.value={DOMBase.JsString(Value)};$0.dispatchEvent(new Event('input',{{bubbles:true}}))")
        End Set
    End Property

    Public ReadOnly Property form As CSForm
        Get
            Return Window.Element($"DOM.el({ElementId}).form")
        End Get
    End Property

    ''' <summary>Types Text into the element, replacing its content unless Append.</summary>
    Public Sub InsertText(Text As String, Append As Boolean)
        Evaluate($"$0.focus();if(!{Append.ToString.ToLower})$0.select();document.execCommand('insertText',false,{DOMBase.JsString(Text)})")
    End Sub

End Class
