' Event data holding the disconnected port's name, which MidiIn.Close reads before closing the
' port.
Namespace Actionners.Midi
    ''' <summary>
    ''' MidiDisconnected Event arguments
    ''' </summary>
    ''' <remarks></remarks>
Public Class MidiDisconnectedEventArgs
    Inherits EventArgs


    Private _PortName As String


    Public Sub New(ByVal portName As String)
        _PortName = portName
    End Sub


    Public ReadOnly Property PortName() As String
        Get
            Return (_PortName)
        End Get
    End Property

End Class
End Namespace
