Namespace Actionners.Midi
    ''' <summary>
    ''' MidiConnected Event arguments
    ''' </summary>
    ''' <remarks></remarks>
Public Class MidiConnectedEventArgs
    Inherits EventArgs


    Private _PortName As String


    ''' <summary>
    ''' The name is kept exactly as passed; PortName returns it unchanged, even when empty or
    ''' Nothing.
    ''' </summary>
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
