''' <summary>
''' A page's window, one per frame. Its document and elements evaluate in that frame.
''' </summary>
Public Class CSWindow

    Friend ReadOnly Base As DOMBase
    Friend ReadOnly Parent As CSWindow
    Public ReadOnly Property FrameId As Long
    Friend ReadOnly _frames As New Dictionary(Of Long, CSWindow)

    Friend Sub New(Base As DOMBase, Parent As CSWindow, FrameId As Long)
        Me.Base = Base : Me.Parent = Parent : _FrameId = FrameId
    End Sub

    Public ReadOnly Property frames As CSWindow()
        Get
            Return _frames.Values.ToArray
        End Get
    End Property

    Public ReadOnly Property document As CSDocument
        Get
            Throw New NotImplementedException
        End Get
    End Property

End Class
