''' <summary>A frame's document: an element whose $0 is the document itself.</summary>
Public Class CSDocument : Inherits CSHTMLElement

    Friend Sub New(Window As CSWindow)
        ' Element id -1 is what Evaluate hands to DOM.el for this document.
        MyBase.New(Window, -1)
    End Sub

    Public Class CSLocation
        Friend Document As CSDocument
        Public Sub replace(Url As String)
            Document.Evaluate($"location.replace({DOMBase.JsString(Url)})")
        End Sub
    End Class

    Public ReadOnly Property location As CSLocation
        Get
            ' A new CSLocation on each read, holding only this document, so replace runs
            ' location.replace in this frame with the url quoted by JsString.
            Return New CSLocation With {.Document = Me}
        End Get
    End Property

    Public ReadOnly Property activeElement As CSHTMLElement
        Get
            ' Goes through Window.Element, so a focused input comes back as a CSInput.
            Return Window.Element("document.activeElement")
        End Get
    End Property

End Class
