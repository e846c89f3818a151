' Builds the virtual control layout of a four-deck preset on top of two sides of real controls:
' decks A and C link to the real components whose names end in _A, and decks B and D to those
' ending in _B. InitVirtualComposants empties the controller's virtual collection, adds a
' crossfader and two deck-pair groups, then calls InitVirtualDeckComp once per deck to fill that
' deck's named collection. Each component is made by CreateComposant, added to a collection,
' linked by path to a real component looked up by name in _RealComposants, and moved to its deck's
' MIDI channel by SetCompChannel. Components are nested in the OnPressed and OnReleased
' collections of the shift, lever, cue and bank buttons, so one real control is linked to two or
' three virtual components. The protected dictionaries hold one entry per deck for each component,
' so a derived preset can reach them.
#Region "Imports"

Imports TelveFenNET_DLL.Actionners
Imports TelveFenNET_DLL.Actionners.Midi
Imports TelveFenNET_DLL.Actionners.Composants
Imports TelveFenNET_DLL.Controllers.Presets

#End Region

Namespace Presets

    ''' <summary>
    ''' Preset base whose whole virtual layout is produced by InitVirtualComposants; the constructor
    ''' only stores the real component collection. Every per-deck field below is a Dictionary keyed
    ''' by Decks that InitVirtualDeckComp fills through its indexer, so a second build replaces the
    ''' entries instead of failing on a duplicate key.
    ''' </summary>
    <Serializable()> Friend Class TraktorBasePreset
        Inherits ControllerPreset

#Region "Enums"

        ''' <summary>
        ''' Deck identifiers. ToString("g") gives the letter used as a suffix in component names
        ''' (Led_Play_A), and the numeric value is what SetCompChannel maps to a channel.
        ''' </summary>
        Protected Enum Decks As Integer
            A = 0
            B = 1
            C = 2
            D = 3
        End Enum

        ''' <summary>
        ''' The two deck pairs. A deck's pair decides which real side it links to: AC components
        ''' link to real components named with _A, BD components to those named with _B. The pair
        ''' also keys _Grp_Deck.
        ''' </summary>
        Protected Enum DecksPair As Integer
            AC = 0
            BD = 1
        End Enum

#End Region

#Region "Variables Privées"
        ''' <summary>
        ''' Real components indexed by name. Every link reads a Path from it, using either a KDJ500
        ''' enum member name or one of the literal timer names SynchroBlinkAB, SynchroBlinkCD,
        ''' SynchroDoubleBlinkAB and SynchroDoubleBlinkCD, so each of those names has to be present
        ''' in it when InitVirtualComposants runs.
        ''' </summary>
        Protected _RealComposants As ComposantCollection

        ''' <summary>
        ''' The two deck-pair groups, added straight to the controller's virtual collection; each
        ''' holds two named collections (Deck_A and Deck_C, or Deck_B and Deck_D), and each of those
        ''' receives one deck's components.
        ''' </summary>
        Protected _Grp_Deck As New Dictionary(Of DecksPair, Group)
        ''' <summary>
        ''' Keyed by the deck the button is tied to, not by the deck it is built in: the entry for C
        ''' is created while building deck A, inside A's shift-pressed collection and on A's
        ''' channel, and likewise A from C, D from B and B from D.
        ''' </summary>
        Protected _Btn_Switch_Deck As New Dictionary(Of Decks, Button)
        ''' <summary>
        ''' Built in the shift-pressed collection on number 45 and linked to the same real pfl
        ''' button as _Btn_Monitor, which sits in the shift-released collection on number 44.
        ''' </summary>
        Protected _Btn_PageUpDown As New Dictionary(Of Decks, Button)
        ''' <summary>
        ''' Number 45 on the real pfl LED, the same real LED that _Led_Monitor drives on number 44
        ''' from the shift-released collection.
        ''' </summary>
        Protected _Led_PageUpDown As New Dictionary(Of Decks, Led)
        ''' <summary>
        ''' Built in the bank-released collection on number 1 and linked to real pot_one, the pot
        ''' also behind _Pot_Effect_1 (bank pressed) and _Pot_Shift_1 (shift pressed).
        ''' </summary>
        Protected _Pot_Ph_Volume As New Dictionary(Of Decks, Potentiometer)
        ''' <summary>
        ''' Single crossfader for all decks: not a Dictionary, outside both deck groups, and never
        ''' passed to SetCompChannel, so its events keep the channel its constructor gives them.
        ''' </summary>
        Protected _Pot_CrossFader As Potentiometer

        ''' <summary>
        ''' Play LED on number 16, the same number as _Btn_Play_Pause; decks A and C both drive real
        ''' led_play_A, decks B and D real led_play_B.
        ''' </summary>
        Protected _Led_Play As New Dictionary(Of Decks, Led)
        ''' <summary>
        ''' Cue LED on number 14, the same number as _Btn_Cue_Pause, linked to the real stop LED of
        ''' its side and switched on with SetOn(True) as soon as it is built.
        ''' </summary>
        Protected _Led_Cue As New Dictionary(Of Decks, Led)
        ''' <summary>
        ''' Pot select button on number 48 at the top of each deck collection, linked to the real
        ''' pot_bank button of its side.
        ''' </summary>
        Protected _Btn_Pot_Select As New Dictionary(Of Decks, Button)
        ''' <summary>
        ''' Equaliser pots in the bank-released collection on numbers 4 (bass), 3 (medium) and 2
        ''' (hi); bass links to real pot_four, medium to pot_three and hi to pot_two.
        ''' </summary>
        Protected _Pot_Bass As New Dictionary(Of Decks, Potentiometer)
        Protected _Pot_Medium As New Dictionary(Of Decks, Potentiometer)
        Protected _Pot_Hi As New Dictionary(Of Decks, Potentiometer)
        ''' <summary>
        ''' Number 48 in the bank-released collection, linked to the real pot_bank LED that the two
        ''' mode-blinking LEDs also drive from other collections.
        ''' </summary>
        Protected _Led_Beat As New Dictionary(Of Decks, Led)
        ''' <summary>
        ''' Effect pots in the bank-pressed collection on numbers 14 to 17, linked to real pot_one
        ''' to pot_four in order.
        ''' </summary>
        Protected _Pot_Effect_1 As New Dictionary(Of Decks, Potentiometer)
        Protected _Pot_Effect_2 As New Dictionary(Of Decks, Potentiometer)
        Protected _Pot_Effect_3 As New Dictionary(Of Decks, Potentiometer)
        Protected _Pot_Effect_4 As New Dictionary(Of Decks, Potentiometer)
        ''' <summary>
        ''' Number 112 in the bank-pressed collection on the real pot_bank LED; both of its blink
        ''' timers, OnOff and OnOn, point to the SynchroBlink timer of its deck half.
        ''' </summary>
        Protected _Led_Effect_Mode_Blinking As New Dictionary(Of Decks, Led)
        ''' <summary>
        ''' Shift button on number 13, directly in the deck collection; its OnReleased and OnPressed
        ''' collections hold most of the deck's other components.
        ''' </summary>
        Protected _Btn_Shift As New Dictionary(Of Decks, Button)
        Protected _Pot_Volume As New Dictionary(Of Decks, Potentiometer)
        ''' <summary>
        ''' Endless pitch pot in the shift-released collection, built without a key (number 0), with
        ''' its NotesOut replaced by note-ons 116 and 117 for its Down and Up events.
        ''' </summary>
        Protected _Pot_Pitch As New Dictionary(Of Decks, Potentiometer)
        ''' <summary>
        ''' Lever button on number 98 in the shift-released collection; its own OnReleased and
        ''' OnPressed collections hold _Enc_PitchBend and _Enc_Scratch.
        ''' </summary>
        Protected _Btn_Lever As New Dictionary(Of Decks, Button)
        ''' <summary>
        ''' Jog encoder with numbers 98, 97 and 96, in the lever's OnReleased collection.
        ''' </summary>
        Protected _Enc_PitchBend As New Dictionary(Of Decks, Encoder)
        ''' <summary>
        ''' Jog encoder with numbers 50, 40 and 40 and rebuilt NotesOut, in the lever's OnPressed
        ''' collection.
        ''' </summary>
        Protected _Enc_Scratch As New Dictionary(Of Decks, Encoder)
        ''' <summary>
        ''' Play button on number 16 inside the cue button's OnReleased collection.
        ''' </summary>
        Protected _Btn_Play_Pause As New Dictionary(Of Decks, Button)
        ''' <summary>
        ''' Cue button on number 14 in the shift-released collection, linked to the real stop
        ''' button; its OnReleased and OnPressed collections hold _Btn_Play_Pause and
        ''' _Btn_Continous_Play.
        ''' </summary>
        Protected _Btn_Cue_Pause As New Dictionary(Of Decks, Button)
        ''' <summary>
        ''' Number 18 in the cue button's OnPressed collection, linked to the same real play button
        ''' as _Btn_Play_Pause.
        ''' </summary>
        Protected _Btn_Continous_Play As New Dictionary(Of Decks, Button)
        ''' <summary>
        ''' Bank button built without a key (number 0) and set to Bistable_ChangeOnRelease; its
        ''' OnReleased collection holds the loop buttons, their LEDs and the EQ pots, its OnPressed
        ''' collection the effect components.
        ''' </summary>
        Protected _Btn_Bank_Select As New Dictionary(Of Decks, Button)
        ''' <summary>
        ''' Loop buttons on numbers 1 to 4 in the bank-released collection, linked to real buttons
        ''' one to four; those real buttons also feed the effect buttons and the loop length buttons
        ''' elsewhere.
        ''' </summary>
        Protected _Btn_Loop_Set_In As New Dictionary(Of Decks, Button)
        Protected _Btn_Loop_Active As New Dictionary(Of Decks, Button)
        Protected _Btn_Loop_Move_Forward As New Dictionary(Of Decks, Button)
        Protected _Btn_Loop_Move_Backward As New Dictionary(Of Decks, Button)
        ''' <summary>
        ''' LEDs on numbers 1 to 4, one per loop button above, linked to real LEDs one to four.
        ''' </summary>
        Protected _Led_Loop_Set_In As New Dictionary(Of Decks, Led)
        Protected _Led_Loop_Active As New Dictionary(Of Decks, Led)
        Protected _Led_Loop_Move_Forward As New Dictionary(Of Decks, Led)
        Protected _Led_Loop_Move_Backward As New Dictionary(Of Decks, Led)
        ''' <summary>
        ''' Effect buttons on numbers 5 to 8 in the bank-pressed collection, linked to real buttons
        ''' one to four.
        ''' </summary>
        Protected _Btn_Effect_1 As New Dictionary(Of Decks, Button)
        Protected _Btn_Effect_2 As New Dictionary(Of Decks, Button)
        Protected _Btn_Effect_3 As New Dictionary(Of Decks, Button)
        Protected _Btn_Effect_4 As New Dictionary(Of Decks, Button)
        ''' <summary>
        ''' Effect LEDs on numbers 5 to 8, each blinking through SynchroBlinkAB for decks A and B or
        ''' SynchroBlinkCD for decks C and D.
        ''' </summary>
        Protected _Led_Effect_1 As New Dictionary(Of Decks, Led)
        Protected _Led_Effect_2 As New Dictionary(Of Decks, Led)
        Protected _Led_Effect_3 As New Dictionary(Of Decks, Led)
        Protected _Led_Effect_4 As New Dictionary(Of Decks, Led)
        ''' <summary>
        ''' Track encoder with numbers 52, 103 and 102 in the shift-released collection; the same
        ''' real encoder feeds _Enc_Effect_Select in the shift-pressed collection.
        ''' </summary>
        Protected _Enc_Track_Select As New Dictionary(Of Decks, Encoder)
        ''' <summary>
        ''' Number 20 on the real select button, which _Btn_Load_Track also uses.
        ''' </summary>
        Protected _Btn_Sync As New Dictionary(Of Decks, Button)
        ''' <summary>
        ''' Number 44 in the shift-released collection, linked to the real pfl button.
        ''' </summary>
        Protected _Btn_Monitor As New Dictionary(Of Decks, Button)
        Protected _Led_Monitor As New Dictionary(Of Decks, Led)
        ''' <summary>
        ''' Jog encoder with numbers 51, 41 and 41 in the shift-pressed collection; the same real
        ''' jog is behind _Enc_PitchBend and _Enc_Scratch.
        ''' </summary>
        Protected _Enc_Transport As New Dictionary(Of Decks, Encoder)
        ''' <summary>
        ''' Number 19 in the shift-pressed collection, linked to the real lever button and, like
        ''' _Btn_Lever, sending no state on enable or disable.
        ''' </summary>
        Protected _Btn_Reverse As New Dictionary(Of Decks, Button)
        ''' <summary>
        ''' Numbers 17 and 15 in the shift-pressed collection, linked to the real play and stop
        ''' buttons.
        ''' </summary>
        Protected _Btn_Cue_Play As New Dictionary(Of Decks, Button)
        Protected _Btn_Cue_Set As New Dictionary(Of Decks, Button)
        ''' <summary>
        ''' Loop length buttons on numbers 9 to 12 in the shift-pressed collection, linked to real
        ''' buttons one to four.
        ''' </summary>
        Protected _Btn_Loop_length_1 As New Dictionary(Of Decks, Button)
        Protected _Btn_Loop_length_2 As New Dictionary(Of Decks, Button)
        Protected _Btn_Loop_length_3 As New Dictionary(Of Decks, Button)
        Protected _Btn_Loop_length_4 As New Dictionary(Of Decks, Button)
        ''' <summary>
        ''' Loop length LEDs created on numbers 9 to 12, whose NotesIn are replaced so that all four
        ''' listen on number 9 and differ only by the operand, 1 to 4.
        ''' </summary>
        Protected _Led_Loop_length_1 As New Dictionary(Of Decks, Led)
        Protected _Led_Loop_length_2 As New Dictionary(Of Decks, Led)
        Protected _Led_Loop_length_3 As New Dictionary(Of Decks, Led)
        Protected _Led_Loop_length_4 As New Dictionary(Of Decks, Led)
        ''' <summary>
        ''' Encoder with numbers 53, 105 and 104 in the shift-pressed collection.
        ''' </summary>
        Protected _Enc_Effect_Select As New Dictionary(Of Decks, Encoder)
        ''' <summary>
        ''' Number 21 in the shift-pressed collection.
        ''' </summary>
        Protected _Btn_Load_Track As New Dictionary(Of Decks, Button)
        ''' <summary>
        ''' Number 114 in the shift-pressed collection on the real pot_bank LED, blinking through
        ''' the SynchroDoubleBlink timer of its deck half.
        ''' </summary>
        Protected _Led_Shift_Mode_Blinking As New Dictionary(Of Decks, Led)
        ''' <summary>
        ''' Pots on numbers 64 to 67 in the shift-pressed collection, linked to real pot_one to
        ''' pot_four.
        ''' </summary>
        Protected _Pot_Shift_1 As New Dictionary(Of Decks, Potentiometer)
        Protected _Pot_Shift_2 As New Dictionary(Of Decks, Potentiometer)
        Protected _Pot_Shift_3 As New Dictionary(Of Decks, Potentiometer)
        Protected _Pot_Shift_4 As New Dictionary(Of Decks, Potentiometer)

#End Region

#Region "Constructeur"

        ''' <summary>
        ''' Only records the name and the real collection; no virtual component exists until
        ''' InitVirtualComposants runs. The Boolean passed to the base constructor is fixed to True
        ''' for every preset built from this class.
        ''' </summary>
        Public Sub New(ByVal name As String, realComposants As ComposantCollection)
            MyBase.New(name, True)
            _RealComposants = realComposants
        End Sub

#End Region

#Region "Figer le préset en cours d'utilisation"

        ''' <summary>
        ''' Rebuilds the controller's whole virtual tree. It runs the base setup, empties
        ''' Controller.VirtualComposants, adds the crossfader and the AC and BD groups, builds each
        ''' deck into its named collection, and finally ties each deck name to a switch button. When
        ''' Controller is Nothing, only the base setup runs.
        ''' </summary>
        Public Overrides Sub InitVirtualComposants()
            ' SyncRoot is held for the whole rebuild, so other code locking on it does not see a
            ' half-built tree; the early Exit Sub below still releases it, because leaving a
            ' SyncLock block by any path ends the lock.
            SyncLock SyncRoot
                ' The base call runs before the Controller check, so it happens even when there is
                ' no controller.
                MyBase.InitVirtualComposants()

                ' Without a controller there is no VirtualComposants to fill, so every dictionary
                ' keeps whatever it held before.
                If Controller Is Nothing Then Exit Sub

                ' The With block covers only the top-level additions; the deck collections are
                ' filled through _Grp_Deck once it ends.
                With Controller.VirtualComposants

                    ' Emptying first makes the method repeatable: a second call starts from an
                    ' empty collection, and the dictionary entries are reassigned through their
                    ' indexers rather than added.
                    .Clear()

                    ' The crossfader uses number 13, the same number the shift buttons are built
                    ' with, but it is a Potentiometer and is never moved off its constructor's
                    ' channel.
                    _Pot_CrossFader = CreateComposant(GetType(Potentiometer), "Pot_CrossFader", 13)
                    .Add(_Pot_CrossFader)
                    ' ToString("g") yields the enum member name, here pot_crossfader, which is the
                    ' key looked up in _RealComposants; the Path found there becomes the link.
                    _Pot_CrossFader.LinkedComposant.CompPath = _RealComposants(KDJ500.KDJPotType.pot_crossfader.ToString("g")).Path

                    '
                    _Grp_Deck(DecksPair.AC) = CreateComposant(GetType(Group), "Grp_Deck_" & DecksPair.AC.ToString("g"))
                    ' CreateComposant returns a Composant; storing it in the Dictionary of Group
                    ' works because the GetType(Group) branch of CreateComposant returns a New
                    ' Group. Its name is Grp_Deck_AC, from DecksPair.AC.ToString("g").
                    .Add(_Grp_Deck(DecksPair.AC))
                    _Grp_Deck(DecksPair.BD) = CreateComposant(GetType(Group), "Grp_Deck_" & DecksPair.BD.ToString("g"))
                    .Add(_Grp_Deck(DecksPair.BD))

                End With

                ' Each group gets two empty named collections; the names Deck_A to Deck_D must
                ' match the strings used to fetch them just below and the names passed to
                ' LinkedComposants.Add at the end.
                _Grp_Deck(DecksPair.AC).Add(New ComposantCollection("Deck_A"))
                _Grp_Deck(DecksPair.AC).Add(New ComposantCollection("Deck_C"))
                _Grp_Deck(DecksPair.BD).Add(New ComposantCollection("Deck_B"))
                _Grp_Deck(DecksPair.BD).Add(New ComposantCollection("Deck_D"))

                '
                InitVirtualDeckComp(Decks.A, _Grp_Deck(DecksPair.AC)("Deck_A"))
                ' Decks are built in the order A, C, B, D. The deck passed in decides the channel
                ' and the name suffixes, and the collection passed in decides where the components
                ' live.
                InitVirtualDeckComp(Decks.C, _Grp_Deck(DecksPair.AC)("Deck_C"))

                InitVirtualDeckComp(Decks.B, _Grp_Deck(DecksPair.BD)("Deck_B"))
                InitVirtualDeckComp(Decks.D, _Grp_Deck(DecksPair.BD)("Deck_D"))

                ' These links must come after all four builds, because _Btn_Switch_Deck(Decks.A)
                ' is only created while deck C is built, and likewise C from A, B from D and D
                ' from B. On a first run, placed any earlier, the Dictionary indexer would throw
                ' KeyNotFoundException. Each deck name in a group is tied with SelectType.OnMax to
                ' the switch button keyed by that deck.
                _Grp_Deck(DecksPair.AC).LinkedComposants.Add("Deck_A", NameAndComposant.SelectType.OnMax, _Btn_Switch_Deck(Decks.A))
                _Grp_Deck(DecksPair.AC).LinkedComposants.Add("Deck_C", NameAndComposant.SelectType.OnMax, _Btn_Switch_Deck(Decks.C))
                _Grp_Deck(DecksPair.BD).LinkedComposants.Add("Deck_B", NameAndComposant.SelectType.OnMax, _Btn_Switch_Deck(Decks.B))
                _Grp_Deck(DecksPair.BD).LinkedComposants.Add("Deck_D", NameAndComposant.SelectType.OnMax, _Btn_Switch_Deck(Decks.D))

            End SyncLock
        End Sub

        ''' <summary>
        ''' Builds every component of one deck into Comps. Real links come from the deck's pair (the
        ''' _A side for A and C, the _B side for B and D), channels from the deck itself, and blink
        ''' timers from the deck's half (AB or CD). Components are nested in the OnReleased and
        ''' OnPressed collections of the shift, lever, cue and bank buttons, so one real control is
        ''' linked to two or three virtual components. Each component is also stored in its
        ''' Dictionary under Deck, replacing any entry from an earlier run.
        ''' </summary>
        Protected Sub InitVirtualDeckComp(ByVal Deck As Decks, ByVal Comps As ComposantCollection)
            Dim compPair As DecksPair
            ' Each Decks member has a Case: A and C give AC, B and D give BD. A value outside 0 to
            ' 3 matches none and leaves compPair at its default, AC (0). Example: deck C gives AC,
            ' so its play LED links to led_play_A.
            Select Case Deck
                Case Decks.A, Decks.C
                    compPair = DecksPair.AC
                Case Decks.B, Decks.D
                    compPair = DecksPair.BD
            End Select

            ' Target deck for the switch button built near the end, in the shift-pressed
            ' collection.
            Dim tmpDecks As Decks

            '
            'Création des composants propre à chaque deck
            '
            With Comps
                'play
                _Led_Play(Deck) = CreateComposant(GetType(Led), "Led_Play_" & Deck.ToString("g"), 16)
                ' Every component below follows the same steps: create it with a name ending in
                ' the deck letter (here Led_Play_A for deck A) and its number, add it to the
                ' current collection, point LinkedComposant.CompPath at the real component on the
                ' pair's side, then call SetCompChannel. Any change to NotesIn or NotesOut has to
                ' sit between creation and that last call.
                .Add(_Led_Play(Deck))
                ' The pair, not the deck, picks the real side, so decks A and C both point at the
                ' same real LED.
                Select Case compPair
                    Case DecksPair.AC
                        _Led_Play(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJLedType.led_play_A.ToString("g")).Path
                    Case DecksPair.BD
                        _Led_Play(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJLedType.led_play_B.ToString("g")).Path
                End Select
                ' Moves the LED's events from the channel they were built on to the deck's
                ' channel, e.g. the Channel with value 3 for deck D.
                SetCompChannel(_Led_Play(Deck), Deck)

                'cue
                _Led_Cue(Deck) = CreateComposant(GetType(Led), "Led_Cue_" & Deck.ToString("g"), 14)
                ' Cue LED on number 14, linked to the real stop LED of its side.
                .Add(_Led_Cue(Deck))
                Select Case compPair
                    Case DecksPair.AC
                        _Led_Cue(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJLedType.led_stop_A.ToString("g")).Path
                    Case DecksPair.BD
                        _Led_Cue(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJLedType.led_stop_B.ToString("g")).Path
                End Select
                ' The cue LED is set on at build time, before its channel is moved; no other LED
                ' built here is switched on.
                _Led_Cue(Deck).SetOn(True)
                SetCompChannel(_Led_Cue(Deck), Deck)

                'pot volume
                _Pot_Volume(Deck) = CreateComposant(GetType(Potentiometer), "Pot_Volume_" & Deck.ToString("g"), 11)
                ' Volume pot on number 11, directly in the deck collection and outside every
                ' shift, lever, cue or bank collection.
                .Add(_Pot_Volume(Deck))
                Select Case compPair
                    Case DecksPair.AC
                        _Pot_Volume(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJPotType.pot_volume_A.ToString("g")).Path
                    Case DecksPair.BD
                        _Pot_Volume(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJPotType.pot_volume_B.ToString("g")).Path
                End Select
                SetCompChannel(_Pot_Volume(Deck), Deck)

                'button pot select
                _Btn_Pot_Select(Deck) = CreateComposant(GetType(Button), "Btn_Pot_Select_" & Deck.ToString("g"), 48)
                ' Number 48, the same number _Led_Beat is built with in the bank-released
                ' collection.
                .Add(_Btn_Pot_Select(Deck))
                Select Case compPair
                    Case DecksPair.AC
                        _Btn_Pot_Select(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJBtnType.button_pot_bank_A.ToString("g")).Path
                    Case DecksPair.BD
                        _Btn_Pot_Select(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJBtnType.button_pot_bank_B.ToString("g")).Path
                End Select
                SetCompChannel(_Btn_Pot_Select(Deck), Deck)

                'button shift
                _Btn_Shift(Deck) = CreateComposant(GetType(Button), "Btn_Shift_" & Deck.ToString("g"), 13)
                ' Shift button on number 13. It is added to the deck collection before its
                ' OnReleased and OnPressed collections are filled below.
                .Add(_Btn_Shift(Deck))
                Select Case compPair
                    Case DecksPair.AC
                        _Btn_Shift(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJBtnType.button_shift_A.ToString("g")).Path
                    Case DecksPair.BD
                        _Btn_Shift(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJBtnType.button_shift_B.ToString("g")).Path
                End Select
                ' SendStateType values are combined with a bitwise Or, so both Min and Max are set
                ' for sending on enable; the lever and reverse buttons set None instead.
                _Btn_Shift(Deck).SendStateOnEnabled = Composant.SendStateType.Min Or Composant.SendStateType.Max

                ' Decks A and B leave shift released, while C and D call SetPress(True), so those
                ' two decks start with shift pressed at build time; the empty Case for A and B
                ' keeps that choice explicit.
                Select Case Deck
                    Case Decks.A, Decks.B
                    Case Decks.C, Decks.D
                        _Btn_Shift(Deck).SetPress(True)
                End Select

                With _Btn_Shift(Deck)
                    With .NotesOut
                        .Clear()

                        ' The shift button's out events are replaced by these two on number 13.
                        ' The note-on carries the test "different from 0" and the note-off "lower
                        ' or equal to 0", so for any value from 0 to 127 exactly one test holds.
                        ' Both are built on Channel.Chan1 and moved to the deck channel by
                        ' SetCompChannel below.
                        .Add(New NoteEvent(
                                            Composant.EventType.Max,
                                            NoteEvent.NoteFuncType.NoteOn,
                                            Channel.Chan1,
                                            CByte(13),
                                            NoteEvent.CompareSourceType.ComposantValue,
                                            NoteEvent.OperationType.AIsDifferentFromB,
                                            NoteEvent.CompareSourceType.MidiNoteVelocity,
                                            0
                                            ))

                        .Add(New NoteEvent(
                                            Composant.EventType.Min,
                                            NoteEvent.NoteFuncType.NoteOn,
                                            Channel.Chan1,
                                            CByte(13),
                                            NoteEvent.CompareSourceType.ComposantValue,
                                            NoteEvent.OperationType.ALessOrEqualThanB,
                                            NoteEvent.CompareSourceType.MidiNoteVelocity,
                                            0
                                            ))
                    End With
                End With
                ' Called after the NotesOut rebuild above, so both new events move from Chan1 to
                ' the deck channel; called before it, they would stay on Chan1.
                SetCompChannel(_Btn_Shift(Deck), Deck)

                'Groupe lorsque la touche shift est relachée
                With _Btn_Shift(Deck)("OnReleased")

                    'pot pitch/touch
                    _Pot_Pitch(Deck) = CreateComposant(GetType(Potentiometer), "Pot_Pitch_" & Deck.ToString("g"))
                    ' Pitch pot built without a key, so the Optional Byte default Nothing gives
                    ' number 0. It sits in the shift-released collection and links to the real
                    ' pitch pot of the pair's side.
                    .Add(_Pot_Pitch(Deck))
                    Select Case compPair
                        Case DecksPair.AC
                            _Pot_Pitch(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJPotType.pot_pitch_A.ToString("g")).Path
                        Case DecksPair.BD
                            _Pot_Pitch(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJPotType.pot_pitch_B.ToString("g")).Path
                    End Select
                    ' Soft takeover is turned off and the pot is flagged endless; no other
                    ' component built here sets SoftTakeover or IsEndless.
                    _Pot_Pitch(Deck).SoftTakeover = False
                    'déclaration du potentiomètre comme potentiomètre 'endless' (non fini)
                    _Pot_Pitch(Deck).IsEndless = True

                    ' The default out events are replaced by two note-ons: a Down event sends
                    ' number 116 and an Up event number 117, so the direction is carried by the
                    ' note number. Both are built on Chan1 and moved by SetCompChannel further
                    ' down.
                    With _Pot_Pitch(Deck)
                        With .NotesOut
                            .Clear()

                            .Add(New NoteEvent(
                                                Composant.EventType.Down,
                                                NoteEvent.NoteFuncType.NoteOn,
                                                Channel.Chan1,
                                                CByte(116),
                                                NoteEvent.CompareSourceType.Value,
                                                NoteEvent.OperationType.AEqualB,
                                                NoteEvent.CompareSourceType.MidiNoteVelocity,
                                                0
                                                ))

                            .Add(New NoteEvent(
                                                Composant.EventType.Up,
                                                NoteEvent.NoteFuncType.NoteOn,
                                                Channel.Chan1,
                                                CByte(117),
                                                NoteEvent.CompareSourceType.Value,
                                                NoteEvent.OperationType.AEqualB,
                                                NoteEvent.CompareSourceType.MidiNoteVelocity,
                                                0
                                                ))
                        End With

                        ' NotesIn is emptied and left empty, so SetCompChannel finds no incoming
                        ' event to move for this pot.
                        With .NotesIn
                            .Clear()
                        End With
                    End With

                    SetCompChannel(_Pot_Pitch(Deck), Deck)

                    'button lever
                    _Btn_Lever(Deck) = CreateComposant(GetType(Button), "Btn_Lever_" & Deck.ToString("g"), 98)
                    ' Lever button on number 98, which is also the first number of _Enc_PitchBend
                    ' in its own OnReleased collection.
                    .Add(_Btn_Lever(Deck))
                    Select Case compPair
                        Case DecksPair.AC
                            _Btn_Lever(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJBtnType.button_lever_A.ToString("g")).Path
                        Case DecksPair.BD
                            _Btn_Lever(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJBtnType.button_lever_B.ToString("g")).Path
                    End Select
                    'le bouton d'état n'envoie pas son état à l'activation
                    'ni à la désactivation.
                    _Btn_Lever(Deck).SendStateOnEnabled = Composant.SendStateType.None
                    _Btn_Lever(Deck).SendStateOnDisabled = Composant.SendStateType.None
                    ' Placed before the lever's two collections are filled; it only moves the
                    ' lever's own events, not those of the encoders nested inside it.
                    SetCompChannel(_Btn_Lever(Deck), Deck)

                    'Groupe lorsque la touche lever est relachée
                    With _Btn_Lever(Deck)("OnReleased")
                        'enc pitch/bend
                        _Enc_PitchBend(Deck) = CreateComposant(GetType(Encoder), "Enc_PitchBend_" & Deck.ToString("g"), 98, 97, 96)
                        ' Pitch bend encoder with numbers 98, 97 and 96 in the lever's OnReleased
                        ' collection, linked to the real jog of the pair's side.
                        .Add(_Enc_PitchBend(Deck))
                        Select Case compPair
                            Case DecksPair.AC
                                _Enc_PitchBend(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJEncType.encoder_jog_A.ToString("g")).Path
                            Case DecksPair.BD
                                _Enc_PitchBend(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJEncType.encoder_jog_B.ToString("g")).Path
                        End Select
                        _Enc_PitchBend(Deck).SendStateOnReverse = Composant.SendStateOnReverseType.None
                        SetCompChannel(_Enc_PitchBend(Deck), Deck)
                    End With

                    'Groupe lorsque la touche lever est enfoncée
                    With _Btn_Lever(Deck)("OnPressed")
                        'enc scratch
                        _Enc_Scratch(Deck) = CreateComposant(GetType(Encoder), "Enc_Scratch_" & Deck.ToString("g"), 50, 40, 40)
                        ' Scratch encoder with numbers 50, 40 and 40 in the lever's OnPressed
                        ' collection, linked to the same real jog as _Enc_PitchBend.
                        .Add(_Enc_Scratch(Deck))
                        Select Case compPair
                            Case DecksPair.AC
                                _Enc_Scratch(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJEncType.encoder_jog_A.ToString("g")).Path
                            Case DecksPair.BD
                                _Enc_Scratch(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJEncType.encoder_jog_B.ToString("g")).Path
                        End Select

                        ' Four out events replace the defaults: a Change event produces both a
                        ' note-on and a control change on number 50, while Up and Down share
                        ' control change 40 and differ only by their last operand, 1 for Up and 0
                        ' for Down, matching the 40 given twice as Key2 and Key3 to
                        ' CreateComposant.
                        With _Enc_Scratch(Deck).NotesOut
                            .Clear()

                            .Add(New NoteEvent(
                                                Composant.EventType.Change,
                                                NoteEvent.NoteFuncType.NoteOn,
                                                Channel.Chan1,
                                                CByte(50),
                                                NoteEvent.CompareSourceType.Value,
                                                NoteEvent.OperationType.AEqualB,
                                                NoteEvent.CompareSourceType.MidiNoteVelocity,
                                                0
                                                ))

                            .Add(New NoteEvent(
                                                Composant.EventType.Change,
                                                NoteEvent.NoteFuncType.ControlChange,
                                                Channel.Chan1,
                                                CByte(50),
                                                NoteEvent.CompareSourceType.Value,
                                                NoteEvent.OperationType.AEqualB,
                                                NoteEvent.CompareSourceType.MidiNoteVelocity,
                                                0
                                                ))

                            ' Up and Down both use number 40, so the operand is the only field
                            ' that tells these two events apart.
                            .Add(New NoteEvent(
                                                Composant.EventType.Up,
                                                NoteEvent.NoteFuncType.ControlChange,
                                                Channel.Chan1,
                                                CByte(40),
                                                NoteEvent.CompareSourceType.Value,
                                                NoteEvent.OperationType.AEqualB,
                                                NoteEvent.CompareSourceType.MidiNoteVelocity,
                                                1
                                                ))

                            .Add(New NoteEvent(
                                                Composant.EventType.Down,
                                                NoteEvent.NoteFuncType.ControlChange,
                                                Channel.Chan1,
                                                CByte(40),
                                                NoteEvent.CompareSourceType.Value,
                                                NoteEvent.OperationType.AEqualB,
                                                NoteEvent.CompareSourceType.MidiNoteVelocity,
                                                0
                                                ))
                        End With

                        ' Of the three jog encoders, only this one sets
                        ' ChangeStartStopValueOnDisabled and SendStateOnDisabled; _Enc_PitchBend
                        ' sets only SendStateOnReverse, and _Enc_Transport sets none of the three.
                        _Enc_Scratch(Deck).SendStateOnReverse = Composant.SendStateOnReverseType.None
                        _Enc_Scratch(Deck).ChangeStartStopValueOnDisabled = Composant.ChangeStartStopValueType.None
                        _Enc_Scratch(Deck).SendStateOnDisabled = Composant.SendStateType.Change
                        ' Called after the NotesOut rebuild, so all four events reach the deck
                        ' channel.
                        SetCompChannel(_Enc_Scratch(Deck), Deck)
                    End With

                    'cue_pause
                    _Btn_Cue_Pause(Deck) = CreateComposant(GetType(Button), "Btn_Cue_Pause_" & Deck.ToString("g"), 14)
                    ' Cue button on number 14, linked to the real stop button; 14 is also the cue
                    ' LED's number.
                    .Add(_Btn_Cue_Pause(Deck))
                    Select Case compPair
                        Case DecksPair.AC
                            _Btn_Cue_Pause(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJBtnType.button_stop_A.ToString("g")).Path
                        Case DecksPair.BD
                            _Btn_Cue_Pause(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJBtnType.button_stop_B.ToString("g")).Path
                    End Select
                    ' Moves only the cue button's own events; the play buttons nested in its
                    ' collections are moved by their own calls.
                    SetCompChannel(_Btn_Cue_Pause(Deck), Deck)

                    'Groupe lorsque la touche cue est relachée
                    With _Btn_Cue_Pause(Deck)("OnReleased")
                        'play_pause
                        _Btn_Play_Pause(Deck) = CreateComposant(GetType(Button), "Btn_Play_Pause_" & Deck.ToString("g"), 16)
                        ' Play button on number 16 in the cue button's OnReleased collection,
                        ' linked to the real play button of the pair's side.
                        .Add(_Btn_Play_Pause(Deck))
                        Select Case compPair
                            Case DecksPair.AC
                                _Btn_Play_Pause(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJBtnType.button_play_A.ToString("g")).Path
                            Case DecksPair.BD
                                _Btn_Play_Pause(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJBtnType.button_play_B.ToString("g")).Path
                        End Select
                        SetCompChannel(_Btn_Play_Pause(Deck), Deck)
                    End With

                    'Groupe lorsque la touche cue est enfoncée
                    With _Btn_Cue_Pause(Deck)("OnPressed")
                        'continous_play
                        _Btn_Continous_Play(Deck) = CreateComposant(GetType(Button), "Btn_Continous_Play_" & Deck.ToString("g"), 18)
                        ' Number 18 in the cue button's OnPressed collection, linked to the same
                        ' real play button as _Btn_Play_Pause just above.
                        .Add(_Btn_Continous_Play(Deck))
                        Select Case compPair
                            Case DecksPair.AC
                                _Btn_Continous_Play(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJBtnType.button_play_A.ToString("g")).Path
                            Case DecksPair.BD
                                _Btn_Continous_Play(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJBtnType.button_play_B.ToString("g")).Path
                        End Select
                        SetCompChannel(_Btn_Continous_Play(Deck), Deck)
                    End With

                    '
                    'Bank / pot / shift
                    '
                    'bank select
                    _Btn_Bank_Select(Deck) = CreateComposant(GetType(Button), "Btn_Bank_Select_" & Deck.ToString("g"))
                    ' Bank button built without a key, so number 0. Its two collections split the
                    ' four real buttons and pots between loop and EQ use (released) and effect use
                    ' (pressed).
                    .Add(_Btn_Bank_Select(Deck))
                    Select Case compPair
                        Case DecksPair.AC
                            _Btn_Bank_Select(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJBtnType.button_bank_A.ToString("g")).Path
                        Case DecksPair.BD
                            _Btn_Bank_Select(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJBtnType.button_bank_B.ToString("g")).Path
                    End Select
                    ' Bistable_ChangeOnRelease is set here only; no other button built here is
                    ' given a PressReleaseMode.
                    _Btn_Bank_Select(Deck).PressReleaseMode = Button.PressReleaseType.Bistable_ChangeOnRelease
                    SetCompChannel(_Btn_Bank_Select(Deck), Deck)

                    'Groupe lorsque la touche bank est relachée
                    With _Btn_Bank_Select(Deck)("OnReleased")
                        'loop_set_in
                        _Btn_Loop_Set_In(Deck) = CreateComposant(GetType(Button), "Btn_Loop_Set_In_" & Deck.ToString("g"), 1)
                        ' Number 1 on real button_one; that real button is also linked to
                        ' _Btn_Effect_1 (bank pressed, number 5) and _Btn_Loop_length_1 (shift
                        ' pressed, number 9).
                        .Add(_Btn_Loop_Set_In(Deck))
                        Select Case compPair
                            Case DecksPair.AC
                                _Btn_Loop_Set_In(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJBtnType.button_one_A.ToString("g")).Path
                            Case DecksPair.BD
                                _Btn_Loop_Set_In(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJBtnType.button_one_B.ToString("g")).Path
                        End Select
                        SetCompChannel(_Btn_Loop_Set_In(Deck), Deck)

                        'loop_active
                        _Btn_Loop_Active(Deck) = CreateComposant(GetType(Button), "Btn_Loop_Active_" & Deck.ToString("g"), 2)
                        ' Number 2 on real button_two; numbers 3 and 4 follow on real buttons
                        ' three and four.
                        .Add(_Btn_Loop_Active(Deck))
                        Select Case compPair
                            Case DecksPair.AC
                                _Btn_Loop_Active(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJBtnType.button_two_A.ToString("g")).Path
                            Case DecksPair.BD
                                _Btn_Loop_Active(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJBtnType.button_two_B.ToString("g")).Path
                        End Select
                        SetCompChannel(_Btn_Loop_Active(Deck), Deck)

                        'loop_move_forward
                        _Btn_Loop_Move_Forward(Deck) = CreateComposant(GetType(Button), "Btn_Loop_Move_Forward_" & Deck.ToString("g"), 3)
                        .Add(_Btn_Loop_Move_Forward(Deck))
                        Select Case compPair
                            Case DecksPair.AC
                                _Btn_Loop_Move_Forward(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJBtnType.button_three_A.ToString("g")).Path
                            Case DecksPair.BD
                                _Btn_Loop_Move_Forward(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJBtnType.button_three_B.ToString("g")).Path
                        End Select
                        SetCompChannel(_Btn_Loop_Move_Forward(Deck), Deck)

                        'loop_move_backward
                        _Btn_Loop_Move_Backward(Deck) = CreateComposant(GetType(Button), "Btn_Loop_Move_Backward_" & Deck.ToString("g"), 4)
                        .Add(_Btn_Loop_Move_Backward(Deck))
                        Select Case compPair
                            Case DecksPair.AC
                                _Btn_Loop_Move_Backward(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJBtnType.button_four_A.ToString("g")).Path
                            Case DecksPair.BD
                                _Btn_Loop_Move_Backward(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJBtnType.button_four_B.ToString("g")).Path
                        End Select
                        SetCompChannel(_Btn_Loop_Move_Backward(Deck), Deck)

                        'Les leds
                        'loop_set_in
                        _Led_Loop_Set_In(Deck) = CreateComposant(GetType(Led), "Led_Loop_Set_In_" & Deck.ToString("g"), 1)
                        ' The four LEDs reuse numbers 1 to 4 of the buttons just built and link to
                        ' real LEDs one to four; the effect LEDs and loop length LEDs link to
                        ' those same real LEDs from other collections.
                        .Add(_Led_Loop_Set_In(Deck))
                        Select Case compPair
                            Case DecksPair.AC
                                _Led_Loop_Set_In(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJLedType.led_one_A.ToString("g")).Path
                            Case DecksPair.BD
                                _Led_Loop_Set_In(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJLedType.led_one_B.ToString("g")).Path
                        End Select
                        SetCompChannel(_Led_Loop_Set_In(Deck), Deck)

                        'loop_active
                        _Led_Loop_Active(Deck) = CreateComposant(GetType(Led), "Led_Loop_Active_" & Deck.ToString("g"), 2)
                        .Add(_Led_Loop_Active(Deck))
                        Select Case compPair
                            Case DecksPair.AC
                                _Led_Loop_Active(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJLedType.led_two_A.ToString("g")).Path
                            Case DecksPair.BD
                                _Led_Loop_Active(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJLedType.led_two_B.ToString("g")).Path
                        End Select
                        SetCompChannel(_Led_Loop_Active(Deck), Deck)

                        'loop_move_forward
                        _Led_Loop_Move_Forward(Deck) = CreateComposant(GetType(Led), "Led_Loop_Move_Forward_" & Deck.ToString("g"), 3)
                        .Add(_Led_Loop_Move_Forward(Deck))
                        Select Case compPair
                            Case DecksPair.AC
                                _Led_Loop_Move_Forward(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJLedType.led_three_A.ToString("g")).Path
                            Case DecksPair.BD
                                _Led_Loop_Move_Forward(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJLedType.led_three_B.ToString("g")).Path
                        End Select
                        SetCompChannel(_Led_Loop_Move_Forward(Deck), Deck)

                        'loop_move_backward
                        _Led_Loop_Move_Backward(Deck) = CreateComposant(GetType(Led), "Led_Loop_Move_Backward_" & Deck.ToString("g"), 4)
                        .Add(_Led_Loop_Move_Backward(Deck))
                        Select Case compPair
                            Case DecksPair.AC
                                _Led_Loop_Move_Backward(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJLedType.led_four_A.ToString("g")).Path
                            Case DecksPair.BD
                                _Led_Loop_Move_Backward(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJLedType.led_four_B.ToString("g")).Path
                        End Select
                        SetCompChannel(_Led_Loop_Move_Backward(Deck), Deck)

                        'les pots
                        'pot_ph_volume
                        _Pot_Ph_Volume(Deck) = CreateComposant(GetType(Potentiometer), "Pot_Ph_Volume" & Deck.ToString("g"), 1)
                        ' Number 1 on real pot_one. The name is built without an underscore before
                        ' the deck letter, giving Pot_Ph_VolumeA for deck A.
                        .Add(_Pot_Ph_Volume(Deck))
                        Select Case compPair
                            Case DecksPair.AC
                                _Pot_Ph_Volume(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJPotType.pot_one_A.ToString("g")).Path
                            Case DecksPair.BD
                                _Pot_Ph_Volume(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJPotType.pot_one_B.ToString("g")).Path
                        End Select
                        SetCompChannel(_Pot_Ph_Volume(Deck), Deck)

                        'pot_hi
                        _Pot_Hi(Deck) = CreateComposant(GetType(Potentiometer), "Pot_Hi_" & Deck.ToString("g"), 2)
                        ' Hi, medium and bass take numbers 2, 3 and 4 on real pots two, three and
                        ' four, so bass sits on the fourth pot.
                        .Add(_Pot_Hi(Deck))
                        Select Case compPair
                            Case DecksPair.AC
                                _Pot_Hi(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJPotType.pot_two_A.ToString("g")).Path
                            Case DecksPair.BD
                                _Pot_Hi(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJPotType.pot_two_B.ToString("g")).Path
                        End Select
                        SetCompChannel(_Pot_Hi(Deck), Deck)

                        'pot_medium
                        _Pot_Medium(Deck) = CreateComposant(GetType(Potentiometer), "Pot_Medium_" & Deck.ToString("g"), 3)
                        .Add(_Pot_Medium(Deck))
                        Select Case compPair
                            Case DecksPair.AC
                                _Pot_Medium(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJPotType.pot_three_A.ToString("g")).Path
                            Case DecksPair.BD
                                _Pot_Medium(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJPotType.pot_three_B.ToString("g")).Path
                        End Select
                        SetCompChannel(_Pot_Medium(Deck), Deck)

                        'pot_bass
                        _Pot_Bass(Deck) = CreateComposant(GetType(Potentiometer), "Pot_Bass_" & Deck.ToString("g"), 4)
                        .Add(_Pot_Bass(Deck))
                        Select Case compPair
                            Case DecksPair.AC
                                _Pot_Bass(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJPotType.pot_four_A.ToString("g")).Path
                            Case DecksPair.BD
                                _Pot_Bass(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJPotType.pot_four_B.ToString("g")).Path
                        End Select
                        SetCompChannel(_Pot_Bass(Deck), Deck)

                        'led_beat
                        _Led_Beat(Deck) = CreateComposant(GetType(Led), "Led_Beat_" & Deck.ToString("g"), 48)
                        ' Number 48 on the real pot_bank LED; unlike the two mode-blinking LEDs on
                        ' that same real LED, no blink timer is set for it.
                        .Add(_Led_Beat(Deck))
                        Select Case compPair
                            Case DecksPair.AC
                                _Led_Beat(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJLedType.led_pot_bank_A.ToString("g")).Path
                            Case DecksPair.BD
                                _Led_Beat(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJLedType.led_pot_bank_B.ToString("g")).Path
                        End Select
                        SetCompChannel(_Led_Beat(Deck), Deck)
                    End With

                    'Groupe lorsque la touche bank est enfoncée
                    With _Btn_Bank_Select(Deck)("OnPressed")
                        'button_1
                        _Btn_Effect_1(Deck) = CreateComposant(GetType(Button), "Btn_Effect_1_" & Deck.ToString("g"), 5)
                        ' Effect buttons take numbers 5 to 8 on the same real buttons one to four
                        ' that the loop buttons use in the bank-released collection.
                        .Add(_Btn_Effect_1(Deck))
                        Select Case compPair
                            Case DecksPair.AC
                                _Btn_Effect_1(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJBtnType.button_one_A.ToString("g")).Path
                            Case DecksPair.BD
                                _Btn_Effect_1(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJBtnType.button_one_B.ToString("g")).Path
                        End Select
                        SetCompChannel(_Btn_Effect_1(Deck), Deck)

                        'button_2
                        _Btn_Effect_2(Deck) = CreateComposant(GetType(Button), "Btn_Effect_2_" & Deck.ToString("g"), 6)
                        .Add(_Btn_Effect_2(Deck))
                        Select Case compPair
                            Case DecksPair.AC
                                _Btn_Effect_2(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJBtnType.button_two_A.ToString("g")).Path
                            Case DecksPair.BD
                                _Btn_Effect_2(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJBtnType.button_two_B.ToString("g")).Path
                        End Select
                        SetCompChannel(_Btn_Effect_2(Deck), Deck)

                        'button_3
                        _Btn_Effect_3(Deck) = CreateComposant(GetType(Button), "Btn_Effect_3_" & Deck.ToString("g"), 7)
                        .Add(_Btn_Effect_3(Deck))
                        Select Case compPair
                            Case DecksPair.AC
                                _Btn_Effect_3(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJBtnType.button_three_A.ToString("g")).Path
                            Case DecksPair.BD
                                _Btn_Effect_3(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJBtnType.button_three_B.ToString("g")).Path
                        End Select
                        SetCompChannel(_Btn_Effect_3(Deck), Deck)

                        'button_4
                        _Btn_Effect_4(Deck) = CreateComposant(GetType(Button), "Btn_Effect_4_" & Deck.ToString("g"), 8)
                        .Add(_Btn_Effect_4(Deck))
                        Select Case compPair
                            Case DecksPair.AC
                                _Btn_Effect_4(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJBtnType.button_four_A.ToString("g")).Path
                            Case DecksPair.BD
                                _Btn_Effect_4(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJBtnType.button_four_B.ToString("g")).Path
                        End Select
                        SetCompChannel(_Btn_Effect_4(Deck), Deck)

                        'led_button_1
                        _Led_Effect_1(Deck) = CreateComposant(GetType(Led), "Led_Effect_1_" & Deck.ToString("g"), 5)
                        ' Effect LEDs take numbers 5 to 8, one per effect button, on real LEDs one
                        ' to four.
                        .Add(_Led_Effect_1(Deck))
                        Select Case compPair
                            Case DecksPair.AC
                                _Led_Effect_1(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJLedType.led_one_A.ToString("g")).Path
                            Case DecksPair.BD
                                _Led_Effect_1(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJLedType.led_one_B.ToString("g")).Path
                        End Select

                        ' The blink timer is chosen by deck, not by pair: A and B share
                        ' SynchroBlinkAB, C and D share SynchroBlinkCD. So decks A and C, which
                        ' drive the same real LED, blink through different timers.
                        Select Case Deck
                            Case Decks.A, Decks.B
                                _Led_Effect_1(Deck).TimerToBlinkOnOff.CompPath = _RealComposants("SynchroBlinkAB").Path
                            Case Decks.C, Decks.D
                                _Led_Effect_1(Deck).TimerToBlinkOnOff.CompPath = _RealComposants("SynchroBlinkCD").Path
                        End Select

                        SetCompChannel(_Led_Effect_1(Deck), Deck)

                        'led_button_2
                        _Led_Effect_2(Deck) = CreateComposant(GetType(Led), "Led_Effect_2_" & Deck.ToString("g"), 6)
                        .Add(_Led_Effect_2(Deck))
                        Select Case compPair
                            Case DecksPair.AC
                                _Led_Effect_2(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJLedType.led_two_A.ToString("g")).Path
                            Case DecksPair.BD
                                _Led_Effect_2(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJLedType.led_two_B.ToString("g")).Path
                        End Select

                        Select Case Deck
                            Case Decks.A, Decks.B
                                _Led_Effect_2(Deck).TimerToBlinkOnOff.CompPath = _RealComposants("SynchroBlinkAB").Path
                            Case Decks.C, Decks.D
                                _Led_Effect_2(Deck).TimerToBlinkOnOff.CompPath = _RealComposants("SynchroBlinkCD").Path
                        End Select

                        SetCompChannel(_Led_Effect_2(Deck), Deck)

                        'led_button_3
                        _Led_Effect_3(Deck) = CreateComposant(GetType(Led), "Led_Effect_3_" & Deck.ToString("g"), 7)
                        .Add(_Led_Effect_3(Deck))
                        Select Case compPair
                            Case DecksPair.AC
                                _Led_Effect_3(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJLedType.led_three_A.ToString("g")).Path
                            Case DecksPair.BD
                                _Led_Effect_3(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJLedType.led_three_B.ToString("g")).Path
                        End Select

                        Select Case Deck
                            Case Decks.A, Decks.B
                                _Led_Effect_3(Deck).TimerToBlinkOnOff.CompPath = _RealComposants("SynchroBlinkAB").Path
                            Case Decks.C, Decks.D
                                _Led_Effect_3(Deck).TimerToBlinkOnOff.CompPath = _RealComposants("SynchroBlinkCD").Path
                        End Select

                        SetCompChannel(_Led_Effect_3(Deck), Deck)

                        'led_button_4
                        _Led_Effect_4(Deck) = CreateComposant(GetType(Led), "Led_Effect_4_" & Deck.ToString("g"), 8)
                        .Add(_Led_Effect_4(Deck))
                        Select Case compPair
                            Case DecksPair.AC
                                _Led_Effect_4(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJLedType.led_four_A.ToString("g")).Path
                            Case DecksPair.BD
                                _Led_Effect_4(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJLedType.led_four_B.ToString("g")).Path
                        End Select

                        Select Case Deck
                            Case Decks.A, Decks.B
                                _Led_Effect_4(Deck).TimerToBlinkOnOff.CompPath = _RealComposants("SynchroBlinkAB").Path
                            Case Decks.C, Decks.D
                                _Led_Effect_4(Deck).TimerToBlinkOnOff.CompPath = _RealComposants("SynchroBlinkCD").Path
                        End Select

                        SetCompChannel(_Led_Effect_4(Deck), Deck)

                        'pot_button_1
                        _Pot_Effect_1(Deck) = CreateComposant(GetType(Potentiometer), "Pot_Effect_1_" & Deck.ToString("g"), 14)
                        ' Effect pots take numbers 14 to 17 on real pots one to four.
                        .Add(_Pot_Effect_1(Deck))
                        Select Case compPair
                            Case DecksPair.AC
                                _Pot_Effect_1(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJPotType.pot_one_A.ToString("g")).Path
                            Case DecksPair.BD
                                _Pot_Effect_1(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJPotType.pot_one_B.ToString("g")).Path
                        End Select
                        SetCompChannel(_Pot_Effect_1(Deck), Deck)

                        'pot_button_2
                        _Pot_Effect_2(Deck) = CreateComposant(GetType(Potentiometer), "Pot_Effect_2_" & Deck.ToString("g"), 15)
                        .Add(_Pot_Effect_2(Deck))
                        Select Case compPair
                            Case DecksPair.AC
                                _Pot_Effect_2(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJPotType.pot_two_A.ToString("g")).Path
                            Case DecksPair.BD
                                _Pot_Effect_2(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJPotType.pot_two_B.ToString("g")).Path
                        End Select
                        SetCompChannel(_Pot_Effect_2(Deck), Deck)

                        'pot_button_3
                        _Pot_Effect_3(Deck) = CreateComposant(GetType(Potentiometer), "Pot_Effect_3_" & Deck.ToString("g"), 16)
                        .Add(_Pot_Effect_3(Deck))
                        Select Case compPair
                            Case DecksPair.AC
                                _Pot_Effect_3(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJPotType.pot_three_A.ToString("g")).Path
                            Case DecksPair.BD
                                _Pot_Effect_3(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJPotType.pot_three_B.ToString("g")).Path
                        End Select
                        SetCompChannel(_Pot_Effect_3(Deck), Deck)

                        'pot_button_4
                        _Pot_Effect_4(Deck) = CreateComposant(GetType(Potentiometer), "Pot_Effect_4_" & Deck.ToString("g"), 17)
                        .Add(_Pot_Effect_4(Deck))
                        Select Case compPair
                            Case DecksPair.AC
                                _Pot_Effect_4(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJPotType.pot_four_A.ToString("g")).Path
                            Case DecksPair.BD
                                _Pot_Effect_4(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJPotType.pot_four_B.ToString("g")).Path
                        End Select
                        SetCompChannel(_Pot_Effect_4(Deck), Deck)

                        'Le composant qui traduit et indique le mode lorsqu'on est en mode shift ou pot_bank_mode (led curce, mode blink)
                        _Led_Effect_Mode_Blinking(Deck) = CreateComposant(GetType(Led), "Led_Effect_Mode_Blinking_" & Deck.ToString("g"), 112)
                        ' Number 112 on the real pot_bank LED, the same real LED as _Led_Beat in
                        ' the bank-released collection.
                        .Add(_Led_Effect_Mode_Blinking(Deck))
                        Select Case compPair
                            Case DecksPair.AC
                                _Led_Effect_Mode_Blinking(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJLedType.led_pot_bank_A.ToString("g")).Path
                            Case DecksPair.BD
                                _Led_Effect_Mode_Blinking(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJLedType.led_pot_bank_B.ToString("g")).Path
                        End Select

                        ' Both TimerToBlinkOnOff and TimerToBlinkOnOn point to the same timer of
                        ' the deck's half; the effect LEDs above set only the OnOff timer.
                        Select Case Deck
                            Case Decks.A, Decks.B
                                _Led_Effect_Mode_Blinking(Deck).TimerToBlinkOnOff.CompPath = _RealComposants("SynchroBlinkAB").Path
                                _Led_Effect_Mode_Blinking(Deck).TimerToBlinkOnOn.CompPath = _RealComposants("SynchroBlinkAB").Path
                            Case Decks.C, Decks.D
                                _Led_Effect_Mode_Blinking(Deck).TimerToBlinkOnOff.CompPath = _RealComposants("SynchroBlinkCD").Path
                                _Led_Effect_Mode_Blinking(Deck).TimerToBlinkOnOn.CompPath = _RealComposants("SynchroBlinkCD").Path
                        End Select

                        SetCompChannel(_Led_Effect_Mode_Blinking(Deck), Deck)
                    End With

                    'enc track
                    _Enc_Track_Select(Deck) = CreateComposant(GetType(Encoder), "Enc_Track_Select_" & Deck.ToString("g"), 52, 103, 102)
                    ' Back in the shift-released collection: track encoder with numbers 52, 103
                    ' and 102 on the real track encoder.
                    .Add(_Enc_Track_Select(Deck))
                    Select Case compPair
                        Case DecksPair.AC
                            _Enc_Track_Select(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJEncType.encoder_track_A.ToString("g")).Path
                        Case DecksPair.BD
                            _Enc_Track_Select(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJEncType.encoder_track_B.ToString("g")).Path
                    End Select
                    SetCompChannel(_Enc_Track_Select(Deck), Deck)

                    'btn sync
                    _Btn_Sync(Deck) = CreateComposant(GetType(Button), "Btn_Sync_" & Deck.ToString("g"), 20)
                    ' Number 20 on the real select button, which _Btn_Load_Track reuses in the
                    ' shift-pressed collection.
                    .Add(_Btn_Sync(Deck))
                    Select Case compPair
                        Case DecksPair.AC
                            _Btn_Sync(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJBtnType.button_select_A.ToString("g")).Path
                        Case DecksPair.BD
                            _Btn_Sync(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJBtnType.button_select_B.ToString("g")).Path
                    End Select
                    SetCompChannel(_Btn_Sync(Deck), Deck)

                    'monitor
                    _Btn_Monitor(Deck) = CreateComposant(GetType(Button), "Btn_Monitor_" & Deck.ToString("g"), 44)
                    ' Number 44 on the real pfl button; the LED built next uses number 44 too.
                    .Add(_Btn_Monitor(Deck))
                    Select Case compPair
                        Case DecksPair.AC
                            _Btn_Monitor(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJBtnType.button_pfl_A.ToString("g")).Path
                        Case DecksPair.BD
                            _Btn_Monitor(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJBtnType.button_pfl_B.ToString("g")).Path
                    End Select
                    SetCompChannel(_Btn_Monitor(Deck), Deck)

                    'led_monitor
                    _Led_Monitor(Deck) = CreateComposant(GetType(Led), "Led_Monitor_" & Deck.ToString("g"), 44)
                    ' Number 44 on the real pfl LED, the same real LED that _Led_PageUpDown drives
                    ' on number 45.
                    .Add(_Led_Monitor(Deck))
                    Select Case compPair
                        Case DecksPair.AC
                            _Led_Monitor(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJLedType.led_pfl_A.ToString("g")).Path
                        Case DecksPair.BD
                            _Led_Monitor(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJLedType.led_pfl_B.ToString("g")).Path
                    End Select
                    SetCompChannel(_Led_Monitor(Deck), Deck)
                End With

                'Groupe lorsque la touche shift est enfoncée
                With _Btn_Shift(Deck)("OnPressed")
                    'reverse
                    _Btn_Reverse(Deck) = CreateComposant(GetType(Button), "Btn_Reverse_" & Deck.ToString("g"), 19)
                    ' The shift-pressed collection starts here. Number 19 on the real lever
                    ' button, which _Btn_Lever uses from the shift-released collection.
                    .Add(_Btn_Reverse(Deck))
                    Select Case compPair
                        Case DecksPair.AC
                            _Btn_Reverse(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJBtnType.button_lever_A.ToString("g")).Path
                        Case DecksPair.BD
                            _Btn_Reverse(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJBtnType.button_lever_B.ToString("g")).Path
                    End Select
                    ' Like _Btn_Lever, this button sends no state when enabled or disabled.
                    _Btn_Reverse(Deck).SendStateOnEnabled = Composant.SendStateType.None
                    _Btn_Reverse(Deck).SendStateOnDisabled = Composant.SendStateType.None
                    SetCompChannel(_Btn_Reverse(Deck), Deck)

                    'enc_transport
                    _Enc_Transport(Deck) = CreateComposant(GetType(Encoder), "Enc_Transport_" & Deck.ToString("g"), 51, 41, 41)
                    ' Transport encoder with numbers 51, 41 and 41 on the real jog of the pair's
                    ' side.
                    .Add(_Enc_Transport(Deck))

                    ' The transport out events are rebuilt like the scratch ones, with numbers 51
                    ' and 41 (Key2 = Key3 = 41). Here the cc event takes NoteFuncType.ControlChange and
                    ' the cc_abs event takes NoteOn, the reverse of the scratch encoder.
                    With _Enc_Transport(Deck).NotesOut
                        .Clear()

                        .Add(New NoteEvent(
                                            Composant.EventType.Change,
                                            NoteEvent.NoteFuncType.ControlChange,
                                            Channel.Chan1,
                                            CByte(51),
                                            NoteEvent.CompareSourceType.Value,
                                            NoteEvent.OperationType.AEqualB,
                                            NoteEvent.CompareSourceType.MidiNoteVelocity,
                                            0
                                            ))

                        .Add(New NoteEvent(
                                            Composant.EventType.Change,
                                            NoteEvent.NoteFuncType.NoteOn,
                                            Channel.Chan1,
                                            CByte(51),
                                            NoteEvent.CompareSourceType.Value,
                                            NoteEvent.OperationType.AEqualB,
                                            NoteEvent.CompareSourceType.MidiNoteVelocity,
                                            0
                                            ))

                        ' As on the scratch encoder, Up and Down share number 41 and are told
                        ' apart only by the operand, 1 for Up and 0 for Down.
                        .Add(New NoteEvent(
                                            Composant.EventType.Up,
                                            NoteEvent.NoteFuncType.ControlChange,
                                            Channel.Chan1,
                                            CByte(41),
                                            NoteEvent.CompareSourceType.Value,
                                            NoteEvent.OperationType.AEqualB,
                                            NoteEvent.CompareSourceType.MidiNoteVelocity,
                                            1
                                            ))

                        .Add(New NoteEvent(
                                            Composant.EventType.Down,
                                            NoteEvent.NoteFuncType.ControlChange,
                                            Channel.Chan1,
                                            CByte(41),
                                            NoteEvent.CompareSourceType.Value,
                                            NoteEvent.OperationType.AEqualB,
                                            NoteEvent.CompareSourceType.MidiNoteVelocity,
                                            0
                                            ))
                    End With

                    '
                    Select Case compPair
                        ' Here the link is set after NotesOut is rebuilt, the reverse of the other
                        ' components; both steps only need to come before SetCompChannel.
                        Case DecksPair.AC
                            _Enc_Transport(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJEncType.encoder_jog_A.ToString("g")).Path
                        Case DecksPair.BD
                            _Enc_Transport(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJEncType.encoder_jog_B.ToString("g")).Path
                    End Select
                    SetCompChannel(_Enc_Transport(Deck), Deck)

                    'cue_play
                    _Btn_Cue_Play(Deck) = CreateComposant(GetType(Button), "Btn_Cue_Play_" & Deck.ToString("g"), 17)
                    ' Number 17 on the real play button, which the play and continuous play
                    ' buttons also use from the cue button's collections.
                    .Add(_Btn_Cue_Play(Deck))
                    Select Case compPair
                        Case DecksPair.AC
                            _Btn_Cue_Play(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJBtnType.button_play_A.ToString("g")).Path
                        Case DecksPair.BD
                            _Btn_Cue_Play(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJBtnType.button_play_B.ToString("g")).Path
                    End Select
                    SetCompChannel(_Btn_Cue_Play(Deck), Deck)

                    'cue_set
                    _Btn_Cue_Set(Deck) = CreateComposant(GetType(Button), "Btn_Cue_Set_" & Deck.ToString("g"), 15)
                    ' Number 15 on the real stop button, the one _Btn_Cue_Pause uses from the
                    ' shift-released collection.
                    .Add(_Btn_Cue_Set(Deck))
                    Select Case compPair
                        Case DecksPair.AC
                            _Btn_Cue_Set(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJBtnType.button_stop_A.ToString("g")).Path
                        Case DecksPair.BD
                            _Btn_Cue_Set(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJBtnType.button_stop_B.ToString("g")).Path
                    End Select
                    SetCompChannel(_Btn_Cue_Set(Deck), Deck)

                    'btn_loop_length_1
                    _Btn_Loop_length_1(Deck) = CreateComposant(GetType(Button), "Btn_Loop_length_1_" & Deck.ToString("g"), 9)
                    ' Loop length buttons take numbers 9 to 12 on real buttons one to four.
                    .Add(_Btn_Loop_length_1(Deck))
                    Select Case compPair
                        Case DecksPair.AC
                            _Btn_Loop_length_1(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJBtnType.button_one_A.ToString("g")).Path
                        Case DecksPair.BD
                            _Btn_Loop_length_1(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJBtnType.button_one_B.ToString("g")).Path
                    End Select
                    SetCompChannel(_Btn_Loop_length_1(Deck), Deck)

                    'btn_loop_length_2
                    _Btn_Loop_length_2(Deck) = CreateComposant(GetType(Button), "Btn_Loop_length_2_" & Deck.ToString("g"), 10)
                    .Add(_Btn_Loop_length_2(Deck))
                    Select Case compPair
                        Case DecksPair.AC
                            _Btn_Loop_length_2(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJBtnType.button_two_A.ToString("g")).Path
                        Case DecksPair.BD
                            _Btn_Loop_length_2(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJBtnType.button_two_B.ToString("g")).Path
                    End Select
                    SetCompChannel(_Btn_Loop_length_2(Deck), Deck)

                    'btn_loop_length_3
                    _Btn_Loop_length_3(Deck) = CreateComposant(GetType(Button), "Btn_Loop_length_3_" & Deck.ToString("g"), 11)
                    .Add(_Btn_Loop_length_3(Deck))
                    Select Case compPair
                        Case DecksPair.AC
                            _Btn_Loop_length_3(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJBtnType.button_three_A.ToString("g")).Path
                        Case DecksPair.BD
                            _Btn_Loop_length_3(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJBtnType.button_three_B.ToString("g")).Path
                    End Select
                    SetCompChannel(_Btn_Loop_length_3(Deck), Deck)

                    'btn_loop_length_4
                    _Btn_Loop_length_4(Deck) = CreateComposant(GetType(Button), "Btn_Loop_length_4_" & Deck.ToString("g"), 12)
                    .Add(_Btn_Loop_length_4(Deck))
                    Select Case compPair
                        Case DecksPair.AC
                            _Btn_Loop_length_4(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJBtnType.button_four_A.ToString("g")).Path
                        Case DecksPair.BD
                            _Btn_Loop_length_4(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJBtnType.button_four_B.ToString("g")).Path
                    End Select
                    SetCompChannel(_Btn_Loop_length_4(Deck), Deck)

                    'led_loop_length_1
                    _Led_Loop_length_1(Deck) = CreateComposant(GetType(Led), "Led_Loop_length_1_" & Deck.ToString("g"), 9)
                    ' Created on number 9, like its button, and linked to real led_one.
                    .Add(_Led_Loop_length_1(Deck))
                    Select Case compPair
                        Case DecksPair.AC
                            _Led_Loop_length_1(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJLedType.led_one_A.ToString("g")).Path
                        Case DecksPair.BD
                            _Led_Loop_length_1(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJLedType.led_one_B.ToString("g")).Path
                    End Select

                    ' The loop length LEDs blink through the double-blink timers, picked by deck
                    ' half as for the effect LEDs.
                    Select Case Deck
                        Case Decks.A, Decks.B
                            _Led_Loop_length_1(Deck).TimerToBlinkOnOff.CompPath = _RealComposants("SynchroDoubleBlinkAB").Path
                        Case Decks.C, Decks.D
                            _Led_Loop_length_1(Deck).TimerToBlinkOnOff.CompPath = _RealComposants("SynchroDoubleBlinkCD").Path
                    End Select

                    ' Incoming events are replaced by two note-ons on number 9: Max with
                    ' AGreaterThanB and Min with AEqualB, both with operand 1. The other three
                    ' loop length LEDs get the same pair on number 9 with operands 2, 3 and 4, so
                    ' the operand alone decides which LED a message on 9 affects.
                    With _Led_Loop_length_1(Deck).NotesIn
                        .Clear()
                        .Add(New NoteEvent(
                                            Composant.EventType.Max,
                                            NoteEvent.NoteFuncType.NoteOn,
                                            Channel.Chan1,
                                            CByte(9),
                                            NoteEvent.CompareSourceType.Value,
                                            NoteEvent.OperationType.AGreaterThanB,
                                            NoteEvent.CompareSourceType.MidiNoteVelocity,
                                            1
                                            ))

                        .Add(New NoteEvent(
                                            Composant.EventType.Min,
                                            NoteEvent.NoteFuncType.NoteOn,
                                            Channel.Chan1,
                                            CByte(9),
                                            NoteEvent.CompareSourceType.Value,
                                            NoteEvent.OperationType.AEqualB,
                                            NoteEvent.CompareSourceType.MidiNoteVelocity,
                                            1
                                            ))
                    End With
                    ' Called after NotesIn is rebuilt, so both events reach the deck channel.
                    SetCompChannel(_Led_Loop_length_1(Deck), Deck)

                    'led_loop_length_2
                    _Led_Loop_length_2(Deck) = CreateComposant(GetType(Led), "Led_Loop_length_2_" & Deck.ToString("g"), 10)
                    .Add(_Led_Loop_length_2(Deck))
                    Select Case compPair
                        Case DecksPair.AC
                            _Led_Loop_length_2(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJLedType.led_two_A.ToString("g")).Path
                        Case DecksPair.BD
                            _Led_Loop_length_2(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJLedType.led_two_B.ToString("g")).Path
                    End Select

                    Select Case Deck
                        Case Decks.A, Decks.B
                            _Led_Loop_length_2(Deck).TimerToBlinkOnOff.CompPath = _RealComposants("SynchroDoubleBlinkAB").Path
                        Case Decks.C, Decks.D
                            _Led_Loop_length_2(Deck).TimerToBlinkOnOff.CompPath = _RealComposants("SynchroDoubleBlinkCD").Path
                    End Select

                    With _Led_Loop_length_2(Deck).NotesIn
                        .Clear()
                        ' Same pair of events as on the first LED, still on number 9, with operand
                        ' 2; the number 10 given at creation is not used by these events.
                        .Add(New NoteEvent(
                                            Composant.EventType.Max,
                                            NoteEvent.NoteFuncType.NoteOn,
                                            Channel.Chan1,
                                            CByte(9),
                                            NoteEvent.CompareSourceType.Value,
                                            NoteEvent.OperationType.AGreaterThanB,
                                            NoteEvent.CompareSourceType.MidiNoteVelocity,
                                            2
                                            ))

                        .Add(New NoteEvent(
                                            Composant.EventType.Min,
                                            NoteEvent.NoteFuncType.NoteOn,
                                            Channel.Chan1,
                                            CByte(9),
                                            NoteEvent.CompareSourceType.Value,
                                            NoteEvent.OperationType.AEqualB,
                                            NoteEvent.CompareSourceType.MidiNoteVelocity,
                                            2
                                            ))
                    End With
                    SetCompChannel(_Led_Loop_length_2(Deck), Deck)

                    'led_loop_length_3
                    _Led_Loop_length_3(Deck) = CreateComposant(GetType(Led), "Led_Loop_length_3_" & Deck.ToString("g"), 11)
                    .Add(_Led_Loop_length_3(Deck))
                    Select Case compPair
                        Case DecksPair.AC
                            _Led_Loop_length_3(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJLedType.led_three_A.ToString("g")).Path
                        Case DecksPair.BD
                            _Led_Loop_length_3(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJLedType.led_three_B.ToString("g")).Path
                    End Select

                    Select Case Deck
                        Case Decks.A, Decks.B
                            _Led_Loop_length_3(Deck).TimerToBlinkOnOff.CompPath = _RealComposants("SynchroDoubleBlinkAB").Path
                        Case Decks.C, Decks.D
                            _Led_Loop_length_3(Deck).TimerToBlinkOnOff.CompPath = _RealComposants("SynchroDoubleBlinkCD").Path
                    End Select

                    With _Led_Loop_length_3(Deck).NotesIn
                        .Clear()
                        ' Operand 3, again on number 9.
                        .Add(New NoteEvent(
                                            Composant.EventType.Max,
                                            NoteEvent.NoteFuncType.NoteOn,
                                            Channel.Chan1,
                                            CByte(9),
                                            NoteEvent.CompareSourceType.Value,
                                            NoteEvent.OperationType.AGreaterThanB,
                                            NoteEvent.CompareSourceType.MidiNoteVelocity,
                                            3
                                            ))

                        .Add(New NoteEvent(
                                            Composant.EventType.Min,
                                            NoteEvent.NoteFuncType.NoteOn,
                                            Channel.Chan1,
                                            CByte(9),
                                            NoteEvent.CompareSourceType.Value,
                                            NoteEvent.OperationType.AEqualB,
                                            NoteEvent.CompareSourceType.MidiNoteVelocity,
                                            3
                                            ))
                    End With
                    SetCompChannel(_Led_Loop_length_3(Deck), Deck)

                    'led_loop_length_4
                    _Led_Loop_length_4(Deck) = CreateComposant(GetType(Led), "Led_Loop_length_4_" & Deck.ToString("g"), 12)
                    .Add(_Led_Loop_length_4(Deck))
                    Select Case compPair
                        Case DecksPair.AC
                            _Led_Loop_length_4(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJLedType.led_four_A.ToString("g")).Path
                        Case DecksPair.BD
                            _Led_Loop_length_4(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJLedType.led_four_B.ToString("g")).Path
                    End Select

                    Select Case Deck
                        Case Decks.A, Decks.B
                            _Led_Loop_length_4(Deck).TimerToBlinkOnOff.CompPath = _RealComposants("SynchroDoubleBlinkAB").Path
                        Case Decks.C, Decks.D
                            _Led_Loop_length_4(Deck).TimerToBlinkOnOff.CompPath = _RealComposants("SynchroDoubleBlinkCD").Path
                    End Select

                    With _Led_Loop_length_4(Deck).NotesIn
                        .Clear()
                        ' Operand 4, again on number 9.
                        .Add(New NoteEvent(
                                            Composant.EventType.Max,
                                            NoteEvent.NoteFuncType.NoteOn,
                                            Channel.Chan1,
                                            CByte(9),
                                            NoteEvent.CompareSourceType.Value,
                                            NoteEvent.OperationType.AGreaterThanB,
                                            NoteEvent.CompareSourceType.MidiNoteVelocity,
                                            4
                                            ))

                        .Add(New NoteEvent(
                                            Composant.EventType.Min,
                                            NoteEvent.NoteFuncType.NoteOn,
                                            Channel.Chan1,
                                            CByte(9),
                                            NoteEvent.CompareSourceType.Value,
                                            NoteEvent.OperationType.AEqualB,
                                            NoteEvent.CompareSourceType.MidiNoteVelocity,
                                            4
                                            ))
                    End With
                    SetCompChannel(_Led_Loop_length_4(Deck), Deck)

                    'enc_effect_select
                    _Enc_Effect_Select(Deck) = CreateComposant(GetType(Encoder), "Enc_Effect_Select_" & Deck.ToString("g"), 53, 105, 104)
                    ' Numbers 53, 105 and 104 on the real track encoder, which _Enc_Track_Select
                    ' uses from the shift-released collection.
                    .Add(_Enc_Effect_Select(Deck))
                    Select Case compPair
                        Case DecksPair.AC
                            _Enc_Effect_Select(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJEncType.encoder_track_A.ToString("g")).Path
                        Case DecksPair.BD
                            _Enc_Effect_Select(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJEncType.encoder_track_B.ToString("g")).Path
                    End Select

                    SetCompChannel(_Enc_Effect_Select(Deck), Deck)

                    'btn_load_track
                    _Btn_Load_Track(Deck) = CreateComposant(GetType(Button), "Btn_Load_Track_" & Deck.ToString("g"), 21)
                    ' Number 21 on the real select button, shared with _Btn_Sync.
                    .Add(_Btn_Load_Track(Deck))
                    Select Case compPair
                        Case DecksPair.AC
                            _Btn_Load_Track(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJBtnType.button_select_A.ToString("g")).Path
                        Case DecksPair.BD
                            _Btn_Load_Track(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJBtnType.button_select_B.ToString("g")).Path
                    End Select

                    SetCompChannel(_Btn_Load_Track(Deck), Deck)

                    'btn_pageup_down
                    _Btn_PageUpDown(Deck) = CreateComposant(GetType(Button), "Btn_PageUp_" & Deck.ToString("g"), 45)
                    ' Named Btn_PageUp plus the deck letter; number 45 on the real pfl button,
                    ' shared with _Btn_Monitor on number 44.
                    .Add(_Btn_PageUpDown(Deck))
                    Select Case compPair
                        Case DecksPair.AC
                            _Btn_PageUpDown(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJBtnType.button_pfl_A.ToString("g")).Path
                        Case DecksPair.BD
                            _Btn_PageUpDown(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJBtnType.button_pfl_B.ToString("g")).Path
                    End Select
                    SetCompChannel(_Btn_PageUpDown(Deck), Deck)

                    'led_pageup_down
                    _Led_PageUpDown(Deck) = CreateComposant(GetType(Led), "Led_PageUp_" & Deck.ToString("g"), 45)
                    .Add(_Led_PageUpDown(Deck))
                    Select Case compPair
                        Case DecksPair.AC
                            _Led_PageUpDown(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJLedType.led_pfl_A.ToString("g")).Path
                        Case DecksPair.BD
                            _Led_PageUpDown(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJLedType.led_pfl_B.ToString("g")).Path
                    End Select

                    ' Blinks through the double-blink timer of the deck's half.
                    Select Case Deck
                        Case Decks.A, Decks.B
                            _Led_PageUpDown(Deck).TimerToBlinkOnOff.CompPath = _RealComposants("SynchroDoubleBlinkAB").Path
                        Case Decks.C, Decks.D
                            _Led_PageUpDown(Deck).TimerToBlinkOnOff.CompPath = _RealComposants("SynchroDoubleBlinkCD").Path
                    End Select

                    SetCompChannel(_Led_PageUpDown(Deck), Deck)

                    'Le composant qui traduit et indique le mode lorsqu'on est en mode shift ou pot_bank_mode (led curce, mode blink)
                    _Led_Shift_Mode_Blinking(Deck) = CreateComposant(GetType(Led), "Led_Shift_Mode_Blinking_" & Deck.ToString("g"), 114)
                    ' Number 114 on the real pot_bank LED; unlike _Led_Effect_Mode_Blinking on
                    ' 112, both of its timers point to the double-blink timer.
                    .Add(_Led_Shift_Mode_Blinking(Deck))
                    Select Case compPair
                        Case DecksPair.AC
                            _Led_Shift_Mode_Blinking(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJLedType.led_pot_bank_A.ToString("g")).Path
                        Case DecksPair.BD
                            _Led_Shift_Mode_Blinking(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJLedType.led_pot_bank_B.ToString("g")).Path
                    End Select

                    Select Case Deck
                        Case Decks.A, Decks.B
                            _Led_Shift_Mode_Blinking(Deck).TimerToBlinkOnOff.CompPath = _RealComposants("SynchroDoubleBlinkAB").Path
                            _Led_Shift_Mode_Blinking(Deck).TimerToBlinkOnOn.CompPath = _RealComposants("SynchroDoubleBlinkAB").Path
                        Case Decks.C, Decks.D
                            _Led_Shift_Mode_Blinking(Deck).TimerToBlinkOnOff.CompPath = _RealComposants("SynchroDoubleBlinkCD").Path
                            _Led_Shift_Mode_Blinking(Deck).TimerToBlinkOnOn.CompPath = _RealComposants("SynchroDoubleBlinkCD").Path
                    End Select

                    SetCompChannel(_Led_Shift_Mode_Blinking(Deck), Deck)

                    'le composant permettant de changer de Decks
                    Select Case Deck
                        ' Each deck builds the switch button of its partner in the same pair: A
                        ' gives C, B gives D, C gives A, D gives B. A value outside 0 to 3 matches
                        ' no Case and leaves tmpDecks at A (0).
                        Case Decks.A
                            tmpDecks = Decks.C
                        Case Decks.B
                            tmpDecks = Decks.D
                        Case Decks.C
                            tmpDecks = Decks.A
                        Case Decks.D
                            tmpDecks = Decks.B
                    End Select

                    ' Number 255, named after the target deck: building deck A creates
                    ' Btn_Switch_Deck_C and stores it under Decks.C.
                    _Btn_Switch_Deck(tmpDecks) = CreateComposant(GetType(Button), "Btn_Switch_Deck_" & tmpDecks.ToString("g"), 255)
                    .Add(_Btn_Switch_Deck(tmpDecks))
                    ' Linked to the real bank button of the pair's side, the same one
                    ' _Btn_Bank_Select uses from the shift-released collection.
                    Select Case compPair
                        Case DecksPair.AC
                            _Btn_Switch_Deck(tmpDecks).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJBtnType.button_bank_A.ToString("g")).Path
                        Case DecksPair.BD
                            _Btn_Switch_Deck(tmpDecks).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJBtnType.button_bank_B.ToString("g")).Path
                    End Select
                    ' The channel comes from Deck, not tmpDecks: Btn_Switch_Deck_C, built for deck
                    ' A, has its events on deck A's channel.
                    SetCompChannel(_Btn_Switch_Deck(tmpDecks), Deck)

                    '
                    'touches, pots associés au mode shift
                    '
                    'pot_1
                    _Pot_Shift_1(Deck) = CreateComposant(GetType(Potentiometer), "Pot_Shift_1_" & Deck.ToString("g"), 64)
                    ' Shift pots take numbers 64 to 67 on real pots one to four, the pots also
                    ' used by the EQ and effect pots.
                    .Add(_Pot_Shift_1(Deck))
                    Select Case compPair
                        Case DecksPair.AC
                            _Pot_Shift_1(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJPotType.pot_one_A.ToString("g")).Path
                        Case DecksPair.BD
                            _Pot_Shift_1(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJPotType.pot_one_B.ToString("g")).Path
                    End Select
                    SetCompChannel(_Pot_Shift_1(Deck), Deck)

                    'pot_2
                    _Pot_Shift_2(Deck) = CreateComposant(GetType(Potentiometer), "Pot_Shift_2_" & Deck.ToString("g"), 65)
                    .Add(_Pot_Shift_2(Deck))
                    Select Case compPair
                        Case DecksPair.AC
                            _Pot_Shift_2(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJPotType.pot_two_A.ToString("g")).Path
                        Case DecksPair.BD
                            _Pot_Shift_2(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJPotType.pot_two_B.ToString("g")).Path
                    End Select
                    SetCompChannel(_Pot_Shift_2(Deck), Deck)

                    'pot_3
                    _Pot_Shift_3(Deck) = CreateComposant(GetType(Potentiometer), "Pot_Shift_3_" & Deck.ToString("g"), 66)
                    .Add(_Pot_Shift_3(Deck))
                    Select Case compPair
                        Case DecksPair.AC
                            _Pot_Shift_3(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJPotType.pot_three_A.ToString("g")).Path
                        Case DecksPair.BD
                            _Pot_Shift_3(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJPotType.pot_three_B.ToString("g")).Path
                    End Select
                    SetCompChannel(_Pot_Shift_3(Deck), Deck)

                    'pot_4
                    _Pot_Shift_4(Deck) = CreateComposant(GetType(Potentiometer), "Pot_Shift_4_" & Deck.ToString("g"), 67)
                    .Add(_Pot_Shift_4(Deck))
                    Select Case compPair
                        Case DecksPair.AC
                            _Pot_Shift_4(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJPotType.pot_four_A.ToString("g")).Path
                        Case DecksPair.BD
                            _Pot_Shift_4(Deck).LinkedComposant.CompPath = _RealComposants(KDJ500.KDJPotType.pot_four_B.ToString("g")).Path
                    End Select
                    SetCompChannel(_Pot_Shift_4(Deck), Deck)
                End With
            End With
        End Sub

        ''' <summary>
        ''' Factory for the virtual components, chosen by exact Type equality, so a subclass of a
        ''' listed type is not matched and falls through to the exception. Button, Led and
        ''' Potentiometer take Key1, Encoder takes all three keys, and Group and Folder take only
        ''' the name. An omitted key is Byte Nothing, which is 0: Btn_Bank_Select gives New
        ''' Button(name, 0), and Enc_Scratch with 50, 40, 40 gives New Encoder(name, 50, 40, 40).
        ''' </summary>
        Protected Function CreateComposant(ByVal CompType As Type, ByVal name As String, Optional ByVal Key1 As Byte = Nothing, Optional ByVal Key2 As Byte = Nothing, Optional ByVal Key3 As Byte = Nothing) As Composant
            Dim tmpCompo As Composant = Nothing

            If CompType.Equals(GetType(Button)) Then
                tmpCompo = New Button(name, Key1)
            ElseIf CompType.Equals(GetType(Encoder)) Then
                tmpCompo = New Encoder(name, Key1, Key2, Key3)
            ElseIf CompType.Equals(GetType(Group)) Then
                ' Any keys passed for a Group or a Folder are ignored.
                tmpCompo = New Group(name)
            ElseIf CompType.Equals(GetType(Led)) Then
                tmpCompo = New Led(name, Key1)
            ElseIf CompType.Equals(GetType(Potentiometer)) Then
                tmpCompo = New Potentiometer(name, Key1)
            ElseIf CompType.Equals(GetType(Folder)) Then
                tmpCompo = New Folder(name)
            Else
                ' Any other Type, such as GetType(Composant), throws, so the caller never reaches
                ' its Add.
                Throw New NotSupportedException("Unknown Composant Type.")
            End If

            Return tmpCompo
        End Function

        ''' <summary>
        ''' Moves every event already in NotesIn and NotesOut of a component onto the deck's
        ''' channel. The channel is found by number, not by name: Deck.ToString("d") gives "0" to
        ''' "3", and Enum.Parse turns that digit string into the Channel member with the same
        ''' underlying value. Deck C (2) therefore lands on the Channel whose value is 2, and
        ''' renumbering Decks moves a deck to another channel. Only events present at the time of
        ''' the call are touched. Any list that is cleared and refilled must be filled before this
        ''' call, or its new events stay on Channel.Chan1, where they were built.
        ''' </summary>
        Protected Sub SetCompChannel(ByVal Comp As Composant, ByVal Deck As Decks)
            For Each tmpNoteEvent As NoteEvent In Comp.NotesIn
                tmpNoteEvent.Channel = [Enum].Parse(GetType(Channel), Deck.ToString("d"))
            Next

            For Each tmpNoteEvent As NoteEvent In Comp.NotesOut
                tmpNoteEvent.Channel = [Enum].Parse(GetType(Channel), Deck.ToString("d"))
            Next
        End Sub

#End Region

    End Class

End Namespace
