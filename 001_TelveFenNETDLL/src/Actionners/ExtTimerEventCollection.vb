' Typed collection of ExtTimerEvent items; the ExtTimer thread copies it under SyncRoot on each
' pass.
Namespace Actionners
<Serializable()> _
Public Class ExtTimerEventCollection
    Inherits ItemBaseCollection(Of ExtTimerEvent)

End Class
End Namespace
