''' <summary>
''' An input element. Cache keeps attributes read once, so handlers need not ask the page again.
''' </summary>
Public Class CSInput : Inherits CSHTMLElement

    Public ReadOnly Cache As New Dictionary(Of String, String)

    Friend Sub New(Element As CSHTMLElement)
        Throw New NotImplementedException
    End Sub

    Public ReadOnly Property type As String
        Get
            Throw New NotImplementedException
        End Get
    End Property

    Public ReadOnly Property name As String
        Get
            Throw New NotImplementedException
        End Get
    End Property

    Public ReadOnly Property id As String
        Get
            Throw New NotImplementedException
        End Get
    End Property

    Public Property value As String
        Get
            Throw New NotImplementedException
        End Get
        Set
            Throw New NotImplementedException
        End Set
    End Property

    Public ReadOnly Property form As CSForm
        Get
            Throw New NotImplementedException
        End Get
    End Property

    Public Sub InsertText(Text As String, Flag As Boolean)
        Throw New NotImplementedException
    End Sub

End Class
