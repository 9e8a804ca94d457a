''' <summary>A page's window, one per frame. Its document and elements evaluate in that frame.</summary>
Public Class CSWindow

    Friend ReadOnly Base As DOMBase
    Friend ReadOnly Parent As CSWindow
    Public ReadOnly Property FrameId As Long
    Friend ReadOnly _frames As New Dictionary(Of Long, CSWindow)
    Friend Shared Waits As Integer ' proxies waiting: CSDOMHost holds listener events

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
            Return New CSDocument(Me)
        End Get
    End Property

    ''' <summary>The script's value in this frame; a failure, or a frame that is gone, throws.</summary>
    Friend Function Eval(Script As String) As Object
        Waits += 1
        Dim r = Utilities.Await(Base.Browser.GetBrowser.GetFrame(FrameId)?.EvaluateScriptAsync(Script), 5000)
        Waits -= 1
        If Not If(r?.Success, False) Then Throw New InvalidOperationException(r?.Message)
        Return r.Result
    End Function

    ''' <summary>A proxy for the element a script gives through DOM.ref: a CSInput for inputs, a CSForm for
    ''' forms. Nothing for no element.</summary>
    Friend Function Element(Script As String) As CSHTMLElement
        Dim r = CStr(Eval($"DOM.ref({Script})")).Split(","c)
        If r.Length < 2 Then Return Nothing
        Select Case r(1)
            Case "INPUT", "TEXTAREA" : Return New CSInput(New CSHTMLElement(Me, r(0)))
            Case "FORM" : Return New CSForm(Me, r(0))
            Case Else : Return New CSHTMLElement(Me, r(0))
        End Select
    End Function

End Class
