''' <summary>
''' Interframe timer of MasterModbus.MDBSend. ElapsedFlag turns True once IntervalValue ms have
''' passed since the last RestartTimer. It only reads a clock, so it needs no message loop and can
''' be restarted from the serial port's event thread.
''' </summary>
Public Class InterframeTimer
    Private ReadOnly _Clock As New Stopwatch

    ' Not 0 before MDBSend sets it, or a restart from ME_DataReceived would end reception at once.
    Public Property IntervalValue As Integer = 50

    Public ReadOnly Property ElapsedFlag As Boolean
        Get
            SyncLock _Clock
                Return _Clock.IsRunning And _Clock.ElapsedMilliseconds >= IntervalValue
            End SyncLock
        End Get
    End Property

    Public Sub RestartTimer()
        SyncLock _Clock
            _Clock.Restart()
        End SyncLock
    End Sub

    Public Sub OffTimer()
        SyncLock _Clock
            _Clock.Reset()
        End SyncLock
    End Sub
End Class
