Namespace Actionners.Midi
    ''' <summary>
    ''' MidiNoteReceived Event arguments
    ''' </summary>
    ''' <remarks></remarks>
Public Class MidiNoteReceivedEventArgs
    Inherits EventArgs


    Private _newNote As MidiNote
    Private _Sender As Composants.Composant
    Private _SenderEvent As Composants.Composant.EventType = Composants.Composant.EventType.None


    ''' <summary>
    ''' The note is kept by reference, so every handler shares the same MidiNote object.
    ''' </summary>
    Public Sub New(ByVal newNote As MidiNote)
        _newNote = newNote
    End Sub


    ''' <summary>
    ''' A note sent by a composant of a controller: the composant and the event that sent it.
    ''' </summary>
    Public Sub New(ByVal newNote As MidiNote, ByVal sender As Composants.Composant, ByVal senderEvent As Composants.Composant.EventType)
        _newNote = newNote
        _Sender = sender
        _SenderEvent = senderEvent
    End Sub

    Public ReadOnly Property Sender() As Composants.Composant
        Get
            Return (_Sender)
        End Get
    End Property

    Public ReadOnly Property SenderEvent() As Composants.Composant.EventType
        Get
            Return (_SenderEvent)
        End Get
    End Property

    Public ReadOnly Property NewNote() As MidiNote
        Get
            Return (_newNote)
        End Get
    End Property

End Class
End Namespace
