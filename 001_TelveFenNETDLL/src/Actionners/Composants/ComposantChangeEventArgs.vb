' Event data describing one component change: the event kind, the MIDI note involved and an
' integer delta, all fixed at construction and exposed through read-only properties.
Namespace Actionners.Composants
    Public Class ComposantChangeEventArgs
        Inherits EventArgs

#Region "Declarations"
        ''' <summary>
        ''' Starts as EventType.None, but the class's only constructor always overwrites it with the
        ''' caller's value.
        ''' </summary>
        Private _Event As Composant.EventType = Composant.EventType.None
        Private _newNote As Midi.MidiNote
        Private _DeltaValue As Integer
#End Region

#Region "Properties"

        Public ReadOnly Property [Event]() As Composant.EventType
            Get
                Return _Event
            End Get
        End Property

        Public ReadOnly Property NewNote() As Midi.MidiNote
            Get
                Return _newNote
            End Get
        End Property

        Public ReadOnly Property DeltaValue() As Integer
            Get
                Return _DeltaValue
            End Get
        End Property

#End Region

#Region "Constructors"
        ''' <summary>
        ''' Copies the three values as given, with no range or null checks.
        ''' </summary>
        Public Sub New(ByVal newEventType As Composant.EventType, ByVal newNote As Midi.MidiNote, ByVal DeltaValue As Integer)
            MyBase.New()
            Me._Event = newEventType
            Me._newNote = newNote
            Me._DeltaValue = DeltaValue
        End Sub
#End Region

    End Class
End Namespace
