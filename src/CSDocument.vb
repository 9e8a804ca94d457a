''' <summary>
''' A frame's document.
''' </summary>
Public Class CSDocument

    Public Event DOMEventAsync(Type As String, e As CSEvent)

    Public Class CSLocation
        Public Sub replace(Url As String)
            Throw New NotImplementedException
        End Sub
    End Class

    Public ReadOnly Property location As CSLocation
        Get
            Throw New NotImplementedException
        End Get
    End Property

    Public ReadOnly Property activeElement As CSHTMLElement
        Get
            Throw New NotImplementedException
        End Get
    End Property

    Public Sub AddEventHandler(Type As String)
        Throw New NotImplementedException
    End Sub

    Public Sub RemoveEventHandler(Type As String)
        Throw New NotImplementedException
    End Sub

End Class
