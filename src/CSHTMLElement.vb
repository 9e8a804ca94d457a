''' <summary>
''' A page element, evaluated in its own frame with $0 standing for the element.
''' </summary>
Public Class CSHTMLElement

    Public Event DOMEventAsync(Type As String, e As CSEvent)

    Public Function Evaluate(Script As String) As Object
        Throw New NotImplementedException
    End Function

    Public Sub click()
        Throw New NotImplementedException
    End Sub

    Public Function querySelector(Query As String) As CSHTMLElement
        Throw New NotImplementedException
    End Function

    Public Function getBoundingClientRect() As Rectangle
        Throw New NotImplementedException
    End Function

    Public Sub AddEventHandler(Type As String)
        Throw New NotImplementedException
    End Sub

    Public Sub RemoveEventHandler(Type As String)
        Throw New NotImplementedException
    End Sub

End Class
