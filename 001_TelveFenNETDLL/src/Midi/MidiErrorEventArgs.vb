' Event data pairing a port name with an exception; MidiIn raises it for failed connects and for
' incoming messages it cannot turn into notes.
Namespace Actionners.Midi

    ''' <summary>
    ''' MidiConnectionError Event arguments
    ''' </summary>
    ''' <remarks></remarks>
Public Class MidiErrorEventArgs
    Inherits EventArgs


    Private _ex As Exception
    Private _PortName As String


    ''' <summary>
    ''' Leaves PortName and Exception as Nothing.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal portName As String, ByVal ex As Exception)
        _PortName = portName
        _ex = ex
    End Sub


    Public ReadOnly Property PortName() As String
        Get
            Return (_PortName)
        End Get
    End Property

    Public ReadOnly Property Exception() As Exception
        Get
            Return (_ex)
        End Get
    End Property

End Class
End Namespace
