' Carries the ExtTimerEvent that ExtTimer has just applied. The event is raised on the timer
' thread, so handlers run there.
Namespace Actionners
Public Class ExtTimerEventEventArgs
    Inherits EventArgs

    Private _te As ExtTimerEvent

    Public Sub New(ByVal newTimerEvent As ExtTimerEvent)
        _te = newTimerEvent
    End Sub

    Public ReadOnly Property ExtTimerEvent() As ExtTimerEvent
        Get
            Return _te
        End Get
    End Property

End Class
End Namespace
