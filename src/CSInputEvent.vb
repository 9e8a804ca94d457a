''' <summary>An input event (beforeinput).</summary>
Public Class CSInputEvent : Inherits CSEvent

    Friend Sub New(View As DOMBase, RefName As String)
        MyBase.New(View, RefName)
    End Sub

End Class
