''' <summary>
''' A form element.
''' </summary>
Public Class CSForm : Inherits CSHTMLElement

    Public Sub submit()
        Throw New NotImplementedException
    End Sub

End Class
