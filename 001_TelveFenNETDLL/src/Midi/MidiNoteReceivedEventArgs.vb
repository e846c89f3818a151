Namespace Midi
    ''' <summary>
    ''' MidiNoteReceived Event arguments
    ''' </summary>
    ''' <remarks></remarks>
Public Class MidiNoteReceivedEventArgs
    Inherits EventArgs


    Private _newNote As MidiNote


    ''' <summary>
    ''' The note is kept by reference, so every handler shares the same MidiNote object.
    ''' </summary>
    Public Sub New(ByVal newNote As MidiNote)
        _newNote = newNote
    End Sub


    Public ReadOnly Property NewNote() As MidiNote
        Get
            Return (_newNote)
        End Get
    End Property

End Class
End Namespace
