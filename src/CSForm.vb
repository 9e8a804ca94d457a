''' <summary>A form element.</summary>
Public Class CSForm : Inherits CSHTMLElement

    Friend Sub New(Window As CSWindow, Id As Long)
        MyBase.New(Window, Id)
    End Sub

    Public Sub submit()
        ' Runs the form's own submit() in its frame, with $0 bound by Evaluate.
        Evaluate("$0.submit()")
    End Sub

End Class
