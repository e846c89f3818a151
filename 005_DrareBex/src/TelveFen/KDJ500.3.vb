' Assigns MIDI note numbers and output note events to a tree of controller components for the
' Ableton Live preset, walking the tree depth-first and carrying a running Byte key through it.
' The Composant overload configures one component according to its exact runtime type. Buttons get
' press and release events, plus an LED set up with the same key when their name matches a
' per-deck control. Encoders and potentiometers get a value-changed event. It then sets the
' component's channel from the deck, advances the key and recurses into the component's
' sub-collections, while the ComposantCollection overload only hands each member back to the first
' overload. Every call returns the next unused key, so each caller must pass the returned value
' into its next call or numbers will repeat.
Imports TelveFenNET_DLL
Imports TelveFenNET_DLL.Midi
Imports TelveFenNET_DLL.Midi.Types
Imports TelveFenNET_DLL.Editor
Imports TelveFenNET_DLL.Actionners

Namespace TelveFen
    Partial Public Class KDJ500
        Inherits TelveFenNET_DLL.Controllers.Controller

#Region " PRESETS "

        ''' <summary>
        ''' ABLETON LIVE
        ''' </summary>
        Partial Private Class AbletonLivePreset
            Inherits TraktorBasePreset

#Region " Base "

            ''' <summary>
            ''' Initialise les composants
            ''' </summary>
            ''' <param name="composant">Composant à initialiser</param>
            ''' <param name="key">Index de note courant</param>
            ''' <param name="deck">Deck associé</param>
            ''' <returns>Index de note suivant</returns>

#Region " InitComp "

            ''' <summary>
            ''' Gives the component its note number, then numbers its descendants, and returns the
            ''' first key none of them used. A Button, Led, Potentiometer or unmatched type consumes
            ''' one key; an Encoder consumes two. For example, a button at key 20 with one encoder
            ''' child uses 20, the encoder gets 21, and 23 is returned. key is a Byte, so under
            ''' Visual Basic's default overflow checking any increment past 255 raises an
            ''' OverflowException instead of wrapping.
            ''' </summary>
            Private Overloads Function InitComp(ByVal composant As Composant, ByVal key As Byte, ByVal deck As KDJ500.TraktorBasePreset.Decks) As Byte

                ' GetType.Equals compares exact runtime types, so a class derived from Button,
                ' Encoder, Led or Potentiometer matches no branch here. Such a component keeps
                ' whatever NotesOut it already had, yet still gets its channel set, a key consumed
                ' and its children initialised below.
                If composant.GetType.Equals(GetType(Button)) Then

                    ' Cast
                    Dim btn As Button = CType(composant, Button)

                    ' Nettoyage des Notes shift / non shift
                    composant.NotesOut.Clear()

                    ' Note Non Shift
                    With btn.NotesOut
                        ' Because NotesOut was cleared just above, running the initialisation
                        ' again replaces these events instead of appending duplicates. The pressed
                        ' event uses the NxtValue function when the state machine equals the
                        ' constant byte 64. The released event below sends a constant when State
                        ' equals 0. Both use Channel1 and the current key, and the button itself
                        ' does not advance key, only the shared increment after the branches does.
                        .Add(New NoteEvent(NoteEvent.EventType.Pressed, NoteEvent.NoteFuncType.NxtValue, Channel.Channel1, key, NoteEvent.CompareSourceType.StateMachine, NoteEvent.OperationType.Equal, NoteEvent.CompareSourceType.ConstByte, 64))         'Note On
                        .Add(New NoteEvent(NoteEvent.EventType.Released, NoteEvent.NoteFuncType.Constant, Channel.Channel1, key, NoteEvent.CompareSourceType.State, NoteEvent.OperationType.Equal, NoteEvent.CompareSourceType.ConstByte, 0))          'Note Off
                    End With

                    ' Initialisation des leds
                    Select Case btn.Name

                        ' ToString("g") on an enum yields the member name, so each label is the
                        ' prefix followed by the deck letter, for example "Btn_PageUpDown_A". The
                        ' LED is taken from its per-deck array using the deck in the button's
                        ' name, while InitLed receives the current key and the deck argument of
                        ' this call. A button whose name matches no label gets its note events but
                        ' no LED setup.
                        Case "Btn_PageUpDown_" & TraktorBasePreset.Decks.A.ToString("g")
                            Me.InitLed(_Led_PageUpDown(TraktorBasePreset.Decks.A), key, deck)
                        Case "Btn_PageUpDown_" & TraktorBasePreset.Decks.B.ToString("g")
                            Me.InitLed(_Led_PageUpDown(TraktorBasePreset.Decks.B), key, deck)
                        Case "Btn_PageUpDown_" & TraktorBasePreset.Decks.C.ToString("g")
                            Me.InitLed(_Led_PageUpDown(TraktorBasePreset.Decks.C), key, deck)
                        Case "Btn_PageUpDown_" & TraktorBasePreset.Decks.D.ToString("g")
                            Me.InitLed(_Led_PageUpDown(TraktorBasePreset.Decks.D), key, deck)
                        ' Here the LED array does not share the button's prefix: a Btn_Pot_Select_
                        ' button initialises the matching _Led_Beat entry, so renaming either side
                        ' requires updating this mapping by hand.
                        Case "Btn_Pot_Select_" & TraktorBasePreset.Decks.A.ToString("g")
                            Me.InitLed(_Led_Beat(TraktorBasePreset.Decks.A), key, deck)
                        Case "Btn_Pot_Select_" & TraktorBasePreset.Decks.B.ToString("g")
                            Me.InitLed(_Led_Beat(TraktorBasePreset.Decks.B), key, deck)
                        Case "Btn_Pot_Select_" & TraktorBasePreset.Decks.C.ToString("g")
                            Me.InitLed(_Led_Beat(TraktorBasePreset.Decks.C), key, deck)
                        Case "Btn_Pot_Select_" & TraktorBasePreset.Decks.D.ToString("g")
                            Me.InitLed(_Led_Beat(TraktorBasePreset.Decks.D), key, deck)

                        ' Play/pause and cue buttons follow the same one-label-per-deck pattern,
                        ' each feeding the same button key to its own LED.
                        Case "Btn_Play_Pause_" & TraktorBasePreset.Decks.A.ToString("g")
                            Me.InitLed(_Led_Play(TraktorBasePreset.Decks.A), key, deck)
                        Case "Btn_Play_Pause_" & TraktorBasePreset.Decks.B.ToString("g")
                            Me.InitLed(_Led_Play(TraktorBasePreset.Decks.B), key, deck)
                        Case "Btn_Play_Pause_" & TraktorBasePreset.Decks.C.ToString("g")
                            Me.InitLed(_Led_Play(TraktorBasePreset.Decks.C), key, deck)
                        Case "Btn_Play_Pause_" & TraktorBasePreset.Decks.D.ToString("g")
                            Me.InitLed(_Led_Play(TraktorBasePreset.Decks.D), key, deck)
                        Case "Btn_Cue_Pause_" & TraktorBasePreset.Decks.A.ToString("g")
                            Me.InitLed(_Led_Cue(TraktorBasePreset.Decks.A), key, deck)
                        Case "Btn_Cue_Pause_" & TraktorBasePreset.Decks.B.ToString("g")
                            Me.InitLed(_Led_Cue(TraktorBasePreset.Decks.B), key, deck)
                        Case "Btn_Cue_Pause_" & TraktorBasePreset.Decks.C.ToString("g")
                            Me.InitLed(_Led_Cue(TraktorBasePreset.Decks.C), key, deck)
                        Case "Btn_Cue_Pause_" & TraktorBasePreset.Decks.D.ToString("g")
                            Me.InitLed(_Led_Cue(TraktorBasePreset.Decks.D), key, deck)

                        ' Loop set-in, loop active and loop move forward/backward buttons each
                        ' pair with the LED array of the same suffix, indexed by the deck letter
                        ' in the button name.
                        Case "Btn_Loop_Set_In_" & TraktorBasePreset.Decks.A.ToString("g")
                            Me.InitLed(_Led_Loop_Set_In(TraktorBasePreset.Decks.A), key, deck)
                        Case "Btn_Loop_Set_In_" & TraktorBasePreset.Decks.B.ToString("g")
                            Me.InitLed(_Led_Loop_Set_In(TraktorBasePreset.Decks.B), key, deck)
                        Case "Btn_Loop_Set_In_" & TraktorBasePreset.Decks.C.ToString("g")
                            Me.InitLed(_Led_Loop_Set_In(TraktorBasePreset.Decks.C), key, deck)
                        Case "Btn_Loop_Set_In_" & TraktorBasePreset.Decks.D.ToString("g")
                            Me.InitLed(_Led_Loop_Set_In(TraktorBasePreset.Decks.D), key, deck)
                        Case "Btn_Loop_Active_" & TraktorBasePreset.Decks.A.ToString("g")
                            Me.InitLed(_Led_Loop_Active(TraktorBasePreset.Decks.A), key, deck)
                        Case "Btn_Loop_Active_" & TraktorBasePreset.Decks.B.ToString("g")
                            Me.InitLed(_Led_Loop_Active(TraktorBasePreset.Decks.B), key, deck)
                        Case "Btn_Loop_Active_" & TraktorBasePreset.Decks.C.ToString("g")
                            Me.InitLed(_Led_Loop_Active(TraktorBasePreset.Decks.C), key, deck)
                        Case "Btn_Loop_Active_" & TraktorBasePreset.Decks.D.ToString("g")
                            Me.InitLed(_Led_Loop_Active(TraktorBasePreset.Decks.D), key, deck)
                        Case "Btn_Loop_Move_Forward_" & TraktorBasePreset.Decks.A.ToString("g")
                            Me.InitLed(_Led_Loop_Move_Forward(TraktorBasePreset.Decks.A), key, deck)
                        Case "Btn_Loop_Move_Forward_" & TraktorBasePreset.Decks.B.ToString("g")
                            Me.InitLed(_Led_Loop_Move_Forward(TraktorBasePreset.Decks.B), key, deck)
                        Case "Btn_Loop_Move_Forward_" & TraktorBasePreset.Decks.C.ToString("g")
                            Me.InitLed(_Led_Loop_Move_Forward(TraktorBasePreset.Decks.C), key, deck)
                        Case "Btn_Loop_Move_Forward_" & TraktorBasePreset.Decks.D.ToString("g")
                            Me.InitLed(_Led_Loop_Move_Forward(TraktorBasePreset.Decks.D), key, deck)
                        Case "Btn_Loop_Move_Backward_" & TraktorBasePreset.Decks.A.ToString("g")
                            Me.InitLed(_Led_Loop_Move_Backward(TraktorBasePreset.Decks.A), key, deck)
                        Case "Btn_Loop_Move_Backward_" & TraktorBasePreset.Decks.B.ToString("g")
                            Me.InitLed(_Led_Loop_Move_Backward(TraktorBasePreset.Decks.B), key, deck)
                        Case "Btn_Loop_Move_Backward_" & TraktorBasePreset.Decks.C.ToString("g")
                            Me.InitLed(_Led_Loop_Move_Backward(TraktorBasePreset.Decks.C), key, deck)
                        Case "Btn_Loop_Move_Backward_" & TraktorBasePreset.Decks.D.ToString("g")
                            Me.InitLed(_Led_Loop_Move_Backward(TraktorBasePreset.Decks.D), key, deck)
                        ' The four effect buttons per deck map one-to-one onto _Led_Effect_1 to
                        ' _Led_Effect_4. Adding an effect slot needs four new labels here and a
                        ' matching LED array.
                        Case "Btn_Effect_1_" & TraktorBasePreset.Decks.A.ToString("g")
                            Me.InitLed(_Led_Effect_1(TraktorBasePreset.Decks.A), key, deck)
                        Case "Btn_Effect_1_" & TraktorBasePreset.Decks.B.ToString("g")
                            Me.InitLed(_Led_Effect_1(TraktorBasePreset.Decks.B), key, deck)
                        Case "Btn_Effect_1_" & TraktorBasePreset.Decks.C.ToString("g")
                            Me.InitLed(_Led_Effect_1(TraktorBasePreset.Decks.C), key, deck)
                        Case "Btn_Effect_1_" & TraktorBasePreset.Decks.D.ToString("g")
                            Me.InitLed(_Led_Effect_1(TraktorBasePreset.Decks.D), key, deck)
                        Case "Btn_Effect_2_" & TraktorBasePreset.Decks.A.ToString("g")
                            Me.InitLed(_Led_Effect_2(TraktorBasePreset.Decks.A), key, deck)
                        Case "Btn_Effect_2_" & TraktorBasePreset.Decks.B.ToString("g")
                            Me.InitLed(_Led_Effect_2(TraktorBasePreset.Decks.B), key, deck)
                        Case "Btn_Effect_2_" & TraktorBasePreset.Decks.C.ToString("g")
                            Me.InitLed(_Led_Effect_2(TraktorBasePreset.Decks.C), key, deck)
                        Case "Btn_Effect_2_" & TraktorBasePreset.Decks.D.ToString("g")
                            Me.InitLed(_Led_Effect_2(TraktorBasePreset.Decks.D), key, deck)
                        Case "Btn_Effect_3_" & TraktorBasePreset.Decks.A.ToString("g")
                            Me.InitLed(_Led_Effect_3(TraktorBasePreset.Decks.A), key, deck)
                        Case "Btn_Effect_3_" & TraktorBasePreset.Decks.B.ToString("g")
                            Me.InitLed(_Led_Effect_3(TraktorBasePreset.Decks.B), key, deck)
                        Case "Btn_Effect_3_" & TraktorBasePreset.Decks.C.ToString("g")
                            Me.InitLed(_Led_Effect_3(TraktorBasePreset.Decks.C), key, deck)
                        Case "Btn_Effect_3_" & TraktorBasePreset.Decks.D.ToString("g")
                            Me.InitLed(_Led_Effect_3(TraktorBasePreset.Decks.D), key, deck)
                        Case "Btn_Effect_4_" & TraktorBasePreset.Decks.A.ToString("g")
                            Me.InitLed(_Led_Effect_4(TraktorBasePreset.Decks.A), key, deck)
                        Case "Btn_Effect_4_" & TraktorBasePreset.Decks.B.ToString("g")
                            Me.InitLed(_Led_Effect_4(TraktorBasePreset.Decks.B), key, deck)
                        Case "Btn_Effect_4_" & TraktorBasePreset.Decks.C.ToString("g")
                            Me.InitLed(_Led_Effect_4(TraktorBasePreset.Decks.C), key, deck)
                        Case "Btn_Effect_4_" & TraktorBasePreset.Decks.D.ToString("g")
                            Me.InitLed(_Led_Effect_4(TraktorBasePreset.Decks.D), key, deck)
                        ' Monitor buttons map to _Led_Monitor by the same naming rule, one label
                        ' per deck.
                        Case "Btn_Monitor_" & TraktorBasePreset.Decks.A.ToString("g")
                            Me.InitLed(_Led_Monitor(TraktorBasePreset.Decks.A), key, deck)
                        Case "Btn_Monitor_" & TraktorBasePreset.Decks.B.ToString("g")
                            Me.InitLed(_Led_Monitor(TraktorBasePreset.Decks.B), key, deck)
                        Case "Btn_Monitor_" & TraktorBasePreset.Decks.C.ToString("g")
                            Me.InitLed(_Led_Monitor(TraktorBasePreset.Decks.C), key, deck)
                        Case "Btn_Monitor_" & TraktorBasePreset.Decks.D.ToString("g")
                            Me.InitLed(_Led_Monitor(TraktorBasePreset.Decks.D), key, deck)
                        ' Loop length buttons 1 to 4 close the list. Any button name outside these
                        ' labels falls through the Select with no LED work.
                        Case "Btn_Loop_length_1_" & TraktorBasePreset.Decks.A.ToString("g")
                            Me.InitLed(_Led_Loop_length_1(TraktorBasePreset.Decks.A), key, deck)
                        Case "Btn_Loop_length_1_" & TraktorBasePreset.Decks.B.ToString("g")
                            Me.InitLed(_Led_Loop_length_1(TraktorBasePreset.Decks.B), key, deck)
                        Case "Btn_Loop_length_1_" & TraktorBasePreset.Decks.C.ToString("g")
                            Me.InitLed(_Led_Loop_length_1(TraktorBasePreset.Decks.C), key, deck)
                        Case "Btn_Loop_length_1_" & TraktorBasePreset.Decks.D.ToString("g")
                            Me.InitLed(_Led_Loop_length_1(TraktorBasePreset.Decks.D), key, deck)
                        Case "Btn_Loop_length_2_" & TraktorBasePreset.Decks.A.ToString("g")
                            Me.InitLed(_Led_Loop_length_2(TraktorBasePreset.Decks.A), key, deck)
                        Case "Btn_Loop_length_2_" & TraktorBasePreset.Decks.B.ToString("g")
                            Me.InitLed(_Led_Loop_length_2(TraktorBasePreset.Decks.B), key, deck)
                        Case "Btn_Loop_length_2_" & TraktorBasePreset.Decks.C.ToString("g")
                            Me.InitLed(_Led_Loop_length_2(TraktorBasePreset.Decks.C), key, deck)
                        Case "Btn_Loop_length_2_" & TraktorBasePreset.Decks.D.ToString("g")
                            Me.InitLed(_Led_Loop_length_2(TraktorBasePreset.Decks.D), key, deck)
                        Case "Btn_Loop_length_3_" & TraktorBasePreset.Decks.A.ToString("g")
                            Me.InitLed(_Led_Loop_length_3(TraktorBasePreset.Decks.A), key, deck)
                        Case "Btn_Loop_length_3_" & TraktorBasePreset.Decks.B.ToString("g")
                            Me.InitLed(_Led_Loop_length_3(TraktorBasePreset.Decks.B), key, deck)
                        Case "Btn_Loop_length_3_" & TraktorBasePreset.Decks.C.ToString("g")
                            Me.InitLed(_Led_Loop_length_3(TraktorBasePreset.Decks.C), key, deck)
                        Case "Btn_Loop_length_3_" & TraktorBasePreset.Decks.D.ToString("g")
                            Me.InitLed(_Led_Loop_length_3(TraktorBasePreset.Decks.D), key, deck)
                        Case "Btn_Loop_length_4_" & TraktorBasePreset.Decks.A.ToString("g")
                            Me.InitLed(_Led_Loop_length_4(TraktorBasePreset.Decks.A), key, deck)
                        Case "Btn_Loop_length_4_" & TraktorBasePreset.Decks.B.ToString("g")
                            Me.InitLed(_Led_Loop_length_4(TraktorBasePreset.Decks.B), key, deck)
                        Case "Btn_Loop_length_4_" & TraktorBasePreset.Decks.C.ToString("g")
                            Me.InitLed(_Led_Loop_length_4(TraktorBasePreset.Decks.C), key, deck)
                        Case "Btn_Loop_length_4_" & TraktorBasePreset.Decks.D.ToString("g")
                            Me.InitLed(_Led_Loop_length_4(TraktorBasePreset.Decks.D), key, deck)

                    End Select

                    btn = Nothing

                ElseIf composant.GetType.Equals(GetType(Encoder)) Then

                    ' Configuration des Notes shift / non shift
                    composant.NotesOut.Clear()

                    ' Cast
                    Dim enc As Encoder = CType(composant, Encoder)

                    ' Note Non Shift
                    With enc.NotesOut
                        ' The encoder emits its value whenever it changes, using the current key
                        ' with a comparison of Value against the constant byte 0. Unlike buttons
                        ' and potentiometers, the encoder branch advances key once more below.
                        ' Together with the shared increment after the branches, that makes an
                        ' encoder consume two keys, so an encoder at key 10 leaves 12 for the next
                        ' component.
                        .Add(New NoteEvent(NoteEvent.EventType.ValueChanged, NoteEvent.NoteFuncType.Value, Channel.Channel1, key, NoteEvent.CompareSourceType.Value, NoteEvent.OperationType.Equal, NoteEvent.CompareSourceType.ConstByte, 0)) ' Note On
                    End With

                    'Configuration
                    enc.IsEndless = False ' Définit que ce n'est pas un numérique infini.

                    ' Index de note suivant
                    key += CByte(1)

                    enc = Nothing

                ElseIf composant.GetType.Equals(GetType(Led)) Then

                ElseIf composant.GetType.Equals(GetType(Potentiometer)) Then

                    ' Configuration des Notes shift / non shift
                    composant.NotesOut.Clear()

                    ' Cast
                    Dim pot As Potentiometer = CType(composant, Potentiometer)

                    ' Note Non Shift
                    With pot.NotesOut
                        ' The potentiometer gets the same value-changed event as the encoder, but
                        ' this branch does not advance key, so it consumes only the single shared
                        ' increment. Soft takeover is switched on, and the pot is also marked as
                        ' not endless.
                        .Add(New NoteEvent(NoteEvent.EventType.ValueChanged, NoteEvent.NoteFuncType.Value, Channel.Channel1, key, NoteEvent.CompareSourceType.Value, NoteEvent.OperationType.Equal, NoteEvent.CompareSourceType.ConstByte, 0)) ' Note On
                    End With

                    'Configuration
                    pot.SoftTakeover = True
                    pot.IsEndless = False ' Définit que ce n'est pas un numérique infini.

                    pot = Nothing

                End If

                ' INITIALISATION COMMUNE ET RECURSIVITE
                ' ################################################################################################################################

                ' Channel
                Me.SetCompChannel(composant, CType(deck + 4, KDJ500.TraktorBasePreset.Decks))

                ' On incrémente le key de 1 pour chaque composant. 
                key += CByte(1)

                ' Init des sous composants
                For Each subCmp As ComposantCollection In composant
                    ' After the type-specific setup, the shared part runs for every component: its
                    ' channel is set from the deck value plus 4, converted back to Decks, and key
                    ' is advanced by one. Only then are the children visited, so a parent always
                    ' holds a lower key than its descendants. Each child collection goes through
                    ' the ComposantCollection overload, and its returned key replaces the local
                    ' one so the next sibling continues the sequence.
                    key = Me.InitComp(subCmp, key, deck)
                Next

                ' Retour permettant une init progressive.
                Return key

            End Function

            ''' <summary>
            ''' Numbers every component of the collection in enumeration order and returns the next
            ''' free key. An empty collection returns key unchanged, so it consumes no numbers.
            ''' </summary>
            Private Overloads Function InitComp(ByVal composantCol As ComposantCollection, ByVal key As Byte, ByVal deck As KDJ500.TraktorBasePreset.Decks) As Byte

                ' Init des sous composants
                For Each subCmp As Composant In composantCol
                    ' Reassigning key from each call's result is what keeps siblings from reusing
                    ' numbers; the deck argument is passed through unchanged to the whole subtree.
                    key = Me.InitComp(subCmp, key, deck)
                Next

                ' Retour permettant une init progressive.
                Return key
            End Function

#End Region

#End Region

        End Class

#End Region

    End Class
End Namespace
