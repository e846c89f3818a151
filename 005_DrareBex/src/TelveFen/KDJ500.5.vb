Imports TelveFenNET_DLL.Actionners
Imports TelveFenNET_DLL.Actionners.Types
Imports TelveFenNET_DLL.Midi.Types
Imports TelveFenNET_DLL.Generic
Imports TelveFenNET_DLL
Imports TelveFenNET_DLL.Controllers.KDJ500
Imports TelveFenNET_DLL.Controllers

Namespace TelveFen

    Partial Public Class KDJ500
        Inherits Controller

        Partial Private Class TraktorBasePreset
            Inherits ControllerPreset


            ''' <summary>
            ''' Builds every component of one virtual deck and links each to a physical control of
            ''' the controller. Decks A and C share the A-side controls and B and D the B-side ones,
            ''' so two virtual decks always point at the same physical button, pot, encoder or LED.
            ''' Which component a physical control drives depends on the shift, lever, cue and bank
            ''' layers built below. _RealComposants must already hold every KDJ*Type name used here,
            ''' plus the four blink timers.
            ''' </summary>
            Protected Sub InitVirtualDeckComp(ByVal Deck As Decks, ByVal Comps As ComposantCollection)
                ' MyDeck picks the physical side and is read by every link block below, each of
                ' which has one AC arm and one BD arm. Deck itself still picks the array slot, the
                ' component name, the channel passed to SetCompChannel and the blink-timer group.
                ' Example: for Deck = C this gives AC, so Led_Play_C links to led_play_A just as
                ' Led_Play_A does. Its name still ends in C, and SetCompChannel still receives
                ' Decks.C.
                Dim MyDeck As DecksPair
                Select Case Deck
                    Case Decks.A, Decks.C
                        MyDeck = DecksPair.AC
                    Case Decks.B, Decks.D
                        ' Decks B and D land on the B side. There is no Case Else, so a Deck value
                        ' outside A to D would leave MyDeck at its default, and every link block
                        ' below would run with that default.
                        MyDeck = DecksPair.BD
                End Select

                Dim Comp As Composant = Nothing

                ' Inside this block a bare .Add puts the component into Comps. The nested With
                ' blocks below change the target of .Add to a layer collection. Moving a statement
                ' across an End With therefore moves the component into another layer, even if the
                ' line itself is unchanged.
                With Comps

                    ' Each virtual LED links to the physical LED of its side. Led_Play of A and of
                    ' C point at the same led_play_A.
                    Me._Led_Play(Deck) = CreateComposant(Composant.ComposantType.Led, "Led_Play_" & Deck.ToString, 16)
                    ' This LED goes straight into Comps, outside every OnPressed or OnReleased
                    ' collection, so no shift, lever, cue or bank state in this method gives
                    ' Led_Play another function. The physical play button is different: three
                    ' components link to it, each in a different layer.
                    .Add(Me._Led_Play(Deck))
                    Select Case MyDeck
                        Case DecksPair.AC
                            ' The dictionary key is the enum member's name produced by ToString.
                            ' Renaming a KDJLedType, KDJBtnType, KDJPotType or KDJEncType member
                            ' changes the key looked up here, and the new name must still match
                            ' the keys under which _RealComposants was filled.
                            Me._Led_Play(Deck).LinkedComposantPath = Me._RealComposants(KDJLedType.led_play_A.ToString).Path
                        Case DecksPair.BD
                            Me._Led_Play(Deck).LinkedComposantPath = Me._RealComposants(KDJLedType.led_play_B.ToString).Path
                    End Select
                    ' Every component is passed to SetCompChannel with this deck after its link,
                    ' and any flag, has been set.
                    Me.SetCompChannel(Me._Led_Play(Deck), Deck)

                    ' Number 14 is also passed to Btn_Cue_Pause, which links to the stop button of
                    ' the same side, and to Pot_Effect_1, a pot in the bank-held layer. Led_Cue
                    ' links to the stop LED, so the cue LED and the cue/stop buttons all use the
                    ' stop controls of their side.
                    Me._Led_Cue(Deck) = CreateComposant(Composant.ComposantType.Led, "Led_Cue_" & Deck.ToString, 14)
                    .Add(Me._Led_Cue(Deck))
                    Select Case MyDeck
                        Case DecksPair.AC
                            ' For Deck = C this AC arm runs as well, so Led_Cue_A and Led_Cue_C
                            ' both link to led_stop_A. The SetOn(True) below is applied to each of
                            ' them separately, in its own call.
                            Me._Led_Cue(Deck).LinkedComposantPath = Me._RealComposants(KDJLedType.led_stop_A.ToString).Path
                        Case DecksPair.BD
                            Me._Led_Cue(Deck).LinkedComposantPath = Me._RealComposants(KDJLedType.led_stop_B.ToString).Path
                    End Select
                    ' The cue LED starts switched on. No other LED in this method is preset.
                    Me._Led_Cue(Deck).SetOn(True)
                    Me.SetCompChannel(Me._Led_Cue(Deck), Deck)

                    ' Like the two LEDs above, the volume pot sits directly in Comps, so no layer
                    ' built here changes what pot_volume drives. Its number 11 appears again on
                    ' Btn_Loop_length_3 and Led_Loop_length_3 in the shift-held layer, which are a
                    ' button and an LED rather than a pot.
                    Me._Pot_Volume(Deck) = CreateComposant(Composant.ComposantType.Potentiometer, "Pot_Volume_" & Deck.ToString, 11)
                    .Add(Me._Pot_Volume(Deck))
                    Select Case MyDeck
                        Case DecksPair.AC
                            Me._Pot_Volume(Deck).LinkedComposantPath = Me._RealComposants(KDJPotType.pot_volume_A.ToString).Path
                        Case DecksPair.BD
                            Me._Pot_Volume(Deck).LinkedComposantPath = Me._RealComposants(KDJPotType.pot_volume_B.ToString).Path
                    End Select
                    ' Pot_Volume_A and Pot_Volume_C link to the same physical pot and get the same
                    ' number from CreateComposant. They differ in their names and in the Deck
                    ' value passed here.
                    Me.SetCompChannel(Me._Pot_Volume(Deck), Deck)

                    ' Bank-pot button 48 is also added outside the layers. Led_Beat reuses 48
                    ' inside the bank-released layer.
                    Me._Btn_Pot_Select(Deck) = CreateComposant(Composant.ComposantType.button, "Btn_Pot_Select_" & Deck.ToString, 48)
                    ' Added to Comps, so the pot-bank button has this one component in every
                    ' layer. The pot-bank LED beside it is Led_Beat, Led_Effect_Mode_Blinking or
                    ' Led_Shift_Mode_Blinking, depending on the shift and bank layers.
                    .Add(Me._Btn_Pot_Select(Deck))
                    Select Case MyDeck
                        Case DecksPair.AC
                            Me._Btn_Pot_Select(Deck).LinkedComposantPath = Me._RealComposants(KDJBtnType.button_pot_bank_A.ToString).Path
                        Case DecksPair.BD
                            Me._Btn_Pot_Select(Deck).LinkedComposantPath = Me._RealComposants(KDJBtnType.button_pot_bank_B.ToString).Path
                    End Select
                    Me.SetCompChannel(Me._Btn_Pot_Select(Deck), Deck)

                    ' Btn_Shift takes 13, a number no other component in this method uses. Its two
                    ' collections, Btn_Shift(Deck)("OnReleased") and Btn_Shift(Deck)("OnPressed"),
                    ' hold the deck's unshifted and shifted mappings. The lever, cue and bank
                    ' buttons nest their own collections inside the unshifted one.
                    Me._Btn_Shift(Deck) = CreateComposant(Composant.ComposantType.button, "Btn_Shift_" & Deck.ToString, 13)
                    ' Btn_Shift itself is added to Comps, one level above the collections it owns,
                    ' so it is never placed inside one of its own layers.
                    .Add(Me._Btn_Shift(Deck))
                    Select Case MyDeck
                        Case DecksPair.AC
                            Me._Btn_Shift(Deck).LinkedComposantPath = Me._RealComposants(KDJBtnType.button_shift_A.ToString).Path
                        Case DecksPair.BD
                            Me._Btn_Shift(Deck).LinkedComposantPath = Me._RealComposants(KDJBtnType.button_shift_B.ToString).Path
                    End Select
                    ' The shift button's state is sent every time it is enabled. The layer it
                    ' selects is then re-announced whenever this deck becomes active.
                    Me._Btn_Shift(Deck).SendStateOnEnabled = Composant.SendStateType.SendAlways

                    ' Decks C and D start with their shift button already pressed, and A and B
                    ' with it released. The empty A, B case is intentional: those decks keep the
                    ' default state.
                    Select Case Deck
                        Case Decks.A, Decks.B
                        Case Decks.C, Decks.D
                            ' SetPress acts only on the component built in this call. Building
                            ' deck C presses Btn_Shift_C, while Btn_Shift_A, linked to the same
                            ' button_shift_A, keeps the state from its own call.
                            Me._Btn_Shift(Deck).SetPress(True)
                    End Select

                    ' The shift button gets its channel only after its initial press state is set.
                    Me.SetCompChannel(Me._Btn_Shift(Deck), Deck)

                    ' Everything added in this block goes into the shift button's "OnReleased"
                    ' collection rather than Comps. This is the deck's unshifted mapping. The
                    ' matching "OnPressed" block further down reuses the same physical controls
                    ' for other functions.
                    With Me._Btn_Shift(Deck)("OnReleased")
                        ' Unlike Pot_Volume, no number is passed here. After the Clear below, the
                        ' pot's outgoing events are just the two written into NotesOut.
                        Me._Pot_Pitch(Deck) = CreateComposant(Composant.ComposantType.Potentiometer, "Pot_Pitch_" & Deck.ToString)
                        ' First entry of the unshifted layer. No component in this method links to
                        ' pot_pitch inside the shift-held layer, so while shift is held the pitch
                        ' pot has no mapping here.
                        .Add(Me._Pot_Pitch(Deck))
                        Select Case MyDeck
                            Case DecksPair.AC
                                Me._Pot_Pitch(Deck).LinkedComposantPath = Me._RealComposants(KDJPotType.pot_pitch_A.ToString).Path
                            Case DecksPair.BD
                                Me._Pot_Pitch(Deck).LinkedComposantPath = Me._RealComposants(KDJPotType.pot_pitch_B.ToString).Path
                        End Select

                        ' Soft takeover is switched off for the pitch pot only. The other pots
                        ' keep whatever CreateComposant set.
                        Me._Pot_Pitch(Deck).SoftTakeover = False

                        ' Endless pot with a custom NotesOut. The two events differ only in
                        ' direction: the reverse event uses 116 and the forward one uses 117, both
                        ' compared on velocity. NotesIn is emptied, so no incoming event is mapped
                        ' onto this pot.
                        Me._Pot_Pitch(Deck).IsEndless = True
                        With Me._Pot_Pitch(Deck)
                            With .NotesOut
                                ' Clear discards whatever NotesOut CreateComposant put in place,
                                ' so the next two events are the only ones left. Moving Clear
                                ' below the Add calls would leave the list empty.
                                .Clear()
                                .Add(New NoteEvent(NoteEvent.EventType.VelocityReceivedReverse, NoteEvent.NoteFuncType.Equal, 0, 116, NoteEvent.CompareSourceType.Velocity))
                                .Add(New NoteEvent(NoteEvent.EventType.VelocityReceived, NoteEvent.NoteFuncType.Equal, 0, 117, NoteEvent.CompareSourceType.Velocity))
                            End With
                            With .NotesIn
                                ' Nothing is added after this Clear, so the pitch pot of every
                                ' deck ends with an empty NotesIn.
                                .Clear()
                            End With
                        End With
                        ' The channel is applied after both note lists are rebuilt. Enc_Scratch
                        ' and the four loop-length LEDs follow the same order: their custom lists
                        ' are filled before SetCompChannel.
                        Me.SetCompChannel(Me._Pot_Pitch(Deck), Deck)

                        ' The lever takes 98, which is also the first of the three numbers passed
                        ' to Enc_PitchBend in this button's own OnReleased collection.
                        Me._Btn_Lever(Deck) = CreateComposant(Composant.ComposantType.button, "Btn_Lever_" & Deck.ToString, 98)
                        ' Added to the unshifted layer, so the lever switches between pitch bend
                        ' and scratch only while shift is released. In the shift-held layer the
                        ' same physical lever is Btn_Reverse, which owns no sub-collections.
                        .Add(Me._Btn_Lever(Deck))
                        Select Case MyDeck
                            Case DecksPair.AC
                                Me._Btn_Lever(Deck).LinkedComposantPath = Me._RealComposants(KDJBtnType.button_lever_A.ToString).Path
                            Case DecksPair.BD
                                Me._Btn_Lever(Deck).LinkedComposantPath = Me._RealComposants(KDJBtnType.button_lever_B.ToString).Path
                        End Select
                        ' The lever sends nothing when enabled or disabled, so switching decks or
                        ' layers does not push a lever state out.
                        Me._Btn_Lever(Deck).SendStateOnEnabled = Composant.SendStateType.SendNothing
                        ' Both directions are set to SendNothing. Btn_Shift above sets only its
                        ' enable behaviour and leaves the disable behaviour at whatever
                        ' CreateComposant gave it.
                        Me._Btn_Lever(Deck).SendStateOnDisabled = Composant.SendStateType.SendNothing
                        Me.SetCompChannel(Me._Btn_Lever(Deck), Deck)

                        ' The lever picks what the jog does in the unshifted layer. Released gives
                        ' pitch bend (this block) and pressed gives scratch (next block). Both
                        ' encoders link to the same physical jog, so exactly one of them is
                        ' reached through the lever's current state.
                        With Me._Btn_Lever(Deck)("OnReleased")
                            ' This encoder sits two layers deep: Btn_Shift released, then
                            ' Btn_Lever released. Example: for deck D both of those buttons are
                            ' the B-side ones, and this encoder links to encoder_jog_B.
                            ' Enc_Scratch_D, Enc_Transport_D and the matching components of deck B
                            ' use the same jog.
                            Me._Enc_PitchBend(Deck) = CreateComposant(Composant.ComposantType.Encoder, "Enc_PitchBend_" & Deck.ToString, 98, 97, 96)
                            .Add(Me._Enc_PitchBend(Deck))
                            Select Case MyDeck
                                Case DecksPair.AC
                                    Me._Enc_PitchBend(Deck).LinkedComposantPath = Me._RealComposants(KDJEncType.encoder_jog_A.ToString).Path
                                Case DecksPair.BD
                                    Me._Enc_PitchBend(Deck).LinkedComposantPath = Me._RealComposants(KDJEncType.encoder_jog_B.ToString).Path
                            End Select

                            ' Reverse rotation is sent inverted. Enc_Scratch uses the same
                            ' setting.
                            Me._Enc_PitchBend(Deck).SendStateOnReverse = Composant.SendStateOnReverseType.Inverted
                            Me.SetCompChannel(Me._Enc_PitchBend(Deck), Deck)
                        End With

                        With Me._Btn_Lever(Deck)("OnPressed")
                            ' The scratch encoder passes 50, 40, 40, matching the values its
                            ' NotesOut list below uses.
                            Me._Enc_Scratch(Deck) = CreateComposant(Composant.ComposantType.Encoder, "Enc_Scratch_" & Deck.ToString, 50, 40, 40)
                            .Add(Me._Enc_Scratch(Deck))
                            Select Case MyDeck
                                Case DecksPair.AC
                                    Me._Enc_Scratch(Deck).LinkedComposantPath = Me._RealComposants(KDJEncType.encoder_jog_A.ToString).Path
                                Case DecksPair.BD
                                    Me._Enc_Scratch(Deck).LinkedComposantPath = Me._RealComposants(KDJEncType.encoder_jog_B.ToString).Path
                            End Select

                            ' The default NotesOut is replaced. Press uses Equal and release uses
                            ' Mirror on 50. Rotation uses 40 and is Inverted in both directions.
                            ' The forward event compares on Value with a trailing 1, the reverse
                            ' one on Velocity.
                            With Me._Enc_Scratch(Deck).NotesOut
                                ' Clear comes first, as with Pot_Pitch, so the four events below
                                ' replace CreateComposant's list rather than being appended to it.
                                .Clear()
                                .Add(New NoteEvent(NoteEvent.EventType.KeyPressed, NoteEvent.NoteFuncType.Equal, 0, 50, NoteEvent.CompareSourceType.Velocity))
                                .Add(New NoteEvent(NoteEvent.EventType.KeyReleased, NoteEvent.NoteFuncType.Mirror, 0, 50, NoteEvent.CompareSourceType.Velocity))
                                .Add(New NoteEvent(NoteEvent.EventType.VelocityReceived, NoteEvent.NoteFuncType.Inverted, 0, 40, NoteEvent.CompareSourceType.Value, , , 1))
                                .Add(New NoteEvent(NoteEvent.EventType.VelocityReceivedReverse, NoteEvent.NoteFuncType.Inverted, 0, 40, NoteEvent.CompareSourceType.Velocity))
                            End With

                            Me._Enc_Scratch(Deck).SendStateOnReverse = Composant.SendStateOnReverseType.Inverted
                            Me.SetCompChannel(Me._Enc_Scratch(Deck), Deck)
                        End With


                        ' Linked to the physical stop button. In the shift-held layer the same
                        ' stop button is Btn_Cue_Set.
                        Me._Btn_Cue_Pause(Deck) = CreateComposant(Composant.ComposantType.button, "Btn_Cue_Pause_" & Deck.ToString, 14)
                        ' Sits in the unshifted layer next to the lever. Its own two collections
                        ' below decide which component the physical play button gets. Holding stop
                        ' therefore changes the play button's function, while the stop button
                        ' keeps Btn_Cue_Pause.
                        .Add(Me._Btn_Cue_Pause(Deck))
                        Select Case MyDeck
                            Case DecksPair.AC
                                Me._Btn_Cue_Pause(Deck).LinkedComposantPath = Me._RealComposants(KDJBtnType.button_stop_A.ToString).Path
                            Case DecksPair.BD
                                Me._Btn_Cue_Pause(Deck).LinkedComposantPath = Me._RealComposants(KDJBtnType.button_stop_B.ToString).Path
                        End Select

                        ' The channel is set before the sub-collections are filled. Btn_Play_Pause
                        ' and Btn_Continous_Play each get their own SetCompChannel call with the
                        ' same Deck.
                        Me.SetCompChannel(Me._Btn_Cue_Pause(Deck), Deck)

                        ' The cue/stop button picks what the physical play button does. Released
                        ' maps play to Btn_Play_Pause, and held maps it to Btn_Continous_Play.
                        ' With shift held, the same play button becomes Btn_Cue_Play.
                        With Me._Btn_Cue_Pause(Deck)("OnReleased")
                            ' Reached with shift and stop both released. Its number 16 is also the
                            ' number of Led_Play, so in this state the play button and the play
                            ' LED carry the same number.
                            Me._Btn_Play_Pause(Deck) = CreateComposant(Composant.ComposantType.button, "Btn_Play_Pause_" & Deck.ToString, 16)
                            .Add(Me._Btn_Play_Pause(Deck))
                            Select Case MyDeck
                                Case DecksPair.AC
                                    Me._Btn_Play_Pause(Deck).LinkedComposantPath = Me._RealComposants(KDJBtnType.button_play_A.ToString).Path
                                Case DecksPair.BD
                                    Me._Btn_Play_Pause(Deck).LinkedComposantPath = Me._RealComposants(KDJBtnType.button_play_B.ToString).Path
                            End Select

                            Me.SetCompChannel(Me._Btn_Play_Pause(Deck), Deck)
                        End With

                        With Me._Btn_Cue_Pause(Deck)("OnPressed")
                            ' Reached with shift released and stop held. It links to the same
                            ' button_play as Btn_Play_Pause but uses 18 instead of 16. The name
                            ' string keeps the spelling of the field, Continous.
                            Me._Btn_Continous_Play(Deck) = CreateComposant(Composant.ComposantType.button, "Btn_Continous_Play_" & Deck.ToString, 18)
                            .Add(Me._Btn_Continous_Play(Deck))
                            Select Case MyDeck
                                Case DecksPair.AC
                                    Me._Btn_Continous_Play(Deck).LinkedComposantPath = Me._RealComposants(KDJBtnType.button_play_A.ToString).Path
                                Case DecksPair.BD
                                    Me._Btn_Continous_Play(Deck).LinkedComposantPath = Me._RealComposants(KDJBtnType.button_play_B.ToString).Path
                            End Select

                            Me.SetCompChannel(Me._Btn_Continous_Play(Deck), Deck)
                        End With

                        ' No number is passed, as with Pot_Pitch. This links to button_bank, the
                        ' same physical button that, while shift is held, carries the
                        ' Btn_Switch_Deck component built near the end of this method.
                        Me._Btn_Bank_Select(Deck) = CreateComposant(Composant.ComposantType.button, "Btn_Bank_Select_" & Deck.ToString)
                        .Add(Me._Btn_Bank_Select(Deck))
                        Select Case MyDeck
                            Case DecksPair.AC
                                Me._Btn_Bank_Select(Deck).LinkedComposantPath = Me._RealComposants(KDJBtnType.button_bank_A.ToString).Path
                            Case DecksPair.BD
                                Me._Btn_Bank_Select(Deck).LinkedComposantPath = Me._RealComposants(KDJBtnType.button_bank_B.ToString).Path
                        End Select
                        ' Bank select uses PressReleaseType.Enhanced, and its two layers below
                        ' depend on that state. Released gives loops, EQ pots and the beat LED.
                        ' Held gives effect buttons, LEDs and pots.
                        Me._Btn_Bank_Select(Deck).PressReleaseMode = PressReleaseType.Enhanced
                        ' Channel is set after PressReleaseMode, so the Enhanced mode is already
                        ' in place when SetCompChannel sees this button.
                        Me.SetCompChannel(Me._Btn_Bank_Select(Deck), Deck)

                        ' Bank released. The four number buttons drive the loop functions, 1 to 4,
                        ' and their LEDs use the same numbers. The four pots become phones volume,
                        ' hi, medium and bass. The same physical buttons and pots are reused by
                        ' the effect layer (5 to 8 and 14 to 17) and the shift layer (9 to 12 and
                        ' 64 to 67).
                        With Me._Btn_Bank_Select(Deck)("OnReleased")
                            ' Reached with shift released and bank released. Example: deck B links
                            ' to button_one_B with number 1. Deck D builds a second component with
                            ' the same link and number, but passes Decks.D to SetCompChannel.
                            Me._Btn_Loop_Set_In(Deck) = CreateComposant(Composant.ComposantType.button, "Btn_Loop_Set_In_" & Deck.ToString, 1)
                            .Add(Me._Btn_Loop_Set_In(Deck))
                            Select Case MyDeck
                                Case DecksPair.AC
                                    Me._Btn_Loop_Set_In(Deck).LinkedComposantPath = Me._RealComposants(KDJBtnType.button_one_A.ToString).Path
                                Case DecksPair.BD
                                    Me._Btn_Loop_Set_In(Deck).LinkedComposantPath = Me._RealComposants(KDJBtnType.button_one_B.ToString).Path
                            End Select

                            Me.SetCompChannel(Me._Btn_Loop_Set_In(Deck), Deck)

                            ' Number 2 on button_two. The other components on this physical button
                            ' are Btn_Effect_2 (6) when bank is held and Btn_Loop_length_2 (10)
                            ' when shift is held.
                            Me._Btn_Loop_Active(Deck) = CreateComposant(Composant.ComposantType.button, "Btn_Loop_Active_" & Deck.ToString, 2)
                            .Add(Me._Btn_Loop_Active(Deck))
                            Select Case MyDeck
                                Case DecksPair.AC
                                    Me._Btn_Loop_Active(Deck).LinkedComposantPath = Me._RealComposants(KDJBtnType.button_two_A.ToString).Path
                                Case DecksPair.BD
                                    Me._Btn_Loop_Active(Deck).LinkedComposantPath = Me._RealComposants(KDJBtnType.button_two_B.ToString).Path
                            End Select

                            Me.SetCompChannel(Me._Btn_Loop_Active(Deck), Deck)

                            ' Number 3 on button_three, which also carries Btn_Effect_3 (7) and
                            ' Btn_Loop_length_3 (11) in the other two layers.
                            Me._Btn_Loop_Move_Forward(Deck) = CreateComposant(Composant.ComposantType.button, "Btn_Loop_Move_Forward_" & Deck.ToString, 3)
                            .Add(Me._Btn_Loop_Move_Forward(Deck))
                            Select Case MyDeck
                                Case DecksPair.AC
                                    Me._Btn_Loop_Move_Forward(Deck).LinkedComposantPath = Me._RealComposants(KDJBtnType.button_three_A.ToString).Path
                                Case DecksPair.BD
                                    Me._Btn_Loop_Move_Forward(Deck).LinkedComposantPath = Me._RealComposants(KDJBtnType.button_three_B.ToString).Path
                            End Select

                            Me.SetCompChannel(Me._Btn_Loop_Move_Forward(Deck), Deck)

                            ' Number 4 on button_four, which also carries Btn_Effect_4 (8) and
                            ' Btn_Loop_length_4 (12). This closes the four loop buttons of the
                            ' bank-released layer.
                            Me._Btn_Loop_Move_Backward(Deck) = CreateComposant(Composant.ComposantType.button, "Btn_Loop_Move_Backward_" & Deck.ToString, 4)
                            .Add(Me._Btn_Loop_Move_Backward(Deck))
                            Select Case MyDeck
                                Case DecksPair.AC
                                    Me._Btn_Loop_Move_Backward(Deck).LinkedComposantPath = Me._RealComposants(KDJBtnType.button_four_A.ToString).Path
                                Case DecksPair.BD
                                    Me._Btn_Loop_Move_Backward(Deck).LinkedComposantPath = Me._RealComposants(KDJBtnType.button_four_B.ToString).Path
                            End Select

                            Me.SetCompChannel(Me._Btn_Loop_Move_Backward(Deck), Deck)

                            ' Each LED here takes the number of the button on the same physical
                            ' control: 1 with one, 2 with two, 3 with three, 4 with four. The
                            ' effect layer keeps this pairing with 5 to 8, and the shift layer
                            ' with 9 to 12.
                            Me._Led_Loop_Set_In(Deck) = CreateComposant(Composant.ComposantType.Led, "Led_Loop_Set_In_" & Deck.ToString, 1)
                            .Add(Me._Led_Loop_Set_In(Deck))
                            Select Case MyDeck
                                Case DecksPair.AC
                                    Me._Led_Loop_Set_In(Deck).LinkedComposantPath = Me._RealComposants(KDJLedType.led_one_A.ToString).Path
                                Case DecksPair.BD
                                    Me._Led_Loop_Set_In(Deck).LinkedComposantPath = Me._RealComposants(KDJLedType.led_one_B.ToString).Path
                            End Select

                            Me.SetCompChannel(Me._Led_Loop_Set_In(Deck), Deck)

                            ' None of the four loop LEDs gets a blink timer. The effect LEDs and
                            ' loop-length LEDs that link to the same physical LEDs do get one.
                            Me._Led_Loop_Active(Deck) = CreateComposant(Composant.ComposantType.Led, "Led_Loop_Active_" & Deck.ToString, 2)
                            .Add(Me._Led_Loop_Active(Deck))
                            Select Case MyDeck
                                Case DecksPair.AC
                                    Me._Led_Loop_Active(Deck).LinkedComposantPath = Me._RealComposants(KDJLedType.led_two_A.ToString).Path
                                Case DecksPair.BD
                                    Me._Led_Loop_Active(Deck).LinkedComposantPath = Me._RealComposants(KDJLedType.led_two_B.ToString).Path
                            End Select

                            Me.SetCompChannel(Me._Led_Loop_Active(Deck), Deck)

                            ' For deck C this links to led_three_A, the same LED used by
                            ' Led_Effect_3_C in the bank-held layer and Led_Loop_length_3_C in the
                            ' shift-held layer.
                            Me._Led_Loop_Move_Forward(Deck) = CreateComposant(Composant.ComposantType.Led, "Led_Loop_Move_Forward_" & Deck.ToString, 3)
                            .Add(Me._Led_Loop_Move_Forward(Deck))
                            Select Case MyDeck
                                Case DecksPair.AC
                                    Me._Led_Loop_Move_Forward(Deck).LinkedComposantPath = Me._RealComposants(KDJLedType.led_three_A.ToString).Path
                                Case DecksPair.BD
                                    Me._Led_Loop_Move_Forward(Deck).LinkedComposantPath = Me._RealComposants(KDJLedType.led_three_B.ToString).Path
                            End Select

                            Me.SetCompChannel(Me._Led_Loop_Move_Forward(Deck), Deck)

                            Me._Led_Loop_Move_Backward(Deck) = CreateComposant(Composant.ComposantType.Led, "Led_Loop_Move_Backward_" & Deck.ToString, 4)
                            .Add(Me._Led_Loop_Move_Backward(Deck))
                            Select Case MyDeck
                                Case DecksPair.AC
                                    Me._Led_Loop_Move_Backward(Deck).LinkedComposantPath = Me._RealComposants(KDJLedType.led_four_A.ToString).Path
                                Case DecksPair.BD
                                    Me._Led_Loop_Move_Backward(Deck).LinkedComposantPath = Me._RealComposants(KDJLedType.led_four_B.ToString).Path
                            End Select

                            Me.SetCompChannel(Me._Led_Loop_Move_Backward(Deck), Deck)

                            ' The first of four pots that link to pot_one to pot_four in order.
                            ' The effect and shift layers keep this order, so the n-th pot is
                            ' always the same physical knob in every layer.
                            Me._Pot_Ph_Volume(Deck) = CreateComposant(Composant.ComposantType.Potentiometer, "Pot_Ph_Volume" & Deck.ToString, 1)
                            ' Placed in the bank-released collection, so while shift is released
                            ' this knob's function changes with the bank button: phones volume
                            ' here, Pot_Effect_1 when bank is held.
                            .Add(Me._Pot_Ph_Volume(Deck))
                            Select Case MyDeck
                                Case DecksPair.AC
                                    Me._Pot_Ph_Volume(Deck).LinkedComposantPath = Me._RealComposants(KDJPotType.pot_one_A.ToString).Path
                                Case DecksPair.BD
                                    Me._Pot_Ph_Volume(Deck).LinkedComposantPath = Me._RealComposants(KDJPotType.pot_one_B.ToString).Path
                            End Select

                            Me.SetCompChannel(Me._Pot_Ph_Volume(Deck), Deck)

                            ' Pot_Hi is on pot_two with number 2. Pot_Effect_2 (15) and
                            ' Pot_Shift_2 (65) use the same knob in the other layers.
                            Me._Pot_Hi(Deck) = CreateComposant(Composant.ComposantType.Potentiometer, "Pot_Hi_" & Deck.ToString, 2)
                            .Add(Me._Pot_Hi(Deck))
                            Select Case MyDeck
                                Case DecksPair.AC
                                    Me._Pot_Hi(Deck).LinkedComposantPath = Me._RealComposants(KDJPotType.pot_two_A.ToString).Path
                                Case DecksPair.BD
                                    Me._Pot_Hi(Deck).LinkedComposantPath = Me._RealComposants(KDJPotType.pot_two_B.ToString).Path
                            End Select

                            Me.SetCompChannel(Me._Pot_Hi(Deck), Deck)

                            ' Pot_Medium is on pot_three with number 3. Pot_Effect_3 (16) and
                            ' Pot_Shift_3 (66) use the same knob.
                            Me._Pot_Medium(Deck) = CreateComposant(Composant.ComposantType.Potentiometer, "Pot_Medium_" & Deck.ToString, 3)
                            .Add(Me._Pot_Medium(Deck))
                            Select Case MyDeck
                                Case DecksPair.AC
                                    Me._Pot_Medium(Deck).LinkedComposantPath = Me._RealComposants(KDJPotType.pot_three_A.ToString).Path
                                Case DecksPair.BD
                                    Me._Pot_Medium(Deck).LinkedComposantPath = Me._RealComposants(KDJPotType.pot_three_B.ToString).Path
                            End Select

                            Me.SetCompChannel(Me._Pot_Medium(Deck), Deck)

                            ' Pot_Bass is on pot_four with number 4, the last of the four EQ-layer
                            ' pots. Pot_Effect_4 (17) and Pot_Shift_4 (67) use the same knob.
                            Me._Pot_Bass(Deck) = CreateComposant(Composant.ComposantType.Potentiometer, "Pot_Bass_" & Deck.ToString, 4)
                            .Add(Me._Pot_Bass(Deck))
                            Select Case MyDeck
                                Case DecksPair.AC
                                    Me._Pot_Bass(Deck).LinkedComposantPath = Me._RealComposants(KDJPotType.pot_four_A.ToString).Path
                                Case DecksPair.BD
                                    Me._Pot_Bass(Deck).LinkedComposantPath = Me._RealComposants(KDJPotType.pot_four_B.ToString).Path
                            End Select

                            Me.SetCompChannel(Me._Pot_Bass(Deck), Deck)

                            ' Unshifted with bank released, the pot-bank LED shows the beat. With
                            ' bank held it becomes Led_Effect_Mode_Blinking, and with shift held
                            ' Led_Shift_Mode_Blinking.
                            Me._Led_Beat(Deck) = CreateComposant(Composant.ComposantType.Led, "Led_Beat_" & Deck.ToString, 48)
                            ' Led_Beat gets no blink timer. The other two LEDs linked to
                            ' led_pot_bank, Led_Effect_Mode_Blinking and Led_Shift_Mode_Blinking,
                            ' each get both of their timers.
                            .Add(Me._Led_Beat(Deck))
                            Select Case MyDeck
                                Case DecksPair.AC
                                    Me._Led_Beat(Deck).LinkedComposantPath = Me._RealComposants(KDJLedType.led_pot_bank_A.ToString).Path
                                Case DecksPair.BD
                                    Me._Led_Beat(Deck).LinkedComposantPath = Me._RealComposants(KDJLedType.led_pot_bank_B.ToString).Path
                            End Select

                            Me.SetCompChannel(Me._Led_Beat(Deck), Deck)
                        End With

                        ' Bank held. The number buttons and LEDs use 5 to 8, and the four pots use
                        ' 14 to 17, on the same physical controls as the loop and EQ layer.
                        With Me._Btn_Bank_Select(Deck)("OnPressed")
                            ' Reached with shift released and bank held. Example: Btn_Effect_1_A
                            ' links to button_one_A with number 5. Btn_Loop_Set_In_A (1) uses the
                            ' same button when bank is released.
                            Me._Btn_Effect_1(Deck) = CreateComposant(Composant.ComposantType.button, "Btn_Effect_1_" & Deck.ToString, 5)
                            .Add(Me._Btn_Effect_1(Deck))
                            Select Case MyDeck
                                Case DecksPair.AC
                                    Me._Btn_Effect_1(Deck).LinkedComposantPath = Me._RealComposants(KDJBtnType.button_one_A.ToString).Path
                                Case DecksPair.BD
                                    Me._Btn_Effect_1(Deck).LinkedComposantPath = Me._RealComposants(KDJBtnType.button_one_B.ToString).Path
                            End Select

                            Me.SetCompChannel(Me._Btn_Effect_1(Deck), Deck)

                            Me._Btn_Effect_2(Deck) = CreateComposant(Composant.ComposantType.button, "Btn_Effect_2_" & Deck.ToString, 6)
                            .Add(Me._Btn_Effect_2(Deck))
                            Select Case MyDeck
                                Case DecksPair.AC
                                    Me._Btn_Effect_2(Deck).LinkedComposantPath = Me._RealComposants(KDJBtnType.button_two_A.ToString).Path
                                Case DecksPair.BD
                                    Me._Btn_Effect_2(Deck).LinkedComposantPath = Me._RealComposants(KDJBtnType.button_two_B.ToString).Path
                            End Select

                            Me.SetCompChannel(Me._Btn_Effect_2(Deck), Deck)

                            Me._Btn_Effect_3(Deck) = CreateComposant(Composant.ComposantType.button, "Btn_Effect_3_" & Deck.ToString, 7)
                            .Add(Me._Btn_Effect_3(Deck))
                            Select Case MyDeck
                                Case DecksPair.AC
                                    Me._Btn_Effect_3(Deck).LinkedComposantPath = Me._RealComposants(KDJBtnType.button_three_A.ToString).Path
                                Case DecksPair.BD
                                    Me._Btn_Effect_3(Deck).LinkedComposantPath = Me._RealComposants(KDJBtnType.button_three_B.ToString).Path
                            End Select

                            Me.SetCompChannel(Me._Btn_Effect_3(Deck), Deck)

                            Me._Btn_Effect_4(Deck) = CreateComposant(Composant.ComposantType.button, "Btn_Effect_4_" & Deck.ToString, 8)
                            .Add(Me._Btn_Effect_4(Deck))
                            Select Case MyDeck
                                Case DecksPair.AC
                                    Me._Btn_Effect_4(Deck).LinkedComposantPath = Me._RealComposants(KDJBtnType.button_four_A.ToString).Path
                                Case DecksPair.BD
                                    Me._Btn_Effect_4(Deck).LinkedComposantPath = Me._RealComposants(KDJBtnType.button_four_B.ToString).Path
                            End Select

                            Me.SetCompChannel(Me._Btn_Effect_4(Deck), Deck)

                            ' The effect LEDs take the numbers of their buttons, 5 to 8, just as
                            ' the loop LEDs take 1 to 4.
                            Me._Led_Effect_1(Deck) = CreateComposant(Composant.ComposantType.Led, "Led_Effect_1_" & Deck.ToString, 5)
                            .Add(Me._Led_Effect_1(Deck))
                            Select Case MyDeck
                                Case DecksPair.AC
                                    Me._Led_Effect_1(Deck).LinkedComposantPath = Me._RealComposants(KDJLedType.led_one_A.ToString).Path
                                Case DecksPair.BD
                                    Me._Led_Effect_1(Deck).LinkedComposantPath = Me._RealComposants(KDJLedType.led_one_B.ToString).Path
                            End Select

                            ' Blink timers are grouped A with B and C with D. This differs from
                            ' the A/C and B/D grouping used for the physical links. The effect
                            ' LEDs of A and B share SynchroBlinkAB, and those of C and D share
                            ' SynchroBlinkCD. CType throws if the stored object is not an
                            ' ExtTimer.
                            Select Case Deck
                                ' Trace: Deck = B gives MyDeck = BD, so the link above is
                                ' led_one_B and this arm picks SynchroBlinkAB. Deck = D links to
                                ' the same led_one_B but picks SynchroBlinkCD. The two virtual
                                ' decks on one physical LED therefore take different timers.
                                Case Decks.A, Decks.B
                                    _Led_Effect_1(Deck).TimerToBlinkOnOff = CType((_RealComposants("SynchroBlinkAB")), ExtTimer)
                                Case Decks.C, Decks.D
                                    _Led_Effect_1(Deck).TimerToBlinkOnOff = CType((_RealComposants("SynchroBlinkCD")), ExtTimer)
                            End Select
                            Me.SetCompChannel(Me._Led_Effect_1(Deck), Deck)

                            Me._Led_Effect_2(Deck) = CreateComposant(Composant.ComposantType.Led, "Led_Effect_2_" & Deck.ToString, 6)
                            .Add(Me._Led_Effect_2(Deck))
                            Select Case MyDeck
                                Case DecksPair.AC
                                    Me._Led_Effect_2(Deck).LinkedComposantPath = Me._RealComposants(KDJLedType.led_two_A.ToString).Path
                                Case DecksPair.BD
                                    Me._Led_Effect_2(Deck).LinkedComposantPath = Me._RealComposants(KDJLedType.led_two_B.ToString).Path
                            End Select

                            ' Same timer choice as Led_Effect_1. Changing the AB/CD grouping means
                            ' editing all four effect LEDs and Led_Effect_Mode_Blinking together.
                            Select Case Deck
                                Case Decks.A, Decks.B
                                    _Led_Effect_2(Deck).TimerToBlinkOnOff = CType((_RealComposants("SynchroBlinkAB")), ExtTimer)
                                Case Decks.C, Decks.D
                                    _Led_Effect_2(Deck).TimerToBlinkOnOff = CType((_RealComposants("SynchroBlinkCD")), ExtTimer)
                            End Select
                            Me.SetCompChannel(Me._Led_Effect_2(Deck), Deck)

                            Me._Led_Effect_3(Deck) = CreateComposant(Composant.ComposantType.Led, "Led_Effect_3_" & Deck.ToString, 7)
                            .Add(Me._Led_Effect_3(Deck))
                            Select Case MyDeck
                                Case DecksPair.AC
                                    Me._Led_Effect_3(Deck).LinkedComposantPath = Me._RealComposants(KDJLedType.led_three_A.ToString).Path
                                Case DecksPair.BD
                                    Me._Led_Effect_3(Deck).LinkedComposantPath = Me._RealComposants(KDJLedType.led_three_B.ToString).Path
                            End Select

                            Select Case Deck
                                Case Decks.A, Decks.B
                                    _Led_Effect_3(Deck).TimerToBlinkOnOff = CType((_RealComposants("SynchroBlinkAB")), ExtTimer)
                                Case Decks.C, Decks.D
                                    _Led_Effect_3(Deck).TimerToBlinkOnOff = CType((_RealComposants("SynchroBlinkCD")), ExtTimer)
                            End Select

                            Me.SetCompChannel(Me._Led_Effect_3(Deck), Deck)

                            Me._Led_Effect_4(Deck) = CreateComposant(Composant.ComposantType.Led, "Led_Effect_4_" & Deck.ToString, 8)
                            .Add(Me._Led_Effect_4(Deck))
                            Select Case MyDeck
                                Case DecksPair.AC
                                    Me._Led_Effect_4(Deck).LinkedComposantPath = Me._RealComposants(KDJLedType.led_four_A.ToString).Path
                                Case DecksPair.BD
                                    Me._Led_Effect_4(Deck).LinkedComposantPath = Me._RealComposants(KDJLedType.led_four_B.ToString).Path
                            End Select

                            Select Case Deck
                                Case Decks.A, Decks.B
                                    _Led_Effect_4(Deck).TimerToBlinkOnOff = CType((_RealComposants("SynchroBlinkAB")), ExtTimer)
                                Case Decks.C, Decks.D
                                    _Led_Effect_4(Deck).TimerToBlinkOnOff = CType((_RealComposants("SynchroBlinkCD")), ExtTimer)
                            End Select
                            Me.SetCompChannel(Me._Led_Effect_4(Deck), Deck)

                            ' The four effect pots use 14 to 17 on pot_one to pot_four. The same
                            ' numbers are also passed to buttons and LEDs: 14 to Led_Cue and
                            ' Btn_Cue_Pause, 15 to Btn_Cue_Set, 16 to Led_Play and Btn_Play_Pause,
                            ' and 17 to Btn_Cue_Play.
                            Me._Pot_Effect_1(Deck) = CreateComposant(Composant.ComposantType.Potentiometer, "Pot_Effect_1_" & Deck.ToString, 14)
                            .Add(Me._Pot_Effect_1(Deck))
                            Select Case MyDeck
                                Case DecksPair.AC
                                    Me._Pot_Effect_1(Deck).LinkedComposantPath = Me._RealComposants(KDJPotType.pot_one_A.ToString).Path
                                Case DecksPair.BD
                                    Me._Pot_Effect_1(Deck).LinkedComposantPath = Me._RealComposants(KDJPotType.pot_one_B.ToString).Path
                            End Select

                            Me.SetCompChannel(Me._Pot_Effect_1(Deck), Deck)

                            Me._Pot_Effect_2(Deck) = CreateComposant(Composant.ComposantType.Potentiometer, "Pot_Effect_2_" & Deck.ToString, 15)
                            .Add(Me._Pot_Effect_2(Deck))
                            Select Case MyDeck
                                Case DecksPair.AC
                                    Me._Pot_Effect_2(Deck).LinkedComposantPath = Me._RealComposants(KDJPotType.pot_two_A.ToString).Path
                                Case DecksPair.BD
                                    Me._Pot_Effect_2(Deck).LinkedComposantPath = Me._RealComposants(KDJPotType.pot_two_B.ToString).Path
                            End Select

                            Me.SetCompChannel(Me._Pot_Effect_2(Deck), Deck)

                            Me._Pot_Effect_3(Deck) = CreateComposant(Composant.ComposantType.Potentiometer, "Pot_Effect_3_" & Deck.ToString, 16)
                            .Add(Me._Pot_Effect_3(Deck))
                            Select Case MyDeck
                                Case DecksPair.AC
                                    Me._Pot_Effect_3(Deck).LinkedComposantPath = Me._RealComposants(KDJPotType.pot_three_A.ToString).Path
                                Case DecksPair.BD
                                    Me._Pot_Effect_3(Deck).LinkedComposantPath = Me._RealComposants(KDJPotType.pot_three_B.ToString).Path
                            End Select

                            Me.SetCompChannel(Me._Pot_Effect_3(Deck), Deck)

                            Me._Pot_Effect_4(Deck) = CreateComposant(Composant.ComposantType.Potentiometer, "Pot_Effect_4_" & Deck.ToString, 17)
                            .Add(Me._Pot_Effect_4(Deck))
                            Select Case MyDeck
                                Case DecksPair.AC
                                    Me._Pot_Effect_4(Deck).LinkedComposantPath = Me._RealComposants(KDJPotType.pot_four_A.ToString).Path
                                Case DecksPair.BD
                                    Me._Pot_Effect_4(Deck).LinkedComposantPath = Me._RealComposants(KDJPotType.pot_four_B.ToString).Path
                            End Select

                            Me.SetCompChannel(Me._Pot_Effect_4(Deck), Deck)

                            ' &H70 is 112. The same physical pot-bank LED is also used by Led_Beat
                            ' (unshifted, bank released) and Led_Shift_Mode_Blinking (&H72 = 114,
                            ' shift held).
                            Me._Led_Effect_Mode_Blinking(Deck) = CreateComposant(Composant.ComposantType.Led, "Led_Effect_Mode_Blinking_" & Deck.ToString, &H70)
                            ' Added to the bank-held collection. With shift released, the pot-bank
                            ' LED is Led_Beat while bank is released and this LED while bank is
                            ' held.
                            .Add(Me._Led_Effect_Mode_Blinking(Deck))
                            Select Case MyDeck
                                Case DecksPair.AC
                                    Me._Led_Effect_Mode_Blinking(Deck).LinkedComposantPath = Me._RealComposants(KDJLedType.led_pot_bank_A.ToString).Path
                                Case DecksPair.BD
                                    Me._Led_Effect_Mode_Blinking(Deck).LinkedComposantPath = Me._RealComposants(KDJLedType.led_pot_bank_B.ToString).Path
                            End Select

                            ' This LED takes the same timer for both TimerToBlinkOnOff and
                            ' TimerToBlinkOnOn, unlike the effect LEDs, which only set
                            ' TimerToBlinkOnOff.
                            Select Case Deck
                                ' Example: deck C links to led_pot_bank_A and takes SynchroBlinkCD
                                ' for both timers. Deck A links to the same LED and takes
                                ' SynchroBlinkAB for both.
                                Case Decks.A, Decks.B
                                    _Led_Effect_Mode_Blinking(Deck).TimerToBlinkOnOff = CType((_RealComposants("SynchroBlinkAB")), ExtTimer)
                                    _Led_Effect_Mode_Blinking(Deck).TimerToBlinkOnOn = CType((_RealComposants("SynchroBlinkAB")), ExtTimer)
                                Case Decks.C, Decks.D
                                    _Led_Effect_Mode_Blinking(Deck).TimerToBlinkOnOff = CType((_RealComposants("SynchroBlinkCD")), ExtTimer)
                                    _Led_Effect_Mode_Blinking(Deck).TimerToBlinkOnOn = CType((_RealComposants("SynchroBlinkCD")), ExtTimer)
                            End Select

                            Me.SetCompChannel(Me._Led_Effect_Mode_Blinking(Deck), Deck)

                        End With

                        ' Unshifted, the track encoder browses (52, 103, 102). With shift held,
                        ' the same encoder becomes Enc_Effect_Select (53, 105, 104).
                        Me._Enc_Track_Select(Deck) = CreateComposant(Composant.ComposantType.Encoder, "Enc_Track_Select_" & Deck.ToString, 52, 103, 102)
                        ' In the unshifted layer but outside both bank collections, so the track
                        ' encoder keeps this component whatever the bank button's state.
                        .Add(Me._Enc_Track_Select(Deck))
                        Select Case MyDeck
                            Case DecksPair.AC
                                Me._Enc_Track_Select(Deck).LinkedComposantPath = Me._RealComposants(KDJEncType.encoder_track_A.ToString).Path
                            Case DecksPair.BD
                                Me._Enc_Track_Select(Deck).LinkedComposantPath = Me._RealComposants(KDJEncType.encoder_track_B.ToString).Path
                        End Select

                        Me.SetCompChannel(Me._Enc_Track_Select(Deck), Deck)

                        ' Shares the physical select button with Btn_Load_Track in the shift
                        ' layer.
                        Me._Btn_Sync(Deck) = CreateComposant(Composant.ComposantType.button, "Btn_Sync_" & Deck.ToString, 20)
                        ' Btn_Sync takes 20. Btn_Load_Track, on the same button_select in the
                        ' shift-held layer, takes 21.
                        .Add(Me._Btn_Sync(Deck))
                        Select Case MyDeck
                            Case DecksPair.AC
                                Me._Btn_Sync(Deck).LinkedComposantPath = Me._RealComposants(KDJBtnType.button_select_A.ToString).Path
                            Case DecksPair.BD
                                Me._Btn_Sync(Deck).LinkedComposantPath = Me._RealComposants(KDJBtnType.button_select_B.ToString).Path
                        End Select

                        Me.SetCompChannel(Me._Btn_Sync(Deck), Deck)

                        ' Shares the physical pfl button with Btn_PageUpDown in the shift layer.
                        ' Led_Monitor and Led_PageUpDown share the pfl LED in the same way.
                        Me._Btn_Monitor(Deck) = CreateComposant(Composant.ComposantType.button, "Btn_Monitor_" & Deck.ToString, 44)
                        ' Like Btn_Sync, this sits in the unshifted layer outside the bank
                        ' collections, so the bank button does not change the pfl button's
                        ' function.
                        .Add(Me._Btn_Monitor(Deck))
                        Select Case MyDeck
                            Case DecksPair.AC
                                Me._Btn_Monitor(Deck).LinkedComposantPath = Me._RealComposants(KDJBtnType.button_pfl_A.ToString).Path
                            Case DecksPair.BD
                                Me._Btn_Monitor(Deck).LinkedComposantPath = Me._RealComposants(KDJBtnType.button_pfl_B.ToString).Path
                        End Select

                        Me.SetCompChannel(Me._Btn_Monitor(Deck), Deck)

                        ' The LED takes 44, the same number as Btn_Monitor, and links to the pfl
                        ' LED of its side.
                        Me._Led_Monitor(Deck) = CreateComposant(Composant.ComposantType.Led, "Led_Monitor_" & Deck.ToString, 44)
                        .Add(Me._Led_Monitor(Deck))
                        Select Case MyDeck
                            Case DecksPair.AC
                                Me._Led_Monitor(Deck).LinkedComposantPath = Me._RealComposants(KDJLedType.led_pfl_A.ToString).Path
                            Case DecksPair.BD
                                Me._Led_Monitor(Deck).LinkedComposantPath = Me._RealComposants(KDJLedType.led_pfl_B.ToString).Path
                        End Select

                        Me.SetCompChannel(Me._Led_Monitor(Deck), Deck)

                    End With

                    ' Shift-held layer. The jog becomes Enc_Transport with no lever sub-layer, so
                    ' the lever position does not matter here. The lever button itself becomes
                    ' Btn_Reverse.
                    With Me._Btn_Shift(Deck)("OnPressed")
                        ' Linked to the same physical lever as Btn_Lever and, like it, sends
                        ' nothing on enable or disable.
                        Me._Btn_Reverse(Deck) = CreateComposant(Composant.ComposantType.button, "Btn_Reverse_" & Deck.ToString, 19)
                        ' Btn_Reverse takes 19 and goes directly into the shift-held collection.
                        ' No sub-collections are filled for it, so while shift is held the lever
                        ' does not select between jog components.
                        .Add(Me._Btn_Reverse(Deck))
                        Select Case MyDeck
                            Case DecksPair.AC
                                Me._Btn_Reverse(Deck).LinkedComposantPath = Me._RealComposants(KDJBtnType.button_lever_A.ToString).Path
                            Case DecksPair.BD
                                Me._Btn_Reverse(Deck).LinkedComposantPath = Me._RealComposants(KDJBtnType.button_lever_B.ToString).Path
                        End Select

                        Me._Btn_Reverse(Deck).SendStateOnEnabled = Composant.SendStateType.SendNothing
                        Me._Btn_Reverse(Deck).SendStateOnDisabled = Composant.SendStateType.SendNothing
                        Me.SetCompChannel(Me._Btn_Reverse(Deck), Deck)


                        ' Linked to the same physical jog as Enc_PitchBend and Enc_Scratch. Here
                        ' the NotesOut list is filled before the link is set, while the other
                        ' components set the link first.
                        Me._Enc_Transport(Deck) = CreateComposant(Composant.ComposantType.Encoder, "Enc_Transport_" & Deck.ToString, 51, 41, 41)
                        ' Added directly to the shift-held collection. With no lever sub-layers
                        ' here, this is the jog's only component while shift is held.
                        .Add(Me._Enc_Transport(Deck))
                        ' Same four-event pattern as Enc_Scratch, but on 51/41, and press and
                        ' release are swapped: press is Mirror and release is Equal here. Keep
                        ' both lists in step when one changes.
                        With Me._Enc_Transport(Deck).NotesOut
                            ' Clear comes first, as for Enc_Scratch, so the four events below
                            ' replace CreateComposant's list.
                            .Clear()
                            .Add(New NoteEvent(NoteEvent.EventType.KeyPressed, NoteEvent.NoteFuncType.Mirror, 0, 51, NoteEvent.CompareSourceType.Velocity))
                            .Add(New NoteEvent(NoteEvent.EventType.KeyReleased, NoteEvent.NoteFuncType.Equal, 0, 51, NoteEvent.CompareSourceType.Velocity))
                            .Add(New NoteEvent(NoteEvent.EventType.VelocityReceived, NoteEvent.NoteFuncType.Inverted, 0, 41, NoteEvent.CompareSourceType.Value, , , 1))
                            .Add(New NoteEvent(NoteEvent.EventType.VelocityReceivedReverse, NoteEvent.NoteFuncType.Inverted, 0, 41, NoteEvent.CompareSourceType.Velocity))
                        End With
                        Select Case MyDeck
                            Case DecksPair.AC
                                Me._Enc_Transport(Deck).LinkedComposantPath = Me._RealComposants(KDJEncType.encoder_jog_A.ToString).Path
                            Case DecksPair.BD
                                Me._Enc_Transport(Deck).LinkedComposantPath = Me._RealComposants(KDJEncType.encoder_jog_B.ToString).Path
                        End Select

                        ' Unlike Enc_PitchBend and Enc_Scratch, no SendStateOnReverse is set here,
                        ' so this encoder keeps whatever CreateComposant gave it.
                        Me.SetCompChannel(Me._Enc_Transport(Deck), Deck)

                        ' Third component on the physical play button, after Btn_Play_Pause and
                        ' Btn_Continous_Play.
                        Me._Btn_Cue_Play(Deck) = CreateComposant(Composant.ComposantType.button, "Btn_Cue_Play_" & Deck.ToString, 17)
                        ' Btn_Cue_Play takes 17 and sits directly in the shift-held collection.
                        ' Its component does not depend on the stop button's state.
                        .Add(Me._Btn_Cue_Play(Deck))
                        Select Case MyDeck
                            Case DecksPair.AC
                                Me._Btn_Cue_Play(Deck).LinkedComposantPath = Me._RealComposants(KDJBtnType.button_play_A.ToString).Path
                            Case DecksPair.BD
                                Me._Btn_Cue_Play(Deck).LinkedComposantPath = Me._RealComposants(KDJBtnType.button_play_B.ToString).Path
                        End Select

                        Me.SetCompChannel(Me._Btn_Cue_Play(Deck), Deck)


                        ' Btn_Cue_Set takes 15 on the stop button. No sub-collections are filled
                        ' for it, so while shift is held the stop button does not change the play
                        ' button's component, unlike Btn_Cue_Pause in the unshifted layer.
                        Me._Btn_Cue_Set(Deck) = CreateComposant(Composant.ComposantType.button, "Btn_Cue_Set_" & Deck.ToString, 15)
                        .Add(Me._Btn_Cue_Set(Deck))
                        Select Case MyDeck
                            Case DecksPair.AC
                                Me._Btn_Cue_Set(Deck).LinkedComposantPath = Me._RealComposants(KDJBtnType.button_stop_A.ToString).Path
                            Case DecksPair.BD
                                Me._Btn_Cue_Set(Deck).LinkedComposantPath = Me._RealComposants(KDJBtnType.button_stop_B.ToString).Path
                        End Select

                        Me.SetCompChannel(Me._Btn_Cue_Set(Deck), Deck)

                        ' Loop-length buttons 9 to 12 take over the number buttons while shift is
                        ' held. Their LEDs also take 9 to 12 as their own numbers, but all four
                        ' listen on 9 through NotesIn.
                        Me._Btn_Loop_length_1(Deck) = CreateComposant(Composant.ComposantType.button, "Btn_Loop_length_1_" & Deck.ToString, 9)
                        ' Example for deck A: this links to button_one_A with number 9.
                        ' Btn_Loop_Set_In_A (1) and Btn_Effect_1_A (5) use the same button in the
                        ' unshifted bank layers.
                        .Add(Me._Btn_Loop_length_1(Deck))
                        Select Case MyDeck
                            Case DecksPair.AC
                                Me._Btn_Loop_length_1(Deck).LinkedComposantPath = Me._RealComposants(KDJBtnType.button_one_A.ToString).Path
                            Case DecksPair.BD
                                Me._Btn_Loop_length_1(Deck).LinkedComposantPath = Me._RealComposants(KDJBtnType.button_one_B.ToString).Path
                        End Select

                        Me.SetCompChannel(Me._Btn_Loop_length_1(Deck), Deck)

                        ' Number 10 on button_two, the second of the four loop-length buttons.
                        Me._Btn_Loop_length_2(Deck) = CreateComposant(Composant.ComposantType.button, "Btn_Loop_length_2_" & Deck.ToString, 10)
                        .Add(Me._Btn_Loop_length_2(Deck))
                        Select Case MyDeck
                            Case DecksPair.AC
                                Me._Btn_Loop_length_2(Deck).LinkedComposantPath = Me._RealComposants(KDJBtnType.button_two_A.ToString).Path
                            Case DecksPair.BD
                                Me._Btn_Loop_length_2(Deck).LinkedComposantPath = Me._RealComposants(KDJBtnType.button_two_B.ToString).Path
                        End Select

                        Me.SetCompChannel(Me._Btn_Loop_length_2(Deck), Deck)

                        ' Number 11 on button_three. The volume pot, on a different physical
                        ' control, also takes 11.
                        Me._Btn_Loop_length_3(Deck) = CreateComposant(Composant.ComposantType.button, "Btn_Loop_length_3_" & Deck.ToString, 11)
                        .Add(Me._Btn_Loop_length_3(Deck))
                        Select Case MyDeck
                            Case DecksPair.AC
                                Me._Btn_Loop_length_3(Deck).LinkedComposantPath = Me._RealComposants(KDJBtnType.button_three_A.ToString).Path
                            Case DecksPair.BD
                                Me._Btn_Loop_length_3(Deck).LinkedComposantPath = Me._RealComposants(KDJBtnType.button_three_B.ToString).Path
                        End Select

                        Me.SetCompChannel(Me._Btn_Loop_length_3(Deck), Deck)

                        ' Number 12 on button_four. The loop-length buttons keep the same
                        ' one-to-four order as the loop and effect buttons.
                        Me._Btn_Loop_length_4(Deck) = CreateComposant(Composant.ComposantType.button, "Btn_Loop_length_4_" & Deck.ToString, 12)
                        .Add(Me._Btn_Loop_length_4(Deck))
                        Select Case MyDeck
                            Case DecksPair.AC
                                Me._Btn_Loop_length_4(Deck).LinkedComposantPath = Me._RealComposants(KDJBtnType.button_four_A.ToString).Path
                            Case DecksPair.BD
                                Me._Btn_Loop_length_4(Deck).LinkedComposantPath = Me._RealComposants(KDJBtnType.button_four_B.ToString).Path
                        End Select

                        Me.SetCompChannel(Me._Btn_Loop_length_4(Deck), Deck)

                        ' &H9 is 9, the same number as Btn_Loop_length_1 and the value the NotesIn
                        ' events below listen on.
                        Me._Led_Loop_length_1(Deck) = CreateComposant(Composant.ComposantType.Led, "Led_Loop_length_1_" & Deck.ToString, &H9)
                        ' Added to the shift-held collection. It is the third component on
                        ' led_one, after Led_Loop_Set_In and Led_Effect_1.
                        .Add(Me._Led_Loop_length_1(Deck))
                        Select Case MyDeck
                            Case DecksPair.AC
                                Me._Led_Loop_length_1(Deck).LinkedComposantPath = Me._RealComposants(KDJLedType.led_one_A.ToString).Path
                            Case DecksPair.BD
                                Me._Led_Loop_length_1(Deck).LinkedComposantPath = Me._RealComposants(KDJLedType.led_one_B.ToString).Path
                        End Select

                        ' The loop-length LEDs and Led_PageUpDown use the SynchroDoubleBlink
                        ' timers. They do not use the SynchroBlink timers of the effect LEDs, so
                        ' the shift layer blinks off its own timers. The grouping is still A with
                        ' B and C with D.
                        Select Case Deck
                            ' Example: deck C links to led_one_A and takes SynchroDoubleBlinkCD.
                            ' Deck A links to the same LED and takes SynchroDoubleBlinkAB.
                            Case Decks.A, Decks.B
                                _Led_Loop_length_1(Deck).TimerToBlinkOnOff = CType((_RealComposants("SynchroDoubleBlinkAB")), ExtTimer)
                            Case Decks.C, Decks.D
                                _Led_Loop_length_1(Deck).TimerToBlinkOnOff = CType((_RealComposants("SynchroDoubleBlinkCD")), ExtTimer)
                        End Select
                        ' The default NotesIn is replaced. All four loop-length LEDs listen on 9
                        ' with the same two events and differ only in the last argument: 1, 2, 3
                        ' or 4. Which LED reacts therefore depends on the compared value rather
                        ' than on the note. A fifth LED would need the next value, 5.
                        With Me._Led_Loop_length_1(Deck).NotesIn
                            ' Clear comes first so that just the two events below remain. Without
                            ' it, any events CreateComposant placed in NotesIn would stay
                            ' alongside them.
                            .Clear()
                            ' The first event combines IsEqual and Mask with a bitwise Or, so both
                            ' operation flags apply to the comparison against this LED's value.
                            .Add(New NoteEvent(NoteEvent.EventType.ValueChanged, NoteEvent.NoteFuncType.Equal, 0, 9, NoteEvent.CompareSourceType.Value, NoteEvent.OperationType.IsEqual Or NoteEvent.OperationType.Mask, , 1))
                            ' The inverted event uses the same note 9 and value 1 but leaves the
                            ' operation argument empty, so IsEqual Or Mask applies to the first
                            ' event alone.
                            .Add(New NoteEvent(NoteEvent.EventType.ValueChangedInverted, NoteEvent.NoteFuncType.Equal, 0, 9, NoteEvent.CompareSourceType.Value, , , 1))
                        End With
                        Me.SetCompChannel(Me._Led_Loop_length_1(Deck), Deck)

                        ' Created with 10, yet its NotesIn below listens on 9 with value 2, not on
                        ' 10. For loop-length LEDs 2 to 4, the number passed here and the note
                        ' they listen on differ.
                        Me._Led_Loop_length_2(Deck) = CreateComposant(Composant.ComposantType.Led, "Led_Loop_length_2_" & Deck.ToString, 10)
                        .Add(Me._Led_Loop_length_2(Deck))
                        Select Case MyDeck
                            Case DecksPair.AC
                                Me._Led_Loop_length_2(Deck).LinkedComposantPath = Me._RealComposants(KDJLedType.led_two_A.ToString).Path
                            Case DecksPair.BD
                                Me._Led_Loop_length_2(Deck).LinkedComposantPath = Me._RealComposants(KDJLedType.led_two_B.ToString).Path
                        End Select

                        Select Case Deck
                            Case Decks.A, Decks.B
                                _Led_Loop_length_2(Deck).TimerToBlinkOnOff = CType((_RealComposants("SynchroDoubleBlinkAB")), ExtTimer)
                            Case Decks.C, Decks.D
                                _Led_Loop_length_2(Deck).TimerToBlinkOnOff = CType((_RealComposants("SynchroDoubleBlinkCD")), ExtTimer)
                        End Select
                        ' The same two events as Led_Loop_length_1, with 2 as the last argument.
                        With Me._Led_Loop_length_2(Deck).NotesIn
                            .Clear()
                            .Add(New NoteEvent(NoteEvent.EventType.ValueChanged, NoteEvent.NoteFuncType.Equal, 0, 9, NoteEvent.CompareSourceType.Value, NoteEvent.OperationType.IsEqual Or NoteEvent.OperationType.Mask, , 2))
                            .Add(New NoteEvent(NoteEvent.EventType.ValueChangedInverted, NoteEvent.NoteFuncType.Equal, 0, 9, NoteEvent.CompareSourceType.Value, , , 2))
                        End With
                        Me.SetCompChannel(Me._Led_Loop_length_2(Deck), Deck)

                        ' Created with 11, but it listens on 9 with value 3, like its siblings.
                        Me._Led_Loop_length_3(Deck) = CreateComposant(Composant.ComposantType.Led, "Led_Loop_length_3_" & Deck.ToString, 11)
                        .Add(Me._Led_Loop_length_3(Deck))
                        Select Case MyDeck
                            Case DecksPair.AC
                                Me._Led_Loop_length_3(Deck).LinkedComposantPath = Me._RealComposants(KDJLedType.led_three_A.ToString).Path
                            Case DecksPair.BD
                                Me._Led_Loop_length_3(Deck).LinkedComposantPath = Me._RealComposants(KDJLedType.led_three_B.ToString).Path
                        End Select

                        Select Case Deck
                            Case Decks.A, Decks.B
                                _Led_Loop_length_3(Deck).TimerToBlinkOnOff = CType((_RealComposants("SynchroDoubleBlinkAB")), ExtTimer)
                            Case Decks.C, Decks.D
                                _Led_Loop_length_3(Deck).TimerToBlinkOnOff = CType((_RealComposants("SynchroDoubleBlinkCD")), ExtTimer)
                        End Select
                        With Me._Led_Loop_length_3(Deck).NotesIn
                            .Clear()
                            .Add(New NoteEvent(NoteEvent.EventType.ValueChanged, NoteEvent.NoteFuncType.Equal, 0, 9, NoteEvent.CompareSourceType.Value, NoteEvent.OperationType.IsEqual Or NoteEvent.OperationType.Mask, , 3))
                            .Add(New NoteEvent(NoteEvent.EventType.ValueChangedInverted, NoteEvent.NoteFuncType.Equal, 0, 9, NoteEvent.CompareSourceType.Value, , , 3))
                        End With
                        Me.SetCompChannel(Me._Led_Loop_length_3(Deck), Deck)

                        Me._Led_Loop_length_4(Deck) = CreateComposant(Composant.ComposantType.Led, "Led_Loop_length_4_" & Deck.ToString, 12)
                        .Add(Me._Led_Loop_length_4(Deck))
                        Select Case MyDeck
                            Case DecksPair.AC
                                Me._Led_Loop_length_4(Deck).LinkedComposantPath = Me._RealComposants(KDJLedType.led_four_A.ToString).Path
                            Case DecksPair.BD
                                Me._Led_Loop_length_4(Deck).LinkedComposantPath = Me._RealComposants(KDJLedType.led_four_B.ToString).Path
                        End Select

                        Select Case Deck
                            Case Decks.A, Decks.B
                                _Led_Loop_length_4(Deck).TimerToBlinkOnOff = CType((_RealComposants("SynchroDoubleBlinkAB")), ExtTimer)
                            Case Decks.C, Decks.D
                                _Led_Loop_length_4(Deck).TimerToBlinkOnOff = CType((_RealComposants("SynchroDoubleBlinkCD")), ExtTimer)
                        End Select
                        ' The last of the four lists, with value 4. Its second event, like the
                        ' others, has no operation flags.
                        With Me._Led_Loop_length_4(Deck).NotesIn
                            .Clear()
                            .Add(New NoteEvent(NoteEvent.EventType.ValueChanged, NoteEvent.NoteFuncType.Equal, 0, 9, NoteEvent.CompareSourceType.Value, NoteEvent.OperationType.IsEqual Or NoteEvent.OperationType.Mask, , 4))
                            .Add(New NoteEvent(NoteEvent.EventType.ValueChangedInverted, NoteEvent.NoteFuncType.Equal, 0, 9, NoteEvent.CompareSourceType.Value, , , 4))
                        End With
                        Me.SetCompChannel(Me._Led_Loop_length_4(Deck), Deck)

                        ' Enc_Effect_Select links to the same encoder_track as Enc_Track_Select.
                        ' The track encoder therefore has one component per shift state, and
                        ' neither depends on the bank button.
                        Me._Enc_Effect_Select(Deck) = CreateComposant(Composant.ComposantType.Encoder, "Enc_Effect_Select_" & Deck.ToString, 53, 105, 104)
                        .Add(Me._Enc_Effect_Select(Deck))
                        Select Case MyDeck
                            Case DecksPair.AC
                                Me._Enc_Effect_Select(Deck).LinkedComposantPath = Me._RealComposants(KDJEncType.encoder_track_A.ToString).Path
                            Case DecksPair.BD
                                Me._Enc_Effect_Select(Deck).LinkedComposantPath = Me._RealComposants(KDJEncType.encoder_track_B.ToString).Path
                        End Select

                        Me.SetCompChannel(Me._Enc_Effect_Select(Deck), Deck)

                        ' Btn_Load_Track takes 21, one above Btn_Sync's 20 on the same
                        ' button_select.
                        Me._Btn_Load_Track(Deck) = CreateComposant(Composant.ComposantType.button, "Btn_Load_Track_" & Deck.ToString, 21)
                        .Add(Me._Btn_Load_Track(Deck))
                        Select Case MyDeck
                            Case DecksPair.AC
                                Me._Btn_Load_Track(Deck).LinkedComposantPath = Me._RealComposants(KDJBtnType.button_select_A.ToString).Path
                            Case DecksPair.BD
                                Me._Btn_Load_Track(Deck).LinkedComposantPath = Me._RealComposants(KDJBtnType.button_select_B.ToString).Path
                        End Select

                        Me.SetCompChannel(Me._Btn_Load_Track(Deck), Deck)

                        ' The component name is "Btn_PageUp_" plus the deck letter, not the field
                        ' name _Btn_PageUpDown. Any lookup by name has to use the string form.
                        Me._Btn_PageUpDown(Deck) = CreateComposant(Composant.ComposantType.button, "Btn_PageUp_" & Deck.ToString, 45)
                        .Add(Me._Btn_PageUpDown(Deck))
                        Select Case MyDeck
                            Case DecksPair.AC
                                Me._Btn_PageUpDown(Deck).LinkedComposantPath = Me._RealComposants(KDJBtnType.button_pfl_A.ToString).Path
                            Case DecksPair.BD
                                Me._Btn_PageUpDown(Deck).LinkedComposantPath = Me._RealComposants(KDJBtnType.button_pfl_B.ToString).Path
                        End Select

                        Me.SetCompChannel(Me._Btn_PageUpDown(Deck), Deck)

                        ' The page LED blinks on the double-blink timer of its deck group.
                        Me._Led_PageUpDown(Deck) = CreateComposant(Composant.ComposantType.Led, "Led_PageUp_" & Deck.ToString, 45)
                        ' Led_PageUpDown takes 45, like its button, and its name string likewise
                        ' starts with "Led_PageUp_".
                        .Add(Me._Led_PageUpDown(Deck))
                        Select Case MyDeck
                            Case DecksPair.AC
                                Me._Led_PageUpDown(Deck).LinkedComposantPath = Me._RealComposants(KDJLedType.led_pfl_A.ToString).Path
                            Case DecksPair.BD
                                Me._Led_PageUpDown(Deck).LinkedComposantPath = Me._RealComposants(KDJLedType.led_pfl_B.ToString).Path
                        End Select

                        Select Case Deck
                            Case Decks.A, Decks.B
                                _Led_PageUpDown(Deck).TimerToBlinkOnOff = CType((_RealComposants("SynchroDoubleBlinkAB")), ExtTimer)
                            Case Decks.C, Decks.D
                                _Led_PageUpDown(Deck).TimerToBlinkOnOff = CType((_RealComposants("SynchroDoubleBlinkCD")), ExtTimer)
                        End Select

                        Me.SetCompChannel(Me._Led_PageUpDown(Deck), Deck)

                        ' &H72 is 114. It is set on both blink timers, like
                        ' Led_Effect_Mode_Blinking, but uses the double-blink timer.
                        Me._Led_Shift_Mode_Blinking(Deck) = CreateComposant(Composant.ComposantType.Led, "Led_Shift_Mode_Blinking_" & Deck.ToString, &H72)
                        ' Added to the shift-held collection as the third component on
                        ' led_pot_bank, after Led_Beat and Led_Effect_Mode_Blinking.
                        .Add(Me._Led_Shift_Mode_Blinking(Deck))
                        Select Case MyDeck
                            Case DecksPair.AC
                                Me._Led_Shift_Mode_Blinking(Deck).LinkedComposantPath = Me._RealComposants(KDJLedType.led_pot_bank_A.ToString).Path
                            Case DecksPair.BD
                                Me._Led_Shift_Mode_Blinking(Deck).LinkedComposantPath = Me._RealComposants(KDJLedType.led_pot_bank_B.ToString).Path
                        End Select

                        Select Case Deck
                            Case Decks.A, Decks.B
                                _Led_Shift_Mode_Blinking(Deck).TimerToBlinkOnOff = CType((_RealComposants("SynchroDoubleBlinkAB")), ExtTimer)
                                _Led_Shift_Mode_Blinking(Deck).TimerToBlinkOnOn = CType((_RealComposants("SynchroDoubleBlinkAB")), ExtTimer)
                            Case Decks.C, Decks.D
                                _Led_Shift_Mode_Blinking(Deck).TimerToBlinkOnOff = CType((_RealComposants("SynchroDoubleBlinkCD")), ExtTimer)
                                _Led_Shift_Mode_Blinking(Deck).TimerToBlinkOnOn = CType((_RealComposants("SynchroDoubleBlinkCD")), ExtTimer)
                        End Select
                        Me.SetCompChannel(Me._Led_Shift_Mode_Blinking(Deck), Deck)


                        ' Pairs each deck with the other deck on the same physical side: A with C,
                        ' B with D. Any other Decks value leaves DeckOposePair at its default.
                        Dim DeckOposePair As Decks
                        ' Example: building deck B sets DeckOposePair = D. The switch button below
                        ' is then stored in _Btn_Switch_Deck(D), named Btn_Switch_Deck_D, linked
                        ' to button_bank_B, and given Decks.B in SetCompChannel.
                        Select Case Deck
                            Case Decks.A : DeckOposePair = Decks.C
                            Case Decks.B : DeckOposePair = Decks.D
                            Case Decks.C : DeckOposePair = Decks.A
                            Case Decks.D : DeckOposePair = Decks.B
                        End Select

                        'Ajout du Bouton Switch
                        Me._Btn_Switch_Deck(DeckOposePair) = CreateComposant(Composant.ComposantType.button, "Btn_Switch_Deck_" & DeckOposePair.ToString, 255)
                        ' Stored under the opposite deck's index. When this is built for deck A,
                        ' the entry filled is _Btn_Switch_Deck(C). It links to the same physical
                        ' bank button as Btn_Bank_Select, but only in the shift-held layer.
                        .Add(Me._Btn_Switch_Deck(DeckOposePair))
                        ' The link uses this call's MyDeck, the side both decks share.
                        ' _Btn_Switch_Deck(C), built for deck A, and _Btn_Switch_Deck(A), built
                        ' for deck C, both link to button_bank_A. The two calls fill different
                        ' slots, so neither overwrites the other.
                        Select Case MyDeck
                            Case DecksPair.AC
                                Me._Btn_Switch_Deck(DeckOposePair).LinkedComposantPath = Me._RealComposants(KDJBtnType.button_bank_A.ToString).Path
                            Case DecksPair.BD
                                Me._Btn_Switch_Deck(DeckOposePair).LinkedComposantPath = Me._RealComposants(KDJBtnType.button_bank_B.ToString).Path
                        End Select

                        ' The channel comes from Deck, not DeckOposePair. The component is indexed
                        ' by the other deck but belongs to this deck's shift layer.
                        Me.SetCompChannel(Me._Btn_Switch_Deck(DeckOposePair), Deck)

                        ' Shift-layer pots 64 to 67 on the same four physical pots, pot_one to
                        ' pot_four.
                        Me._Pot_Shift_1(Deck) = CreateComposant(Composant.ComposantType.Potentiometer, "Pot_Shift_1_" & Deck.ToString, 64)
                        ' Pot_Shift_1 takes 64 on pot_one. In the shift-held layer the bank button
                        ' carries Btn_Switch_Deck, which has no sub-collections, so these pots do
                        ' not change with the bank state.
                        .Add(Me._Pot_Shift_1(Deck))
                        Select Case MyDeck
                            Case DecksPair.AC
                                Me._Pot_Shift_1(Deck).LinkedComposantPath = Me._RealComposants(KDJPotType.pot_one_A.ToString).Path
                            Case DecksPair.BD
                                Me._Pot_Shift_1(Deck).LinkedComposantPath = Me._RealComposants(KDJPotType.pot_one_B.ToString).Path
                        End Select

                        Me.SetCompChannel(Me._Pot_Shift_1(Deck), Deck)

                        ' Number 65 on pot_two, the knob that is Pot_Hi and Pot_Effect_2 in the
                        ' unshifted layer.
                        Me._Pot_Shift_2(Deck) = CreateComposant(Composant.ComposantType.Potentiometer, "Pot_Shift_2_" & Deck.ToString, 65)
                        .Add(Me._Pot_Shift_2(Deck))
                        Select Case MyDeck
                            Case DecksPair.AC
                                Me._Pot_Shift_2(Deck).LinkedComposantPath = Me._RealComposants(KDJPotType.pot_two_A.ToString).Path
                            Case DecksPair.BD
                                Me._Pot_Shift_2(Deck).LinkedComposantPath = Me._RealComposants(KDJPotType.pot_two_B.ToString).Path
                        End Select

                        Me.SetCompChannel(Me._Pot_Shift_2(Deck), Deck)

                        ' Number 66 on pot_three, the knob that is Pot_Medium and Pot_Effect_3 in
                        ' the unshifted layer.
                        Me._Pot_Shift_3(Deck) = CreateComposant(Composant.ComposantType.Potentiometer, "Pot_Shift_3_" & Deck.ToString, 66)
                        .Add(Me._Pot_Shift_3(Deck))
                        Select Case MyDeck
                            Case DecksPair.AC
                                Me._Pot_Shift_3(Deck).LinkedComposantPath = Me._RealComposants(KDJPotType.pot_three_A.ToString).Path
                            Case DecksPair.BD
                                Me._Pot_Shift_3(Deck).LinkedComposantPath = Me._RealComposants(KDJPotType.pot_three_B.ToString).Path
                        End Select

                        Me.SetCompChannel(Me._Pot_Shift_3(Deck), Deck)

                        ' Number 67 on pot_four, the knob that is Pot_Bass and Pot_Effect_4 in the
                        ' unshifted layer.
                        Me._Pot_Shift_4(Deck) = CreateComposant(Composant.ComposantType.Potentiometer, "Pot_Shift_4_" & Deck.ToString, 67)
                        .Add(Me._Pot_Shift_4(Deck))
                        Select Case MyDeck
                            Case DecksPair.AC
                                Me._Pot_Shift_4(Deck).LinkedComposantPath = Me._RealComposants(KDJPotType.pot_four_A.ToString).Path
                            Case DecksPair.BD
                                Me._Pot_Shift_4(Deck).LinkedComposantPath = Me._RealComposants(KDJPotType.pot_four_B.ToString).Path
                        End Select

                        ' The last component of the shift-held collection. After it both With
                        ' blocks close, and the deck's full component tree sits under Comps.
                        Me.SetCompChannel(Me._Pot_Shift_4(Deck), Deck)

                    End With

                End With

            End Sub
        End Class

    End Class

End Namespace
