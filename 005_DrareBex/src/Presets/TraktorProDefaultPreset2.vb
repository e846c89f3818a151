' Extends the Traktor Pro default preset by rebuilding each deck's pitch pot once the base setup
' has run. Each pot gets soft takeover, a non-endless range and a single control-change event on
' controller &H44 in each direction.
Option Strict On
Option Explicit On
Imports TelveFenNET_DLL.Actionners.Composants
Imports TelveFenNET_DLL.Actionners

Namespace Presets
    <Serializable()> _
    Class TraktorProDefaultPreset2
        Inherits TraktorProDefaultPreset

#Region "ctor"
        Public Sub New(ByVal name As String, ByVal realComposants As ComposantCollection)
            MyBase.New(name, realComposants)
        End Sub
#End Region

#Region "Methods"
        ''' <summary>
        ''' Base initialization runs first and inside the same SyncRoot lock, so the pitch pots are
        ''' reconfigured after the base setup. The pitch step is skipped when Controller is Nothing.
        ''' </summary>
        Public Overrides Sub InitVirtualComposants()
            SyncLock SyncRoot
                MyBase.InitVirtualComposants()
                If Controller IsNot Nothing Then
                    ' Covers every value of the Decks enum.
                    For Each Deck As Decks In System.Enum.GetValues(GetType(Decks))
                        'Pitch
                        InitPitch(Deck)
                    Next
                End If
            End SyncLock
        End Sub

        Private Sub InitPitch(ByVal Deck As Decks)
            _Pot_Pitch(Deck).SoftTakeover = True
            _Pot_Pitch(Deck).IsEndless = False
            With _Pot_Pitch(Deck)
                With .NotesOut
                    ' Clearing before adding leaves one outgoing event even if initialization runs
                    ' again.
                    .Clear()
                    .Add(New NoteEvent(Composant.EventType.Change, NoteEvent.NoteFuncType.ControlChange, Midi.Channel.Chan1, &H44, NoteEvent.CompareSourceType.ComposantValue, NoteEvent.OperationType.AEqualB, NoteEvent.CompareSourceType.MidiNoteVelocity, &H0))
                End With
                With .NotesIn
                    .Clear()
                    ' Unlike the outgoing event, this one compares against the incoming MIDI
                    ' velocity rather than the composant value.
                    .Add(New NoteEvent(Composant.EventType.Change, NoteEvent.NoteFuncType.ControlChange, Midi.Channel.Chan1, &H44, NoteEvent.CompareSourceType.MidiNoteVelocity, NoteEvent.OperationType.AEqualB, NoteEvent.CompareSourceType.MidiNoteVelocity, &H0))
                End With
            End With
            ' Events are built on Chan1, then the deck is passed to SetCompChannel.
            SetCompChannel(_Pot_Pitch(Deck), Deck)
        End Sub
#End Region

    End Class

End Namespace
