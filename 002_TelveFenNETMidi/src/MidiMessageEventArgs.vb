''' <summary>
''' Carries one short MIDI message as winmm packs it: status in the low byte, then the two data bytes.
''' </summary>
Public Class MidiMessageEventArgs
    Inherits EventArgs

    Private _MidiMessage As Integer

    Public Sub New(ByVal midiMessage As Integer)
        _MidiMessage = midiMessage
    End Sub

    Public ReadOnly Property MidiMessage() As Integer
        Get
            Return _MidiMessage
        End Get
    End Property

End Class
