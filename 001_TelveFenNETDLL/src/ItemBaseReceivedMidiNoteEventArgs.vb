' Event arguments carrying one received MidiNote, set once in the constructor and exposed
' read-only through NewNote.
Imports TelveFenNET_DLL.Midi

Public Class ItemBaseReceivedMidiNoteEventArgs
    Inherits EventArgs

    Private _newNote As Midi.MidiNote

    Sub New(ByVal newNote As MidiNote)
        _newNote = newNote
    End Sub

    ReadOnly Property NewNote() As MidiNote
        Get
            Return _newNote
        End Get
    End Property

End Class
