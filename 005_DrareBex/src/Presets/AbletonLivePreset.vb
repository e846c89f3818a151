' Maps the components of a four-deck controller preset onto fixed MIDI messages, on top of the
' layout set up by the base preset. InitVirtualComposants runs the base setup under the shared
' SyncRoot lock. It then walks the crossfader and each deck's components through the two InitComp
' overloads, which call each other recursively and pass a running key number along the walk.
' Buttons, encoders and potentiometers get outgoing note or control-change events on their key,
' and a button with a matching LED has that LED wired to the same key by InitLed. Every visited
' component is put on a channel derived from its deck.
Imports TelveFenNET_DLL.Actionners
Imports TelveFenNET_DLL.Actionners.Composants
Imports TelveFenNET_DLL

Namespace Presets
    
    ''' <summary>
    ''' Serializable so a preset instance, including the events configured here, can go through .NET
    ''' serialization; the base type must be serializable as well for that to succeed.
    ''' </summary>
    <Serializable()>
    Friend Class AbletonLivePreset
        Inherits TraktorBasePreset

        ''' <summary>
        ''' Only forwards to the base constructor; no MIDI mapping is built until
        ''' InitVirtualComposants runs.
        ''' </summary>
        Public Sub New(ByVal name As String, ByVal realComposants As ComposantCollection)
            MyBase.New(name, realComposants)
        End Sub

        ''' <summary>
        ''' Rebuilds the mapping each time it runs: the Clear calls in InitComp and InitLed drop
        ''' earlier events for buttons, encoders, potentiometers and paired LEDs, so running it
        ''' again replaces those events instead of duplicating them.
        ''' </summary>
        Public Overrides Sub InitVirtualComposants()

            ' Holding SyncRoot across both the base initialisation and the key assignment keeps
            ' other code that locks on it from seeing components that have the base layout but not
            ' yet their new events or channels.
            SyncLock SyncRoot
                MyBase.InitVirtualComposants()


                ' Without a controller, only the base initialisation runs and no keys or channels
                ' are assigned.
                If Me.Controller IsNot Nothing Then
                    Dim _key As Byte = &H1

                    ' The crossfader starts at key 0 on deck A's channel. The returned key is not
                    ' carried forward, because each deck below restarts its numbering at 1.
                    _key = InitComp(Me._Pot_CrossFader, &H0, Decks.A)

                    ' Decks A and C both number their components from key 1, so they produce the
                    ' same note and CC numbers and are told apart only by the channel set from the
                    ' deck argument. For example, the first component of deck A and the first
                    ' component of deck C both use key 1, on the channels derived from Decks.A and
                    ' Decks.C.
                    With Me._Grp_Deck(DecksPair.AC)
                        _key = InitComp(.Item("Deck_A"), &H1, Decks.A)
                        _key = InitComp(.Item("Deck_C"), &H1, Decks.C)
                    End With

                    ' Same scheme for the B/D pair: both restart at key 1 and differ only by
                    ' channel.
                    With Me._Grp_Deck(DecksPair.BD)
                        _key = InitComp(.Item("Deck_B"), &H1, Decks.B)
                        _key = InitComp(.Item("Deck_D"), &H1, Decks.D)
                    End With
                End If
            End SyncLock


        End Sub

        ''' <summary>
        ''' Makes an LED follow its button: it listens for note-on messages on the button's key,
        ''' reports its own state with note-on events, and is placed on the same deck-derived
        ''' channel that InitComp gives the button.
        ''' </summary>
        Private Sub InitLed(ByVal led As Led, ByVal key As Byte, ByVal deck As Decks)
            ' Clearing both lists first means that a second run replaces the LED's events instead
            ' of appending to them.
            led.NotesIn.Clear()
            led.NotesOut.Clear()
            With led

                ' The Max and Min input events use identical arguments apart from the event type:
                ' a note-on on this key, with the MidiNoteVelocity comparison against 0.
                .NotesIn.Add(New NoteEvent(Composant.EventType.Max, _
                                                 NoteEvent.NoteFuncType.NoteOn, _
                                                 Midi.Channel.Chan1, key, _
                                                 NoteEvent.CompareSourceType.MidiNoteVelocity, _
                                                 NoteEvent.OperationType.AEqualB, _
                                                 NoteEvent.CompareSourceType.MidiNoteVelocity, _
                                                 &H0))
                .NotesIn.Add(New NoteEvent(Composant.EventType.Min, _
                                                 NoteEvent.NoteFuncType.NoteOn, _
                                                 Midi.Channel.Chan1, key, _
                                                 NoteEvent.CompareSourceType.MidiNoteVelocity, _
                                                 NoteEvent.OperationType.AEqualB, _
                                                 NoteEvent.CompareSourceType.MidiNoteVelocity, _
                                                 &H0))

                ' Output events use note 0 rather than the key, so only the input side is tied to
                ' the button's key.
                .NotesOut.Add(New NoteEvent(Composant.EventType.Max, _
                                                 NoteEvent.NoteFuncType.NoteOn, _
                                                 Midi.Channel.Chan1, &H0, _
                                                 NoteEvent.CompareSourceType.ComposantValue, _
                                                 NoteEvent.OperationType.AEqualB, _
                                                 NoteEvent.CompareSourceType.Value, _
                                                 &H0))
                .NotesOut.Add(New NoteEvent(Composant.EventType.Min, _
                                                 NoteEvent.NoteFuncType.NoteOn, _
                                                 Midi.Channel.Chan1, &H0, _
                                                 NoteEvent.CompareSourceType.ComposantValue, _
                                                 NoteEvent.OperationType.AEqualB, _
                                                 NoteEvent.CompareSourceType.Value, _
                                                 &H0))
                ' deck + 4 adds four to the enum's underlying value, so each deck maps to a
                ' different channel as long as the Decks values differ. The button itself gets the
                ' same channel in InitComp.
                Me.SetCompChannel(led, deck + 4)
            End With
        End Sub

        ''' <summary>
        ''' Configures one component and then, depth first, everything beneath it, and returns the
        ''' next free key. The component takes the incoming key and its child collections are
        ''' numbered after it. Worked example: a potentiometer reached with key 3 whose single child
        ''' collection holds two buttons gets CC 3. The buttons get notes 4 and 5, and the method
        ''' returns 6.
        ''' </summary>
        Private Function InitComp(ByVal comp As Composant, ByVal key As Byte, ByVal deck As Decks) As Byte

            ' Types are compared exactly with GetType.Equals, so a subclass of Button, Encoder,
            ' Led or Potentiometer matches none of the branches. Its events are left alone, but it
            ' still gets a channel and uses up a key.
            If comp.GetType.Equals(GetType(Button)) Then

                With CType(comp, Button)

                    ' Existing outgoing events are dropped so the two added below are the button's
                    ' only ones.
                    comp.NotesOut.Clear()
                    ' On Max, a note-on with this key is sent when the component's delta value
                    ' equals &H40. On Min, one is sent when its value equals 0.
                    .NotesOut.Add(New NoteEvent(Composant.EventType.Max, _
                                                     NoteEvent.NoteFuncType.NoteOn, _
                                                     Midi.Channel.Chan1, key, _
                                                     NoteEvent.CompareSourceType.ComposantDeltaValue, _
                                                     NoteEvent.OperationType.AEqualB, _
                                                     NoteEvent.CompareSourceType.Value, _
                                                     &H40))
                    .NotesOut.Add(New NoteEvent(Composant.EventType.Min, _
                                                     NoteEvent.NoteFuncType.NoteOn, _
                                                     Midi.Channel.Chan1, key, _
                                                     NoteEvent.CompareSourceType.ComposantValue, _
                                                     NoteEvent.OperationType.AEqualB, _
                                                     NoteEvent.CompareSourceType.Value, _
                                                     &H0))

                    ' Pairs the button with its LED by name, where the suffix is the Decks
                    ' member's name from ToString("g"). For example, Btn_Play_Pause_ followed by
                    ' the name of Decks.B selects _Led_Play(Decks.B). The LED gets the button's
                    ' key before the increment, and its channel comes from the deck argument, not
                    ' from the name's suffix. A button whose name matches no case is configured
                    ' without an LED.
                    Select Case .Name
                        Case String.Concat("Btn_PageUpDown_", Decks.A.ToString("g"))
                            InitLed(Me._Led_PageUpDown(Decks.A), key, deck)
                        Case String.Concat("Btn_PageUpDown_", Decks.B.ToString("g"))
                            InitLed(Me._Led_PageUpDown(Decks.B), key, deck)
                        Case String.Concat("Btn_PageUpDown_", Decks.C.ToString("g"))
                            InitLed(Me._Led_PageUpDown(Decks.C), key, deck)
                        Case String.Concat("Btn_PageUpDown_", Decks.D.ToString("g"))
                            InitLed(Me._Led_PageUpDown(Decks.D), key, deck)

                        Case String.Concat("Btn_Pot_Select_", Decks.A.ToString("g"))
                            InitLed(Me._Led_Beat(Decks.A), key, deck)
                        Case String.Concat("Btn_Pot_Select_", Decks.B.ToString("g"))
                            InitLed(Me._Led_Beat(Decks.B), key, deck)
                        Case String.Concat("Btn_Pot_Select_", Decks.C.ToString("g"))
                            InitLed(Me._Led_Beat(Decks.C), key, deck)
                        Case String.Concat("Btn_Pot_Select_", Decks.D.ToString("g"))
                            InitLed(Me._Led_Beat(Decks.D), key, deck)

                        Case String.Concat("Btn_Play_Pause_", Decks.A.ToString("g"))
                            InitLed(Me._Led_Play(Decks.A), key, deck)
                        Case String.Concat("Btn_Play_Pause_", Decks.B.ToString("g"))
                            InitLed(Me._Led_Play(Decks.B), key, deck)
                        Case String.Concat("Btn_Play_Pause_", Decks.C.ToString("g"))
                            InitLed(Me._Led_Play(Decks.C), key, deck)
                        Case String.Concat("Btn_Play_Pause_", Decks.D.ToString("g"))
                            InitLed(Me._Led_Play(Decks.D), key, deck)

                        Case String.Concat("Btn_Cue_Pause_", Decks.A.ToString("g"))
                            InitLed(Me._Led_Cue(Decks.A), key, deck)
                        Case String.Concat("Btn_Cue_Pause_", Decks.B.ToString("g"))
                            InitLed(Me._Led_Cue(Decks.B), key, deck)
                        Case String.Concat("Btn_Cue_Pause_", Decks.C.ToString("g"))
                            InitLed(Me._Led_Cue(Decks.C), key, deck)
                        Case String.Concat("Btn_Cue_Pause_", Decks.D.ToString("g"))
                            InitLed(Me._Led_Cue(Decks.D), key, deck)

                        Case String.Concat("Btn_Loop_Set_In_", Decks.A.ToString("g"))
                            InitLed(Me._Led_Loop_Set_In(Decks.A), key, deck)
                        Case String.Concat("Btn_Loop_Set_In_", Decks.B.ToString("g"))
                            InitLed(Me._Led_Loop_Set_In(Decks.B), key, deck)
                        Case String.Concat("Btn_Loop_Set_In_", Decks.C.ToString("g"))
                            InitLed(Me._Led_Loop_Set_In(Decks.C), key, deck)
                        Case String.Concat("Btn_Loop_Set_In_", Decks.D.ToString("g"))
                            InitLed(Me._Led_Loop_Set_In(Decks.D), key, deck)

                        Case String.Concat("Btn_Loop_Active_", Decks.A.ToString("g"))
                            InitLed(Me._Led_Loop_Active(Decks.A), key, deck)
                        Case String.Concat("Btn_Loop_Active_", Decks.B.ToString("g"))
                            InitLed(Me._Led_Loop_Active(Decks.B), key, deck)
                        Case String.Concat("Btn_Loop_Active_", Decks.C.ToString("g"))
                            InitLed(Me._Led_Loop_Active(Decks.C), key, deck)
                        Case String.Concat("Btn_Loop_Active_", Decks.D.ToString("g"))
                            InitLed(Me._Led_Loop_Active(Decks.D), key, deck)

                        Case String.Concat("Btn_Loop_Move_Forward_", Decks.A.ToString("g"))
                            InitLed(Me._Led_Loop_Move_Forward(Decks.A), key, deck)
                        Case String.Concat("Btn_Loop_Move_Forward_", Decks.B.ToString("g"))
                            InitLed(Me._Led_Loop_Move_Forward(Decks.B), key, deck)
                        Case String.Concat("Btn_Loop_Move_Forward_", Decks.C.ToString("g"))
                            InitLed(Me._Led_Loop_Move_Forward(Decks.C), key, deck)
                        Case String.Concat("Btn_Loop_Move_Forward_", Decks.D.ToString("g"))
                            InitLed(Me._Led_Loop_Move_Forward(Decks.D), key, deck)

                        Case String.Concat("Btn_Loop_Move_Backward_", Decks.A.ToString("g"))
                            InitLed(Me._Led_Loop_Move_Backward(Decks.A), key, deck)
                        Case String.Concat("Btn_Loop_Move_Backward_", Decks.B.ToString("g"))
                            InitLed(Me._Led_Loop_Move_Backward(Decks.B), key, deck)
                        Case String.Concat("Btn_Loop_Move_Backward_", Decks.C.ToString("g"))
                            InitLed(Me._Led_Loop_Move_Backward(Decks.C), key, deck)
                        Case String.Concat("Btn_Loop_Move_Backward_", Decks.D.ToString("g"))
                            InitLed(Me._Led_Loop_Move_Backward(Decks.D), key, deck)

                        Case String.Concat("Btn_Effect_1_", Decks.A.ToString("g"))
                            InitLed(Me._Led_Effect_1(Decks.A), key, deck)
                        Case String.Concat("Btn_Effect_1_", Decks.B.ToString("g"))
                            InitLed(Me._Led_Effect_1(Decks.B), key, deck)
                        Case String.Concat("Btn_Effect_1_", Decks.C.ToString("g"))
                            InitLed(Me._Led_Effect_1(Decks.C), key, deck)
                        Case String.Concat("Btn_Effect_1_", Decks.D.ToString("g"))
                            InitLed(Me._Led_Effect_1(Decks.D), key, deck)

                        Case String.Concat("Btn_Effect_2_", Decks.A.ToString("g"))
                            InitLed(Me._Led_Effect_2(Decks.A), key, deck)
                        Case String.Concat("Btn_Effect_2_", Decks.B.ToString("g"))
                            InitLed(Me._Led_Effect_2(Decks.B), key, deck)
                        Case String.Concat("Btn_Effect_2_", Decks.C.ToString("g"))
                            InitLed(Me._Led_Effect_2(Decks.C), key, deck)
                        Case String.Concat("Btn_Effect_2_", Decks.D.ToString("g"))
                            InitLed(Me._Led_Effect_2(Decks.D), key, deck)

                        Case String.Concat("Btn_Effect_3_", Decks.A.ToString("g"))
                            InitLed(Me._Led_Effect_3(Decks.A), key, deck)
                        Case String.Concat("Btn_Effect_3_", Decks.B.ToString("g"))
                            InitLed(Me._Led_Effect_3(Decks.B), key, deck)
                        Case String.Concat("Btn_Effect_3_", Decks.C.ToString("g"))
                            InitLed(Me._Led_Effect_3(Decks.C), key, deck)
                        Case String.Concat("Btn_Effect_3_", Decks.D.ToString("g"))
                            InitLed(Me._Led_Effect_3(Decks.D), key, deck)

                        Case String.Concat("Btn_Effect_4_", Decks.A.ToString("g"))
                            InitLed(Me._Led_Effect_4(Decks.A), key, deck)
                        Case String.Concat("Btn_Effect_4_", Decks.B.ToString("g"))
                            InitLed(Me._Led_Effect_4(Decks.B), key, deck)
                        Case String.Concat("Btn_Effect_4_", Decks.C.ToString("g"))
                            InitLed(Me._Led_Effect_4(Decks.C), key, deck)
                        Case String.Concat("Btn_Effect_4_", Decks.D.ToString("g"))
                            InitLed(Me._Led_Effect_4(Decks.D), key, deck)

                        Case String.Concat("Btn_Monitor_", Decks.A.ToString("g"))
                            InitLed(Me._Led_Monitor(Decks.A), key, deck)
                        Case String.Concat("Btn_Monitor_", Decks.B.ToString("g"))
                            InitLed(Me._Led_Monitor(Decks.B), key, deck)
                        Case String.Concat("Btn_Monitor_", Decks.C.ToString("g"))
                            InitLed(Me._Led_Monitor(Decks.C), key, deck)
                        Case String.Concat("Btn_Monitor_", Decks.D.ToString("g"))
                            InitLed(Me._Led_Monitor(Decks.D), key, deck)

                        Case String.Concat("Btn_Loop_length_1_", Decks.A.ToString("g"))
                            InitLed(Me._Led_Loop_length_1(Decks.A), key, deck)
                        Case String.Concat("Btn_Loop_length_1_", Decks.B.ToString("g"))
                            InitLed(Me._Led_Loop_length_1(Decks.B), key, deck)
                        Case String.Concat("Btn_Loop_length_1_", Decks.C.ToString("g"))
                            InitLed(Me._Led_Loop_length_1(Decks.C), key, deck)
                        Case String.Concat("Btn_Loop_length_1_", Decks.D.ToString("g"))
                            InitLed(Me._Led_Loop_length_1(Decks.D), key, deck)

                        Case String.Concat("Btn_Loop_length_2_", Decks.A.ToString("g"))
                            InitLed(Me._Led_Loop_length_2(Decks.A), key, deck)
                        Case String.Concat("Btn_Loop_length_2_", Decks.B.ToString("g"))
                            InitLed(Me._Led_Loop_length_2(Decks.B), key, deck)
                        Case String.Concat("Btn_Loop_length_2_", Decks.C.ToString("g"))
                            InitLed(Me._Led_Loop_length_2(Decks.C), key, deck)
                        Case String.Concat("Btn_Loop_length_2_", Decks.D.ToString("g"))
                            InitLed(Me._Led_Loop_length_2(Decks.D), key, deck)

                        Case String.Concat("Btn_Loop_length_3_", Decks.A.ToString("g"))
                            InitLed(Me._Led_Loop_length_3(Decks.A), key, deck)
                        Case String.Concat("Btn_Loop_length_3_", Decks.B.ToString("g"))
                            InitLed(Me._Led_Loop_length_3(Decks.B), key, deck)
                        Case String.Concat("Btn_Loop_length_3_", Decks.C.ToString("g"))
                            InitLed(Me._Led_Loop_length_3(Decks.C), key, deck)
                        Case String.Concat("Btn_Loop_length_3_", Decks.D.ToString("g"))
                            InitLed(Me._Led_Loop_length_3(Decks.D), key, deck)

                        Case String.Concat("Btn_Loop_length_4_", Decks.A.ToString("g"))
                            InitLed(Me._Led_Loop_length_4(Decks.A), key, deck)
                        Case String.Concat("Btn_Loop_length_4_", Decks.B.ToString("g"))
                            InitLed(Me._Led_Loop_length_4(Decks.B), key, deck)
                        Case String.Concat("Btn_Loop_length_4_", Decks.C.ToString("g"))
                            InitLed(Me._Led_Loop_length_4(Decks.C), key, deck)
                        Case String.Concat("Btn_Loop_length_4_", Decks.D.ToString("g"))
                            InitLed(Me._Led_Loop_length_4(Decks.D), key, deck)
                    End Select

                End With

            ElseIf comp.GetType.Equals(GetType(Encoder)) Then
                ' Encoders send a control change on their key whenever their value changes.
                comp.NotesOut.Clear()
                With CType(comp, Encoder)
                    .NotesOut.Add(New NoteEvent(Composant.EventType.Change, _
                                                 NoteEvent.NoteFuncType.ControlChange, _
                                                 Midi.Channel.Chan1, key, _
                                                 NoteEvent.CompareSourceType.ComposantValue, _
                                                 NoteEvent.OperationType.AEqualB, _
                                                 NoteEvent.CompareSourceType.Value, _
                                                 &H0))
                    .IsEndless = False
                    ' This extra increment, together with the one after the branches, makes an
                    ' encoder use two keys. An encoder reached with key 5 sends CC 5, and the next
                    ' component starts at 7.
                    key += 1
                End With

            ElseIf comp.GetType.Equals(GetType(Led)) Then

            ElseIf comp.GetType.Equals(GetType(Potentiometer)) Then
                ' Potentiometers, like encoders, send a control change on their key for every
                ' value change, but they use only one key.
                comp.NotesOut.Clear()
                With CType(comp, Potentiometer)
                    .NotesOut.Add(New NoteEvent(Composant.EventType.Change, _
                                                 NoteEvent.NoteFuncType.ControlChange, _
                                                 Midi.Channel.Chan1, key, _
                                                 NoteEvent.CompareSourceType.ComposantValue, _
                                                 NoteEvent.OperationType.AEqualB, _
                                                 NoteEvent.CompareSourceType.Value, _
                                                 &H0))
                    ' Only potentiometers have SoftTakeover switched on here; encoders leave it
                    ' unchanged.
                    .SoftTakeover = True
                    .IsEndless = False
                End With
            End If

            ' Every visited component is moved to the deck's channel, whatever its type. This
            ' includes LEDs, whose branch above does nothing, so an LED reached here keeps the
            ' events InitLed gave it.
            Me.SetCompChannel(comp, deck + 4)
            ' Each component uses at least one key. Key is a Byte, so going past 255 throws
            ' OverflowException unless integer overflow checks are turned off.
            key += 1

            ' The component is enumerated as its child collections. Each one goes to the
            ' collection overload, which recurses back here, so numbering continues depth first
            ' from the key after the parent.
            For Each c As ComposantCollection In comp
                key = InitComp(c, key, deck)
            Next
            Return key
        End Function

        ''' <summary>
        ''' Numbers every component of a collection in order, feeding each returned key into the
        ''' next, and returns the key after the last one. An empty collection returns the key
        ''' unchanged.
        ''' </summary>
        Private Function InitComp(ByVal composantCol As ComposantCollection, ByVal key As Byte, ByVal deck As Decks) As Byte
            Dim c As Composant
            For Each c In composantCol
                key = InitComp(c, key, deck)
            Next
            Return key
        End Function

    End Class
End Namespace
