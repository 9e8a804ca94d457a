''' <summary>
''' A page event kept by the page script in DOM.Ref under RefName.
''' </summary>
Public Class CSEvent

    Friend Sub New(View As DOMBase, RefName As String)
    End Sub

    Public ReadOnly Property target As CSHTMLElement
        Get
            Throw New NotImplementedException
        End Get
    End Property

    Public ReadOnly Property keyCode As Integer
        Get
            Throw New NotImplementedException
        End Get
    End Property

End Class
