''' <summary>Waits on the UI thread for a signal from any thread while WinForms messages keep running.
''' The signal is latched, so a reply that beats the Wait still releases it; setting TimeOut clears it.</summary>
Public Class WaitEvent

    Private ReadOnly Signal As New Threading.ManualResetEventSlim
    Private _TimeOut As Integer = 5000

    ''' <summary>Milliseconds Wait gives up after. Setting it starts a new wait.</summary>
    Public WriteOnly Property TimeOut As Integer
        Set(value As Integer)
            _TimeOut = value
            Signal.Reset()
        End Set
    End Property

    ''' <summary>True when Continue was called, False after TimeOut.</summary>
    Public Function Wait() As Boolean
        Dim sw = Stopwatch.StartNew
        Do
            Application.DoEvents()
            If Signal.Wait(5) Then Signal.Reset() : Return True
        Loop While sw.ElapsedMilliseconds < _TimeOut
        Return False
    End Function

    Public Sub [Continue]()
        Signal.Set()
    End Sub

End Class
