' Reshapes one deck's loop, pitch-bend and effect controls for the KDJ500 default preset, both by
' rewriting existing components and by creating new ones. InitComp receives a deck value. It stops
' the loop buttons from reacting while disabled, and it rewrites the MIDI note lists of the
' loop-length LEDs, the loop-active button and the pitch-bend encoder. It then inserts two new
' endless groups: a loop-mode group of four generated buttons placed beside the loop-active
' button, and an effect-mode group under the bank-select button that switches between a Normal
' "Chained" set and an Alternative "Advanced" set. The deck's existing effect pots, buttons and
' LEDs move into the Advanced set, while twelve new components fill the Chained set and point by
' path at shared real components. The per-deck fields and _RealComposants must already hold their
' components before InitComp runs, and each reworked component passes through SetCompChannel with
' the deck once its notes are set.
Imports TelveFenNET_DLL.Controllers
Imports TelveFenNET_DLL.Actionners
Imports TelveFenNET_DLL.Controllers.KontrolFunctions
Imports TelveFenNET_DLL.Midi.Types
Imports TelveFenNET_DLL.Controllers.Interfaces


Namespace TelveFen
    Partial Public Class KDJ500
        Inherits Controller
#Region "Preset Trakotor"
        Partial Private Class TraktorProDefaultPreset
            Inherits TraktorBasePreset

            ''' <summary>
            ''' Runs once per deck value and works entirely on that deck's entries in the per-deck
            ''' component tables; the Chained components it creates are stored back into those
            ''' tables under the same deck key.
            ''' </summary>
            Private Sub InitComp(ByVal Deck As Decks)
                ' Holds each of the four loop-mode buttons while it is built inside the loop
                ' below.
                Dim LoopModeButton As Button
                Dim Index As Integer
                Dim IncreaseEvent, DecreaseEvent As NoteEvent
                ' Reused cursor that holds each existing effect component in turn while it is
                ' moved from the bank-select button into the Advanced set.
                Dim EffectComposant As Composant

                ' The eight loop buttons below all get the same two settings: while disabled they
                ' never send their state and never change their value, so a press on a disabled
                ' loop button has no effect here.
                With _Btn_Loop_Set_In(Deck)
                    .SendStateOnDisabled = Composant.SendStateType.Never
                    .ChangeValueOnDisabled = Composant.ChangeValueType.Never
                End With
                With _Btn_Loop_Active(Deck)
                    .SendStateOnDisabled = Composant.SendStateType.Never
                    .ChangeValueOnDisabled = Composant.ChangeValueType.Never
                End With
                With _Btn_Loop_Move_Forward(Deck)
                    .SendStateOnDisabled = Composant.SendStateType.Never
                    .ChangeValueOnDisabled = Composant.ChangeValueType.Never
                End With
                With _Btn_Loop_Move_Backward(Deck)
                    .SendStateOnDisabled = Composant.SendStateType.Never
                    .ChangeValueOnDisabled = Composant.ChangeValueType.Never
                End With
                With _Btn_Loop_length_1(Deck)
                    .SendStateOnDisabled = Composant.SendStateType.Never
                    .ChangeValueOnDisabled = Composant.ChangeValueType.Never
                End With
                With _Btn_Loop_length_2(Deck)
                    .SendStateOnDisabled = Composant.SendStateType.Never
                    .ChangeValueOnDisabled = Composant.ChangeValueType.Never
                End With
                With _Btn_Loop_length_3(Deck)
                    .SendStateOnDisabled = Composant.SendStateType.Never
                    .ChangeValueOnDisabled = Composant.ChangeValueType.Never
                End With
                With _Btn_Loop_length_4(Deck)
                    .SendStateOnDisabled = Composant.SendStateType.Never
                    .ChangeValueOnDisabled = Composant.ChangeValueType.Never
                End With

                ' The incoming notes of each loop-length LED are cleared and rebuilt, so any
                ' events it held before are dropped.
                With _Led_Loop_length_1(Deck).NotesIn
                    .Clear()
                    ' The LED turns on when the MIDI value of note 9 equals 0. LED 2 listens to
                    ' the same note but compares against 10, so LEDs 1 and 2 can never both match
                    ' the Equal test for the same value.
                    .Add(New NoteEvent(NoteEvent.EventType.ValueOn, NoteEvent.NoteFuncType.Note, Channel.Channel1, 9, NoteEvent.CompareSourceType.MidiValue, NoteEvent.OperationType.Equal, NoteEvent.CompareSourceType.FixedValue, 0))
                    ' The two ValueOff events on the same note carry no comparison
                    ' (OperationType.None), so they are not limited to the fixed values 0 and 7
                    ' written in them.
                    .Add(New NoteEvent(NoteEvent.EventType.ValueOff, NoteEvent.NoteFuncType.Note, Channel.Channel1, 9, NoteEvent.CompareSourceType.MidiValue, NoteEvent.OperationType.None, NoteEvent.CompareSourceType.FixedValue, 0))
                    .Add(New NoteEvent(NoteEvent.EventType.ValueOff, NoteEvent.NoteFuncType.Note, Channel.Channel1, 9, NoteEvent.CompareSourceType.MidiValue, NoteEvent.OperationType.None, NoteEvent.CompareSourceType.FixedValue, 7))
                End With
                ' Each component is given SetCompChannel with the deck only after its note list is
                ' complete, and every event here is first built on Channel1; an event added after
                ' this call would not have passed through it.
                SetCompChannel(_Led_Loop_length_1(Deck), Deck)
                ' This LED shares note 9 with LED 1 and lights on a value of 10 instead of 0.
                With _Led_Loop_length_2(Deck).NotesIn
                    .Clear()
                    .Add(New NoteEvent(NoteEvent.EventType.ValueOn, NoteEvent.NoteFuncType.Note, Channel.Channel1, 9, NoteEvent.CompareSourceType.MidiValue, NoteEvent.OperationType.Equal, NoteEvent.CompareSourceType.FixedValue, 10))
                    .Add(New NoteEvent(NoteEvent.EventType.ValueOff, NoteEvent.NoteFuncType.Note, Channel.Channel1, 9, NoteEvent.CompareSourceType.MidiValue, NoteEvent.OperationType.None, NoteEvent.CompareSourceType.FixedValue, 10))
                    .Add(New NoteEvent(NoteEvent.EventType.ValueOff, NoteEvent.NoteFuncType.Note, Channel.Channel1, 9, NoteEvent.CompareSourceType.MidiValue, NoteEvent.OperationType.None, NoteEvent.CompareSourceType.FixedValue, 7))
                End With
                SetCompChannel(_Led_Loop_length_2(Deck), Deck)
                ' LEDs 3 and 4 follow the same pattern on note 11, lighting on values 0 and 12
                ' respectively; their ValueOff events carry a fixed value of 6 where LEDs 1 and 2
                ' use 7.
                With _Led_Loop_length_3(Deck).NotesIn
                    .Clear()
                    .Add(New NoteEvent(NoteEvent.EventType.ValueOn, NoteEvent.NoteFuncType.Note, Channel.Channel1, 11, NoteEvent.CompareSourceType.MidiValue, NoteEvent.OperationType.Equal, NoteEvent.CompareSourceType.FixedValue, 0))
                    .Add(New NoteEvent(NoteEvent.EventType.ValueOff, NoteEvent.NoteFuncType.Note, Channel.Channel1, 11, NoteEvent.CompareSourceType.MidiValue, NoteEvent.OperationType.None, NoteEvent.CompareSourceType.FixedValue, 0))
                    .Add(New NoteEvent(NoteEvent.EventType.ValueOff, NoteEvent.NoteFuncType.Note, Channel.Channel1, 11, NoteEvent.CompareSourceType.MidiValue, NoteEvent.OperationType.None, NoteEvent.CompareSourceType.FixedValue, 6))
                End With
                SetCompChannel(_Led_Loop_length_3(Deck), Deck)
                With _Led_Loop_length_4(Deck).NotesIn
                    .Clear()
                    .Add(New NoteEvent(NoteEvent.EventType.ValueOn, NoteEvent.NoteFuncType.Note, Channel.Channel1, 11, NoteEvent.CompareSourceType.MidiValue, NoteEvent.OperationType.Equal, NoteEvent.CompareSourceType.FixedValue, 12))
                    .Add(New NoteEvent(NoteEvent.EventType.ValueOff, NoteEvent.NoteFuncType.Note, Channel.Channel1, 11, NoteEvent.CompareSourceType.MidiValue, NoteEvent.OperationType.None, NoteEvent.CompareSourceType.FixedValue, 12))
                    .Add(New NoteEvent(NoteEvent.EventType.ValueOff, NoteEvent.NoteFuncType.Note, Channel.Channel1, 11, NoteEvent.CompareSourceType.MidiValue, NoteEvent.OperationType.None, NoteEvent.CompareSourceType.FixedValue, 6))
                End With
                SetCompChannel(_Led_Loop_length_4(Deck), Deck)

                ' The group name gets the deck's enum name as a suffix, so deck B yields
                ' "Grp_Loop_Mode_Select_B" and each deck's group stays distinct.
                _Grp_Loop_Mode_Select(Deck) = CType(CreateComposant(Composant.ComposantType.Group, "Grp_Loop_Mode_Select_" & Deck.ToString("g"), 2, 2, 2), Group)
                ' The new group is added to the same collection that holds the loop-active button.
                ' This requires that button's Parent to be a ComposantCollection, otherwise the
                ' cast fails.
                CType(_Btn_Loop_Active(Deck).Parent, ComposantCollection).Add(_Grp_Loop_Mode_Select(Deck))
                With _Grp_Loop_Mode_Select(Deck)
                    ' The group is endless and always sends its state when the controller
                    ' connects. Its own note lists are cleared because the MIDI output comes from
                    ' the four buttons it holds.
                    .IsEndless = True
                    .SendStateOnControllerConnection = Composant.SendStateType.Always
                    With .NotesIn
                        .Clear()
                    End With
                    With .NotesOut
                        .Clear()
                    End With
                    ' Builds four buttons, one per loop mode. Each one is registered under its own
                    ' linked name and added to the group.
                    For Index = 1 To 4
                        ' The name carries both the index and the deck. For example, index 3 on
                        ' deck A gives "Btn_Loop_Mode_Select_3_A".
                        LoopModeButton = CType(CreateComposant(Composant.ComposantType.Button, "Btn_Loop_Mode_Select_" & Index.ToString() & "_" & Deck.ToString("g"), 2, 2, 2), Button)
                        With LoopModeButton
                            ' The button always sends its state when enabled. Its input list is
                            ' emptied, so it only emits notes and never reacts to incoming ones.
                            .SendStateOnEnabled = Composant.SendStateType.Always
                            With .NotesIn
                                .Clear()
                            End With
                            With .NotesOut
                                .Clear()
                                ' The output note is 31 + Index, which gives notes 32, 33, 34 and
                                ' 35 for the four buttons. The value it sends is taken from the
                                ' group selection rather than from the button itself.
                                .Add(New NoteEvent(NoteEvent.EventType.ValueChanged, NoteEvent.NoteFuncType.Note, Channel.Channel1, CByte(31 + Index), NoteEvent.CompareSourceType.GroupSelection, NoteEvent.OperationType.None, NoteEvent.CompareSourceType.FixedValue, 0))
                            End With
                            SetCompChannel(LoopModeButton, Deck)
                        End With
                        ' Outside the button's With block, the leading dot refers to the group
                        ' again. Each index adds a Normal linked entry named "Loop_Mode_1" to
                        ' "Loop_Mode_4", and the entry is created before it is looked up on the
                        ' next line.
                        .LinkedComposants.Add("Loop_Mode_" & Index.ToString(), NameAndComposant.SelectType.Normal, Nothing)
                        ' The button is placed in the linked entry just created for this index, so
                        ' each of the four entries holds exactly one button.
                        .Item("Loop_Mode_" & Index.ToString()).Add(LoopModeButton)
                    Next
                    ' Links the group to the deck's loop-active button through a SetEnabled
                    ' action, tying that button to the group.
                    .LinkedActionComposants.Add(_Btn_Loop_Active(Deck).Name, ActionAndComposant.ActionType.SetEnabled, NameAndComposant.SelectType.Normal, _Btn_Loop_Active(Deck))
                    SetCompChannel(_Grp_Loop_Mode_Select(Deck), Deck)
                End With

                ' The loop-active button loses all incoming notes. Its output is reduced to a
                ' single ValueOff event with no note function on note 0.
                With _Btn_Loop_Active(Deck)
                    With .NotesIn
                        .Clear()
                    End With
                    With .NotesOut
                        .Clear()
                        .Add(New NoteEvent(NoteEvent.EventType.ValueOff, NoteEvent.NoteFuncType.None, Channel.Channel1, 0, NoteEvent.CompareSourceType.Value, NoteEvent.OperationType.None, NoteEvent.CompareSourceType.FixedValue, 0))
                    End With
                End With
                SetCompChannel(_Btn_Loop_Active(Deck), Deck)

                ' The pitch-bend encoder's speed is capped at 63 and its output list is rebuilt
                ' with one event per turning direction, both on control change 36.
                With _Enc_PitchBend(Deck)
                    .MaxSpeed = 63
                    With .NotesOut
                        .Clear()
                        ' Clockwise steps carry a fixed value of 63 and counter-clockwise steps
                        ' carry 65, so the two directions are told apart by the value sent on the
                        ' same controller.
                        .Add(New NoteEvent(NoteEvent.EventType.Increase, NoteEvent.NoteFuncType.ControlChange, Channel.Channel1, 36, NoteEvent.CompareSourceType.MidiValue, NoteEvent.OperationType.None, NoteEvent.CompareSourceType.FixedValue, 63))
                        .Add(New NoteEvent(NoteEvent.EventType.Decrease, NoteEvent.NoteFuncType.ControlChange, Channel.Channel1, 36, NoteEvent.CompareSourceType.MidiValue, NoteEvent.OperationType.None, NoteEvent.CompareSourceType.FixedValue, 65))
                        ' The list was cleared just above, so these FindAll loops only reach the
                        ' two events added here. Increase events use speed mode Subtract and
                        ' Decrease events use Add.
                        For Each IncreaseEvent In .FindAll(NoteEvent.EventType.Increase)
                            IncreaseEvent.SpeedUseModeSourceA = NoteEvent.SpeedUseType.Subtract
                        Next
                        For Each DecreaseEvent In .FindAll(NoteEvent.EventType.Decrease)
                            DecreaseEvent.SpeedUseModeSourceA = NoteEvent.SpeedUseType.Add
                        Next
                    End With
                End With
                SetCompChannel(_Enc_PitchBend(Deck), Deck)

                With _Btn_Reverse(Deck)
                End With

                ' The effect-mode group is created with zeros for the numeric arguments, unlike
                ' the loop-mode group which uses 2, 2, 2.
                _Grp_Effect_Mode_Select(Deck) = CType(CreateComposant(Composant.ComposantType.Group, "Grp_Effect_Mode_Select_" & Deck.ToString("g"), 0, 0, 0), Group)
                ' The group is placed in the bank-select button's "OnPressed" collection, next to
                ' the effect components that the block below takes out of it.
                _Btn_Bank_Select(Deck)("OnPressed").Add(_Grp_Effect_Mode_Select(Deck))
                With _Grp_Effect_Mode_Select(Deck)
                    ' Note 79 drives this group on any value change, using its Value as the
                    ' comparison source. Its output list is cleared, so the group emits nothing
                    ' itself.
                    .IsEndless = True
                    With .NotesIn
                        .Clear()
                        .Add(New NoteEvent(NoteEvent.EventType.ValueChanged, NoteEvent.NoteFuncType.Note, Channel.Channel1, 79, NoteEvent.CompareSourceType.Value, NoteEvent.OperationType.None, NoteEvent.CompareSourceType.FixedValue, 0))
                    End With
                    With .NotesOut
                        .Clear()
                    End With
                    ' Two named sets are registered per deck: "Effect_Mode_Chained_<deck>" as the
                    ' Normal selection and "Effect_Mode_Advanced_<deck>" as the Alternative one.
                    ' Both must exist before the code below indexes them by name.
                    .LinkedComposants.Add("Effect_Mode_Chained_" & Deck.ToString("g"), NameAndComposant.SelectType.Normal, Nothing)
                    .LinkedComposants.Add("Effect_Mode_Advanced_" & Deck.ToString("g"), NameAndComposant.SelectType.Alternative, Nothing)
                    SetCompChannel(_Grp_Effect_Mode_Select(Deck), Deck)

                    ' Each of the twelve existing effect components (pots, buttons and LEDs 1 to
                    ' 4) is removed by name from the bank-select button's "OnPressed" collection
                    ' and then added to the Advanced set. Doing both steps for each one leaves
                    ' each component in only one of the two collections.
                    With _Btn_Bank_Select(Deck)
                        EffectComposant = _Pot_Effect_1(Deck)
                        ' Removal uses the component's Name, so the lookup depends on the name
                        ' under which the component was first added to "OnPressed".
                        .Item("OnPressed").Remove(EffectComposant.Name)
                        _Grp_Effect_Mode_Select(Deck)("Effect_Mode_Advanced_" & Deck.ToString("g")).Add(EffectComposant)
                        EffectComposant = _Pot_Effect_2(Deck)
                        .Item("OnPressed").Remove(EffectComposant.Name)
                        _Grp_Effect_Mode_Select(Deck)("Effect_Mode_Advanced_" & Deck.ToString("g")).Add(EffectComposant)
                        EffectComposant = _Pot_Effect_3(Deck)
                        .Item("OnPressed").Remove(EffectComposant.Name)
                        _Grp_Effect_Mode_Select(Deck)("Effect_Mode_Advanced_" & Deck.ToString("g")).Add(EffectComposant)
                        EffectComposant = _Pot_Effect_4(Deck)
                        .Item("OnPressed").Remove(EffectComposant.Name)
                        _Grp_Effect_Mode_Select(Deck)("Effect_Mode_Advanced_" & Deck.ToString("g")).Add(EffectComposant)
                        EffectComposant = _Btn_Effect_1(Deck)
                        .Item("OnPressed").Remove(EffectComposant.Name)
                        _Grp_Effect_Mode_Select(Deck)("Effect_Mode_Advanced_" & Deck.ToString("g")).Add(EffectComposant)
                        EffectComposant = _Btn_Effect_2(Deck)
                        .Item("OnPressed").Remove(EffectComposant.Name)
                        _Grp_Effect_Mode_Select(Deck)("Effect_Mode_Advanced_" & Deck.ToString("g")).Add(EffectComposant)
                        EffectComposant = _Btn_Effect_3(Deck)
                        .Item("OnPressed").Remove(EffectComposant.Name)
                        _Grp_Effect_Mode_Select(Deck)("Effect_Mode_Advanced_" & Deck.ToString("g")).Add(EffectComposant)
                        EffectComposant = _Btn_Effect_4(Deck)
                        .Item("OnPressed").Remove(EffectComposant.Name)
                        _Grp_Effect_Mode_Select(Deck)("Effect_Mode_Advanced_" & Deck.ToString("g")).Add(EffectComposant)
                        EffectComposant = _Led_Effect_1(Deck)
                        .Item("OnPressed").Remove(EffectComposant.Name)
                        _Grp_Effect_Mode_Select(Deck)("Effect_Mode_Advanced_" & Deck.ToString("g")).Add(EffectComposant)
                        EffectComposant = _Led_Effect_2(Deck)
                        .Item("OnPressed").Remove(EffectComposant.Name)
                        _Grp_Effect_Mode_Select(Deck)("Effect_Mode_Advanced_" & Deck.ToString("g")).Add(EffectComposant)
                        EffectComposant = _Led_Effect_3(Deck)
                        .Item("OnPressed").Remove(EffectComposant.Name)
                        _Grp_Effect_Mode_Select(Deck)("Effect_Mode_Advanced_" & Deck.ToString("g")).Add(EffectComposant)
                        EffectComposant = _Led_Effect_4(Deck)
                        .Item("OnPressed").Remove(EffectComposant.Name)
                        _Grp_Effect_Mode_Select(Deck)("Effect_Mode_Advanced_" & Deck.ToString("g")).Add(EffectComposant)
                    End With

                    ' The Chained set receives twelve new components: four pots, four buttons and
                    ' four LEDs, created in that order. Within each type, the numeric arguments
                    ' 80, 81, 82 and 83 match positions 1 to 4, and the same numbers are reused
                    ' across the three types.
                    With _Grp_Effect_Mode_Select(Deck)("Effect_Mode_Chained_" & Deck.ToString("g"))
                        ' The new pot is stored in the per-deck table, added to the Chained set,
                        ' and then pointed at a real component by path.
                        _Pot_Effect_Chained_1(Deck) = CType(CreateComposant(Composant.ComposantType.Potentiometer, "Pot_Effect_Chained_1_" & Deck.ToString("g"), 80, 0, 0), Potentiometer)
                        .Add(_Pot_Effect_Chained_1(Deck))
                        ' Decks A and C link to the real components with the _A suffix, and decks
                        ' B and D link to those with _B. For example, deck C's first chained pot
                        ' takes the path of "pot_one_A". A deck value outside A to D matches no
                        ' case and leaves the path unset.
                        Select Case Deck
                            Case Decks.A, Decks.C
                                ' The key is the enum member's name, here "pot_one_A", so
                                ' _RealComposants must hold an entry under exactly that string.
                                _Pot_Effect_Chained_1(Deck).LinkedComposantPath = _RealComposants(KDJPotType.pot_one_A.ToString("g")).Path
                            Case Decks.B, Decks.D
                                _Pot_Effect_Chained_1(Deck).LinkedComposantPath = _RealComposants(KDJPotType.pot_one_B.ToString("g")).Path
                        End Select
                        SetCompChannel(_Pot_Effect_Chained_1(Deck), Deck)

                        _Pot_Effect_Chained_2(Deck) = CType(CreateComposant(Composant.ComposantType.Potentiometer, "Pot_Effect_Chained_2_" & Deck.ToString("g"), 81, 0, 0), Potentiometer)
                        .Add(_Pot_Effect_Chained_2(Deck))
                        Select Case Deck
                            Case Decks.A, Decks.C
                                _Pot_Effect_Chained_2(Deck).LinkedComposantPath = _RealComposants(KDJPotType.pot_two_A.ToString("g")).Path
                            Case Decks.B, Decks.D
                                _Pot_Effect_Chained_2(Deck).LinkedComposantPath = _RealComposants(KDJPotType.pot_two_B.ToString("g")).Path
                        End Select
                        SetCompChannel(_Pot_Effect_Chained_2(Deck), Deck)

                        _Pot_Effect_Chained_3(Deck) = CType(CreateComposant(Composant.ComposantType.Potentiometer, "Pot_Effect_Chained_3_" & Deck.ToString("g"), 82, 0, 0), Potentiometer)
                        .Add(_Pot_Effect_Chained_3(Deck))
                        Select Case Deck
                            Case Decks.A, Decks.C
                                _Pot_Effect_Chained_3(Deck).LinkedComposantPath = _RealComposants(KDJPotType.pot_three_A.ToString("g")).Path
                            Case Decks.B, Decks.D
                                _Pot_Effect_Chained_3(Deck).LinkedComposantPath = _RealComposants(KDJPotType.pot_three_B.ToString("g")).Path
                        End Select
                        SetCompChannel(_Pot_Effect_Chained_3(Deck), Deck)

                        _Pot_Effect_Chained_4(Deck) = CType(CreateComposant(Composant.ComposantType.Potentiometer, "Pot_Effect_Chained_4_" & Deck.ToString("g"), 83, 0, 0), Potentiometer)
                        .Add(_Pot_Effect_Chained_4(Deck))
                        Select Case Deck
                            Case Decks.A, Decks.C
                                _Pot_Effect_Chained_4(Deck).LinkedComposantPath = _RealComposants(KDJPotType.pot_four_A.ToString("g")).Path
                            Case Decks.B, Decks.D
                                _Pot_Effect_Chained_4(Deck).LinkedComposantPath = _RealComposants(KDJPotType.pot_four_B.ToString("g")).Path
                        End Select
                        SetCompChannel(_Pot_Effect_Chained_4(Deck), Deck)

                        ' The chained buttons repeat the pot pattern, linking to the real
                        ' components button_one to button_four with the A/C or B/D suffix.
                        _Btn_Effect_Chained_1(Deck) = CType(CreateComposant(Composant.ComposantType.Button, "Btn_Effect_Chained_1_" & Deck.ToString("g"), 80, 0, 0), Button)
                        .Add(_Btn_Effect_Chained_1(Deck))
                        Select Case Deck
                            Case Decks.A, Decks.C
                                _Btn_Effect_Chained_1(Deck).LinkedComposantPath = _RealComposants(KDJBtnType.button_one_A.ToString("g")).Path
                            Case Decks.B, Decks.D
                                _Btn_Effect_Chained_1(Deck).LinkedComposantPath = _RealComposants(KDJBtnType.button_one_B.ToString("g")).Path
                        End Select
                        SetCompChannel(_Btn_Effect_Chained_1(Deck), Deck)

                        _Btn_Effect_Chained_2(Deck) = CType(CreateComposant(Composant.ComposantType.Button, "Btn_Effect_Chained_2_" & Deck.ToString("g"), 81, 0, 0), Button)
                        .Add(_Btn_Effect_Chained_2(Deck))
                        Select Case Deck
                            Case Decks.A, Decks.C
                                _Btn_Effect_Chained_2(Deck).LinkedComposantPath = _RealComposants(KDJBtnType.button_two_A.ToString("g")).Path
                            Case Decks.B, Decks.D
                                _Btn_Effect_Chained_2(Deck).LinkedComposantPath = _RealComposants(KDJBtnType.button_two_B.ToString("g")).Path
                        End Select
                        SetCompChannel(_Btn_Effect_Chained_2(Deck), Deck)

                        _Btn_Effect_Chained_3(Deck) = CType(CreateComposant(Composant.ComposantType.Button, "Btn_Effect_Chained_3_" & Deck.ToString("g"), 82, 0, 0), Button)
                        .Add(_Btn_Effect_Chained_3(Deck))
                        Select Case Deck
                            Case Decks.A, Decks.C
                                _Btn_Effect_Chained_3(Deck).LinkedComposantPath = _RealComposants(KDJBtnType.button_three_A.ToString("g")).Path
                            Case Decks.B, Decks.D
                                _Btn_Effect_Chained_3(Deck).LinkedComposantPath = _RealComposants(KDJBtnType.button_three_B.ToString("g")).Path
                        End Select
                        SetCompChannel(_Btn_Effect_Chained_3(Deck), Deck)

                        _Btn_Effect_Chained_4(Deck) = CType(CreateComposant(Composant.ComposantType.Button, "Btn_Effect_Chained_4_" & Deck.ToString("g"), 83, 0, 0), Button)
                        .Add(_Btn_Effect_Chained_4(Deck))
                        Select Case Deck
                            Case Decks.A, Decks.C
                                _Btn_Effect_Chained_4(Deck).LinkedComposantPath = _RealComposants(KDJBtnType.button_four_A.ToString("g")).Path
                            Case Decks.B, Decks.D
                                _Btn_Effect_Chained_4(Deck).LinkedComposantPath = _RealComposants(KDJBtnType.button_four_B.ToString("g")).Path
                        End Select
                        SetCompChannel(_Btn_Effect_Chained_4(Deck), Deck)

                        ' The chained LEDs link by path just like the pots and buttons, and they
                        ' also receive a blink timer.
                        _Led_Effect_Chained_1(Deck) = CType(CreateComposant(Composant.ComposantType.Led, "Led_Effect_Chained_1_" & Deck.ToString("g"), 80, 0, 0), Led)
                        .Add(_Led_Effect_Chained_1(Deck))
                        Select Case Deck
                            Case Decks.A, Decks.C
                                _Led_Effect_Chained_1(Deck).LinkedComposantPath = _RealComposants(KDJLedType.led_one_A.ToString("g")).Path
                            Case Decks.B, Decks.D
                                _Led_Effect_Chained_1(Deck).LinkedComposantPath = _RealComposants(KDJLedType.led_one_B.ToString("g")).Path
                        End Select
                        ' The blink timer is paired differently from the path: decks A and B share
                        ' "SynchroBlinkAB", and decks C and D share "SynchroBlinkCD". For example,
                        ' deck C's LED links to "led_one_A" but blinks with "SynchroBlinkCD".
                        Select Case Deck
                            Case Decks.A, Decks.B
                                ' The _RealComposants entry is cast to ExtTimer, so the
                                ' "SynchroBlinkAB" entry must be of that type or the cast fails.
                                _Led_Effect_Chained_1(Deck).TimerToBlinkOnOff = CType(_RealComposants("SynchroBlinkAB"), ExtTimer)
                            Case Decks.C, Decks.D
                                _Led_Effect_Chained_1(Deck).TimerToBlinkOnOff = CType(_RealComposants("SynchroBlinkCD"), ExtTimer)
                        End Select
                        SetCompChannel(_Led_Effect_Chained_1(Deck), Deck)

                        ' LEDs 2 to 4 repeat LED 1's setup, linking to led_two to led_four by the
                        ' A/C or B/D pairing and using the same A/B or C/D timer pairing.
                        _Led_Effect_Chained_2(Deck) = CType(CreateComposant(Composant.ComposantType.Led, "Led_Effect_Chained_2_" & Deck.ToString("g"), 81, 0, 0), Led)
                        .Add(_Led_Effect_Chained_2(Deck))
                        Select Case Deck
                            Case Decks.A, Decks.C
                                _Led_Effect_Chained_2(Deck).LinkedComposantPath = _RealComposants(KDJLedType.led_two_A.ToString("g")).Path
                            Case Decks.B, Decks.D
                                _Led_Effect_Chained_2(Deck).LinkedComposantPath = _RealComposants(KDJLedType.led_two_B.ToString("g")).Path
                        End Select
                        Select Case Deck
                            Case Decks.A, Decks.B
                                _Led_Effect_Chained_2(Deck).TimerToBlinkOnOff = CType(_RealComposants("SynchroBlinkAB"), ExtTimer)
                            Case Decks.C, Decks.D
                                _Led_Effect_Chained_2(Deck).TimerToBlinkOnOff = CType(_RealComposants("SynchroBlinkCD"), ExtTimer)
                        End Select
                        SetCompChannel(_Led_Effect_Chained_2(Deck), Deck)

                        _Led_Effect_Chained_3(Deck) = CType(CreateComposant(Composant.ComposantType.Led, "Led_Effect_Chained_3_" & Deck.ToString("g"), 82, 0, 0), Led)
                        .Add(_Led_Effect_Chained_3(Deck))
                        Select Case Deck
                            Case Decks.A, Decks.C
                                _Led_Effect_Chained_3(Deck).LinkedComposantPath = _RealComposants(KDJLedType.led_three_A.ToString("g")).Path
                            Case Decks.B, Decks.D
                                _Led_Effect_Chained_3(Deck).LinkedComposantPath = _RealComposants(KDJLedType.led_three_B.ToString("g")).Path
                        End Select
                        Select Case Deck
                            Case Decks.A, Decks.B
                                _Led_Effect_Chained_3(Deck).TimerToBlinkOnOff = CType(_RealComposants("SynchroBlinkAB"), ExtTimer)
                            Case Decks.C, Decks.D
                                _Led_Effect_Chained_3(Deck).TimerToBlinkOnOff = CType(_RealComposants("SynchroBlinkCD"), ExtTimer)
                        End Select
                        SetCompChannel(_Led_Effect_Chained_3(Deck), Deck)

                        _Led_Effect_Chained_4(Deck) = CType(CreateComposant(Composant.ComposantType.Led, "Led_Effect_Chained_4_" & Deck.ToString("g"), 83, 0, 0), Led)
                        .Add(_Led_Effect_Chained_4(Deck))
                        Select Case Deck
                            Case Decks.A, Decks.C
                                _Led_Effect_Chained_4(Deck).LinkedComposantPath = _RealComposants(KDJLedType.led_four_A.ToString("g")).Path
                            Case Decks.B, Decks.D
                                _Led_Effect_Chained_4(Deck).LinkedComposantPath = _RealComposants(KDJLedType.led_four_B.ToString("g")).Path
                        End Select
                        Select Case Deck
                            Case Decks.A, Decks.B
                                _Led_Effect_Chained_4(Deck).TimerToBlinkOnOff = CType(_RealComposants("SynchroBlinkAB"), ExtTimer)
                            Case Decks.C, Decks.D
                                _Led_Effect_Chained_4(Deck).TimerToBlinkOnOff = CType(_RealComposants("SynchroBlinkCD"), ExtTimer)
                        End Select
                        ' The last chained LED, like every component built in this set, goes
                        ' through SetCompChannel with the deck only after its link and timer are
                        ' assigned.
                        SetCompChannel(_Led_Effect_Chained_4(Deck), Deck)
                    End With
                End With

            End Sub
        End Class
#End Region


    End Class
End Namespace
