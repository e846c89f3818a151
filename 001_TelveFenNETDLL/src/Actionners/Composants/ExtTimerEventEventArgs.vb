' Event data that wraps a single ExtTimerEvent supplied at construction and returns it unchanged
' through a read-only property.
Namespace Actionners.Composants
    Public Class ExtTimerEventEventArgs
        Inherits EventArgs

#Region "Declarations"
        Private _te As ExtTimerEvent
#End Region

#Region "Properties"

        Public ReadOnly Property ExtTimerEvent() As ExtTimerEvent
            Get
                Return _te
            End Get
        End Property

#End Region

#Region "Constructors"
        Public Sub New(ByVal newTimerEvent As ExtTimerEvent)
            Me._te = newTimerEvent
        End Sub
#End Region

    End Class
End Namespace
