' Describes one MIDI port by name only; MidiIn.ListPorts creates one for each available input
' port.
Namespace Actionners.Midi
''' <summary>
''' Port information class.
''' </summary>
''' <remarks></remarks>
Public Class MidiPortInformation
    Inherits ItemBase

    Public Sub New()
        MyBase.New("(MidiPortInformation)")

    End Sub

    Public Sub New(ByVal name As String)
        MyBase.New(name)

    End Sub


End Class
End Namespace
