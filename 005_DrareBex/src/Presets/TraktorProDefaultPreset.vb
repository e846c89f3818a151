' Reshapes a preset for a multi-deck controller after its base class has built the default virtual
' components, working on per-deck dictionaries of buttons, LEDs, pots and groups.
' InitVirtualComposants holds the SyncRoot lock, runs the base setup, calls InitComp once per
' Decks value when a controller is attached, and then adds a monitor-state LED. InitComp edits
' inherited components in place, rewires their MIDI note rules, moves some into new switching
' groups, and creates new components linked to real hardware components looked up by name. Because
' it reads the inherited per-deck entries, the base setup must run first.
Imports TelveFenNET_DLL
Imports TelveFenNET_DLL.Actionners
Imports TelveFenNET_DLL.Actionners.Composants

Namespace Presets
    ''' <summary>
    ''' Serializable preset whose added per-deck components live in the Protected dictionaries at
    ''' the bottom, keyed by Decks and filled only by InitComp.
    ''' </summary>
    <Serializable()> Friend Class TraktorProDefaultPreset : Inherits TraktorBasePreset

#Region "Base object"
        ''' <summary>
        ''' Passes the preset name and the real component collection straight to the base; no
        ''' virtual component is built here, that happens in InitVirtualComposants.
        ''' </summary>
        Sub New(ByVal name As String, ByVal realcomposants As ComposantCollection)
            MyBase.New(name, realcomposants)
        End Sub

        ''' <summary>
        ''' Rebuilds the virtual components; the base call comes first because every step below
        ''' edits or relies on components the base has already created, such as _Pot_CrossFader and
        ''' the per-deck loop and effect entries.
        ''' </summary>
        Overrides Sub InitVirtualComposants()

            ' The whole rebuild, base part included, runs under the one SyncRoot lock, so code
            ' that also locks SyncRoot never sees a half-built set of components.
            SyncLock Me.SyncRoot

                MyBase.InitVirtualComposants()

                ' Per-deck changes are skipped when no controller is attached, but the monitor LED
                ' below is still created and needs _Pot_CrossFader to already sit in a
                ' ComposantCollection.
                If Not Me.Controller Is Nothing Then
                    ' InitComp handles only Decks A, B, C and D in its Select Case blocks; a new
                    ' Decks member would leave its pairing variables unset, so those blocks must
                    ' be extended with it.
                    For Each _deck As Decks In System.Enum.GetValues(GetType(Decks))
                        InitComp(_deck)
                    Next
                End If

                ' --- In directly linked to the controller at load time ---
                _Led_Get_Monitor_State = CType(CreateComposant(GetType(Led), "Led_Get_Monitor_State", 0, 0, 0), Led)
                ' The LED's only output rule is rebuilt here: one NoteOn on note 0, fired on the
                ' Min event when the component value equals 0.
                With _Led_Get_Monitor_State
                    'Allow to get the current state of the monitor
                    With .NotesOut
                        .Clear()
                        .Add(New NoteEvent(Composant.EventType.Min, NoteEvent.NoteFuncType.NoteOn, Midi.Channel.Chan1, 0, NoteEvent.CompareSourceType.ComposantValue, NoteEvent.OperationType.AEqualB, NoteEvent.CompareSourceType.Value, 0))
                    End With
                    ' Disable, enable and controller connection all force the value to Min and, on
                    ' enable and connection, push the full state, so the Min note rule above gets
                    ' its chance to fire each time the controller connects or the LED is enabled.
                    .ChangeValueOnDisabled = Composant.ChangeValueType.Min
                    .ChangeValueOnControllerConnection = Composant.ChangeValueType.Min
                    .SendStateOnControllerConnection = Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                    .SendStateOnEnabled = Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                    .ChangeValueOnEnabled = Composant.ChangeValueType.Min
                End With
                ' Deck A is used for every setup, so this LED always takes deck A's channel
                ' setting whatever deck is active.
                SetCompChannel(_Led_Get_Monitor_State, Decks.A)

                ' Placed beside the crossfader in that pot's parent collection; the cast assumes
                ' the parent is a ComposantCollection.
                CType(_Pot_CrossFader.Parent, ComposantCollection).Add(_Led_Get_Monitor_State)

            End SyncLock

        End Sub

        ''' <summary>
        ''' Customizes one deck: it edits entries the base created for Deck, then creates new
        ''' components, stores them in this class's dictionaries under Deck and hangs them in the
        ''' base's group branches. Every entry it indexes must already exist for Deck, or the
        ''' dictionary lookup throws.
        ''' </summary>
        Private Sub InitComp(ByVal Deck As Decks)

            ' --- Changes to default loop buttons ---
            With _Btn_Loop_Set_In(Deck)
                'Remove the OUT note because it is forced to IN
                .SendStateOnDisabled = Composant.SendStateType.None
                ' The same pattern is applied to all eight loop buttons here: disabling drops the
                ' value to Min while sending no note at all.
                .ChangeValueOnDisabled = Composant.ChangeValueType.Min
            End With

            With _Btn_Loop_Active(Deck)
                'Remove the OUT note because it is forced to IN
                .SendStateOnDisabled = Composant.SendStateType.None
                .ChangeValueOnDisabled = Composant.ChangeValueType.Min
            End With

            With _Btn_Loop_Move_Forward(Deck)
                'Remove the OUT note because it is forced to IN
                .SendStateOnDisabled = Composant.SendStateType.None
                .ChangeValueOnDisabled = Composant.ChangeValueType.Min
            End With

            With _Btn_Loop_Move_Backward(Deck)
                'Remove the OUT note because it is forced to IN
                .SendStateOnDisabled = Composant.SendStateType.None
                .ChangeValueOnDisabled = Composant.ChangeValueType.Min
            End With
            'Traktor mode loop is not use anymore, TraktorP Pro does not accept this frequency (in debug mode)
            With _Btn_Loop_length_1(Deck)
                'Remove the OUT note because it is forced to IN
                .SendStateOnDisabled = Composant.SendStateType.None
                ' Length buttons 1 to 4 get the same silent reset to Min on disable as the loop
                ' set, active and move buttons above.
                .ChangeValueOnDisabled = Composant.ChangeValueType.Min
            End With

            With _Btn_Loop_length_2(Deck)
                'Remove the OUT note because it is forced to IN
                .SendStateOnDisabled = Composant.SendStateType.None
                .ChangeValueOnDisabled = Composant.ChangeValueType.Min
            End With

            With _Btn_Loop_length_3(Deck)
                'Remove the OUT note because it is forced to IN
                .SendStateOnDisabled = Composant.SendStateType.None
                .ChangeValueOnDisabled = Composant.ChangeValueType.Min
            End With

            With _Btn_Loop_length_4(Deck)
                'Remove the OUT note because it is forced to IN
                .SendStateOnDisabled = Composant.SendStateType.None
                .ChangeValueOnDisabled = Composant.ChangeValueType.Min
            End With

            'Change the led off which is common to all loop
            With _Led_Loop_length_1(Deck).NotesIn
                ' Lengths 1 and 2 both listen to note 9 and are complementary: velocity 0 lights
                ' length 1 off and length 2 on, velocity 10 does the reverse, and velocity 7
                ' satisfies a Min rule on both while also matching each one's "different from" Max
                ' rule.
                .Clear()
                .Add(New NoteEvent(Composant.EventType.Max, NoteEvent.NoteFuncType.NoteOn, Midi.Channel.Chan1, 9, NoteEvent.CompareSourceType.MidiNoteVelocity, NoteEvent.OperationType.AIsDifferentFromB, NoteEvent.CompareSourceType.Value, 0))
                .Add(New NoteEvent(Composant.EventType.Min, NoteEvent.NoteFuncType.NoteOn, Midi.Channel.Chan1, 9, NoteEvent.CompareSourceType.MidiNoteVelocity, NoteEvent.OperationType.AEqualB, NoteEvent.CompareSourceType.Value, 0))
                .Add(New NoteEvent(Composant.EventType.Min, NoteEvent.NoteFuncType.NoteOn, Midi.Channel.Chan1, 9, NoteEvent.CompareSourceType.MidiNoteVelocity, NoteEvent.OperationType.AEqualB, NoteEvent.CompareSourceType.Value, 7)) 'Traktor mode loop is not use anymore, TraktorP Pro does not accept this frequency (in debug mode)
            End With
            ' Each rebuilt component goes through SetCompChannel with its deck after its notes are
            ' set; all events here are built on Chan1.
            SetCompChannel(_Led_Loop_length_1(Deck), Deck)

            With _Led_Loop_length_2(Deck).NotesIn
                .Clear()
                .Add(New NoteEvent(Composant.EventType.Max, NoteEvent.NoteFuncType.NoteOn, Midi.Channel.Chan1, 9, NoteEvent.CompareSourceType.MidiNoteVelocity, NoteEvent.OperationType.AIsDifferentFromB, NoteEvent.CompareSourceType.Value, 10))
                .Add(New NoteEvent(Composant.EventType.Min, NoteEvent.NoteFuncType.NoteOn, Midi.Channel.Chan1, 9, NoteEvent.CompareSourceType.MidiNoteVelocity, NoteEvent.OperationType.AEqualB, NoteEvent.CompareSourceType.Value, 10))
                .Add(New NoteEvent(Composant.EventType.Min, NoteEvent.NoteFuncType.NoteOn, Midi.Channel.Chan1, 9, NoteEvent.CompareSourceType.MidiNoteVelocity, NoteEvent.OperationType.AEqualB, NoteEvent.CompareSourceType.Value, 7))   'Traktor mode loop is not use anymore, TraktorP Pro does not accept this frequency (in debug mode)
            End With
            SetCompChannel(_Led_Loop_length_2(Deck), Deck)

            ' Lengths 3 and 4 repeat the pairing on note 11 with 0 and 12 as the switching
            ' velocities and 6 as the value both treat as Min.
            With _Led_Loop_length_3(Deck).NotesIn
                .Clear()
                .Add(New NoteEvent(Composant.EventType.Max, NoteEvent.NoteFuncType.NoteOn, Midi.Channel.Chan1, 11, NoteEvent.CompareSourceType.MidiNoteVelocity, NoteEvent.OperationType.AIsDifferentFromB, NoteEvent.CompareSourceType.Value, 0))
                .Add(New NoteEvent(Composant.EventType.Min, NoteEvent.NoteFuncType.NoteOn, Midi.Channel.Chan1, 11, NoteEvent.CompareSourceType.MidiNoteVelocity, NoteEvent.OperationType.AEqualB, NoteEvent.CompareSourceType.Value, 0))
                .Add(New NoteEvent(Composant.EventType.Min, NoteEvent.NoteFuncType.NoteOn, Midi.Channel.Chan1, 11, NoteEvent.CompareSourceType.MidiNoteVelocity, NoteEvent.OperationType.AEqualB, NoteEvent.CompareSourceType.Value, 6))
            End With
            SetCompChannel(_Led_Loop_length_3(Deck), Deck)

            With _Led_Loop_length_4(Deck).NotesIn
                .Clear()
                .Add(New NoteEvent(Composant.EventType.Max, NoteEvent.NoteFuncType.NoteOn, Midi.Channel.Chan1, 11, NoteEvent.CompareSourceType.MidiNoteVelocity, NoteEvent.OperationType.AIsDifferentFromB, NoteEvent.CompareSourceType.Value, 12))
                .Add(New NoteEvent(Composant.EventType.Min, NoteEvent.NoteFuncType.NoteOn, Midi.Channel.Chan1, 11, NoteEvent.CompareSourceType.MidiNoteVelocity, NoteEvent.OperationType.AEqualB, NoteEvent.CompareSourceType.Value, 12))
                .Add(New NoteEvent(Composant.EventType.Min, NoteEvent.NoteFuncType.NoteOn, Midi.Channel.Chan1, 11, NoteEvent.CompareSourceType.MidiNoteVelocity, NoteEvent.OperationType.AEqualB, NoteEvent.CompareSourceType.Value, 6))
            End With
            SetCompChannel(_Led_Loop_length_4(Deck), Deck)

            ' --- Add loops modes buttons ---
            _Grp_Loop_Mode_Select(Deck) = CType(CreateComposant(GetType(Group), "Grp_Loop_Mode_Select_" & Deck.ToString("g"), 2, 2, 2), Group)
            ' The new group is inserted into the same collection that holds the loop active
            ' button, so it appears and disappears with it; the cast assumes that parent is a
            ' ComposantCollection.
            CType(_Btn_Loop_Active(Deck).Parent, ComposantCollection).Add(_Grp_Loop_Mode_Select(Deck))
            With _Grp_Loop_Mode_Select(Deck)
                ' Group is endless and sends its full state on controller connection; its own note
                ' lists are emptied, so only its children and linked action talk MIDI.
                .IsEndless = True
                .SendStateOnControllerConnection = Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                .NotesIn.Clear()
                .NotesOut.Clear()
                ' Four selector buttons, one per loop mode; button i sends NoteOn note 31 + i on
                ' every change while its value is 0, e.g. i = 3 gives note 34 and the name
                ' "Btn_Loop_Mode_Select_3_A" for deck A.
                For i As Integer = 1 To 4
                    Dim _btn As Button = CType(CreateComposant(GetType(Button), "Btn_Loop_Mode_Select_" & i.ToString & "_" & Deck.ToString("g"), 2, 2, 2), Button)
                    With _btn
                        .SendStateOnEnabled = Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                        .NotesIn.Clear()
                        With .NotesOut
                            .Clear()
                            .Add(New NoteEvent(Composant.EventType.Change, NoteEvent.NoteFuncType.NoteOn, Midi.Channel.Chan1, 31 + i, NoteEvent.CompareSourceType.ComposantValue, NoteEvent.OperationType.AEqualB, NoteEvent.CompareSourceType.Value, 0))
                        End With
                    End With
                    SetCompChannel(_btn, Deck)
                    ' Each button gets its own branch named "Loop_Mode_i_Deck", chosen OnMax, and
                    ' is fetched back by that same name on the next line, so both strings must
                    ' stay identical.
                    .LinkedComposants.Add("Loop_Mode_" & i.ToString & "_" & Deck.ToString("g"), NameAndComposant.SelectType.OnMax, Nothing)
                    .Item("Loop_Mode_" & i.ToString & "_" & Deck.ToString("g")).Add(_btn)
                Next i

                'Component is linked with Led_LoopActive for TrackEnd and loop warnings
                .LinkedActionComposants.Add(_Btn_Loop_Active(Deck).Name, ActionAndComposant.ActionType.Direct, NameAndComposant.SelectType.OnMax, _Btn_Loop_Active(Deck))
            End With
            ' The link to the loop active button is made by that button's name with a Direct
            ' action, so renaming it in the base breaks this link.
            SetCompChannel(_Grp_Loop_Mode_Select(Deck), Deck)

            'Component is linked with Led_LoopActive for TrackEnd and loop warnings add activation of loop mode feedback
            With _Btn_Loop_Active(Deck)
                ' Input notes are removed, so the hardware no longer drives the active button
                ' directly; output is NoteOn note 36 on both Min and Max events, each only while
                ' the value equals 0.
                .NotesIn.Clear()
                With .NotesOut
                    .Clear()
                    .Add(New NoteEvent(Composant.EventType.Min, NoteEvent.NoteFuncType.NoteOn, Midi.Channel.Chan1, 36, NoteEvent.CompareSourceType.ComposantValue, NoteEvent.OperationType.AEqualB, NoteEvent.CompareSourceType.Value, 0))
                    .Add(New NoteEvent(Composant.EventType.Max, NoteEvent.NoteFuncType.NoteOn, Midi.Channel.Chan1, 36, NoteEvent.CompareSourceType.ComposantValue, NoteEvent.OperationType.AEqualB, NoteEvent.CompareSourceType.Value, 0))
                End With
            End With
            SetCompChannel(_Btn_Loop_Active(Deck), Deck)

            'Pitchbend limited to +-63
            'And setup to avoid dumping in loop (due to LoadTrack sent by TP for example)
            With _Enc_PitchBend(Deck)
                ' Speed is capped at 63 so the base values below stay inside the 7-bit MIDI range
                ' once speed is applied: 63 plus at most 63 is 126, and 65 minus at most 63 is 2.
                .MaxSpeed = 63
                With .NotesOut
                    .Clear()
                    ' Up sends control change 36 from base value 63, Down from base value 65.
                    .Add(New NoteEvent(Composant.EventType.Up, NoteEvent.NoteFuncType.ControlChange, Midi.Channel.Chan1, 36, NoteEvent.CompareSourceType.Value, NoteEvent.OperationType.AEqualB, NoteEvent.CompareSourceType.Value, 63))
                    .Add(New NoteEvent(Composant.EventType.Down, NoteEvent.NoteFuncType.ControlChange, Midi.Channel.Chan1, 36, NoteEvent.CompareSourceType.Value, NoteEvent.OperationType.AEqualB, NoteEvent.CompareSourceType.Value, 65))
                    ' Since Clear emptied the list, FindAll returns just the two events added
                    ' above, so only they get their speed mode set.
                    For Each _note As NoteEvent In .FindAll(Composant.EventType.Up)
                        _note.SpeedUseModeSourceA = NoteEvent.SpeedUseType.AddSpeed
                    Next
                    For Each _note As NoteEvent In .FindAll(Composant.EventType.Down)
                        _note.SpeedUseModeSourceA = NoteEvent.SpeedUseType.SoustractSpeed
                    Next
                End With
            End With
            SetCompChannel(_Enc_PitchBend(Deck), Deck)

            With _Btn_Reverse(Deck)
            End With

            'Effect chain
            _Grp_Effect_Mode_Select(Deck) = CType(CreateComposant(GetType(Group), "Grp_Effect_Mode_Select_" & Deck.ToString("g"), 0, 0, 0), Group)
            ' The effect mode group lives in the bank select button's OnPressed branch, so it is
            ' only active while that branch is selected.
            _Btn_Bank_Select(Deck)("OnPressed").Add(_Grp_Effect_Mode_Select(Deck))
            With _Grp_Effect_Mode_Select(Deck)
                ' Endless group driven by NoteOn note 79 on each change when velocity is 0; its
                ' two branches, Chained and Advanced, are selected OnMax.
                .IsEndless = True
                .NotesIn.Clear()
                .NotesIn.Add(New NoteEvent(Composant.EventType.Change, NoteEvent.NoteFuncType.NoteOn, Midi.Channel.Chan1, 79, NoteEvent.CompareSourceType.MidiNoteVelocity, NoteEvent.OperationType.AEqualB, NoteEvent.CompareSourceType.Value, 0))
                .NotesOut.Clear()
                .LinkedComposants.Add("Effect_Mode_Chained_" & Deck.ToString("g"), NameAndComposant.SelectType.OnMax, Nothing)
                .LinkedComposants.Add("Effect_Mode_Advanced_" & Deck.ToString("g"), NameAndComposant.SelectType.OnMax, Nothing)
            End With
            ' After this the group has both named branches, which the code below reaches by the
            ' same "Effect_Mode_..._Deck" strings.
            SetCompChannel(_Grp_Effect_Mode_Select(Deck), Deck)

            With _Btn_Bank_Select(Deck)

                'Hide from release effect advanced mode
                .Item("OnPressed").Remove(_Pot_Effect_1(Deck).Name)
                _Grp_Effect_Mode_Select(Deck)("Effect_Mode_Advanced_" & Deck.ToString("g")).Add(_Pot_Effect_1(Deck))

                .Item("OnPressed").Remove(_Pot_Effect_2(Deck).Name)
                _Grp_Effect_Mode_Select(Deck)("Effect_Mode_Advanced_" & Deck.ToString("g")).Add(_Pot_Effect_2(Deck))

                .Item("OnPressed").Remove(_Pot_Effect_3(Deck).Name)
                _Grp_Effect_Mode_Select(Deck)("Effect_Mode_Advanced_" & Deck.ToString("g")).Add(_Pot_Effect_3(Deck))

                .Item("OnPressed").Remove(_Pot_Effect_4(Deck).Name)
                _Grp_Effect_Mode_Select(Deck)("Effect_Mode_Advanced_" & Deck.ToString("g")).Add(_Pot_Effect_4(Deck))

                .Item("OnPressed").Remove(_Btn_Effect_1(Deck).Name)
                _Grp_Effect_Mode_Select(Deck)("Effect_Mode_Advanced_" & Deck.ToString("g")).Add(_Btn_Effect_1(Deck))

                .Item("OnPressed").Remove(_Btn_Effect_2(Deck).Name)
                _Grp_Effect_Mode_Select(Deck)("Effect_Mode_Advanced_" & Deck.ToString("g")).Add(_Btn_Effect_2(Deck))

                .Item("OnPressed").Remove(_Btn_Effect_3(Deck).Name)
                _Grp_Effect_Mode_Select(Deck)("Effect_Mode_Advanced_" & Deck.ToString("g")).Add(_Btn_Effect_3(Deck))

                .Item("OnPressed").Remove(_Btn_Effect_4(Deck).Name)
                _Grp_Effect_Mode_Select(Deck)("Effect_Mode_Advanced_" & Deck.ToString("g")).Add(_Btn_Effect_4(Deck))

                .Item("OnPressed").Remove(_Led_Effect_1(Deck).Name)
                _Grp_Effect_Mode_Select(Deck)("Effect_Mode_Advanced_" & Deck.ToString("g")).Add(_Led_Effect_1(Deck))

                .Item("OnPressed").Remove(_Led_Effect_2(Deck).Name)
                _Grp_Effect_Mode_Select(Deck)("Effect_Mode_Advanced_" & Deck.ToString("g")).Add(_Led_Effect_2(Deck))

                .Item("OnPressed").Remove(_Led_Effect_3(Deck).Name)
                _Grp_Effect_Mode_Select(Deck)("Effect_Mode_Advanced_" & Deck.ToString("g")).Add(_Led_Effect_3(Deck))

                .Item("OnPressed").Remove(_Led_Effect_4(Deck).Name)
                _Grp_Effect_Mode_Select(Deck)("Effect_Mode_Advanced_" & Deck.ToString("g")).Add(_Led_Effect_4(Deck))
            End With

            'Add pots and buttons and led to efects chains
            With _Grp_Effect_Mode_Select(Deck)("Effect_Mode_Chained_" & Deck.ToString("g"))
                ' The Chained branch gets four new pots, buttons and LEDs per deck, each linked to
                ' a real hardware component by path.
                _Pot_Effect_Chained_1(Deck) = CType(CreateComposant(GetType(Potentiometer), "Pot_Effect_Chained_1_" & Deck.ToString("g"), 80, 0, 0), Potentiometer)
                .Add(_Pot_Effect_Chained_1(Deck))
                Select Case Deck
                    Case Decks.A, Decks.C
                        ' Real components are looked up by the enum member's name, as
                        ' ToString("g") yields it, so each real component's name must match its
                        ' KDJ500 enum member; decks A and C use the _A controls, B and D the _B
                        ' ones.
                        _Pot_Effect_Chained_1(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJPotType.pot_one_A.ToString("g")).Path
                    Case Decks.B, Decks.D
                        _Pot_Effect_Chained_1(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJPotType.pot_one_B.ToString("g")).Path
                End Select
                SetCompChannel(_Pot_Effect_Chained_1(Deck), Deck)

                _Pot_Effect_Chained_2(Deck) = CType(CreateComposant(GetType(Potentiometer), "Pot_Effect_Chained_2_" & Deck.ToString("g"), 81, 0, 0), Potentiometer)
                .Add(_Pot_Effect_Chained_2(Deck))
                Select Case Deck
                    Case Decks.A, Decks.C
                        _Pot_Effect_Chained_2(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJPotType.pot_two_A.ToString("g")).Path
                    Case Decks.B, Decks.D
                        _Pot_Effect_Chained_2(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJPotType.pot_two_B.ToString("g")).Path
                End Select
                SetCompChannel(_Pot_Effect_Chained_2(Deck), Deck)

                _Pot_Effect_Chained_3(Deck) = CType(CreateComposant(GetType(Potentiometer), "Pot_Effect_Chained_3_" & Deck.ToString("g"), 82, 0, 0), Potentiometer)
                .Add(_Pot_Effect_Chained_3(Deck))
                Select Case Deck
                    Case Decks.A, Decks.C
                        _Pot_Effect_Chained_3(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJPotType.pot_three_A.ToString("g")).Path
                    Case Decks.B, Decks.D
                        _Pot_Effect_Chained_3(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJPotType.pot_three_B.ToString("g")).Path
                End Select
                SetCompChannel(_Pot_Effect_Chained_3(Deck), Deck)

                _Pot_Effect_Chained_4(Deck) = CType(CreateComposant(GetType(Potentiometer), "Pot_Effect_Chained_4_" & Deck.ToString("g"), 83, 0, 0), Potentiometer)
                .Add(_Pot_Effect_Chained_4(Deck))
                Select Case Deck
                    Case Decks.A, Decks.C
                        _Pot_Effect_Chained_4(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJPotType.pot_four_A.ToString("g")).Path
                    Case Decks.B, Decks.D
                        _Pot_Effect_Chained_4(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJPotType.pot_four_B.ToString("g")).Path
                End Select
                SetCompChannel(_Pot_Effect_Chained_4(Deck), Deck)

                ' Chained buttons follow the same pairing as the pots: A and C link to the _A
                ' buttons, B and D to the _B buttons.
                _Btn_Effect_Chained_1(Deck) = CType(CreateComposant(GetType(Button), "Btn_Effect_Chained_1_" & Deck.ToString("g"), 80, 0, 0), Button)
                .Add(_Btn_Effect_Chained_1(Deck))
                Select Case Deck
                    Case Decks.A, Decks.C
                        _Btn_Effect_Chained_1(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJBtnType.button_one_A.ToString("g")).Path
                    Case Decks.B, Decks.D
                        _Btn_Effect_Chained_1(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJBtnType.button_one_B.ToString("g")).Path
                End Select
                SetCompChannel(_Btn_Effect_Chained_1(Deck), Deck)

                _Btn_Effect_Chained_2(Deck) = CType(CreateComposant(GetType(Button), "Btn_Effect_Chained_2_" & Deck.ToString("g"), 81, 0, 0), Button)
                .Add(_Btn_Effect_Chained_2(Deck))
                Select Case Deck
                    Case Decks.A, Decks.C
                        _Btn_Effect_Chained_2(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJBtnType.button_two_A.ToString("g")).Path
                    Case Decks.B, Decks.D
                        _Btn_Effect_Chained_2(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJBtnType.button_two_B.ToString("g")).Path
                End Select
                SetCompChannel(_Btn_Effect_Chained_2(Deck), Deck)

                _Btn_Effect_Chained_3(Deck) = CType(CreateComposant(GetType(Button), "Btn_Effect_Chained_3_" & Deck.ToString("g"), 82, 0, 0), Button)
                .Add(_Btn_Effect_Chained_3(Deck))
                Select Case Deck
                    Case Decks.A, Decks.C
                        _Btn_Effect_Chained_3(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJBtnType.button_three_A.ToString("g")).Path
                    Case Decks.B, Decks.D
                        _Btn_Effect_Chained_3(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJBtnType.button_three_B.ToString("g")).Path
                End Select
                SetCompChannel(_Btn_Effect_Chained_3(Deck), Deck)

                _Btn_Effect_Chained_4(Deck) = CType(CreateComposant(GetType(Button), "Btn_Effect_Chained_4_" & Deck.ToString("g"), 83, 0, 0), Button)
                .Add(_Btn_Effect_Chained_4(Deck))
                Select Case Deck
                    Case Decks.A, Decks.C
                        _Btn_Effect_Chained_4(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJBtnType.button_four_A.ToString("g")).Path
                    Case Decks.B, Decks.D
                        _Btn_Effect_Chained_4(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJBtnType.button_four_B.ToString("g")).Path
                End Select
                SetCompChannel(_Btn_Effect_Chained_4(Deck), Deck)

                ' Chained LEDs link to the same per-side real LEDs, but their blink timer is
                ' paired differently: A and B share SynchroBlinkAB, C and D share SynchroBlinkCD.
                _Led_Effect_Chained_1(Deck) = CType(CreateComposant(GetType(Led), "Led_Effect_Chained_1_" & Deck.ToString("g"), 80, 0, 0), Led)
                .Add(_Led_Effect_Chained_1(Deck))
                Select Case Deck
                    Case Decks.A, Decks.C
                        _Led_Effect_Chained_1(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJLedType.led_one_A.ToString("g")).Path
                    Case Decks.B, Decks.D
                        _Led_Effect_Chained_1(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJLedType.led_one_B.ToString("g")).Path
                End Select
                Select Case Deck
                    Case Decks.A, Decks.B
                        ' Timers are assigned by path from named real components, so
                        ' "SynchroBlinkAB" and "SynchroBlinkCD" must exist in _RealComposants.
                        _Led_Effect_Chained_1(Deck).TimerToBlinkOnOff.CompPath = _RealComposants.Item("SynchroBlinkAB").Path
                    Case Decks.C, Decks.D
                        _Led_Effect_Chained_1(Deck).TimerToBlinkOnOff.CompPath = _RealComposants.Item("SynchroBlinkCD").Path
                End Select
                SetCompChannel(_Led_Effect_Chained_1(Deck), Deck)

                _Led_Effect_Chained_2(Deck) = CType(CreateComposant(GetType(Led), "Led_Effect_Chained_2_" & Deck.ToString("g"), 81, 0, 0), Led)
                .Add(_Led_Effect_Chained_2(Deck))
                Select Case Deck
                    Case Decks.A, Decks.C
                        _Led_Effect_Chained_2(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJLedType.led_two_A.ToString("g")).Path
                    Case Decks.B, Decks.D
                        _Led_Effect_Chained_2(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJLedType.led_two_B.ToString("g")).Path
                End Select
                Select Case Deck
                    Case Decks.A, Decks.B
                        _Led_Effect_Chained_2(Deck).TimerToBlinkOnOff.CompPath = _RealComposants.Item("SynchroBlinkAB").Path
                    Case Decks.C, Decks.D
                        _Led_Effect_Chained_2(Deck).TimerToBlinkOnOff.CompPath = _RealComposants.Item("SynchroBlinkCD").Path
                End Select
                SetCompChannel(_Led_Effect_Chained_2(Deck), Deck)

                _Led_Effect_Chained_3(Deck) = CType(CreateComposant(GetType(Led), "Led_Effect_Chained_3_" & Deck.ToString("g"), 82, 0, 0), Led)
                .Add(_Led_Effect_Chained_3(Deck))
                Select Case Deck
                    Case Decks.A, Decks.C
                        _Led_Effect_Chained_3(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJLedType.led_three_A.ToString("g")).Path
                    Case Decks.B, Decks.D
                        _Led_Effect_Chained_3(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJLedType.led_three_B.ToString("g")).Path
                End Select
                Select Case Deck
                    Case Decks.A, Decks.B
                        _Led_Effect_Chained_3(Deck).TimerToBlinkOnOff.CompPath = _RealComposants.Item("SynchroBlinkAB").Path
                    Case Decks.C, Decks.D
                        _Led_Effect_Chained_3(Deck).TimerToBlinkOnOff.CompPath = _RealComposants.Item("SynchroBlinkCD").Path
                End Select
                SetCompChannel(_Led_Effect_Chained_3(Deck), Deck)

                _Led_Effect_Chained_4(Deck) = CType(CreateComposant(GetType(Led), "Led_Effect_Chained_4_" & Deck.ToString("g"), 83, 0, 0), Led)
                .Add(_Led_Effect_Chained_4(Deck))
                Select Case Deck
                    Case Decks.A, Decks.C
                        _Led_Effect_Chained_4(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJLedType.led_four_A.ToString("g")).Path
                    Case Decks.B, Decks.D
                        _Led_Effect_Chained_4(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJLedType.led_four_B.ToString("g")).Path
                End Select
                Select Case Deck
                    Case Decks.A, Decks.B
                        _Led_Effect_Chained_4(Deck).TimerToBlinkOnOff.CompPath = _RealComposants.Item("SynchroBlinkAB").Path
                    Case Decks.C, Decks.D
                        _Led_Effect_Chained_4(Deck).TimerToBlinkOnOff.CompPath = _RealComposants.Item("SynchroBlinkCD").Path
                End Select
                SetCompChannel(_Led_Effect_Chained_4(Deck), Deck)
            End With

            ' --- Add the new trackend and playendwarning feature ---
            _Led_TrackEndWarning(Deck) = CType(CreateComposant(GetType(Led), "Led_TrackEndWarning_" & Deck.ToString("g"), 94, 0, 0), Led)
            _Led_Play_End_Warning(Deck) = CType(CreateComposant(GetType(Led), "Led_Play_End_Warning_" & Deck.ToString("g"), 16, 0, 0), Led)
            ' The play-end LED blinks quickly through the shared SynchroQuickBlink timer.
            _Led_Play_End_Warning(Deck).TimerToBlinkOnOn.CompPath = _RealComposants.Item("SynchroQuickBlink").Path

            With _Led_TrackEndWarning(Deck)
                ' suiv is the deck's own branch inside its pair group, A and C under DecksPair.AC
                ' and B and D under DecksPair.BD, e.g. deck C resolves to _Grp_Deck(AC)("Deck_C").
                Dim suiv As ComposantCollection = Nothing
                Select Case Deck
                    Case Decks.A
                        suiv = _Grp_Deck(DecksPair.AC)("Deck_A")
                    Case Decks.B
                        suiv = _Grp_Deck(DecksPair.BD)("Deck_B")
                    Case Decks.C
                        suiv = _Grp_Deck(DecksPair.AC)("Deck_C")
                    Case Decks.D
                        suiv = _Grp_Deck(DecksPair.BD)("Deck_D")
                End Select
                With suiv
                    ' The track-end LED takes the play LED's place in the deck branch, and the
                    ' play LED moves under it.
                    .Add(_Led_TrackEndWarning(Deck))
                    .Remove(_Led_Play(Deck))
                End With

                ' While the track-end LED is off the normal play LED shows; while it is on, the
                ' blinking play-end LED drives the same real play LED instead.
                .Item("IsOff").Add(_Led_Play(Deck))
                .Item("IsOn").Add(_Led_Play_End_Warning(Deck))

                Select Case Deck
                    Case Decks.A, Decks.C
                        _Led_Play_End_Warning(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJLedType.led_play_A.ToString("g")).Path
                    Case Decks.B, Decks.D
                        _Led_Play_End_Warning(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJLedType.led_play_B.ToString("g")).Path
                End Select

                ' With its outputs cleared the track-end LED sends nothing itself; it only
                ' switches between its IsOff and IsOn children.
                .NotesOut.Clear()
            End With
            SetCompChannel(_Led_Play_End_Warning(Deck), Deck)
            SetCompChannel(_Led_TrackEndWarning(Deck), Deck)

            _Led_IsInLoop(Deck) = CType(CreateComposant(GetType(Led), "Led_IsInLoop_" & Deck.ToString("g"), 95, 0, 0), Led)
            _Led_Loop_Set_In_NotInLoop(Deck) = CType(CreateComposant(GetType(Led), "Led_Loop_Set_In_NotInLoop_" & Deck.ToString("g"), 1, 0, 0), Led)
            ' The not-in-loop LED blinks quickly through the shared SynchroQuickBlink timer, like
            ' the play-end LED above.
            _Led_Loop_Set_In_NotInLoop(Deck).TimerToBlinkOnOn.CompPath = _RealComposants.Item("SynchroQuickBlink").Path

            With _Led_IsInLoop(Deck)
                ' Same swap as the track-end LED: the in-loop LED replaces the loop set-in LED in
                ' bank select's OnReleased branch.
                With _Btn_Bank_Select(Deck)("OnReleased")
                    .Add(_Led_IsInLoop(Deck))
                    .Remove(_Led_Loop_Set_In(Deck))
                End With
                ' Off shows the usual loop set-in LED; on shows the quick-blinking not-in-loop
                ' LED, which drives real LED one, the same hardware as chained effect LED one in
                ' the other bank select branch.
                .Item("IsOff").Add(_Led_Loop_Set_In(Deck))

                .Item("IsOn").Add(_Led_Loop_Set_In_NotInLoop(Deck))

                Select Case Deck
                    Case Decks.A, Decks.C
                        _Led_Loop_Set_In_NotInLoop(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJLedType.led_one_A.ToString("g")).Path
                    Case Decks.B, Decks.D
                        _Led_Loop_Set_In_NotInLoop(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJLedType.led_one_B.ToString("g")).Path
                End Select

                ' Outputs cleared, so the in-loop LED only selects between its two children.
                .NotesOut.Clear()
            End With
            SetCompChannel(_Led_Loop_Set_In_NotInLoop(Deck), Deck)
            SetCompChannel(_Led_IsInLoop(Deck), Deck)

            ' --- Loops progress led ---
            'They are real led which depend on another real led (shared timers)
            _Grp_Led_CueLoop(Deck) = CType(CreateComposant(GetType(Group), "Grp_Led_CueLoop_" & Deck.ToString("g"), 2, 2, 2), Group)
            ' The cue-loop group also sits in OnReleased, alongside the in-loop LED, not under the
            ' effect mode group.
            _Btn_Bank_Select(Deck)("OnReleased").Add(_Grp_Led_CueLoop(Deck))

            With _Grp_Led_CueLoop(Deck)

                With .NotesIn
                    .Clear()
                    ' Input is NoteOn note 2 on each change when velocity equals 0; the output
                    ' below is a control change carrying the component value.
                    .Add(New NoteEvent(Composant.EventType.Change, NoteEvent.NoteFuncType.NoteOn, Midi.Channel.Chan1, 2, NoteEvent.CompareSourceType.MidiNoteVelocity, NoteEvent.OperationType.AEqualB, NoteEvent.CompareSourceType.Value, 0))
                End With

                With .NotesOut
                    .Clear()
                    .Add(New NoteEvent(Composant.EventType.Change, NoteEvent.NoteFuncType.ControlChange, Midi.Channel.Chan1, 240, NoteEvent.CompareSourceType.ComposantValue, NoteEvent.OperationType.AEqualB, NoteEvent.CompareSourceType.Value, 0))
                End With

                ' Builds four mode LEDs, one per Select Case value, each stored in its own
                ' dictionary; they differ only in blink setup: none for beat jump, a SetMax call
                ' with no send for loop, slow blink for loop in, quick blink for loop out.
                For i As Integer = 1 To 4
                    Dim modeLed As Led = Nothing
                    Select Case i
                        Case 1
                            _Led_BeatJumpMode(Deck) = CType(CreateComposant(GetType(Led), "Led_BeatJumpMode_" & Deck.ToString("g"), 0, 0, 0), Led)
                            modeLed = _Led_BeatJumpMode(Deck)
                            modeLed.TimerToBlinkOnOff.CompPath = Nothing
                        Case 2
                            _Led_LoopMode(Deck) = CType(CreateComposant(GetType(Led), "Led_LoopMode_" & Deck.ToString("g"), 0, 0, 0), Led)
                            modeLed = _Led_LoopMode(Deck)
                            modeLed.SetMax(Composant.SendStateType.None)
                        Case 3
                            _Led_LoopInMode(Deck) = CType(CreateComposant(GetType(Led), "Led_LoopInMode_" & Deck.ToString("g"), 0, 0, 0), Led)
                            modeLed = _Led_LoopInMode(Deck)
                            modeLed.TimerToBlinkOnOff.CompPath = _RealComposants.Item("SynchroSlowBlink").Path
                        Case 4
                            _Led_LoopOutMode(Deck) = CType(CreateComposant(GetType(Led), "Led_LoopOutMode_" & Deck.ToString("g"), 0, 0, 0), Led)
                            modeLed = _Led_LoopOutMode(Deck)
                            modeLed.TimerToBlinkOnOff.CompPath = _RealComposants.Item("SynchroQuickBlink").Path
                    End Select
                    With modeLed
                        .NotesIn.Clear()
                        With .NotesOut

                        End With
                    End With
                    ' Branch name is the LED name minus its first four characters, so
                    ' "Led_LoopInMode_A" yields branch "LoopInMode_A"; this relies on every name
                    ' starting with "Led_".
                    .LinkedComposants.Add(modeLed.Name.Remove(0, 4), NameAndComposant.SelectType.OnMax, Nothing)
                    .Item(modeLed.Name.Remove(0, 4)).Add(modeLed)
                    ' All four mode LEDs drive real LED two of their side, sharing it with chained
                    ' effect LED two.
                    Select Case Deck
                        Case Decks.A, Decks.C
                            modeLed.LinkedComposant.CompPath = _RealComposants(KDJ500.KDJLedType.led_two_A.ToString("g")).Path
                        Case Decks.B, Decks.D
                            modeLed.LinkedComposant.CompPath = _RealComposants(KDJ500.KDJLedType.led_two_B.ToString("g")).Path
                    End Select
                    SetCompChannel(modeLed, Deck)
                Next i
            End With
            SetCompChannel(_Grp_Led_CueLoop(Deck), Deck)

            ' --- Loops progress now available by long presss of active button ---
            With _Btn_Bank_Select(Deck)("OnReleased")
                ' The default loop active LED is taken out of OnReleased before being disposed,
                ' and its dictionary entry is set to Nothing, so any later code reading
                ' _Led_Loop_Active(Deck) gets Nothing.
                .Remove(_Led_Loop_Active(Deck))
            End With
            _Led_Loop_Active(Deck).Dispose()
            _Led_Loop_Active(Deck) = Nothing

            ' --- Loop movement only working with loop call feature ---
            With _Led_Loop_Move_Forward(Deck)
                ' Both move LEDs now read control change 9: forward lights above 70 and backward
                ' above 110, e.g. value 90 lights forward only and value 120 lights both.
                With .NotesIn
                    .Clear()
                    .Add(New NoteEvent(Composant.EventType.Max, NoteEvent.NoteFuncType.ControlChange, Midi.Channel.Chan1, 9, NoteEvent.CompareSourceType.MidiNoteVelocity, NoteEvent.OperationType.AGreaterThanB, NoteEvent.CompareSourceType.Value, 70))
                    .Add(New NoteEvent(Composant.EventType.Min, NoteEvent.NoteFuncType.ControlChange, Midi.Channel.Chan1, 9, NoteEvent.CompareSourceType.MidiNoteVelocity, NoteEvent.OperationType.ALessOrEqualThanB, NoteEvent.CompareSourceType.Value, 70))
                End With
            End With

            With _Led_Loop_Move_Backward(Deck)
                With .NotesIn
                    .Clear()
                    .Add(New NoteEvent(Composant.EventType.Max, NoteEvent.NoteFuncType.ControlChange, Midi.Channel.Chan1, 9, NoteEvent.CompareSourceType.MidiNoteVelocity, NoteEvent.OperationType.AGreaterThanB, NoteEvent.CompareSourceType.Value, 110))
                    .Add(New NoteEvent(Composant.EventType.Min, NoteEvent.NoteFuncType.ControlChange, Midi.Channel.Chan1, 9, NoteEvent.CompareSourceType.MidiNoteVelocity, NoteEvent.OperationType.ALessOrEqualThanB, NoteEvent.CompareSourceType.Value, 110))
                End With
            End With
            SetCompChannel(_Led_Loop_Move_Forward(Deck), Deck)
            SetCompChannel(_Led_Loop_Move_Backward(Deck), Deck)


        End Sub


#End Region

#Region "Real components"

        ''' <summary>
        ''' Created once per InitVirtualComposants call, not per deck, and always set to deck A's
        ''' channel.
        ''' </summary>
        Protected _Led_Get_Monitor_State As Led = Nothing

#End Region

#Region "Virtual component"

        ''' <summary>
        ''' Each dictionary holds one entry per deck written by InitComp through the indexer, so a
        ''' second run replaces entries instead of throwing on duplicate keys.
        ''' </summary>
        Protected _Grp_Loop_Mode_Select As New Dictionary(Of Decks, Group)
        Protected _Grp_Effect_Mode_Select As New Dictionary(Of Decks, Group)

        Protected _Btn_Loop_Mode_Select As New Dictionary(Of Decks, Button)

        ''' <summary>
        ''' Track-end switch LEDs and the blinking play-end LEDs they show when on.
        ''' </summary>
        Protected _Led_TrackEndWarning As New Dictionary(Of Decks, Led)
        Protected _Led_Play_End_Warning As New Dictionary(Of Decks, Led)

        ''' <summary>
        ''' In-loop switch LEDs and the blinking not-in-loop LEDs they show when on.
        ''' </summary>
        Protected _Led_IsInLoop As New Dictionary(Of Decks, Led)
        Protected _Led_Loop_Set_In_NotInLoop As New Dictionary(Of Decks, Led)

        ''' <summary>
        ''' Cue-loop groups and the four mode LEDs that form their branches.
        ''' </summary>
        Protected _Grp_Led_CueLoop As New Dictionary(Of Decks, Group)
        Protected _Led_BeatJumpMode As New Dictionary(Of Decks, Led)
        Protected _Led_LoopMode As New Dictionary(Of Decks, Led)
        Protected _Led_LoopInMode As New Dictionary(Of Decks, Led)
        Protected _Led_LoopOutMode As New Dictionary(Of Decks, Led)

        ''' <summary>
        ''' Chained effect controls, numbered 1 to 4, each linked to the matching real pot, button
        ''' or LED of the deck's side.
        ''' </summary>
        Protected _Pot_Effect_Chained_1 As New Dictionary(Of Decks, Potentiometer)
        Protected _Pot_Effect_Chained_2 As New Dictionary(Of Decks, Potentiometer)
        Protected _Pot_Effect_Chained_3 As New Dictionary(Of Decks, Potentiometer)
        Protected _Pot_Effect_Chained_4 As New Dictionary(Of Decks, Potentiometer)
        Protected _Btn_Effect_Chained_1 As New Dictionary(Of Decks, Button)
        Protected _Btn_Effect_Chained_2 As New Dictionary(Of Decks, Button)
        Protected _Btn_Effect_Chained_3 As New Dictionary(Of Decks, Button)
        Protected _Btn_Effect_Chained_4 As New Dictionary(Of Decks, Button)
        Protected _Led_Effect_Chained_1 As New Dictionary(Of Decks, Led)
        Protected _Led_Effect_Chained_2 As New Dictionary(Of Decks, Led)
        Protected _Led_Effect_Chained_3 As New Dictionary(Of Decks, Led)
        Protected _Led_Effect_Chained_4 As New Dictionary(Of Decks, Led)
#End Region

    End Class
End Namespace
