' Exception for failures to connect to a MIDI port, optionally wrapping the underlying cause;
' MidiIn.Connect raises it inside a ConnectionError event.
Imports System.Runtime.Serialization

Namespace Actionners.Midi
''' <summary>
''' An exception class for MIDI connection problems.
''' </summary>
''' <remarks></remarks>
<Serializable()> _
Public Class MidiConnectionErrorException
    Inherits Exception

    ''' <summary>
    ''' Without arguments, the message is a fixed default.
    ''' </summary>
    Public Sub New()
        MyBase.New("Unable to connect.")
    End Sub

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

    ''' <summary>
    ''' Serialization constructor, needed for this Serializable exception to be rebuilt.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub


End Class
End Namespace
