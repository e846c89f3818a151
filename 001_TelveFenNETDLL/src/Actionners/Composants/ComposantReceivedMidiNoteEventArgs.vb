Namespace Actionners.Composants
    ''' <summary>
    ''' Event data carrying the MIDI note a part received. The note is set once and only read
    ''' afterwards.
    ''' </summary>
    Public Class ComposantReceivedMidiNoteEventArgs
        Inherits EventArgs

#Region "Declarations"
        Private _newNote As Midi.MidiNote
#End Region

#Region "Properties"

        Public ReadOnly Property NewNote() As Midi.MidiNote
            Get
                Return _newNote
            End Get
        End Property

#End Region

#Region "Constructors"
        Public Sub New(ByVal newNote As Midi.MidiNote)
            MyBase.New()
            Me._newNote = newNote
        End Sub
#End Region

    End Class
End Namespace
