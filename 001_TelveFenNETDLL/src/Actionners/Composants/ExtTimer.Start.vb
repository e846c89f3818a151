Namespace Actionners.Composants
Partial Public Class ExtTimer

    ''' <summary>
    ''' Plays the timer's events from the first one. A worker thread that has ended after its idle
    ''' time is started again.
    ''' </summary>
    Friend Sub SetTimerStart()
        SyncLock SyncRoot
            SyncLock _threadLock
                If _thread IsNot Nothing AndAlso _thread.IsAlive Then
                    _TimerThread.Rearm()
                Else
                    _TimerThread.Start()
                    _thread = New Threading.Thread(AddressOf _TimerThread.ThreadProc)
                    _thread.IsBackground = True
                    _thread.Start()
                End If
            End SyncLock
        End SyncLock
    End Sub

End Class
End Namespace
