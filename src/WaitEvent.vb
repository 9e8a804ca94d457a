''' <summary>
''' Waits on the UI thread for a signal from any thread while WinForms messages keep running.
''' </summary>
''' <remarks>
''' The signal is latched, so a Continue that comes before Wait begins still releases it: the
''' callers send their request before they wait, and a quick reply may beat the Wait. Setting
''' TimeOut clears the latch. FetchDataUrl and FetchText set it before they send, NavigateWait just
''' after Navigate returns (a page cannot complete in that instant), so a signal left over from an
''' earlier page load or a late reply cannot release the next wait at once. Wait clears it again.
''' </remarks>
Public Class WaitEvent

    Private ReadOnly Signal As New Threading.ManualResetEventSlim
    Private _TimeOut As Integer = 5000

    ''' <summary>Milliseconds Wait gives up after. Setting it starts a new wait.</summary>
    Public Property TimeOut As Integer
        Get
            Return _TimeOut
        End Get
        Set(value As Integer)
            _TimeOut = value
            Signal.Reset()
        End Set
    End Property

    ''' <summary>True when Continue was called, False after TimeOut.</summary>
    Public Function Wait() As Boolean
        Dim sw = Stopwatch.StartNew
        Do
            ' DoEvents runs the Invoke calls of other threads, one of which may call Continue.
            Application.DoEvents()
            If Signal.Wait(5) Then Signal.Reset() : Return True
        Loop While sw.ElapsedMilliseconds < _TimeOut
        Return False
    End Function

    Public Sub [Continue]()
        Signal.Set()
    End Sub

End Class
