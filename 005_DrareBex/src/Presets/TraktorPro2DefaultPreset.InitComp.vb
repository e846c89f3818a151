' Builds one deck's part of the controller layout: it creates Led, Button, Potentiometer and Group
' components, links each one to a real component looked up by name in _RealComposants, and places
' them in entries named "Track_Deck", "Sample_Deck" and "Live_Input". A template group,
' _Grp_Deck_Flavor, is set up once and then cloned four times. One clone goes into the deck's own
' collection, and the other three go into the Shift button's OnReleased and OnPressed collections
' and the Bank_Select button's OnReleased collection. Existing components are moved into these
' clones by detaching them from their current parent. New components are created, linked, given a
' channel and then added.
Namespace Presets
    Partial Friend Class TraktorPro2DefaultPreset
        Inherits TraktorProDefaultPreset

#Region "Initialisation des composants"
        ''' <summary>
        ''' Works on one Deck at a time and assumes it is A, B, C or D, because the parent lookups
        ''' have no Case Else. It also assumes that the components it moves already exist and sit in
        ''' a ComposantCollection: _Led_Cue, _Led_TrackEndWarning, _Btn_Cue_Pause, the loop buttons
        ''' and leds, the pots and _Btn_Pot_Select. It likewise assumes that _Grp_Deck, _Btn_Shift
        ''' and _Btn_Bank_Select are filled for this deck, since each is dereferenced without a
        ''' check.
        ''' </summary>
        Private Sub InitComp(ByVal Deck As DrareBex.Presets.TraktorBasePreset.Decks)

            'Led du Cue
            _Led_Cue_Load(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Led), "Led_Cue_Load_" & Deck.ToString("g"), 41, 0, 0)
            ' The Load led and the IsLoading led share the number 41 and differ only in name and
            ' wiring. Each name carries the deck letter through Deck.ToString("g"), so Decks.C
            ' gives "Led_Cue_Load_C" and "Led_Cue_IsLoading_C". Every component created in this
            ' method follows the same Name_Deck pattern.
            _Led_Cue_IsLoading(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Led), "Led_Cue_IsLoading_" & Deck.ToString("g"), 41, 0, 0)
            ' Both blink timers of the IsLoading led point at the same SynchroSlowBlink path.
            ' Every other led in this method gets at most one of TimerToBlinkOnOn or
            ' TimerToBlinkOnOff.
            _Led_Cue_IsLoading(Deck).TimerToBlinkOnOn.CompPath = Me._RealComposants("SynchroSlowBlink").Path
            _Led_Cue_IsLoading(Deck).TimerToBlinkOnOff.CompPath = Me._RealComposants("SynchroSlowBlink").Path

            ' Inside this block, the unqualified .Item and .NotesOut refer to _Led_Cue_Load. The
            ' nested With DeckParent redirects .Add and .Remove to the deck collection for its
            ' duration only.
            With _Led_Cue_Load(Deck)
                Dim DeckParent As TelveFenNET_DLL.Actionners.Composants.ComposantCollection = Nothing

                ' In _Grp_Deck the decks are paired as A/C and B/D, and each deck then has its own
                ' named entry. For example, Decks.C reads _Grp_Deck(DecksPair.AC)("Deck_C") and
                ' Decks.B reads _Grp_Deck(DecksPair.BD)("Deck_B"). With no Case Else, an
                ' unexpected Deck leaves DeckParent as Nothing, and the Add below throws a
                ' NullReferenceException.
                Select Case Deck
                    Case Presets.TraktorBasePreset.Decks.A
                        DeckParent = _Grp_Deck(Presets.TraktorBasePreset.DecksPair.AC)("Deck_A")

                    Case Presets.TraktorBasePreset.Decks.B
                        DeckParent = _Grp_Deck(Presets.TraktorBasePreset.DecksPair.BD)("Deck_B")

                    Case Presets.TraktorBasePreset.Decks.C
                        DeckParent = _Grp_Deck(Presets.TraktorBasePreset.DecksPair.AC)("Deck_C")

                    Case Presets.TraktorBasePreset.Decks.D
                        DeckParent = _Grp_Deck(Presets.TraktorBasePreset.DecksPair.BD)("Deck_D")
                End Select

                'Remplacement du Cue 
                With DeckParent
                    ' Adding the Load led to the deck collection gives it a Parent. The Track_Deck
                    ' step further down casts that Parent and removes the led from it before
                    ' placing the led in the Led_CuePlay clone, so this Add must stay ahead of
                    ' that move.
                    .Add(_Led_Cue_Load(Deck))
                    ' The plain Cue led leaves the deck collection, so it ends up held only by the
                    ' Load led's IsOff entry instead of sitting in two collections at once.
                    .Remove(_Led_Cue(Deck))
                End With

                'Afin de gérer le mode 'Loading' on créer un system de Flasg via la Led
                .Item("IsOff").Add(Me._Led_Cue(Deck))

                'Pour la Led 'IsLoading'
                .Item("IsOn").Add(Me._Led_Cue_IsLoading(Deck))
                ' Decks A and C link the IsLoading led to the A-side stop led; B and D link it to
                ' the B-side one. The key comes from KDJLedType.led_stop_A.ToString("g"), which
                ' yields the enum member name. That is the same "led_stop_A" key written as a
                ' literal for the Sample_Deck leds further down.
                Select Case Deck
                    Case Presets.TraktorBasePreset.Decks.A, TraktorBasePreset.Decks.C
                        Me._Led_Cue_IsLoading(Deck).LinkedComposant.CompPath = Me._RealComposants(KDJ500.KDJLedType.led_stop_A.ToString("g")).Path
                    Case Presets.TraktorBasePreset.Decks.B, TraktorBasePreset.Decks.D
                        Me._Led_Cue_IsLoading(Deck).LinkedComposant.CompPath = Me._RealComposants(KDJ500.KDJLedType.led_stop_B.ToString("g")).Path
                End Select
                ' The Load led is left with no outgoing events of its own. In this method, only
                ' the IsLoading led it holds receives a LinkedComposant.
                .NotesOut.Clear()
            End With

            ' Every NoteEvent in this method is built on Chan1, and SetCompChannel is called on a
            ' component only after its NotesIn and NotesOut are final, as here after the Clear
            ' above. Keep that order when adding events. The Load and IsLoading leds are the
            ' exception to the usual create, configure, channel, add sequence: they were placed in
            ' collections before this call.
            Me.SetCompChannel(Me._Led_Cue_IsLoading(Deck), Deck)
            Me.SetCompChannel(Me._Led_Cue_Load(Deck), Deck)

            '-------------------------------------------------------------------------------------------------------------------------------
            'Création du Composant Group_Deck_Flavor pour les boutons du Shift 
            '-------------------------------------------------------------------------------------------------------------------------------
            Me._Grp_Deck_Flavor(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Group), "Grp_Deck_Flavor_" & Deck.ToString("g"), 0, 0, 0)

            ' _Grp_Deck_Flavor(Deck) acts as a template. This method never adds it to a
            ' collection; it configures the template, sets its channel, and then takes four clones
            ' of it. All of that configuration happens before the first Clone below.
            With Me._Grp_Deck_Flavor(Deck)
                'Les NotsIn de _Grp_Deck
                With .NotesIn
                    ' The incoming list is emptied before the three events are added, so anything
                    ' CreateComposant placed there for a Group is discarded.
                    .Clear()
                    'Les évènements qui sont actif si Flavor=1 c'est à dire si Shift pressé 
                    .Add(New TelveFenNET_DLL.Actionners.NoteEvent(TelveFenNET_DLL.Actionners.Composants.Composant.EventType.Change, TelveFenNET_DLL.Actionners.NoteEvent.NoteFuncType.ControlChange, TelveFenNET_DLL.Actionners.Midi.Channel.Chan1, 122, TelveFenNET_DLL.Actionners.NoteEvent.CompareSourceType.MidiNoteVelocity, TelveFenNET_DLL.Actionners.NoteEvent.OperationType.AEqualB, TelveFenNET_DLL.Actionners.NoteEvent.CompareSourceType.Value, 1))
                    .Add(New TelveFenNET_DLL.Actionners.NoteEvent(TelveFenNET_DLL.Actionners.Composants.Composant.EventType.Change, TelveFenNET_DLL.Actionners.NoteEvent.NoteFuncType.ControlChange, TelveFenNET_DLL.Actionners.Midi.Channel.Chan1, 122, TelveFenNET_DLL.Actionners.NoteEvent.CompareSourceType.MidiNoteVelocity, TelveFenNET_DLL.Actionners.NoteEvent.OperationType.AEqualB, TelveFenNET_DLL.Actionners.NoteEvent.CompareSourceType.Value, 2))
                    .Add(New TelveFenNET_DLL.Actionners.NoteEvent(TelveFenNET_DLL.Actionners.Composants.Composant.EventType.Change, TelveFenNET_DLL.Actionners.NoteEvent.NoteFuncType.ControlChange, TelveFenNET_DLL.Actionners.Midi.Channel.Chan1, 122, TelveFenNET_DLL.Actionners.NoteEvent.CompareSourceType.MidiNoteVelocity, TelveFenNET_DLL.Actionners.NoteEvent.OperationType.AEqualB, TelveFenNET_DLL.Actionners.NoteEvent.CompareSourceType.Value, 3))
                End With
                ' The outgoing side has a single event on the same number 122. It compares the
                ' component's own value, not the incoming velocity, against 0 using AEqualB.
                With .NotesOut
                    .Clear()
                    'On doit retrouver la valeur de Shift (et donc la valeur du Group) dans la valeur du Grp_Deck
                    .Add(New TelveFenNET_DLL.Actionners.NoteEvent(TelveFenNET_DLL.Actionners.Composants.Composant.EventType.Change, TelveFenNET_DLL.Actionners.NoteEvent.NoteFuncType.ControlChange, TelveFenNET_DLL.Actionners.Midi.Channel.Chan1, 122, TelveFenNET_DLL.Actionners.NoteEvent.CompareSourceType.ComposantValue, TelveFenNET_DLL.Actionners.NoteEvent.OperationType.AEqualB, TelveFenNET_DLL.Actionners.NoteEvent.CompareSourceType.Value, 0))
                End With

                'Evènements pour Actionner les LEDS
                .LinkedComposants.Add("Track_Deck", TelveFenNET_DLL.Actionners.Composants.NameAndComposant.SelectType.OnUp, Nothing)
                .LinkedComposants.Add("Sample_Deck", TelveFenNET_DLL.Actionners.Composants.NameAndComposant.SelectType.OnUp, Nothing)
                .LinkedComposants.Add("Live_Input", TelveFenNET_DLL.Actionners.Composants.NameAndComposant.SelectType.OnUp, Nothing)
            End With
            ' The template's channel is set before any clone is taken, in the same order used for
            ' the other components.
            Me.SetCompChannel(Me._Grp_Deck_Flavor(Deck), Deck)

            '-------------------------------------------------------------------------------------------------------------------------------
            'Placage des composant du Group_Deck_Flavor
            '-------------------------------------------------------------------------------------------------------------------------------
            Dim Parent As TelveFenNET_DLL.Actionners.Composants.ComposantCollection = Nothing
            ' This is the same deck-to-collection lookup used for the Load led, so Parent ends up
            ' as the same collection as DeckParent. An unexpected Deck again leaves it as Nothing,
            ' and the Add of the clone then fails.
            Select Case Deck
                Case Presets.TraktorBasePreset.Decks.A
                    Parent = _Grp_Deck(Presets.TraktorBasePreset.DecksPair.AC)("Deck_A")

                Case Presets.TraktorBasePreset.Decks.B
                    Parent = _Grp_Deck(Presets.TraktorBasePreset.DecksPair.BD)("Deck_B")

                Case Presets.TraktorBasePreset.Decks.C
                    Parent = _Grp_Deck(Presets.TraktorBasePreset.DecksPair.AC)("Deck_C")

                Case Presets.TraktorBasePreset.Decks.D
                    Parent = _Grp_Deck(Presets.TraktorBasePreset.DecksPair.BD)("Deck_D")
            End Select

            ' This is the first of four clones of the template. The GroupFlavor variable is reused
            ' for each one, and every clone is added to its owner before the variable is
            ' reassigned. Each clone is therefore reachable afterwards only through the collection
            ' it was added to.
            Dim GroupFlavor As TelveFenNET_DLL.Actionners.Composants.Group = _Grp_Deck_Flavor(Deck).Clone

            ' Each clone gets its own name: Led_CuePlay here, then Btn_Shift_OnReleased,
            ' Btn_Shift_OnPressed and Btn_Bank_Select_OnReleased, each suffixed with the deck
            ' letter. For Decks.A this clone is named "Grp_Deck_Flavor_Led_CuePlay_A".
            GroupFlavor.Name = "Grp_Deck_Flavor_Led_CuePlay_" & Deck.ToString("g")
            ' This clone sits directly in the deck's collection, whereas the other three clones
            ' are placed in collections of the Shift and Bank_Select buttons.
            Parent.Add(GroupFlavor)

            Dim Comp As TelveFenNET_DLL.Actionners.Composants.Composant = Nothing

            'Les led opposés au mode Track 
            With GroupFlavor("Track_Deck")
                ' _Led_TrackEndWarning is moved, not duplicated: its current parent is cast to
                ' ComposantCollection, and the led is removed from it before the Add. If the led
                ' had no parent, CType would yield Nothing and Remove would throw; if the parent
                ' were of another type, the cast would throw an InvalidCastException.
                Comp = _Led_TrackEndWarning(Deck)
                ' The same detach-then-add steps are used for every move in this method. After a
                ' move, the component is held only by its new collection and is no longer wherever
                ' the preset placed it before.
                CType(Comp.Parent, TelveFenNET_DLL.Actionners.Composants.ComposantCollection).Remove(Comp)
                .Add(Comp)

                'Mise en place de la Led 'Load' qui prend la place de la led Cue dans Traktor
                Comp = Me._Led_Cue_Load(Deck)
                ' The Load led moves for the second time: out of DeckParent, where it was added at
                ' the start, and into this Track_Deck entry. Its Parent is DeckParent at this
                ' point, which is why the earlier Add must come first.
                CType(Comp.Parent, TelveFenNET_DLL.Actionners.Composants.ComposantCollection).Remove(Comp)
                .Add(Comp)
            End With

            'Les led pour le mode Sample_Deck
            With GroupFlavor("Sample_Deck")
                'Led_Cue_Sample_Deck_Mode
                'Led_Play_Sample_Deck_Mode
                Me._Led_Cue_Sample_Deck_Mode(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Led), "Led_Cue_Sample_Deck_Mode_" & Deck.ToString("g"), 123, 0, 0)
                ' The Sample_Deck-mode Cue and Play leds use the numbers 123 and 124. The
                ' Btn_Cue_Sample_Deck_Mode and Btn_Play_Sample_Deck_Mode buttons created for the
                ' Bank_Select clone further down use the same two numbers.
                Me._Led_Play_Sample_Deck_Mode(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Led), "Led_Play_Sample_Deck_Mode_" & Deck.ToString("g"), 124, 0, 0)
                ' SendStateOnDisabled is set to ChangeAndMinAndMaxAndStartAndStop on each new Led,
                ' Button and Potentiometer made for the flavor and mode entries. The exceptions
                ' are the Cue/Play buttons of Sample_Deck mode and Live_Input, which get
                ' ChangeValueOnDisabled set to None instead.
                Me._Led_Cue_Sample_Deck_Mode(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                Me._Led_Play_Sample_Deck_Mode(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop

                ' Link targets depend on the deck's side, not its pair: decks A and C use the "_A"
                ' real components, and B and D use the "_B" ones. For example, Decks.C links the
                ' Cue led to led_stop_A and the Play led to led_play_A. With no Case Else, any
                ' other Deck value leaves CompPath unset.
                Select Case Deck
                    Case Presets.TraktorBasePreset.Decks.A, TraktorBasePreset.Decks.C
                        Me._Led_Cue_Sample_Deck_Mode(Deck).LinkedComposant.CompPath = Me._RealComposants("led_stop_A").Path
                        Me._Led_Play_Sample_Deck_Mode(Deck).LinkedComposant.CompPath = Me._RealComposants("led_play_A").Path
                    Case Presets.TraktorBasePreset.Decks.B, TraktorBasePreset.Decks.D
                        Me._Led_Cue_Sample_Deck_Mode(Deck).LinkedComposant.CompPath = Me._RealComposants("led_stop_B").Path
                        Me._Led_Play_Sample_Deck_Mode(Deck).LinkedComposant.CompPath = Me._RealComposants("led_play_B").Path
                End Select
                ' Both branches assign the same SynchroSlowBlink path, so all four decks get an
                ' identical TimerToBlinkOnOn here. The A/B versus C/D split only makes a
                ' difference where the branches differ, as with the Double, Triple, Four and Quick
                ' blink timers further down.
                Select Case Deck
                    Case Presets.TraktorBasePreset.Decks.A, Presets.TraktorBasePreset.Decks.B
                        Me._Led_Cue_Sample_Deck_Mode(Deck).TimerToBlinkOnOn.CompPath = Me._RealComposants("SynchroSlowBlink").Path
                        Me._Led_Play_Sample_Deck_Mode(Deck).TimerToBlinkOnOn.CompPath = Me._RealComposants("SynchroSlowBlink").Path
                    Case Presets.TraktorBasePreset.Decks.C, Presets.TraktorBasePreset.Decks.D
                        Me._Led_Cue_Sample_Deck_Mode(Deck).TimerToBlinkOnOn.CompPath = Me._RealComposants("SynchroSlowBlink").Path
                        Me._Led_Play_Sample_Deck_Mode(Deck).TimerToBlinkOnOn.CompPath = Me._RealComposants("SynchroSlowBlink").Path
                End Select

                ' The channel is set before the leds join the Sample_Deck entry, following the
                ' create, configure, SetCompChannel, Add order used for the new components in this
                ' method.
                Me.SetCompChannel(Me._Led_Cue_Sample_Deck_Mode(Deck), Deck)
                Me.SetCompChannel(Me._Led_Play_Sample_Deck_Mode(Deck), Deck)

                ' Only this clone's Sample_Deck entry receives these two leds. The other clones'
                ' Sample_Deck entries get buttons, Load leds or the mode group instead.
                .Add(Me._Led_Cue_Sample_Deck_Mode(Deck))
                .Add(Me._Led_Play_Sample_Deck_Mode(Deck))
            End With


            '-------------------------------------------------------------------------------------------------------------------------------
            With GroupFlavor("Sample_Deck")

            End With

            'Les led pour le Live_Input
            With GroupFlavor("Live_Input")
                'Led_Cue_Live_Input()
                'Led_Play_Live_Input()
                Me._Led_Cue_Live_Input(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Led), "Led_Cue_Live_Input_" & Deck.ToString("g"), 51, 0, 0)
                ' The Live_Input Cue and Play leds use 51 and 52, the same numbers later given to
                ' Btn_Cue_Live_Input and Btn_Play_Live_Input in the Bank_Select clone. Each led
                ' therefore has a button counterpart with the same number, placed in a different
                ' clone.
                Me._Led_Play_Live_Input(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Led), "Led_Play_Live_Input_" & Deck.ToString("g"), 52, 0, 0)

                Me._Led_Cue_Live_Input(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                Me._Led_Play_Live_Input(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop

                ' This uses the same side mapping as Sample_Deck: the Live_Input leds of decks A
                ' and C drive led_stop_A and led_play_A, and those of B and D drive the _B pair.
                ' Two decks on one side therefore link to the same real leds.
                Select Case Deck
                    Case Presets.TraktorBasePreset.Decks.A, TraktorBasePreset.Decks.C
                        Me._Led_Cue_Live_Input(Deck).LinkedComposant.CompPath = Me._RealComposants("led_stop_A").Path
                        Me._Led_Play_Live_Input(Deck).LinkedComposant.CompPath = Me._RealComposants("led_play_A").Path
                    Case Presets.TraktorBasePreset.Decks.B, TraktorBasePreset.Decks.D
                        Me._Led_Cue_Live_Input(Deck).LinkedComposant.CompPath = Me._RealComposants("led_stop_B").Path
                        Me._Led_Play_Live_Input(Deck).LinkedComposant.CompPath = Me._RealComposants("led_play_B").Path
                End Select
                ' Again both branches point TimerToBlinkOnOn at SynchroSlowBlink, so the
                ' Live_Input leds use the same timer whatever the deck.
                Select Case Deck
                    Case TraktorBasePreset.Decks.A, TraktorBasePreset.Decks.B
                        Me._Led_Cue_Live_Input(Deck).TimerToBlinkOnOn.CompPath = Me._RealComposants("SynchroSlowBlink").Path
                        Me._Led_Play_Live_Input(Deck).TimerToBlinkOnOn.CompPath = Me._RealComposants("SynchroSlowBlink").Path
                    Case TraktorBasePreset.Decks.C, TraktorBasePreset.Decks.D
                        Me._Led_Cue_Live_Input(Deck).TimerToBlinkOnOn.CompPath = Me._RealComposants("SynchroSlowBlink").Path
                        Me._Led_Play_Live_Input(Deck).TimerToBlinkOnOn.CompPath = Me._RealComposants("SynchroSlowBlink").Path
                End Select
                ' The channel is set per deck through SetCompChannel, the only per-deck routing
                ' these leds receive beyond the side-based link above.
                Me.SetCompChannel(Me._Led_Cue_Live_Input(Deck), Deck)
                Me.SetCompChannel(Me._Led_Play_Live_Input(Deck), Deck)

                ' After this Add, each entry of the Led_CuePlay clone holds its own leds:
                ' Track_Deck has TrackEndWarning and Load, Sample_Deck has the Sample_Deck-mode
                ' Cue/Play pair, and Live_Input has the Live_Input Cue/Play pair.
                .Add(Me._Led_Cue_Live_Input(Deck))
                .Add(Me._Led_Play_Live_Input(Deck))
            End With

            '-------------------------------------------------------------------------------------------------------------------------------
            'Enlever les Actions du Shift dans le Deck puis les placer dans le Group du OnReleased puis du OnPressed 
            '-------------------------------------------------------------------------------------------------------------------------------

            'On trouve le Shift dans _Grp_Deck_Flavor(Deck)

            'Puis on ajoute dans le OnReleased
            With Me._Btn_Shift(Deck)("OnReleased")
                'On créer une instance du group pour le mettre dans action:
                GroupFlavor = Me._Grp_Deck_Flavor(Deck).Clone
                ' This is the second clone, for the Shift button's OnReleased collection.
                ' _Btn_Shift(Deck) is indexed by the name "OnReleased", so that entry must exist
                ' on the Shift button before this runs.
                GroupFlavor.Name = "Grp_Deck_Flavor_Btn_Shift_OnReleased_" & Deck.ToString("g")
                ' The clone is added before its entries are filled. The components moved into it
                ' below are therefore placed into a group that is already attached to the Shift
                ' OnReleased collection.
                .Add(GroupFlavor)
                'Puis l'utilise de la copie pour remplacier les composant spécifié par KDJ500

                With GroupFlavor("Track_Deck")
                    ' On Shift release, only the Cue_Pause button is moved into the Track_Deck
                    ' entry; this clone's Sample_Deck and Live_Input entries receive nothing here.
                    ' The Shift OnReleased collection itself later also receives Btn_Pot_Select
                    ' directly.
                    Comp = Me._Btn_Cue_Pause(Deck)
                    CType(Comp.Parent, TelveFenNET_DLL.Actionners.Composants.ComposantCollection).Remove(Comp)
                    .Add(Comp)
                End With
                With GroupFlavor("Sample_Deck")

                End With
                With GroupFlavor("Live_Input")

                End With

            End With

            'Enfin on ajoute dans le OnPressed
            With Me._Btn_Shift(Deck)("OnPressed")
                'On fait simplement un Clone du Group_Deck_Flavor qui gére Shift tant qu'il est pressé 
                GroupFlavor = Me._Grp_Deck_Flavor(Deck).Clone

                ' This is the third clone, named with the Btn_Shift_OnPressed prefix. Unlike the
                ' OnReleased clone, all three of its entries are filled.
                GroupFlavor.Name = "Grp_Deck_Flavor_Btn_Shift_OnPressed_" & Deck.ToString("g")

                ' The OnPressed entry is indexed by name on _Btn_Shift(Deck) in the same way as
                ' OnReleased. Both entries must exist on the Shift button for this deck.
                .Add(GroupFlavor)
                'Il suffit (à l'inverse que pour le OnReleased) de remplacer tous les composants par ceux de KDJ500
                With GroupFlavor("Track_Deck")
                    ' Ten existing components move into the pressed Track_Deck entry: Cue_Play,
                    ' Cue_Set, loop-length buttons 1 to 4 and loop-length leds 1 to 4. Each must
                    ' already have a parent, because every move casts Comp.Parent and removes Comp
                    ' from it before the Add.
                    Comp = Me._Btn_Cue_Play(Deck)
                    CType(Comp.Parent, TelveFenNET_DLL.Actionners.Composants.ComposantCollection).Remove(Comp)
                    .Add(Comp)

                    Comp = Me._Btn_Cue_Set(Deck)
                    CType(Comp.Parent, TelveFenNET_DLL.Actionners.Composants.ComposantCollection).Remove(Comp)
                    .Add(Comp)

                    ' Comp is reused for each move, so after this sequence it holds only the last
                    ' moved component. No earlier reference is needed, because each component is
                    ' already in its new collection.
                    Comp = Me._Btn_Loop_length_1(Deck)
                    CType(Comp.Parent, TelveFenNET_DLL.Actionners.Composants.ComposantCollection).Remove(Comp)
                    .Add(Comp)
                    Comp = Me._Btn_Loop_length_2(Deck)
                    CType(Comp.Parent, TelveFenNET_DLL.Actionners.Composants.ComposantCollection).Remove(Comp)
                    .Add(Comp)
                    Comp = Me._Btn_Loop_length_3(Deck)
                    CType(Comp.Parent, TelveFenNET_DLL.Actionners.Composants.ComposantCollection).Remove(Comp)
                    .Add(Comp)
                    Comp = Me._Btn_Loop_length_4(Deck)
                    CType(Comp.Parent, TelveFenNET_DLL.Actionners.Composants.ComposantCollection).Remove(Comp)
                    .Add(Comp)

                    ' The loop-length leds move along with their buttons, so in this deck's layout
                    ' the buttons and leds for loop length 1 to 4 share the same pressed
                    ' Track_Deck entry.
                    Comp = Me._Led_Loop_length_1(Deck)
                    CType(Comp.Parent, TelveFenNET_DLL.Actionners.Composants.ComposantCollection).Remove(Comp)
                    .Add(Comp)
                    Comp = Me._Led_Loop_length_2(Deck)
                    CType(Comp.Parent, TelveFenNET_DLL.Actionners.Composants.ComposantCollection).Remove(Comp)
                    .Add(Comp)
                    Comp = Me._Led_Loop_length_3(Deck)
                    CType(Comp.Parent, TelveFenNET_DLL.Actionners.Composants.ComposantCollection).Remove(Comp)
                    .Add(Comp)
                    Comp = Me._Led_Loop_length_4(Deck)
                    CType(Comp.Parent, TelveFenNET_DLL.Actionners.Composants.ComposantCollection).Remove(Comp)
                    .Add(Comp)
                End With

                ' The pressed Sample_Deck entry receives only newly created components: four Load
                ' buttons and four Load leds, all made here for this deck.
                With GroupFlavor("Sample_Deck")
                    'La on doit rajouter des bouttons supplémentaire de Play/Load sur l'émunération Sample_Deck
                    '*************************************************************************
                    'Bouttons de type Load pour le sample
                    '*************************************************************************
                    Me._Btn_Sample_Deck_1_Load(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Button), "Btn_Sample_Deck_1_Load_" & Deck.ToString("g"), 84, 0, 0)
                    ' The Load buttons for slots 1 to 4 take the numbers 84 to 87 in order. The
                    ' Load leds created after them reuse 84 to 87, so button n and led n share a
                    ' number.
                    Me._Btn_Sample_Deck_2_Load(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Button), "Btn_Sample_Deck_2_Load_" & Deck.ToString("g"), 85, 0, 0)
                    Me._Btn_Sample_Deck_3_Load(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Button), "Btn_Sample_Deck_3_Load_" & Deck.ToString("g"), 86, 0, 0)
                    Me._Btn_Sample_Deck_4_Load(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Button), "Btn_Sample_Deck_4_Load_" & Deck.ToString("g"), 87, 0, 0)
                    ' As with the other new components in the flavor entries, each Load button
                    ' gets the ChangeAndMinAndMaxAndStartAndStop setting for SendStateOnDisabled.
                    Me._Btn_Sample_Deck_1_Load(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                    Me._Btn_Sample_Deck_2_Load(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                    Me._Btn_Sample_Deck_3_Load(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                    Me._Btn_Sample_Deck_4_Load(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                    ' Slot n links to the nth real button on the deck's side. For example, on
                    ' Decks.D, Btn_Sample_Deck_3_Load links to button_three_B.
                    Select Case Deck
                        Case Presets.TraktorBasePreset.Decks.A, Presets.TraktorBasePreset.Decks.C
                            Me._Btn_Sample_Deck_1_Load(Deck).LinkedComposant.CompPath = Me._RealComposants("button_one_A").Path
                            Me._Btn_Sample_Deck_2_Load(Deck).LinkedComposant.CompPath = Me._RealComposants("button_two_A").Path
                            Me._Btn_Sample_Deck_3_Load(Deck).LinkedComposant.CompPath = Me._RealComposants("button_three_A").Path
                            Me._Btn_Sample_Deck_4_Load(Deck).LinkedComposant.CompPath = Me._RealComposants("button_four_A").Path
                        Case Presets.TraktorBasePreset.Decks.B, Presets.TraktorBasePreset.Decks.D
                            Me._Btn_Sample_Deck_1_Load(Deck).LinkedComposant.CompPath = Me._RealComposants("button_one_B").Path
                            Me._Btn_Sample_Deck_2_Load(Deck).LinkedComposant.CompPath = Me._RealComposants("button_two_B").Path
                            Me._Btn_Sample_Deck_3_Load(Deck).LinkedComposant.CompPath = Me._RealComposants("button_three_B").Path
                            Me._Btn_Sample_Deck_4_Load(Deck).LinkedComposant.CompPath = Me._RealComposants("button_four_B").Path
                    End Select

                    ' The four channels are set before the buttons are added to the Sample_Deck
                    ' entry, in the same order as elsewhere.
                    Me.SetCompChannel(Me._Btn_Sample_Deck_1_Load(Deck), Deck)
                    Me.SetCompChannel(Me._Btn_Sample_Deck_2_Load(Deck), Deck)
                    Me.SetCompChannel(Me._Btn_Sample_Deck_3_Load(Deck), Deck)
                    Me.SetCompChannel(Me._Btn_Sample_Deck_4_Load(Deck), Deck)

                    ' The buttons are added in slot order 1 to 4, followed by the four Load leds.
                    .Add(Me._Btn_Sample_Deck_1_Load(Deck))
                    .Add(Me._Btn_Sample_Deck_2_Load(Deck))
                    .Add(Me._Btn_Sample_Deck_3_Load(Deck))
                    .Add(Me._Btn_Sample_Deck_4_Load(Deck))

                    '*************************************************************************
                    'Led pour la fonction Load durant le tracks est actif
                    '*************************************************************************
                    Me._Led_Sample_Deck_1_Load(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Led), "Led_Sample_Deck_1_Load_" & Deck.ToString("g"), 84, 0, 0)
                    ' Each Load led repeats the number of the Load button for the same slot (84 to
                    ' 87) and is placed in the same Sample_Deck entry as that button.
                    Me._Led_Sample_Deck_2_Load(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Led), "Led_Sample_Deck_2_Load_" & Deck.ToString("g"), 85, 0, 0)
                    Me._Led_Sample_Deck_3_Load(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Led), "Led_Sample_Deck_3_Load_" & Deck.ToString("g"), 86, 0, 0)
                    Me._Led_Sample_Deck_4_Load(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Led), "Led_Sample_Deck_4_Load_" & Deck.ToString("g"), 87, 0, 0)
                    Me._Led_Sample_Deck_1_Load(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                    Me._Led_Sample_Deck_2_Load(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                    Me._Led_Sample_Deck_3_Load(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                    Me._Led_Sample_Deck_4_Load(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                    ' The Load leds for slots 1 to 4 link to led_one through led_four on the
                    ' deck's side. For example, slot 2 of Decks.A links to led_two_A.
                    Select Case Deck
                        Case Presets.TraktorBasePreset.Decks.A, Presets.TraktorBasePreset.Decks.C
                            Me._Led_Sample_Deck_1_Load(Deck).LinkedComposant.CompPath = Me._RealComposants("led_one_A").Path
                            Me._Led_Sample_Deck_2_Load(Deck).LinkedComposant.CompPath = Me._RealComposants("led_two_A").Path
                            Me._Led_Sample_Deck_3_Load(Deck).LinkedComposant.CompPath = Me._RealComposants("led_three_A").Path
                            Me._Led_Sample_Deck_4_Load(Deck).LinkedComposant.CompPath = Me._RealComposants("led_four_A").Path
                        Case Presets.TraktorBasePreset.Decks.B, Presets.TraktorBasePreset.Decks.D
                            Me._Led_Sample_Deck_1_Load(Deck).LinkedComposant.CompPath = Me._RealComposants("led_one_B").Path
                            Me._Led_Sample_Deck_2_Load(Deck).LinkedComposant.CompPath = Me._RealComposants("led_two_B").Path
                            Me._Led_Sample_Deck_3_Load(Deck).LinkedComposant.CompPath = Me._RealComposants("led_three_B").Path
                            Me._Led_Sample_Deck_4_Load(Deck).LinkedComposant.CompPath = Me._RealComposants("led_four_B").Path
                    End Select
                    ' The blink timers split by pair, not by side: A and B use
                    ' SynchroDoubleBlinkAB, and C and D use SynchroDoubleBlinkCD. So Decks.C links
                    ' to led_one_A just like Decks.A, but its led sits on the CD timer while
                    ' Decks.A's sits on the AB timer.
                    Select Case Deck
                        Case Presets.TraktorBasePreset.Decks.A, Presets.TraktorBasePreset.Decks.B
                            Me._Led_Sample_Deck_1_Load(Deck).TimerToBlinkOnOff.CompPath = Me._RealComposants("SynchroDoubleBlinkAB").Path
                            Me._Led_Sample_Deck_2_Load(Deck).TimerToBlinkOnOff.CompPath = Me._RealComposants("SynchroDoubleBlinkAB").Path
                            Me._Led_Sample_Deck_3_Load(Deck).TimerToBlinkOnOff.CompPath = Me._RealComposants("SynchroDoubleBlinkAB").Path
                            Me._Led_Sample_Deck_4_Load(Deck).TimerToBlinkOnOff.CompPath = Me._RealComposants("SynchroDoubleBlinkAB").Path
                        Case Presets.TraktorBasePreset.Decks.C, Presets.TraktorBasePreset.Decks.D
                            Me._Led_Sample_Deck_1_Load(Deck).TimerToBlinkOnOff.CompPath = Me._RealComposants("SynchroDoubleBlinkCD").Path
                            Me._Led_Sample_Deck_2_Load(Deck).TimerToBlinkOnOff.CompPath = Me._RealComposants("SynchroDoubleBlinkCD").Path
                            Me._Led_Sample_Deck_3_Load(Deck).TimerToBlinkOnOff.CompPath = Me._RealComposants("SynchroDoubleBlinkCD").Path
                            Me._Led_Sample_Deck_4_Load(Deck).TimerToBlinkOnOff.CompPath = Me._RealComposants("SynchroDoubleBlinkCD").Path
                    End Select

                    ' The channels are set per deck after the timers, so leds that share a real
                    ' led across the decks of one side still get each deck's own channel.
                    Me.SetCompChannel(Me._Led_Sample_Deck_1_Load(Deck), Deck)
                    Me.SetCompChannel(Me._Led_Sample_Deck_2_Load(Deck), Deck)
                    Me.SetCompChannel(Me._Led_Sample_Deck_3_Load(Deck), Deck)
                    Me.SetCompChannel(Me._Led_Sample_Deck_4_Load(Deck), Deck)

                    ' The Load leds end up in the same Sample_Deck entry as the Load buttons
                    ' created just above.
                    .Add(Me._Led_Sample_Deck_1_Load(Deck))
                    .Add(Me._Led_Sample_Deck_2_Load(Deck))
                    .Add(Me._Led_Sample_Deck_3_Load(Deck))
                    .Add(Me._Led_Sample_Deck_4_Load(Deck))

                End With
                'Live Input bouttons supplémentairesde Level de volume

                With GroupFlavor("Live_Input")
                    '*************************************************************************
                    'Bouttons de type Level pour le contrôle du mode Live 
                    '*************************************************************************
                    Me._Btn_Live_Input_Shift_1(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Button), "Btn_Live_Input_Shift_1_" & Deck.ToString("g"), 57, 0, 0)
                    ' The level buttons used while Shift is held in Live_Input take the numbers 57
                    ' to 60. The leds created next reuse 57 to 60 in the same slot order.
                    Me._Btn_Live_Input_Shift_2(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Button), "Btn_Live_Input_Shift_2_" & Deck.ToString("g"), 58, 0, 0)
                    Me._Btn_Live_Input_Shift_3(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Button), "Btn_Live_Input_Shift_3_" & Deck.ToString("g"), 59, 0, 0)
                    Me._Btn_Live_Input_Shift_4(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Button), "Btn_Live_Input_Shift_4_" & Deck.ToString("g"), 60, 0, 0)
                    Me._Btn_Live_Input_Shift_1(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                    Me._Btn_Live_Input_Shift_2(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                    Me._Btn_Live_Input_Shift_3(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                    Me._Btn_Live_Input_Shift_4(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                    ' These link to the same button_one through button_four real components as the
                    ' Sample_Deck Load buttons, but they sit in the Live_Input entry instead of
                    ' the Sample_Deck entry of the same clone.
                    Select Case Deck
                        Case Presets.TraktorBasePreset.Decks.A, Presets.TraktorBasePreset.Decks.C
                            Me._Btn_Live_Input_Shift_1(Deck).LinkedComposant.CompPath = Me._RealComposants("button_one_A").Path
                            Me._Btn_Live_Input_Shift_2(Deck).LinkedComposant.CompPath = Me._RealComposants("button_two_A").Path
                            Me._Btn_Live_Input_Shift_3(Deck).LinkedComposant.CompPath = Me._RealComposants("button_three_A").Path
                            Me._Btn_Live_Input_Shift_4(Deck).LinkedComposant.CompPath = Me._RealComposants("button_four_A").Path
                        Case Presets.TraktorBasePreset.Decks.B, Presets.TraktorBasePreset.Decks.D
                            Me._Btn_Live_Input_Shift_1(Deck).LinkedComposant.CompPath = Me._RealComposants("button_one_B").Path
                            Me._Btn_Live_Input_Shift_2(Deck).LinkedComposant.CompPath = Me._RealComposants("button_two_B").Path
                            Me._Btn_Live_Input_Shift_3(Deck).LinkedComposant.CompPath = Me._RealComposants("button_three_B").Path
                            Me._Btn_Live_Input_Shift_4(Deck).LinkedComposant.CompPath = Me._RealComposants("button_four_B").Path
                    End Select

                    ' Channels are set after linking and before adding, matching the Load buttons.
                    Me.SetCompChannel(Me._Btn_Live_Input_Shift_1(Deck), Deck)
                    Me.SetCompChannel(Me._Btn_Live_Input_Shift_2(Deck), Deck)
                    Me.SetCompChannel(Me._Btn_Live_Input_Shift_3(Deck), Deck)
                    Me.SetCompChannel(Me._Btn_Live_Input_Shift_4(Deck), Deck)

                    ' These four buttons are the only components placed in the pressed Live_Input
                    ' entry besides their four leds.
                    .Add(Me._Btn_Live_Input_Shift_1(Deck))
                    .Add(Me._Btn_Live_Input_Shift_2(Deck))
                    .Add(Me._Btn_Live_Input_Shift_3(Deck))
                    .Add(Me._Btn_Live_Input_Shift_4(Deck))

                    '*************************************************************************
                    'Led pour les bouttons de type Level (Pour indiquer la modification 
                    'de la valeur)
                    '*************************************************************************
                    Me._Led_Live_Input_Shift_1(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Led), "Led_Live_Input_Shift_1_" & Deck.ToString("g"), 57, 0, 0)
                    ' The Live_Input Shift leds reuse the numbers 57 to 60 of their buttons, slot
                    ' for slot.
                    Me._Led_Live_Input_Shift_2(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Led), "Led_Live_Input_Shift_2_" & Deck.ToString("g"), 58, 0, 0)
                    Me._Led_Live_Input_Shift_3(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Led), "Led_Live_Input_Shift_3_" & Deck.ToString("g"), 59, 0, 0)
                    Me._Led_Live_Input_Shift_4(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Led), "Led_Live_Input_Shift_4_" & Deck.ToString("g"), 60, 0, 0)
                    Me._Led_Live_Input_Shift_1(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                    Me._Led_Live_Input_Shift_2(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                    Me._Led_Live_Input_Shift_3(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                    Me._Led_Live_Input_Shift_4(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                    ' This uses the same led_one through led_four mapping by side as the
                    ' Sample_Deck Load leds.
                    Select Case Deck
                        Case Presets.TraktorBasePreset.Decks.A, Presets.TraktorBasePreset.Decks.C
                            Me._Led_Live_Input_Shift_1(Deck).LinkedComposant.CompPath = Me._RealComposants("led_one_A").Path
                            Me._Led_Live_Input_Shift_2(Deck).LinkedComposant.CompPath = Me._RealComposants("led_two_A").Path
                            Me._Led_Live_Input_Shift_3(Deck).LinkedComposant.CompPath = Me._RealComposants("led_three_A").Path
                            Me._Led_Live_Input_Shift_4(Deck).LinkedComposant.CompPath = Me._RealComposants("led_four_A").Path
                        Case Presets.TraktorBasePreset.Decks.B, Presets.TraktorBasePreset.Decks.D
                            Me._Led_Live_Input_Shift_1(Deck).LinkedComposant.CompPath = Me._RealComposants("led_one_B").Path
                            Me._Led_Live_Input_Shift_2(Deck).LinkedComposant.CompPath = Me._RealComposants("led_two_B").Path
                            Me._Led_Live_Input_Shift_3(Deck).LinkedComposant.CompPath = Me._RealComposants("led_three_B").Path
                            Me._Led_Live_Input_Shift_4(Deck).LinkedComposant.CompPath = Me._RealComposants("led_four_B").Path
                    End Select
                    ' These leds use the same Double blink timers as the Sample_Deck Load leds,
                    ' split A/B against C/D. For example, Decks.B uses led_one_B with
                    ' SynchroDoubleBlinkAB.
                    Select Case Deck
                        Case Presets.TraktorBasePreset.Decks.A, Presets.TraktorBasePreset.Decks.B
                            Me._Led_Live_Input_Shift_1(Deck).TimerToBlinkOnOff.CompPath = Me._RealComposants("SynchroDoubleBlinkAB").Path
                            Me._Led_Live_Input_Shift_2(Deck).TimerToBlinkOnOff.CompPath = Me._RealComposants("SynchroDoubleBlinkAB").Path
                            Me._Led_Live_Input_Shift_3(Deck).TimerToBlinkOnOff.CompPath = Me._RealComposants("SynchroDoubleBlinkAB").Path
                            Me._Led_Live_Input_Shift_4(Deck).TimerToBlinkOnOff.CompPath = Me._RealComposants("SynchroDoubleBlinkAB").Path
                        Case Presets.TraktorBasePreset.Decks.C, Presets.TraktorBasePreset.Decks.D
                            Me._Led_Live_Input_Shift_1(Deck).TimerToBlinkOnOff.CompPath = Me._RealComposants("SynchroDoubleBlinkCD").Path
                            Me._Led_Live_Input_Shift_2(Deck).TimerToBlinkOnOff.CompPath = Me._RealComposants("SynchroDoubleBlinkCD").Path
                            Me._Led_Live_Input_Shift_3(Deck).TimerToBlinkOnOff.CompPath = Me._RealComposants("SynchroDoubleBlinkCD").Path
                            Me._Led_Live_Input_Shift_4(Deck).TimerToBlinkOnOff.CompPath = Me._RealComposants("SynchroDoubleBlinkCD").Path
                    End Select

                    ' The channels are set per deck before the leds join the pressed Live_Input
                    ' entry.
                    Me.SetCompChannel(Me._Led_Live_Input_Shift_1(Deck), Deck)
                    Me.SetCompChannel(Me._Led_Live_Input_Shift_2(Deck), Deck)
                    Me.SetCompChannel(Me._Led_Live_Input_Shift_3(Deck), Deck)
                    Me.SetCompChannel(Me._Led_Live_Input_Shift_4(Deck), Deck)

                    .Add(Me._Led_Live_Input_Shift_1(Deck))
                    .Add(Me._Led_Live_Input_Shift_2(Deck))
                    .Add(Me._Led_Live_Input_Shift_3(Deck))
                    .Add(Me._Led_Live_Input_Shift_4(Deck))
                End With

            End With

            '-------------------------------------------------------------------------------------------------------------------------------
            'Enlever les Actions du bouton Bank_Select dans le Deck puis les placer dans le Group du OnReleased 
            '-------------------------------------------------------------------------------------------------------------------------------

            'Puis on ajoute dans le OnReleased
            With Me._Btn_Bank_Select(Deck)("OnReleased")
                'On fait simplement un Clone du Group_Deck_Flavor qui gére Shift tant qu'il est pressé 
                GroupFlavor = Me._Grp_Deck_Flavor(Deck).Clone
                'Puis l'utilise de la copie pour remplacier les composant spécifié par KDJ500
                GroupFlavor.Name = "Grp_Deck_Flavor_Btn_Bank_Select_OnReleased_" & Deck.ToString("g")
                ' This is the fourth clone, added to the Bank_Select button's OnReleased
                ' collection, which is indexed by name in the same way as the Shift collections.
                .Add(GroupFlavor)
                With GroupFlavor("Track_Deck")
                    ' The Ph_Volume, Hi, Medium and Bass pots are moved into this Track_Deck
                    ' entry. The Play, PlayModes and Live_Input entries later add clones of these
                    ' pots instead of moving them, so the instances moved here stay in this entry.
                    Comp = Me._Pot_Ph_Volume(Deck)
                    CType(Comp.Parent, TelveFenNET_DLL.Actionners.Composants.ComposantCollection).Remove(Comp)
                    .Add(Comp)

                    Comp = Me._Pot_Hi(Deck)
                    CType(Comp.Parent, TelveFenNET_DLL.Actionners.Composants.ComposantCollection).Remove(Comp)
                    .Add(Comp)
                    Comp = Me._Pot_Medium(Deck)
                    CType(Comp.Parent, TelveFenNET_DLL.Actionners.Composants.ComposantCollection).Remove(Comp)
                    .Add(Comp)
                    Comp = Me._Pot_Bass(Deck)
                    CType(Comp.Parent, TelveFenNET_DLL.Actionners.Composants.ComposantCollection).Remove(Comp)
                    .Add(Comp)

                    ' Next come the Loop Set_In, Active and the two Move buttons, then the two
                    ' Move leds, each moved with the same detach-then-add steps.
                    Comp = Me._Btn_Loop_Set_In(Deck)
                    CType(Comp.Parent, TelveFenNET_DLL.Actionners.Composants.ComposantCollection).Remove(Comp)
                    .Add(Comp)
                    Comp = Me._Btn_Loop_Active(Deck)
                    CType(Comp.Parent, TelveFenNET_DLL.Actionners.Composants.ComposantCollection).Remove(Comp)
                    .Add(Comp)
                    Comp = Me._Btn_Loop_Move_Forward(Deck)
                    CType(Comp.Parent, TelveFenNET_DLL.Actionners.Composants.ComposantCollection).Remove(Comp)
                    .Add(Comp)
                    Comp = Me._Btn_Loop_Move_Backward(Deck)
                    CType(Comp.Parent, TelveFenNET_DLL.Actionners.Composants.ComposantCollection).Remove(Comp)
                    .Add(Comp)


                    ' The Move leds follow their buttons into the Bank_Select Track_Deck entry.
                    Comp = Me._Led_Loop_Move_Forward(Deck)
                    CType(Comp.Parent, TelveFenNET_DLL.Actionners.Composants.ComposantCollection).Remove(Comp)
                    .Add(Comp)
                    Comp = Me._Led_Loop_Move_Backward(Deck)
                    CType(Comp.Parent, TelveFenNET_DLL.Actionners.Composants.ComposantCollection).Remove(Comp)
                    .Add(Comp)

                    ' _Grp_Loop_Mode_Select is a group, and it is moved as a single unit in the
                    ' same way as the leds and buttons around it.
                    Comp = Me._Grp_Loop_Mode_Select(Deck)
                    CType(Comp.Parent, TelveFenNET_DLL.Actionners.Composants.ComposantCollection).Remove(Comp)
                    .Add(Comp)

                    ' _Led_IsInLoop and _Grp_Led_CueLoop are the last moves into this entry,
                    ' bringing the total moved here to thirteen: four pots, four loop buttons, two
                    ' Move leds, two groups and one led.
                    Comp = Me._Led_IsInLoop(Deck)
                    CType(Comp.Parent, TelveFenNET_DLL.Actionners.Composants.ComposantCollection).Remove(Comp)
                    .Add(Comp)
                    Comp = Me._Grp_Led_CueLoop(Deck)
                    CType(Comp.Parent, TelveFenNET_DLL.Actionners.Composants.ComposantCollection).Remove(Comp)
                    .Add(Comp)
                End With

                ' The Bank_Select Sample_Deck entry holds the Sample_Deck-mode Cue/Play buttons
                ' and the whole Grp_Deck_Mode group with its four sub-entries.
                With GroupFlavor("Sample_Deck")
                    '*************************************************************************
                    'Bouttons de type Play pour le sample
                    '*************************************************************************
                    Me._Btn_Cue_Sample_Deck_Mode(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Button), "Btn_Cue_Sample_Deck_Mode_" & Deck.ToString("g"), 123, 0, 0)
                    ' The Cue and Play buttons for Sample_Deck mode use 123 and 124, the same
                    ' numbers as the Led_Cue/Play_Sample_Deck_Mode leds in the Led_CuePlay clone.
                    Me._Btn_Play_Sample_Deck_Mode(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Button), "Btn_Play_Sample_Deck_Mode_" & Deck.ToString("g"), 124, 0, 0)
                    'Supprimer les notes du bouttons les CC2127 OnReleased s'occupe des MIDI
                    Me._Btn_Cue_Sample_Deck_Mode(Deck).NotesIn.Clear()
                    ' With NotesIn emptied, these buttons have no incoming events of their own.
                    ' Grp_Deck_Mode later uses them as the targets of its Previous and Next
                    ' actions.
                    Me._Btn_Play_Sample_Deck_Mode(Deck).NotesIn.Clear()
                    ' ChangeValueOnDisabled is set to None only on these two buttons and on the
                    ' Live_Input Cue/Play buttons; the other new components here get
                    ' SendStateOnDisabled instead.
                    Me._Btn_Cue_Sample_Deck_Mode(Deck).ChangeValueOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.ChangeValueType.None
                    Me._Btn_Play_Sample_Deck_Mode(Deck).ChangeValueOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.ChangeValueType.None
                    'Il n'y a pas de ShiftInUseStatus pour les bouttons de l'emunération Sample_mode 

                    Select Case Deck
                        ' Unlike the leds that share their numbers, which link to led_stop and
                        ' led_play, these buttons link to button_stop and button_play on the
                        ' deck's side.
                        Case Presets.TraktorBasePreset.Decks.A, Presets.TraktorBasePreset.Decks.C
                            Me._Btn_Cue_Sample_Deck_Mode(Deck).LinkedComposant.CompPath = Me._RealComposants("button_stop_A").Path
                            Me._Btn_Play_Sample_Deck_Mode(Deck).LinkedComposant.CompPath = Me._RealComposants("button_play_A").Path
                        Case Presets.TraktorBasePreset.Decks.B, Presets.TraktorBasePreset.Decks.D
                            Me._Btn_Cue_Sample_Deck_Mode(Deck).LinkedComposant.CompPath = Me._RealComposants("button_stop_B").Path
                            Me._Btn_Play_Sample_Deck_Mode(Deck).LinkedComposant.CompPath = Me._RealComposants("button_play_B").Path
                    End Select

                    ' The channels are set before the buttons are added and before Grp_Deck_Mode
                    ' refers to them in its action entries.
                    Me.SetCompChannel(Me._Btn_Cue_Sample_Deck_Mode(Deck), Deck)
                    Me.SetCompChannel(Me._Btn_Play_Sample_Deck_Mode(Deck), Deck)

                    ' The buttons are added to the Sample_Deck entry before Grp_Deck_Mode is
                    ' built, which then refers to these same instances.
                    .Add(Me._Btn_Cue_Sample_Deck_Mode(Deck))
                    .Add(Me._Btn_Play_Sample_Deck_Mode(Deck))

                    With Me._Btn_Cue_Sample_Deck_Mode(Deck)("OnReleased")
                    End With

                    With Me._Btn_Cue_Sample_Deck_Mode(Deck)("OnPressed")
                    End With

                    '-------------------------------------------------------------------------------------------------------------------------------
                    'Grp_Deck_Mode
                    '-------------------------------------------------------------------------------------------------------------------------------
                    Me._Grp_Deck_Mode(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Group), "Grp_Deck_Mode_" & Deck.ToString("g"), 0, 0, 0)

                    ' Grp_Deck_Mode is a second group created per deck. It is not cloned, and it
                    ' sits as a single instance in the Sample_Deck entry of the Bank_Select clone.
                    With Me._Grp_Deck_Mode(Deck)
                        With .NotesIn
                            ' Both event lists of the mode group are emptied, and nothing is added
                            ' to them afterwards in this method.
                            .Clear()
                        End With
                        'Puis Comme pour le FX ajouter un Group par fonction 'Sample_Deck'
                        With .NotesOut
                            .Clear()
                        End With

                        'Ajout des composant pour les bouttons d'état 
                        .LinkedComposants.Add("Play", TelveFenNET_DLL.Actionners.Composants.NameAndComposant.SelectType.OnUp, Nothing)
                        ' The group has four named entries, Play, Volumes, Filters and PlayModes,
                        ' each with SelectType.OnUp and no component. The blocks below index the
                        ' group by these exact names to fill them.
                        .LinkedComposants.Add("Volumes", TelveFenNET_DLL.Actionners.Composants.NameAndComposant.SelectType.OnUp, Nothing)
                        .LinkedComposants.Add("Filters", TelveFenNET_DLL.Actionners.Composants.NameAndComposant.SelectType.OnUp, Nothing)
                        .LinkedComposants.Add("PlayModes", TelveFenNET_DLL.Actionners.Composants.NameAndComposant.SelectType.OnUp, Nothing)

                        'Affectation des composants à Play_Inc et Play_Dec:
                        .LinkedActionComposants.Add(New TelveFenNET_DLL.Actionners.Composants.ActionAndComposant("Play_Dec", TelveFenNET_DLL.Actionners.Composants.ActionAndComposant.ActionType.Previous, TelveFenNET_DLL.Actionners.Composants.NameAndComposant.SelectType.OnDown, Me._Btn_Play_Sample_Deck_Mode(Deck)))
                        ' Play_Dec and Play_Dec2 both attach ActionType.Previous on OnDown to the
                        ' Play button, and Play_Inc and Play_Inc2 both attach ActionType.Next on
                        ' OnUp to the same button. The Play button therefore carries two entries
                        ' for each direction.
                        .LinkedActionComposants.Add(New TelveFenNET_DLL.Actionners.Composants.ActionAndComposant("Play_Dec2", TelveFenNET_DLL.Actionners.Composants.ActionAndComposant.ActionType.Previous, TelveFenNET_DLL.Actionners.Composants.NameAndComposant.SelectType.OnDown, Me._Btn_Play_Sample_Deck_Mode(Deck)))
                        .LinkedActionComposants.Add(New TelveFenNET_DLL.Actionners.Composants.ActionAndComposant("Play_Inc", TelveFenNET_DLL.Actionners.Composants.ActionAndComposant.ActionType.Next, TelveFenNET_DLL.Actionners.Composants.NameAndComposant.SelectType.OnUp, Me._Btn_Play_Sample_Deck_Mode(Deck)))
                        .LinkedActionComposants.Add(New TelveFenNET_DLL.Actionners.Composants.ActionAndComposant("Play_Inc2", TelveFenNET_DLL.Actionners.Composants.ActionAndComposant.ActionType.Next, TelveFenNET_DLL.Actionners.Composants.NameAndComposant.SelectType.OnUp, Me._Btn_Play_Sample_Deck_Mode(Deck)))

                        'On affecte à Cue_Dec/Inc le composant _Btn_Cue_Sample_Deck_Mode(Deck)
                        .LinkedActionComposants.Add(New TelveFenNET_DLL.Actionners.Composants.ActionAndComposant("Cue_Dec", TelveFenNET_DLL.Actionners.Composants.ActionAndComposant.ActionType.Previous, TelveFenNET_DLL.Actionners.Composants.NameAndComposant.SelectType.OnDown, Me._Btn_Cue_Sample_Deck_Mode(Deck)))
                        ' The Cue button gets a single Previous on OnDown and a single Next on
                        ' OnUp. Both buttons were created above, so these action entries can only
                        ' be added after them.
                        .LinkedActionComposants.Add(New TelveFenNET_DLL.Actionners.Composants.ActionAndComposant("Cue_Inc", TelveFenNET_DLL.Actionners.Composants.ActionAndComposant.ActionType.Next, TelveFenNET_DLL.Actionners.Composants.NameAndComposant.SelectType.OnUp, Me._Btn_Cue_Sample_Deck_Mode(Deck)))

                        'On initialise le Group à 1 car pas de toggle pour activer ce mode
                        .SetValue(1, TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.All, TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.None)
                    End With
                    ' The group is given the value 1 before its channel is set and before it is
                    ' added to the Sample_Deck entry.
                    Me.SetCompChannel(Me._Grp_Deck_Mode(Deck), Deck)

                    ' Once added, Grp_Deck_Mode is indexed by entry name ("Play", "Volumes",
                    ' "Filters", "PlayModes") in the blocks below.
                    .Add(Me._Grp_Deck_Mode(Deck))

                    'On réutilise une Emunération pour ajouter dans le Play 
                    With Me._Grp_Deck_Mode(Deck)("Play")
                        'On place le Komplete Kontrol 
                        .Add(Me._Pot_Ph_Volume(Deck).Clone)
                        ' Play, PlayModes and Live_Input each receive clones of the four pots.
                        ' Besides the instance moved into the Bank_Select Track_Deck entry, each
                        ' pot is therefore cloned three times per deck.
                        .Add(Me._Pot_Hi(Deck).Clone)
                        .Add(Me._Pot_Medium(Deck).Clone)
                        .Add(Me._Pot_Bass(Deck).Clone)

                        'Afin d'éviter les problème de doublon on créer une fonction supplémentaire :
                        '_Btn_Sample_Deck_x_Play()

                        Me._Btn_Sample_Deck_1_Play(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Button), "Btn_Sample_Deck_1_Play_" & Deck.ToString("g"), 115, 0, 0)
                        ' The Play buttons take 115, 119, 120 and 121 for slots 1 to 4, and the
                        ' Play leds below reuse those numbers slot for slot.
                        Me._Btn_Sample_Deck_2_Play(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Button), "Btn_Sample_Deck_2_Play_" & Deck.ToString("g"), 119, 0, 0)
                        Me._Btn_Sample_Deck_3_Play(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Button), "Btn_Sample_Deck_3_Play_" & Deck.ToString("g"), 120, 0, 0)
                        Me._Btn_Sample_Deck_4_Play(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Button), "Btn_Sample_Deck_4_Play_" & Deck.ToString("g"), 121, 0, 0)
                        Me._Btn_Sample_Deck_1_Play(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                        Me._Btn_Sample_Deck_2_Play(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                        Me._Btn_Sample_Deck_3_Play(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                        Me._Btn_Sample_Deck_4_Play(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                        ' This uses the same button_one through button_four mapping by side, so
                        ' the Play buttons of decks A and C both link to button_one_A through
                        ' button_four_A.
                        Select Case Deck
                            Case Presets.TraktorBasePreset.Decks.A, Presets.TraktorBasePreset.Decks.C
                                Me._Btn_Sample_Deck_1_Play(Deck).LinkedComposant.CompPath = Me._RealComposants("button_one_A").Path
                                Me._Btn_Sample_Deck_2_Play(Deck).LinkedComposant.CompPath = Me._RealComposants("button_two_A").Path
                                Me._Btn_Sample_Deck_3_Play(Deck).LinkedComposant.CompPath = Me._RealComposants("button_three_A").Path
                                Me._Btn_Sample_Deck_4_Play(Deck).LinkedComposant.CompPath = Me._RealComposants("button_four_A").Path
                            Case Presets.TraktorBasePreset.Decks.B, Presets.TraktorBasePreset.Decks.D
                                Me._Btn_Sample_Deck_1_Play(Deck).LinkedComposant.CompPath = Me._RealComposants("button_one_B").Path
                                Me._Btn_Sample_Deck_2_Play(Deck).LinkedComposant.CompPath = Me._RealComposants("button_two_B").Path
                                Me._Btn_Sample_Deck_3_Play(Deck).LinkedComposant.CompPath = Me._RealComposants("button_three_B").Path
                                Me._Btn_Sample_Deck_4_Play(Deck).LinkedComposant.CompPath = Me._RealComposants("button_four_B").Path
                        End Select

                        ' The channels are set per deck, which keeps decks A and C apart even
                        ' though both link to the same real buttons.
                        Me.SetCompChannel(Me._Btn_Sample_Deck_1_Play(Deck), Deck)
                        Me.SetCompChannel(Me._Btn_Sample_Deck_2_Play(Deck), Deck)
                        Me.SetCompChannel(Me._Btn_Sample_Deck_3_Play(Deck), Deck)
                        Me.SetCompChannel(Me._Btn_Sample_Deck_4_Play(Deck), Deck)

                        ' The slot Play buttons sit in the Play entry alongside the pot clones
                        ' added above.
                        .Add(Me._Btn_Sample_Deck_1_Play(Deck))
                        .Add(Me._Btn_Sample_Deck_2_Play(Deck))
                        .Add(Me._Btn_Sample_Deck_3_Play(Deck))
                        .Add(Me._Btn_Sample_Deck_4_Play(Deck))
                        '*************************************************************************
                        '*************************************************************************
                        Me._Led_Sample_Deck_1_Play(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Led), "Led_Sample_Deck_1_Play_" & Deck.ToString("g"), 115, 0, 0)
                        ' The Play leds link to led_one through led_four and get no blink timer,
                        ' unlike the Mute, Filter and Play_Mode leds in the other entries.
                        Me._Led_Sample_Deck_2_Play(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Led), "Led_Sample_Deck_2_Play_" & Deck.ToString("g"), 119, 0, 0)
                        Me._Led_Sample_Deck_3_Play(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Led), "Led_Sample_Deck_3_Play_" & Deck.ToString("g"), 120, 0, 0)
                        Me._Led_Sample_Deck_4_Play(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Led), "Led_Sample_Deck_4_Play_" & Deck.ToString("g"), 121, 0, 0)
                        Me._Led_Sample_Deck_1_Play(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                        Me._Led_Sample_Deck_2_Play(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                        Me._Led_Sample_Deck_3_Play(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                        Me._Led_Sample_Deck_4_Play(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                        ' The side mapping matches the Play buttons: A and C use the _A leds, and
                        ' B and D use the _B leds.
                        Select Case Deck
                            Case Presets.TraktorBasePreset.Decks.A, Presets.TraktorBasePreset.Decks.C
                                Me._Led_Sample_Deck_1_Play(Deck).LinkedComposant.CompPath = Me._RealComposants("led_one_A").Path
                                Me._Led_Sample_Deck_2_Play(Deck).LinkedComposant.CompPath = Me._RealComposants("led_two_A").Path
                                Me._Led_Sample_Deck_3_Play(Deck).LinkedComposant.CompPath = Me._RealComposants("led_three_A").Path
                                Me._Led_Sample_Deck_4_Play(Deck).LinkedComposant.CompPath = Me._RealComposants("led_four_A").Path
                            Case Presets.TraktorBasePreset.Decks.B, Presets.TraktorBasePreset.Decks.D
                                Me._Led_Sample_Deck_1_Play(Deck).LinkedComposant.CompPath = Me._RealComposants("led_one_B").Path
                                Me._Led_Sample_Deck_2_Play(Deck).LinkedComposant.CompPath = Me._RealComposants("led_two_B").Path
                                Me._Led_Sample_Deck_3_Play(Deck).LinkedComposant.CompPath = Me._RealComposants("led_three_B").Path
                                Me._Led_Sample_Deck_4_Play(Deck).LinkedComposant.CompPath = Me._RealComposants("led_four_B").Path
                        End Select
                        ' The channels are set before the leds are added to the Play entry.
                        Me.SetCompChannel(Me._Led_Sample_Deck_1_Play(Deck), Deck)
                        Me.SetCompChannel(Me._Led_Sample_Deck_2_Play(Deck), Deck)
                        Me.SetCompChannel(Me._Led_Sample_Deck_3_Play(Deck), Deck)
                        Me.SetCompChannel(Me._Led_Sample_Deck_4_Play(Deck), Deck)

                        .Add(Me._Led_Sample_Deck_1_Play(Deck))
                        .Add(Me._Led_Sample_Deck_2_Play(Deck))
                        .Add(Me._Led_Sample_Deck_3_Play(Deck))
                        .Add(Me._Led_Sample_Deck_4_Play(Deck))
                    End With

                    'Pour le groupe "Volumes" on remplacer les petits Level pour le volume de Sample_Deck 1,2,3,4 par des Potentiomètres bien plus grand
                    With Me._Grp_Deck_Mode(Deck)("Volumes")
                        'Insertion des 4 volumes
                        Me._Pot_Sample_Deck_1_Volume(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Potentiometer), "Pot_Sample_Deck_1_Volume_" & Deck.ToString("g"), 5, 0, 0)
                        ' The Volume pots take 5 to 8 and link to pot_one through pot_four on the
                        ' deck's side. The Filter pots further down link to the same four real
                        ' pots using the numbers 20 to 23.
                        Me._Pot_Sample_Deck_2_Volume(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Potentiometer), "Pot_Sample_Deck_2_Volume_" & Deck.ToString("g"), 6, 0, 0)
                        Me._Pot_Sample_Deck_3_Volume(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Potentiometer), "Pot_Sample_Deck_3_Volume_" & Deck.ToString("g"), 7, 0, 0)
                        Me._Pot_Sample_Deck_4_Volume(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Potentiometer), "Pot_Sample_Deck_4_Volume_" & Deck.ToString("g"), 8, 0, 0)
                        Me._Pot_Sample_Deck_1_Volume(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                        Me._Pot_Sample_Deck_2_Volume(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                        Me._Pot_Sample_Deck_3_Volume(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                        Me._Pot_Sample_Deck_4_Volume(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                        ' This is the side mapping for the pots: decks A and C link to the _A
                        ' pots, and B and D link to the _B pots.
                        Select Case Deck
                            Case Presets.TraktorBasePreset.Decks.A, Presets.TraktorBasePreset.Decks.C
                                Me._Pot_Sample_Deck_1_Volume(Deck).LinkedComposant.CompPath = Me._RealComposants("pot_one_A").Path
                                Me._Pot_Sample_Deck_2_Volume(Deck).LinkedComposant.CompPath = Me._RealComposants("pot_two_A").Path
                                Me._Pot_Sample_Deck_3_Volume(Deck).LinkedComposant.CompPath = Me._RealComposants("pot_three_A").Path
                                Me._Pot_Sample_Deck_4_Volume(Deck).LinkedComposant.CompPath = Me._RealComposants("pot_four_A").Path
                            Case Presets.TraktorBasePreset.Decks.B, Presets.TraktorBasePreset.Decks.D
                                Me._Pot_Sample_Deck_1_Volume(Deck).LinkedComposant.CompPath = Me._RealComposants("pot_one_B").Path
                                Me._Pot_Sample_Deck_2_Volume(Deck).LinkedComposant.CompPath = Me._RealComposants("pot_two_B").Path
                                Me._Pot_Sample_Deck_3_Volume(Deck).LinkedComposant.CompPath = Me._RealComposants("pot_three_B").Path
                                Me._Pot_Sample_Deck_4_Volume(Deck).LinkedComposant.CompPath = Me._RealComposants("pot_four_B").Path
                        End Select
                        ' The channels are set per deck before the pots are added to the Volumes
                        ' entry.
                        Me.SetCompChannel(Me._Pot_Sample_Deck_1_Volume(Deck), Deck)
                        Me.SetCompChannel(Me._Pot_Sample_Deck_2_Volume(Deck), Deck)
                        Me.SetCompChannel(Me._Pot_Sample_Deck_3_Volume(Deck), Deck)
                        Me.SetCompChannel(Me._Pot_Sample_Deck_4_Volume(Deck), Deck)

                        ' The Volumes entry receives four pots, four Mute buttons and four Mute
                        ' leds.
                        .Add(Me._Pot_Sample_Deck_1_Volume(Deck))
                        .Add(Me._Pot_Sample_Deck_2_Volume(Deck))
                        .Add(Me._Pot_Sample_Deck_3_Volume(Deck))
                        .Add(Me._Pot_Sample_Deck_4_Volume(Deck))

                        'Insertion des 4 bouttons de mute 
                        Me._Btn_Sample_Deck_1_Mute(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Button), "Btn_Sample_Deck_1_Mute_" & Deck.ToString("g"), 106, 0, 0)
                        ' The Mute buttons take 106 to 109, and their leds below reuse 106 to 109.
                        Me._Btn_Sample_Deck_2_Mute(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Button), "Btn_Sample_Deck_2_Mute_" & Deck.ToString("g"), 107, 0, 0)
                        Me._Btn_Sample_Deck_3_Mute(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Button), "Btn_Sample_Deck_3_Mute_" & Deck.ToString("g"), 108, 0, 0)
                        Me._Btn_Sample_Deck_4_Mute(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Button), "Btn_Sample_Deck_4_Mute_" & Deck.ToString("g"), 109, 0, 0)
                        Me._Btn_Sample_Deck_1_Mute(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                        Me._Btn_Sample_Deck_2_Mute(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                        Me._Btn_Sample_Deck_3_Mute(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                        Me._Btn_Sample_Deck_4_Mute(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                        ' The Mute buttons link to the same button_one through button_four set
                        ' that the Play, Filter and Play_Mode buttons also use, each set in its
                        ' own entry of Grp_Deck_Mode.
                        Select Case Deck
                            Case Presets.TraktorBasePreset.Decks.A, Presets.TraktorBasePreset.Decks.C
                                Me._Btn_Sample_Deck_1_Mute(Deck).LinkedComposant.CompPath = Me._RealComposants("button_one_A").Path
                                Me._Btn_Sample_Deck_2_Mute(Deck).LinkedComposant.CompPath = Me._RealComposants("button_two_A").Path
                                Me._Btn_Sample_Deck_3_Mute(Deck).LinkedComposant.CompPath = Me._RealComposants("button_three_A").Path
                                Me._Btn_Sample_Deck_4_Mute(Deck).LinkedComposant.CompPath = Me._RealComposants("button_four_A").Path
                            Case Presets.TraktorBasePreset.Decks.B, Presets.TraktorBasePreset.Decks.D
                                Me._Btn_Sample_Deck_1_Mute(Deck).LinkedComposant.CompPath = Me._RealComposants("button_one_B").Path
                                Me._Btn_Sample_Deck_2_Mute(Deck).LinkedComposant.CompPath = Me._RealComposants("button_two_B").Path
                                Me._Btn_Sample_Deck_3_Mute(Deck).LinkedComposant.CompPath = Me._RealComposants("button_three_B").Path
                                Me._Btn_Sample_Deck_4_Mute(Deck).LinkedComposant.CompPath = Me._RealComposants("button_four_B").Path
                        End Select
                        ' Channels for the Mute buttons are set before they are added, as for the
                        ' pots.
                        Me.SetCompChannel(Me._Btn_Sample_Deck_1_Mute(Deck), Deck)
                        Me.SetCompChannel(Me._Btn_Sample_Deck_2_Mute(Deck), Deck)
                        Me.SetCompChannel(Me._Btn_Sample_Deck_3_Mute(Deck), Deck)
                        Me.SetCompChannel(Me._Btn_Sample_Deck_4_Mute(Deck), Deck)

                        .Add(Me._Btn_Sample_Deck_1_Mute(Deck))
                        .Add(Me._Btn_Sample_Deck_2_Mute(Deck))
                        .Add(Me._Btn_Sample_Deck_3_Mute(Deck))
                        .Add(Me._Btn_Sample_Deck_4_Mute(Deck))

                        'Enfin on créer 4 led de feedback indiquant les Sample chargé pour ce Deck
                        'On créer une autre série de Led 
                        Me._Led_Sample_Deck_1_Mute(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Led), "Led_Sample_Deck_1_Mute_" & Deck.ToString("g"), 106, 0, 0)
                        ' The Mute leds reuse 106 to 109 from their buttons, slot for slot.
                        Me._Led_Sample_Deck_2_Mute(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Led), "Led_Sample_Deck_2_Mute_" & Deck.ToString("g"), 107, 0, 0)
                        Me._Led_Sample_Deck_3_Mute(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Led), "Led_Sample_Deck_3_Mute_" & Deck.ToString("g"), 108, 0, 0)
                        Me._Led_Sample_Deck_4_Mute(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Led), "Led_Sample_Deck_4_Mute_" & Deck.ToString("g"), 109, 0, 0)
                        Me._Led_Sample_Deck_1_Mute(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                        Me._Led_Sample_Deck_2_Mute(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                        Me._Led_Sample_Deck_3_Mute(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                        Me._Led_Sample_Deck_4_Mute(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                        ' The Mute leds use the same led_one through led_four mapping by side as
                        ' the Play leds.
                        Select Case Deck
                            Case Presets.TraktorBasePreset.Decks.A, Presets.TraktorBasePreset.Decks.C
                                Me._Led_Sample_Deck_1_Mute(Deck).LinkedComposant.CompPath = Me._RealComposants("led_one_A").Path
                                Me._Led_Sample_Deck_2_Mute(Deck).LinkedComposant.CompPath = Me._RealComposants("led_two_A").Path
                                Me._Led_Sample_Deck_3_Mute(Deck).LinkedComposant.CompPath = Me._RealComposants("led_three_A").Path
                                Me._Led_Sample_Deck_4_Mute(Deck).LinkedComposant.CompPath = Me._RealComposants("led_four_A").Path
                            Case Presets.TraktorBasePreset.Decks.B, Presets.TraktorBasePreset.Decks.D
                                Me._Led_Sample_Deck_1_Mute(Deck).LinkedComposant.CompPath = Me._RealComposants("led_one_B").Path
                                Me._Led_Sample_Deck_2_Mute(Deck).LinkedComposant.CompPath = Me._RealComposants("led_two_B").Path
                                Me._Led_Sample_Deck_3_Mute(Deck).LinkedComposant.CompPath = Me._RealComposants("led_three_B").Path
                                Me._Led_Sample_Deck_4_Mute(Deck).LinkedComposant.CompPath = Me._RealComposants("led_four_B").Path
                        End Select
                        ' The Mute leds blink on the Triple timers: AB for decks A and B, CD for
                        ' decks C and D. For example, Decks.D uses led_one_B with
                        ' SynchroTripleBlinkCD.
                        Select Case Deck
                            Case Presets.TraktorBasePreset.Decks.A, Presets.TraktorBasePreset.Decks.B
                                Me._Led_Sample_Deck_1_Mute(Deck).TimerToBlinkOnOff.CompPath = Me._RealComposants("SynchroTripleBlinkAB").Path
                                Me._Led_Sample_Deck_2_Mute(Deck).TimerToBlinkOnOff.CompPath = Me._RealComposants("SynchroTripleBlinkAB").Path
                                Me._Led_Sample_Deck_3_Mute(Deck).TimerToBlinkOnOff.CompPath = Me._RealComposants("SynchroTripleBlinkAB").Path
                                Me._Led_Sample_Deck_4_Mute(Deck).TimerToBlinkOnOff.CompPath = Me._RealComposants("SynchroTripleBlinkAB").Path
                            Case Presets.TraktorBasePreset.Decks.C, Presets.TraktorBasePreset.Decks.D
                                Me._Led_Sample_Deck_1_Mute(Deck).TimerToBlinkOnOff.CompPath = Me._RealComposants("SynchroTripleBlinkCD").Path
                                Me._Led_Sample_Deck_2_Mute(Deck).TimerToBlinkOnOff.CompPath = Me._RealComposants("SynchroTripleBlinkCD").Path
                                Me._Led_Sample_Deck_3_Mute(Deck).TimerToBlinkOnOff.CompPath = Me._RealComposants("SynchroTripleBlinkCD").Path
                                Me._Led_Sample_Deck_4_Mute(Deck).TimerToBlinkOnOff.CompPath = Me._RealComposants("SynchroTripleBlinkCD").Path
                        End Select
                        ' The channels are set after the timers and before the leds join the
                        ' Volumes entry.
                        Me.SetCompChannel(Me._Led_Sample_Deck_1_Mute(Deck), Deck)
                        Me.SetCompChannel(Me._Led_Sample_Deck_2_Mute(Deck), Deck)
                        Me.SetCompChannel(Me._Led_Sample_Deck_3_Mute(Deck), Deck)
                        Me.SetCompChannel(Me._Led_Sample_Deck_4_Mute(Deck), Deck)

                        .Add(Me._Led_Sample_Deck_1_Mute(Deck))
                        .Add(Me._Led_Sample_Deck_2_Mute(Deck))
                        .Add(Me._Led_Sample_Deck_3_Mute(Deck))
                        .Add(Me._Led_Sample_Deck_4_Mute(Deck))
                    End With

                    'Pour le groupes Filters
                    With Me._Grp_Deck_Mode(Deck)("Filters")
                        '-------------------------------------------------------------------------------------------------------------------------------
                        'Ajout des potentiels 
                        Me._Pot_Sample_Deck_1_Filter(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Potentiometer), "Pot_Sample_Deck_1_Filter_" & Deck.ToString("g"), 20, 0, 0)
                        ' The Filter pots take 20 to 23 and link to the same pot_one through
                        ' pot_four as the Volume pots. Each real pot is therefore linked by two
                        ' components, one in Volumes and one in Filters.
                        Me._Pot_Sample_Deck_2_Filter(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Potentiometer), "Pot_Sample_Deck_2_Filter_" & Deck.ToString("g"), 21, 0, 0)
                        Me._Pot_Sample_Deck_3_Filter(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Potentiometer), "Pot_Sample_Deck_3_Filter_" & Deck.ToString("g"), 22, 0, 0)
                        Me._Pot_Sample_Deck_4_Filter(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Potentiometer), "Pot_Sample_Deck_4_Filter_" & Deck.ToString("g"), 23, 0, 0)
                        Me._Pot_Sample_Deck_1_Filter(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                        Me._Pot_Sample_Deck_2_Filter(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                        Me._Pot_Sample_Deck_3_Filter(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                        Me._Pot_Sample_Deck_4_Filter(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                        ' The side mapping for the Filter pots is identical to that of the Volume
                        ' pots.
                        Select Case Deck
                            Case Presets.TraktorBasePreset.Decks.A, Presets.TraktorBasePreset.Decks.C
                                Me._Pot_Sample_Deck_1_Filter(Deck).LinkedComposant.CompPath = Me._RealComposants("pot_one_A").Path
                                Me._Pot_Sample_Deck_2_Filter(Deck).LinkedComposant.CompPath = Me._RealComposants("pot_two_A").Path
                                Me._Pot_Sample_Deck_3_Filter(Deck).LinkedComposant.CompPath = Me._RealComposants("pot_three_A").Path
                                Me._Pot_Sample_Deck_4_Filter(Deck).LinkedComposant.CompPath = Me._RealComposants("pot_four_A").Path
                            Case Presets.TraktorBasePreset.Decks.B, Presets.TraktorBasePreset.Decks.D
                                Me._Pot_Sample_Deck_1_Filter(Deck).LinkedComposant.CompPath = Me._RealComposants("pot_one_B").Path
                                Me._Pot_Sample_Deck_2_Filter(Deck).LinkedComposant.CompPath = Me._RealComposants("pot_two_B").Path
                                Me._Pot_Sample_Deck_3_Filter(Deck).LinkedComposant.CompPath = Me._RealComposants("pot_three_B").Path
                                Me._Pot_Sample_Deck_4_Filter(Deck).LinkedComposant.CompPath = Me._RealComposants("pot_four_B").Path
                        End Select
                        ' Channels for the Filter pots are set before they are added to the
                        ' Filters entry.
                        Me.SetCompChannel(Me._Pot_Sample_Deck_1_Filter(Deck), Deck)
                        Me.SetCompChannel(Me._Pot_Sample_Deck_2_Filter(Deck), Deck)
                        Me.SetCompChannel(Me._Pot_Sample_Deck_3_Filter(Deck), Deck)
                        Me.SetCompChannel(Me._Pot_Sample_Deck_4_Filter(Deck), Deck)

                        .Add(Me._Pot_Sample_Deck_1_Filter(Deck))
                        .Add(Me._Pot_Sample_Deck_2_Filter(Deck))
                        .Add(Me._Pot_Sample_Deck_3_Filter(Deck))
                        .Add(Me._Pot_Sample_Deck_4_Filter(Deck))

                        'Ajout des bouttons
                        Me._Btn_Sample_Deck_1_Filter(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Button), "Btn_Sample_Deck_1_Filter_" & Deck.ToString("g"), 88, 0, 0)
                        ' The Filter buttons take 88 to 91, and their leds below share those
                        ' numbers.
                        Me._Btn_Sample_Deck_2_Filter(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Button), "Btn_Sample_Deck_2_Filter_" & Deck.ToString("g"), 89, 0, 0)
                        Me._Btn_Sample_Deck_3_Filter(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Button), "Btn_Sample_Deck_3_Filter_" & Deck.ToString("g"), 90, 0, 0)
                        Me._Btn_Sample_Deck_4_Filter(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Button), "Btn_Sample_Deck_4_Filter_" & Deck.ToString("g"), 91, 0, 0)
                        Me._Btn_Sample_Deck_1_Filter(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                        Me._Btn_Sample_Deck_2_Filter(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                        Me._Btn_Sample_Deck_3_Filter(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                        Me._Btn_Sample_Deck_4_Filter(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                        ' The Filter buttons link to button_one through button_four on the deck's
                        ' side.
                        Select Case Deck
                            Case Presets.TraktorBasePreset.Decks.A, Presets.TraktorBasePreset.Decks.C
                                Me._Btn_Sample_Deck_1_Filter(Deck).LinkedComposant.CompPath = Me._RealComposants("button_one_A").Path
                                Me._Btn_Sample_Deck_2_Filter(Deck).LinkedComposant.CompPath = Me._RealComposants("button_two_A").Path
                                Me._Btn_Sample_Deck_3_Filter(Deck).LinkedComposant.CompPath = Me._RealComposants("button_three_A").Path
                                Me._Btn_Sample_Deck_4_Filter(Deck).LinkedComposant.CompPath = Me._RealComposants("button_four_A").Path
                            Case Presets.TraktorBasePreset.Decks.B, Presets.TraktorBasePreset.Decks.D
                                Me._Btn_Sample_Deck_1_Filter(Deck).LinkedComposant.CompPath = Me._RealComposants("button_one_B").Path
                                Me._Btn_Sample_Deck_2_Filter(Deck).LinkedComposant.CompPath = Me._RealComposants("button_two_B").Path
                                Me._Btn_Sample_Deck_3_Filter(Deck).LinkedComposant.CompPath = Me._RealComposants("button_three_B").Path
                                Me._Btn_Sample_Deck_4_Filter(Deck).LinkedComposant.CompPath = Me._RealComposants("button_four_B").Path
                        End Select
                        ' The channels are set before the Filter buttons are added.
                        Me.SetCompChannel(Me._Btn_Sample_Deck_1_Filter(Deck), Deck)
                        Me.SetCompChannel(Me._Btn_Sample_Deck_2_Filter(Deck), Deck)
                        Me.SetCompChannel(Me._Btn_Sample_Deck_3_Filter(Deck), Deck)
                        Me.SetCompChannel(Me._Btn_Sample_Deck_4_Filter(Deck), Deck)

                        .Add(Me._Btn_Sample_Deck_1_Filter(Deck))
                        .Add(Me._Btn_Sample_Deck_2_Filter(Deck))
                        .Add(Me._Btn_Sample_Deck_3_Filter(Deck))
                        .Add(Me._Btn_Sample_Deck_4_Filter(Deck))

                        'On créer une autre série de Led 
                        Me._Led_Sample_Deck_1_Filter(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Led), "Led_Sample_Deck_1_Filter_" & Deck.ToString("g"), 88, 0, 0)
                        ' The Filter leds reuse 88 to 91 from their buttons.
                        Me._Led_Sample_Deck_2_Filter(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Led), "Led_Sample_Deck_2_Filter_" & Deck.ToString("g"), 89, 0, 0)
                        Me._Led_Sample_Deck_3_Filter(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Led), "Led_Sample_Deck_3_Filter_" & Deck.ToString("g"), 90, 0, 0)
                        Me._Led_Sample_Deck_4_Filter(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Led), "Led_Sample_Deck_4_Filter_" & Deck.ToString("g"), 91, 0, 0)
                        Me._Led_Sample_Deck_1_Filter(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                        Me._Led_Sample_Deck_2_Filter(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                        Me._Led_Sample_Deck_3_Filter(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                        Me._Led_Sample_Deck_4_Filter(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                        ' The Filter leds link to led_one through led_four by side.
                        Select Case Deck
                            Case Presets.TraktorBasePreset.Decks.A, Presets.TraktorBasePreset.Decks.C
                                Me._Led_Sample_Deck_1_Filter(Deck).LinkedComposant.CompPath = Me._RealComposants("led_one_A").Path
                                Me._Led_Sample_Deck_2_Filter(Deck).LinkedComposant.CompPath = Me._RealComposants("led_two_A").Path
                                Me._Led_Sample_Deck_3_Filter(Deck).LinkedComposant.CompPath = Me._RealComposants("led_three_A").Path
                                Me._Led_Sample_Deck_4_Filter(Deck).LinkedComposant.CompPath = Me._RealComposants("led_four_A").Path
                            Case Presets.TraktorBasePreset.Decks.B, Presets.TraktorBasePreset.Decks.D
                                Me._Led_Sample_Deck_1_Filter(Deck).LinkedComposant.CompPath = Me._RealComposants("led_one_B").Path
                                Me._Led_Sample_Deck_2_Filter(Deck).LinkedComposant.CompPath = Me._RealComposants("led_two_B").Path
                                Me._Led_Sample_Deck_3_Filter(Deck).LinkedComposant.CompPath = Me._RealComposants("led_three_B").Path
                                Me._Led_Sample_Deck_4_Filter(Deck).LinkedComposant.CompPath = Me._RealComposants("led_four_B").Path
                        End Select
                        ' The Filter leds use the Four blink timers, split A/B against C/D in the
                        ' same way as the Double and Triple ones.
                        Select Case Deck
                            Case Presets.TraktorBasePreset.Decks.A, Presets.TraktorBasePreset.Decks.B
                                Me._Led_Sample_Deck_1_Filter(Deck).TimerToBlinkOnOff.CompPath = Me._RealComposants("SynchroFourBlinkAB").Path
                                Me._Led_Sample_Deck_2_Filter(Deck).TimerToBlinkOnOff.CompPath = Me._RealComposants("SynchroFourBlinkAB").Path
                                Me._Led_Sample_Deck_3_Filter(Deck).TimerToBlinkOnOff.CompPath = Me._RealComposants("SynchroFourBlinkAB").Path
                                Me._Led_Sample_Deck_4_Filter(Deck).TimerToBlinkOnOff.CompPath = Me._RealComposants("SynchroFourBlinkAB").Path
                            Case Presets.TraktorBasePreset.Decks.C, Presets.TraktorBasePreset.Decks.D
                                Me._Led_Sample_Deck_1_Filter(Deck).TimerToBlinkOnOff.CompPath = Me._RealComposants("SynchroFourBlinkCD").Path
                                Me._Led_Sample_Deck_2_Filter(Deck).TimerToBlinkOnOff.CompPath = Me._RealComposants("SynchroFourBlinkCD").Path
                                Me._Led_Sample_Deck_3_Filter(Deck).TimerToBlinkOnOff.CompPath = Me._RealComposants("SynchroFourBlinkCD").Path
                                Me._Led_Sample_Deck_4_Filter(Deck).TimerToBlinkOnOff.CompPath = Me._RealComposants("SynchroFourBlinkCD").Path
                        End Select
                        ' The channels are set after the timers and before the Filter leds are
                        ' added.
                        Me.SetCompChannel(Me._Led_Sample_Deck_1_Filter(Deck), Deck)
                        Me.SetCompChannel(Me._Led_Sample_Deck_2_Filter(Deck), Deck)
                        Me.SetCompChannel(Me._Led_Sample_Deck_3_Filter(Deck), Deck)
                        Me.SetCompChannel(Me._Led_Sample_Deck_4_Filter(Deck), Deck)

                        .Add(Me._Led_Sample_Deck_1_Filter(Deck))
                        .Add(Me._Led_Sample_Deck_2_Filter(Deck))
                        .Add(Me._Led_Sample_Deck_3_Filter(Deck))
                        .Add(Me._Led_Sample_Deck_4_Filter(Deck))
                    End With

                    'Pour le PlayModes
                    With Me._Grp_Deck_Mode(Deck)("PlayModes")
                        'On place le Komplete Kontrol 
                        .Add(Me._Pot_Ph_Volume(Deck).Clone)
                        ' PlayModes gets its own clones of the four pots, separate from the clones
                        ' added to Play.
                        .Add(Me._Pot_Hi(Deck).Clone)
                        .Add(Me._Pot_Medium(Deck).Clone)
                        .Add(Me._Pot_Bass(Deck).Clone)

                        'Ajouter les bouttons pour les modes PlayModes 
                        Me._Btn_Sample_Deck_1_Play_Mode(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Button), "Btn_Sample_Deck_1_Play_Mode_" & Deck.ToString("g"), 96, 0, 0)
                        ' The Play_Mode buttons take 96 to 99, and their leds below reuse those
                        ' numbers.
                        Me._Btn_Sample_Deck_2_Play_Mode(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Button), "Btn_Sample_Deck_2_Play_Mode_" & Deck.ToString("g"), 97, 0, 0)
                        Me._Btn_Sample_Deck_3_Play_Mode(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Button), "Btn_Sample_Deck_3_Play_Mode_" & Deck.ToString("g"), 98, 0, 0)
                        Me._Btn_Sample_Deck_4_Play_Mode(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Button), "Btn_Sample_Deck_4_Play_Mode_" & Deck.ToString("g"), 99, 0, 0)
                        Me._Btn_Sample_Deck_1_Play_Mode(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                        Me._Btn_Sample_Deck_2_Play_Mode(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                        Me._Btn_Sample_Deck_3_Play_Mode(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                        Me._Btn_Sample_Deck_4_Play_Mode(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                        ' These four are the only buttons in this method that are given a
                        ' PressReleaseMode, here Bistable_ChangeOnPress.
                        Me._Btn_Sample_Deck_1_Play_Mode(Deck).PressReleaseMode = TelveFenNET_DLL.Actionners.Composants.Button.PressReleaseType.Bistable_ChangeOnPress
                        Me._Btn_Sample_Deck_2_Play_Mode(Deck).PressReleaseMode = TelveFenNET_DLL.Actionners.Composants.Button.PressReleaseType.Bistable_ChangeOnPress
                        Me._Btn_Sample_Deck_3_Play_Mode(Deck).PressReleaseMode = TelveFenNET_DLL.Actionners.Composants.Button.PressReleaseType.Bistable_ChangeOnPress
                        Me._Btn_Sample_Deck_4_Play_Mode(Deck).PressReleaseMode = TelveFenNET_DLL.Actionners.Composants.Button.PressReleaseType.Bistable_ChangeOnPress

                        ' The Play_Mode buttons link to button_one through button_four by side,
                        ' like the other slot buttons.
                        Select Case Deck
                            Case Presets.TraktorBasePreset.Decks.A, Presets.TraktorBasePreset.Decks.C
                                Me._Btn_Sample_Deck_1_Play_Mode(Deck).LinkedComposant.CompPath = Me._RealComposants("button_one_A").Path
                                Me._Btn_Sample_Deck_2_Play_Mode(Deck).LinkedComposant.CompPath = Me._RealComposants("button_two_A").Path
                                Me._Btn_Sample_Deck_3_Play_Mode(Deck).LinkedComposant.CompPath = Me._RealComposants("button_three_A").Path
                                Me._Btn_Sample_Deck_4_Play_Mode(Deck).LinkedComposant.CompPath = Me._RealComposants("button_four_A").Path
                            Case Presets.TraktorBasePreset.Decks.B, Presets.TraktorBasePreset.Decks.D
                                Me._Btn_Sample_Deck_1_Play_Mode(Deck).LinkedComposant.CompPath = Me._RealComposants("button_one_B").Path
                                Me._Btn_Sample_Deck_2_Play_Mode(Deck).LinkedComposant.CompPath = Me._RealComposants("button_two_B").Path
                                Me._Btn_Sample_Deck_3_Play_Mode(Deck).LinkedComposant.CompPath = Me._RealComposants("button_three_B").Path
                                Me._Btn_Sample_Deck_4_Play_Mode(Deck).LinkedComposant.CompPath = Me._RealComposants("button_four_B").Path
                        End Select
                        ' The channels are set before the Play_Mode buttons are added.
                        Me.SetCompChannel(Me._Btn_Sample_Deck_1_Play_Mode(Deck), Deck)
                        Me.SetCompChannel(Me._Btn_Sample_Deck_2_Play_Mode(Deck), Deck)
                        Me.SetCompChannel(Me._Btn_Sample_Deck_3_Play_Mode(Deck), Deck)
                        Me.SetCompChannel(Me._Btn_Sample_Deck_4_Play_Mode(Deck), Deck)

                        .Add(Me._Btn_Sample_Deck_1_Play_Mode(Deck))
                        .Add(Me._Btn_Sample_Deck_2_Play_Mode(Deck))
                        .Add(Me._Btn_Sample_Deck_3_Play_Mode(Deck))
                        .Add(Me._Btn_Sample_Deck_4_Play_Mode(Deck))

                        'Même Système de Led le mode n'est desactivé que par la selection d'un autre mode à la fois 
                        'avec les bouttons .. comme pour Play 
                        Me._Led_Sample_Deck_1_Play_Mode(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Led), "Led_Sample_Deck_1_Play_Mode_" & Deck.ToString("g"), 96, 0, 0)
                        ' The Play_Mode leds reuse 96 to 99 slot for slot.
                        Me._Led_Sample_Deck_2_Play_Mode(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Led), "Led_Sample_Deck_2_Play_Mode_" & Deck.ToString("g"), 97, 0, 0)
                        Me._Led_Sample_Deck_3_Play_Mode(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Led), "Led_Sample_Deck_3_Play_Mode_" & Deck.ToString("g"), 98, 0, 0)
                        Me._Led_Sample_Deck_4_Play_Mode(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Led), "Led_Sample_Deck_4_Play_Mode_" & Deck.ToString("g"), 99, 0, 0)
                        Me._Led_Sample_Deck_1_Play_Mode(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                        Me._Led_Sample_Deck_2_Play_Mode(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                        Me._Led_Sample_Deck_3_Play_Mode(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                        Me._Led_Sample_Deck_4_Play_Mode(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop

                        ' The Play_Mode leds link to led_one through led_four by side.
                        Select Case Deck
                            Case Presets.TraktorBasePreset.Decks.A, Presets.TraktorBasePreset.Decks.C
                                Me._Led_Sample_Deck_1_Play_Mode(Deck).LinkedComposant.CompPath = Me._RealComposants("led_one_A").Path
                                Me._Led_Sample_Deck_2_Play_Mode(Deck).LinkedComposant.CompPath = Me._RealComposants("led_two_A").Path
                                Me._Led_Sample_Deck_3_Play_Mode(Deck).LinkedComposant.CompPath = Me._RealComposants("led_three_A").Path
                                Me._Led_Sample_Deck_4_Play_Mode(Deck).LinkedComposant.CompPath = Me._RealComposants("led_four_A").Path
                            Case Presets.TraktorBasePreset.Decks.B, Presets.TraktorBasePreset.Decks.D
                                Me._Led_Sample_Deck_1_Play_Mode(Deck).LinkedComposant.CompPath = Me._RealComposants("led_one_B").Path
                                Me._Led_Sample_Deck_2_Play_Mode(Deck).LinkedComposant.CompPath = Me._RealComposants("led_two_B").Path
                                Me._Led_Sample_Deck_3_Play_Mode(Deck).LinkedComposant.CompPath = Me._RealComposants("led_three_B").Path
                                Me._Led_Sample_Deck_4_Play_Mode(Deck).LinkedComposant.CompPath = Me._RealComposants("led_four_B").Path
                        End Select
                        ' The Play_Mode leds pick their timer by pair: SynchroSlowBlink for decks
                        ' A and B, SynchroQuickBlink for decks C and D. There is no AB/CD pair of
                        ' timers here, unlike the Double, Triple and Four blinks.
                        Select Case Deck
                            Case Presets.TraktorBasePreset.Decks.A, Presets.TraktorBasePreset.Decks.B
                                Me._Led_Sample_Deck_1_Play_Mode(Deck).TimerToBlinkOnOff.CompPath = Me._RealComposants("SynchroSlowBlink").Path
                                Me._Led_Sample_Deck_2_Play_Mode(Deck).TimerToBlinkOnOff.CompPath = Me._RealComposants("SynchroSlowBlink").Path
                                Me._Led_Sample_Deck_3_Play_Mode(Deck).TimerToBlinkOnOff.CompPath = Me._RealComposants("SynchroSlowBlink").Path
                                Me._Led_Sample_Deck_4_Play_Mode(Deck).TimerToBlinkOnOff.CompPath = Me._RealComposants("SynchroSlowBlink").Path
                            Case Presets.TraktorBasePreset.Decks.C, Presets.TraktorBasePreset.Decks.D
                                Me._Led_Sample_Deck_1_Play_Mode(Deck).TimerToBlinkOnOff.CompPath = Me._RealComposants("SynchroQuickBlink").Path
                                Me._Led_Sample_Deck_2_Play_Mode(Deck).TimerToBlinkOnOff.CompPath = Me._RealComposants("SynchroQuickBlink").Path
                                Me._Led_Sample_Deck_3_Play_Mode(Deck).TimerToBlinkOnOff.CompPath = Me._RealComposants("SynchroQuickBlink").Path
                                Me._Led_Sample_Deck_4_Play_Mode(Deck).TimerToBlinkOnOff.CompPath = Me._RealComposants("SynchroQuickBlink").Path
                        End Select
                        ' The channels are set after the timers and before the leds join the
                        ' PlayModes entry.
                        Me.SetCompChannel(Me._Led_Sample_Deck_1_Play_Mode(Deck), Deck)
                        Me.SetCompChannel(Me._Led_Sample_Deck_2_Play_Mode(Deck), Deck)
                        Me.SetCompChannel(Me._Led_Sample_Deck_3_Play_Mode(Deck), Deck)
                        Me.SetCompChannel(Me._Led_Sample_Deck_4_Play_Mode(Deck), Deck)

                        .Add(Me._Led_Sample_Deck_1_Play_Mode(Deck))
                        .Add(Me._Led_Sample_Deck_2_Play_Mode(Deck))
                        .Add(Me._Led_Sample_Deck_3_Play_Mode(Deck))
                        .Add(Me._Led_Sample_Deck_4_Play_Mode(Deck))
                    End With

                End With

                'Idem en ce qui concerne le PlayModes ne rajouter les composants KDJ500 pour le Live_Input
                With GroupFlavor("Live_Input")
                    'On place le Komplete Kontrol 
                    .Add(Me._Pot_Ph_Volume(Deck).Clone)
                    ' The Live_Input entry of the Bank_Select clone gets a third set of pot
                    ' clones.
                    .Add(Me._Pot_Hi(Deck).Clone)
                    .Add(Me._Pot_Medium(Deck).Clone)
                    .Add(Me._Pot_Bass(Deck).Clone)
                    '*************************************************************************
                    'Bouttons de type Play pour contrôle du son 'Live Input'
                    '*************************************************************************
                    Me._Btn_Cue_Live_Input(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Button), "Btn_Cue_Live_Input_" & Deck.ToString("g"), 51, 0, 0)
                    ' The Live_Input Cue and Play buttons take 51 and 52, like the Live_Input leds
                    ' of the Led_CuePlay clone, and link to button_stop and button_play on the
                    ' deck's side.
                    Me._Btn_Play_Live_Input(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Button), "Btn_Play_Live_Input_" & Deck.ToString("g"), 52, 0, 0)
                    'Supprimer les notes du bouttons pour rendre inactif 
                    Me._Btn_Cue_Live_Input(Deck).NotesIn.Clear()
                    ' As with the Sample_Deck-mode buttons, NotesIn is emptied. Here, however, no
                    ' group action in this method refers to these two buttons.
                    Me._Btn_Play_Live_Input(Deck).NotesIn.Clear()
                    'On va devoir recharger le Live_Input manuellement par rapport au Sample qui lui est en CTLR et donc le resend LAstState
                    Me._Btn_Cue_Live_Input(Deck).ChangeValueOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.ChangeValueType.None
                    ' These two buttons and the Sample_Deck-mode buttons are the only components
                    ' given ChangeValueOnDisabled set to None.
                    Me._Btn_Play_Live_Input(Deck).ChangeValueOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.ChangeValueType.None

                    ' This uses the same side mapping as the Sample_Deck-mode buttons: A and C use
                    ' the _A stop/play buttons, and B and D use the _B ones.
                    Select Case Deck
                        Case Presets.TraktorBasePreset.Decks.A, Presets.TraktorBasePreset.Decks.C
                            Me._Btn_Cue_Live_Input(Deck).LinkedComposant.CompPath = Me._RealComposants("button_stop_A").Path
                            Me._Btn_Play_Live_Input(Deck).LinkedComposant.CompPath = Me._RealComposants("button_play_A").Path
                        Case Presets.TraktorBasePreset.Decks.B, Presets.TraktorBasePreset.Decks.D
                            Me._Btn_Cue_Live_Input(Deck).LinkedComposant.CompPath = Me._RealComposants("button_stop_B").Path
                            Me._Btn_Play_Live_Input(Deck).LinkedComposant.CompPath = Me._RealComposants("button_play_B").Path
                    End Select
                    ' The channels are set before the buttons are added to the Live_Input entry.
                    Me.SetCompChannel(Me._Btn_Cue_Live_Input(Deck), Deck)
                    Me.SetCompChannel(Me._Btn_Play_Live_Input(Deck), Deck)

                    .Add(Me._Btn_Cue_Live_Input(Deck))
                    .Add(Me._Btn_Play_Live_Input(Deck))

                    'Ajouter les 4 bouttons LEVEL_1, LEVEL_2, LEVEL_3 et LEVEL_4
                    'Puis les 4 Led associé 

                    '*************************************************************************
                    'Bouttons de type Level pour le contrôle du mode Live 
                    '*************************************************************************
                    Me._Btn_Live_Input_1_Level(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Button), "Btn_Live_Input_1_Level_" & Deck.ToString("g"), 53, 0, 0)
                    ' The level buttons take 53 to 56 for slots 1 to 4 and link to button_one
                    ' through button_four. Their leds below do not follow this numbering.
                    Me._Btn_Live_Input_2_Level(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Button), "Btn_Live_Input_2_Level_" & Deck.ToString("g"), 54, 0, 0)
                    Me._Btn_Live_Input_3_Level(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Button), "Btn_Live_Input_3_Level_" & Deck.ToString("g"), 55, 0, 0)
                    Me._Btn_Live_Input_4_Level(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Button), "Btn_Live_Input_4_Level_" & Deck.ToString("g"), 56, 0, 0)
                    Me._Btn_Live_Input_1_Level(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                    Me._Btn_Live_Input_2_Level(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                    Me._Btn_Live_Input_3_Level(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                    Me._Btn_Live_Input_4_Level(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                    ' The level buttons use the same side mapping as the other slot buttons.
                    Select Case Deck
                        Case Presets.TraktorBasePreset.Decks.A, Presets.TraktorBasePreset.Decks.C
                            Me._Btn_Live_Input_1_Level(Deck).LinkedComposant.CompPath = Me._RealComposants("button_one_A").Path
                            Me._Btn_Live_Input_2_Level(Deck).LinkedComposant.CompPath = Me._RealComposants("button_two_A").Path
                            Me._Btn_Live_Input_3_Level(Deck).LinkedComposant.CompPath = Me._RealComposants("button_three_A").Path
                            Me._Btn_Live_Input_4_Level(Deck).LinkedComposant.CompPath = Me._RealComposants("button_four_A").Path
                        Case Presets.TraktorBasePreset.Decks.B, Presets.TraktorBasePreset.Decks.D
                            Me._Btn_Live_Input_1_Level(Deck).LinkedComposant.CompPath = Me._RealComposants("button_one_B").Path
                            Me._Btn_Live_Input_2_Level(Deck).LinkedComposant.CompPath = Me._RealComposants("button_two_B").Path
                            Me._Btn_Live_Input_3_Level(Deck).LinkedComposant.CompPath = Me._RealComposants("button_three_B").Path
                            Me._Btn_Live_Input_4_Level(Deck).LinkedComposant.CompPath = Me._RealComposants("button_four_B").Path
                    End Select
                    ' The channels are set before the level buttons are added.
                    Me.SetCompChannel(Me._Btn_Live_Input_1_Level(Deck), Deck)
                    Me.SetCompChannel(Me._Btn_Live_Input_2_Level(Deck), Deck)
                    Me.SetCompChannel(Me._Btn_Live_Input_3_Level(Deck), Deck)
                    Me.SetCompChannel(Me._Btn_Live_Input_4_Level(Deck), Deck)

                    ' The four level buttons go into the Bank_Select Live_Input entry, next to the
                    ' Cue/Play buttons and the pot clones.
                    .Add(Me._Btn_Live_Input_1_Level(Deck))
                    .Add(Me._Btn_Live_Input_2_Level(Deck))
                    .Add(Me._Btn_Live_Input_3_Level(Deck))
                    .Add(Me._Btn_Live_Input_4_Level(Deck))
                    '*************************************************************************
                    'Led pour les bouttons de type Level (Pour indiquer la modification 
                    'de la valeur), contrairement aux autres Led qui symbolisent un état 
                    'ici ce sont des Led qui sont là pour une fonction inversée. 
                    '*************************************************************************
                    Me._Led_Live_Input_1_Level(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Led), "Led_Live_Input_1_Level_" & Deck.ToString("g"), 22, 0, 0)
                    ' All four level leds take the same number, 22. They are told apart only by
                    ' the thresholds set in their NotesIn below.
                    Me._Led_Live_Input_2_Level(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Led), "Led_Live_Input_2_Level_" & Deck.ToString("g"), 22, 0, 0)
                    Me._Led_Live_Input_3_Level(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Led), "Led_Live_Input_3_Level_" & Deck.ToString("g"), 22, 0, 0)
                    Me._Led_Live_Input_4_Level(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Led), "Led_Live_Input_4_Level_" & Deck.ToString("g"), 22, 0, 0)
                    Me._Led_Live_Input_1_Level(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                    Me._Led_Live_Input_2_Level(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                    Me._Led_Live_Input_3_Level(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop
                    Me._Led_Live_Input_4_Level(Deck).SendStateOnDisabled = TelveFenNET_DLL.Actionners.Composants.Composant.SendStateType.ChangeAndMinAndMaxAndStartAndStop

                    ' The level leds link to led_one through led_four by side, and none of them
                    ' gets a blink timer.
                    Select Case Deck
                        Case Presets.TraktorBasePreset.Decks.A, Presets.TraktorBasePreset.Decks.C
                            Me._Led_Live_Input_1_Level(Deck).LinkedComposant.CompPath = Me._RealComposants("led_one_A").Path
                            Me._Led_Live_Input_2_Level(Deck).LinkedComposant.CompPath = Me._RealComposants("led_two_A").Path
                            Me._Led_Live_Input_3_Level(Deck).LinkedComposant.CompPath = Me._RealComposants("led_three_A").Path
                            Me._Led_Live_Input_4_Level(Deck).LinkedComposant.CompPath = Me._RealComposants("led_four_A").Path

                        Case Presets.TraktorBasePreset.Decks.B, Presets.TraktorBasePreset.Decks.D
                            Me._Led_Live_Input_1_Level(Deck).LinkedComposant.CompPath = Me._RealComposants("led_one_B").Path
                            Me._Led_Live_Input_2_Level(Deck).LinkedComposant.CompPath = Me._RealComposants("led_two_B").Path
                            Me._Led_Live_Input_3_Level(Deck).LinkedComposant.CompPath = Me._RealComposants("led_three_B").Path
                            Me._Led_Live_Input_4_Level(Deck).LinkedComposant.CompPath = Me._RealComposants("led_four_B").Path

                    End Select

                    ' Each level led replaces its incoming events with a pair on number 9: Min
                    ' when the incoming velocity is below its threshold (ALessThanB), and Max when
                    ' it is equal to or above it (AGreaterOrEqualThanB). The thresholds rise by
                    ' slot: 10, 32, 64, 96.
                    With Me._Led_Live_Input_1_Level(Deck)
                        With .NotesIn
                            .Clear()
                            'Up/Down/Pressed/Released pour Btn_Live_Input_1_Level(Deck) Incrémente la valeur du Flavor 1 
                            .Add(New TelveFenNET_DLL.Actionners.NoteEvent(TelveFenNET_DLL.Actionners.Composants.Composant.EventType.Min, TelveFenNET_DLL.Actionners.NoteEvent.NoteFuncType.ControlChange, TelveFenNET_DLL.Actionners.Midi.Channel.Chan1, 9, TelveFenNET_DLL.Actionners.NoteEvent.CompareSourceType.MidiNoteVelocity, TelveFenNET_DLL.Actionners.NoteEvent.OperationType.ALessThanB, TelveFenNET_DLL.Actionners.NoteEvent.CompareSourceType.Value, 10))
                            .Add(New TelveFenNET_DLL.Actionners.NoteEvent(TelveFenNET_DLL.Actionners.Composants.Composant.EventType.Max, TelveFenNET_DLL.Actionners.NoteEvent.NoteFuncType.ControlChange, TelveFenNET_DLL.Actionners.Midi.Channel.Chan1, 9, TelveFenNET_DLL.Actionners.NoteEvent.CompareSourceType.MidiNoteVelocity, TelveFenNET_DLL.Actionners.NoteEvent.OperationType.AGreaterOrEqualThanB, TelveFenNET_DLL.Actionners.NoteEvent.CompareSourceType.Value, 10))
                        End With
                    End With
                    ' As a worked example, a velocity of 40 gives Max on leds 1 and 2 (40 >= 10,
                    ' 40 >= 32) and Min on leds 3 and 4 (40 < 64, 40 < 96). A velocity of 0 sends
                    ' all four to Min, and 100 sends all four to Max.
                    With Me._Led_Live_Input_2_Level(Deck)
                        With .NotesIn
                            .Clear()
                            .Add(New TelveFenNET_DLL.Actionners.NoteEvent(TelveFenNET_DLL.Actionners.Composants.Composant.EventType.Min, TelveFenNET_DLL.Actionners.NoteEvent.NoteFuncType.ControlChange, TelveFenNET_DLL.Actionners.Midi.Channel.Chan1, 9, TelveFenNET_DLL.Actionners.NoteEvent.CompareSourceType.MidiNoteVelocity, TelveFenNET_DLL.Actionners.NoteEvent.OperationType.ALessThanB, TelveFenNET_DLL.Actionners.NoteEvent.CompareSourceType.Value, 32))
                            .Add(New TelveFenNET_DLL.Actionners.NoteEvent(TelveFenNET_DLL.Actionners.Composants.Composant.EventType.Max, TelveFenNET_DLL.Actionners.NoteEvent.NoteFuncType.ControlChange, TelveFenNET_DLL.Actionners.Midi.Channel.Chan1, 9, TelveFenNET_DLL.Actionners.NoteEvent.CompareSourceType.MidiNoteVelocity, TelveFenNET_DLL.Actionners.NoteEvent.OperationType.AGreaterOrEqualThanB, TelveFenNET_DLL.Actionners.NoteEvent.CompareSourceType.Value, 32))
                        End With
                    End With
                    ' Because a led's Min and Max events use complementary comparisons with the
                    ' same threshold, exactly one of the two matches any given velocity.
                    With Me._Led_Live_Input_3_Level(Deck)
                        With .NotesIn
                            .Clear()
                            .Add(New TelveFenNET_DLL.Actionners.NoteEvent(TelveFenNET_DLL.Actionners.Composants.Composant.EventType.Min, TelveFenNET_DLL.Actionners.NoteEvent.NoteFuncType.ControlChange, TelveFenNET_DLL.Actionners.Midi.Channel.Chan1, 9, TelveFenNET_DLL.Actionners.NoteEvent.CompareSourceType.MidiNoteVelocity, TelveFenNET_DLL.Actionners.NoteEvent.OperationType.ALessThanB, TelveFenNET_DLL.Actionners.NoteEvent.CompareSourceType.Value, 64))
                            .Add(New TelveFenNET_DLL.Actionners.NoteEvent(TelveFenNET_DLL.Actionners.Composants.Composant.EventType.Max, TelveFenNET_DLL.Actionners.NoteEvent.NoteFuncType.ControlChange, TelveFenNET_DLL.Actionners.Midi.Channel.Chan1, 9, TelveFenNET_DLL.Actionners.NoteEvent.CompareSourceType.MidiNoteVelocity, TelveFenNET_DLL.Actionners.NoteEvent.OperationType.AGreaterOrEqualThanB, TelveFenNET_DLL.Actionners.NoteEvent.CompareSourceType.Value, 64))
                        End With
                    End With
                    ' The fourth led's threshold of 96 is the highest, so it reaches Max only for
                    ' the top range of velocities.
                    With Me._Led_Live_Input_4_Level(Deck)
                        With .NotesIn
                            .Clear()
                            .Add(New TelveFenNET_DLL.Actionners.NoteEvent(TelveFenNET_DLL.Actionners.Composants.Composant.EventType.Min, TelveFenNET_DLL.Actionners.NoteEvent.NoteFuncType.ControlChange, TelveFenNET_DLL.Actionners.Midi.Channel.Chan1, 9, TelveFenNET_DLL.Actionners.NoteEvent.CompareSourceType.MidiNoteVelocity, TelveFenNET_DLL.Actionners.NoteEvent.OperationType.ALessThanB, TelveFenNET_DLL.Actionners.NoteEvent.CompareSourceType.Value, 96))
                            .Add(New TelveFenNET_DLL.Actionners.NoteEvent(TelveFenNET_DLL.Actionners.Composants.Composant.EventType.Max, TelveFenNET_DLL.Actionners.NoteEvent.NoteFuncType.ControlChange, TelveFenNET_DLL.Actionners.Midi.Channel.Chan1, 9, TelveFenNET_DLL.Actionners.NoteEvent.CompareSourceType.MidiNoteVelocity, TelveFenNET_DLL.Actionners.NoteEvent.OperationType.AGreaterOrEqualThanB, TelveFenNET_DLL.Actionners.NoteEvent.CompareSourceType.Value, 96))
                        End With
                    End With


                    ' The channels are set after the thresholds are in place, and then the leds
                    ' join the Live_Input entry.
                    Me.SetCompChannel(Me._Led_Live_Input_1_Level(Deck), Deck)
                    Me.SetCompChannel(Me._Led_Live_Input_2_Level(Deck), Deck)
                    Me.SetCompChannel(Me._Led_Live_Input_3_Level(Deck), Deck)
                    Me.SetCompChannel(Me._Led_Live_Input_4_Level(Deck), Deck)

                    ' The four level leds are added after their buttons, completing the
                    ' Bank_Select Live_Input entry.
                    .Add(Me._Led_Live_Input_1_Level(Deck))
                    .Add(Me._Led_Live_Input_2_Level(Deck))
                    .Add(Me._Led_Live_Input_3_Level(Deck))
                    .Add(Me._Led_Live_Input_4_Level(Deck))
                End With

            End With

            '-------------------------------------------------------------------------------------------------------------------------------
            'Déplacement du bouton Btn_Pot_Select(Deck) dans le OnReleased du Shift
            '-------------------------------------------------------------------------------------------------------------------------------
            With Me._Btn_Shift(Deck)("OnReleased")
                'Delta Reset => Btn_Pot_Select(Deck) ne peut pas avoir de Plus/Minus 
                'Ajouter un premier NotesOut permetant de reset à la valeur 0
                With Me._Btn_Pot_Select(Deck)
                    ' Btn_Pot_Select's outgoing events are replaced by a Min event and a Max event
                    ' on number 48, both comparing the component value against 0 with AEqualB.
                    With .NotesOut
                        .Clear()

                        .Add(New TelveFenNET_DLL.Actionners.NoteEvent(TelveFenNET_DLL.Actionners.Composants.Composant.EventType.Min, TelveFenNET_DLL.Actionners.NoteEvent.NoteFuncType.ControlChange, TelveFenNET_DLL.Actionners.Midi.Channel.Chan1, 48, TelveFenNET_DLL.Actionners.NoteEvent.CompareSourceType.ComposantValue, TelveFenNET_DLL.Actionners.NoteEvent.OperationType.AEqualB, TelveFenNET_DLL.Actionners.NoteEvent.CompareSourceType.Value, 0))
                        .Add(New TelveFenNET_DLL.Actionners.NoteEvent(TelveFenNET_DLL.Actionners.Composants.Composant.EventType.Max, TelveFenNET_DLL.Actionners.NoteEvent.NoteFuncType.ControlChange, TelveFenNET_DLL.Actionners.Midi.Channel.Chan1, 48, TelveFenNET_DLL.Actionners.NoteEvent.CompareSourceType.ComposantValue, TelveFenNET_DLL.Actionners.NoteEvent.OperationType.AEqualB, TelveFenNET_DLL.Actionners.NoteEvent.CompareSourceType.Value, 0))
                    End With
                End With
                ' Btn_Pot_Select is not placed in a flavor clone. It is detached from its current
                ' parent and added directly to the Shift OnReleased collection, next to the
                ' OnReleased clone added earlier.
                Me.SetCompChannel(Me._Btn_Pot_Select(Deck), Deck)
                Comp = Me._Btn_Pot_Select(Deck)
                CType(Comp.Parent, TelveFenNET_DLL.Actionners.Composants.ComposantCollection).Remove(Comp)
                .Add(Comp)

            End With

            '-------------------------------------------------------------------------------------------------------------------------------
            '          Ajout du bouttons _Btn_Deck_Flavor(Deck) dans le OnPressed(Deck)
            'A cette endroit il ne faut rien faire juste ajouter le boutton suivant le fichier trouvé dans le répertoire 
            'Nommé Flavor2_Deck1.cms2
            'Set_Pot_BankSelect.cms2
            With Me._Btn_Shift(Deck)("OnPressed")
                ' Btn_Deck_Flavor is created with the number 22, the same number used by the four
                ' Live_Input level leds, and its outgoing events also use 22.
                Me._Btn_Deck_Flavor(Deck) = Me.CreateComposant(GetType(TelveFenNET_DLL.Actionners.Composants.Button), "Btn_Deck_Flavor_" & Deck.ToString("g"), 22, 0, 0)

                Me._Btn_Deck_Flavor(Deck).NotesOut.Clear()
                ' The Min and Max outgoing events both compare the component value against 0 with
                ' AEqualB. The list is cleared first, so no event set at creation remains.
                Me._Btn_Deck_Flavor(Deck).NotesOut.Add(New TelveFenNET_DLL.Actionners.NoteEvent(TelveFenNET_DLL.Actionners.Composants.Composant.EventType.Min, TelveFenNET_DLL.Actionners.NoteEvent.NoteFuncType.ControlChange, TelveFenNET_DLL.Actionners.Midi.Channel.Chan1, 22, TelveFenNET_DLL.Actionners.NoteEvent.CompareSourceType.ComposantValue, TelveFenNET_DLL.Actionners.NoteEvent.OperationType.AEqualB, TelveFenNET_DLL.Actionners.NoteEvent.CompareSourceType.Value, 0))
                Me._Btn_Deck_Flavor(Deck).NotesOut.Add(New TelveFenNET_DLL.Actionners.NoteEvent(TelveFenNET_DLL.Actionners.Composants.Composant.EventType.Max, TelveFenNET_DLL.Actionners.NoteEvent.NoteFuncType.ControlChange, TelveFenNET_DLL.Actionners.Midi.Channel.Chan1, 22, TelveFenNET_DLL.Actionners.NoteEvent.CompareSourceType.ComposantValue, TelveFenNET_DLL.Actionners.NoteEvent.OperationType.AEqualB, TelveFenNET_DLL.Actionners.NoteEvent.CompareSourceType.Value, 0))

                Select Case Deck
                    Case Presets.TraktorBasePreset.Decks.A, Presets.TraktorBasePreset.Decks.C
                        ' Decks A and C link the flavor button to button_pot_bank_A, and B and D
                        ' link it to button_pot_bank_B. With no Case Else, any other Deck leaves
                        ' the link unset.
                        Me._Btn_Deck_Flavor(Deck).LinkedComposant.CompPath = Me._RealComposants("button_pot_bank_A").Path
                    Case Presets.TraktorBasePreset.Decks.B, Presets.TraktorBasePreset.Decks.D
                        Me._Btn_Deck_Flavor(Deck).LinkedComposant.CompPath = Me._RealComposants("button_pot_bank_B").Path
                End Select
                Me.SetCompChannel(Me._Btn_Deck_Flavor(Deck), Deck)

                ' The flavor button is added directly to the Shift OnPressed collection, beside
                ' the OnPressed clone, rather than into one of that clone's flavor entries.
                .Add(Me._Btn_Deck_Flavor(Deck))

            End With

        End Sub
#End Region

    End Class
End Namespace
