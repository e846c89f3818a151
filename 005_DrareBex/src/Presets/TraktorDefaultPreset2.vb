' A preset that keeps the base virtual components but then rebuilds the pitch potentiometer of
' each deck. Only when a controller is attached does every value of the Decks enum get its pitch
' pot set to soft takeover and non-endless. Its MIDI in and out mappings are also replaced by a
' single control change 68 on channel 1.
Imports TelveFenNET_DLL.Actionners.Composants
Imports TelveFenNET_DLL.Actionners
Imports TelveFenNET_DLL.Actionners.Midi

Namespace Presets
    <Serializable()>
    Friend Class TraktorDefaultPreset2
        Inherits TraktorBasePreset


        Public Sub New(name As String, realComposants As ComposantCollection)
            MyBase.New(name, realComposants)
        End Sub


        Public Overrides Sub InitVirtualComposants()
            SyncLock SyncRoot
                ' The base setup runs first, so the pitch settings below overwrite anything it may
                ' have set for these pots.
                MyBase.InitVirtualComposants()

                If Controller IsNot Nothing Then
                    For Each d As Decks In [Enum].GetValues(GetType(Decks))


                        InitPitch(d)
                    Next d
                End If
            End SyncLock
        End Sub


        Private Sub InitPitch(Deck As Decks)
            _Pot_Pitch(Deck).SoftTakeover = True
            _Pot_Pitch(Deck).IsEndless = False
            With _Pot_Pitch(Deck)
                With .NotesOut
                    ' Clearing before adding leaves exactly one outgoing mapping, so running the
                    ' setup again does not pile up duplicates.
                    .Clear()
                    .Add(New NoteEvent(Composant.EventType.Change, NoteEvent.NoteFuncType.ControlChange, Channel.Chan1, CByte(68), NoteEvent.CompareSourceType.ComposantValue, NoteEvent.OperationType.AEqualB, NoteEvent.CompareSourceType.ComposantDeltaValue, 0))
                End With
                With .NotesIn
                    ' The incoming list is also cleared first; its single event compares the MIDI
                    ' note velocity where the outgoing one uses the component value.
                    .Clear()
                    .Add(New NoteEvent(Composant.EventType.Change, NoteEvent.NoteFuncType.ControlChange, Channel.Chan1, CByte(68), NoteEvent.CompareSourceType.MidiNoteVelocity, NoteEvent.OperationType.AEqualB, NoteEvent.CompareSourceType.ComposantDeltaValue, 0))
                End With
            End With
            SetCompChannel(_Pot_Pitch(Deck), Deck)
        End Sub

    End Class
End Namespace
