' Builds the virtual controls for a serializable controller preset from a collection of real
' controls supplied at construction. InitVirtualComposants first empties the parent's virtual
' collection. It then adds a crossfader linked by path to its real counterpart, and one group per
' deck pair, each holding two named deck collections. InitVirtualDeckComp sets up each deck
' collection, and only after that is each collection linked to that deck's entry in the
' switch-button table, so the order of these steps matters.
Option Strict On
Option Explicit On
Option Infer Off

Imports TelveFenNET_DLL
Imports TelveFenNET_DLL.Actionners
Imports TelveFenNET_DLL.Controllers

Namespace TelveFen
Partial Public Class KDJ500 : Inherits Controller

    <Serializable()> Partial Private Class TraktorBasePreset : Inherits ControllerPreset

#Region "Composants"

        ''' <summary>
        ''' Real controls given to the constructor; virtual controls find their linked counterparts
        ''' in it by name, as the crossfader does with the name of KDJPotType.pot_crossfader.
        ''' </summary>
        Protected _RealComposants As ComposantCollection
        ''' <summary>
        ''' One group per DecksPair value. InitVirtualComposants assigns entries through the
        ''' indexer, so a second call overwrites them rather than failing on a duplicate key.
        ''' </summary>
        Protected _Grp_Deck As New Dictionary(Of DecksPair, Group)
        ''' <summary>
        ''' Switch button per deck; InitVirtualComposants reads the entries for decks A, B, C and D,
        ''' so each must be present once the deck setup has run.
        ''' </summary>
        Protected _Btn_Switch_Deck As New Dictionary(Of Decks, Button)
        Protected _Btn_PageUpDown As New Dictionary(Of Decks, Button), _
                    _Led_PageUpDown As New Dictionary(Of Decks, Led), _
                    _Pot_Ph_Volume As New Dictionary(Of Decks, Potentiometer)
        ''' <summary>
        ''' A single crossfader serves all decks, so it is a plain field rather than a per-deck
        ''' table.
        ''' </summary>
        Protected _Pot_CrossFader As Potentiometer
        ''' <summary>
        ''' Per-deck tables of LEDs, buttons, potentiometers and encoders, keyed by deck and created
        ''' empty with each instance.
        ''' </summary>
        Protected _Led_Play As New Dictionary(Of Decks, Led), _
            _Led_Cue As New Dictionary(Of Decks, Led), _
            _Btn_Pot_Select As New Dictionary(Of Decks, Button), _
            _Pot_Bass As New Dictionary(Of Decks, Potentiometer), _
            _Pot_Medium As New Dictionary(Of Decks, Potentiometer), _
            _Pot_Hi As New Dictionary(Of Decks, Potentiometer), _
            _Led_Beat As New Dictionary(Of Decks, Led), _
            _Pot_Effect_1 As New Dictionary(Of Decks, Potentiometer), _
            _Pot_Effect_2 As New Dictionary(Of Decks, Potentiometer), _
            _Pot_Effect_3 As New Dictionary(Of Decks, Potentiometer), _
            _Pot_Effect_4 As New Dictionary(Of Decks, Potentiometer), _
            _Led_Effect_Mode_Blinking As New Dictionary(Of Decks, Led), _
            _Btn_Shift As New Dictionary(Of Decks, Button), _
            _Pot_Volume As New Dictionary(Of Decks, Potentiometer), _
            _Pot_Pitch As New Dictionary(Of Decks, Potentiometer), _
            _Btn_Lever As New Dictionary(Of Decks, Button), _
            _Enc_PitchBend As New Dictionary(Of Decks, Encoder), _
            _Enc_Scratch As New Dictionary(Of Decks, Encoder), _
            _Btn_Play_Pause As New Dictionary(Of Decks, Button), _
            _Btn_Cue_Pause As New Dictionary(Of Decks, Button), _
            _Btn_Continous_Play As New Dictionary(Of Decks, Button), _
            _Btn_Bank_Select As New Dictionary(Of Decks, Button), _
            _Btn_Loop_Set_In As New Dictionary(Of Decks, Button), _
            _Btn_Loop_Active As New Dictionary(Of Decks, Button), _
            _Btn_Loop_Move_Forward As New Dictionary(Of Decks, Button), _
            _Btn_Loop_Move_Backward As New Dictionary(Of Decks, Button), _
            _Led_Loop_Set_In As New Dictionary(Of Decks, Led), _
            _Led_Loop_Active As New Dictionary(Of Decks, Led), _
            _Led_Loop_Move_Forward As New Dictionary(Of Decks, Led), _
            _Led_Loop_Move_Backward As New Dictionary(Of Decks, Led), _
            _Btn_Effect_1 As New Dictionary(Of Decks, Button), _
            _Btn_Effect_2 As New Dictionary(Of Decks, Button), _
            _Btn_Effect_3 As New Dictionary(Of Decks, Button), _
            _Btn_Effect_4 As New Dictionary(Of Decks, Button), _
            _Led_Effect_1 As New Dictionary(Of Decks, Led), _
            _Led_Effect_2 As New Dictionary(Of Decks, Led), _
            _Led_Effect_3 As New Dictionary(Of Decks, Led), _
            _Led_Effect_4 As New Dictionary(Of Decks, Led), _
            _Enc_Track_Select As New Dictionary(Of Decks, Encoder), _
            _Btn_Sync As New Dictionary(Of Decks, Button), _
            _Btn_Monitor As New Dictionary(Of Decks, Button), _
            _Led_Monitor As New Dictionary(Of Decks, Led), _
            _Enc_Transport As New Dictionary(Of Decks, Encoder), _
            _Btn_Reverse As New Dictionary(Of Decks, Button), _
            _Btn_Cue_Play As New Dictionary(Of Decks, Button), _
            _Btn_Cue_Set As New Dictionary(Of Decks, Button), _
            _Btn_Loop_length_1 As New Dictionary(Of Decks, Button), _
            _Btn_Loop_length_2 As New Dictionary(Of Decks, Button), _
            _Btn_Loop_length_3 As New Dictionary(Of Decks, Button), _
            _Btn_Loop_length_4 As New Dictionary(Of Decks, Button), _
            _Led_Loop_length_1 As New Dictionary(Of Decks, Led), _
            _Led_Loop_length_2 As New Dictionary(Of Decks, Led), _
            _Led_Loop_length_3 As New Dictionary(Of Decks, Led), _
            _Led_Loop_length_4 As New Dictionary(Of Decks, Led), _
            _Enc_Effect_Select As New Dictionary(Of Decks, Encoder), _
            _Btn_Load_Track As New Dictionary(Of Decks, Button), _
            _Led_Shift_Mode_Blinking As New Dictionary(Of Decks, Led), _
            _Pot_Shift_1 As New Dictionary(Of Decks, Potentiometer), _
            _Pot_Shift_2 As New Dictionary(Of Decks, Potentiometer), _
            _Pot_Shift_3 As New Dictionary(Of Decks, Potentiometer), _
            _Pot_Shift_4 As New Dictionary(Of Decks, Potentiometer)

        ''' <summary>
        ''' Stores realComposants for later link lookups by name; True is passed on to the base
        ''' constructor.
        ''' </summary>
        Public Sub New(ByVal name As String, ByVal realComposants As ComposantCollection)
            MyBase.New(name, True)
            _RealComposants = realComposants
        End Sub

        Public Overrides Sub InitVirtualComposants(ByVal parent As Controllers.Controller)
            With parent.VirtualComposants
                ' Emptying the parent's virtual collection first means a repeated call rebuilds it
                ' instead of adding a second crossfader and set of groups.
                .Clear()

                ' CreateComposant returns a general composant that is cast to Potentiometer;
                ' DirectCast throws if the returned object is of another type.
                _Pot_CrossFader = DirectCast(CreateComposant(Composant.ComposantType.Potentiometer, _
                                                    "Pot_CrossFader", 13, 0, 0), Potentiometer)
                .Add(_Pot_CrossFader)
                ' ToString("g") gives the enum member name, "pot_crossfader", which is the key
                ' looked up in the real collection; the link keeps that control's Path, not the
                ' control itself.
                _Pot_CrossFader.LinkedComposantPath = _RealComposants.Item(KDJPotType.pot_crossfader.ToString("g")).Path

                ' Loops over every DecksPair value, so a pair named AC yields a group named
                ' "Grp_Deck_AC".
                For Each p As DecksPair In [Enum].GetValues(GetType(DecksPair))
                    _Grp_Deck(p) = DirectCast(CreateComposant(Composant.ComposantType.Group, _
                                                        "Grp_Deck_" & p.ToString("g"), 0, 0, 0), Group)
                    .Add(_Grp_Deck(p))
                Next
            End With

            ' AC holds decks A and C, and BD holds B and D; these lines index the two pairs
            ' directly and rely on the loop above having created them.
            _Grp_Deck(DecksPair.AC).Add(New ComposantCollection("Deck_A"))
            _Grp_Deck(DecksPair.AC).Add(New ComposantCollection("Deck_C"))
            _Grp_Deck(DecksPair.BD).Add(New ComposantCollection("Deck_B"))
            _Grp_Deck(DecksPair.BD).Add(New ComposantCollection("Deck_D"))

            ' Each deck's controls are set up inside its own collection, fetched back from the
            ' group by the same name it was added with.
            InitVirtualDeckComp(Decks.A, _Grp_Deck(DecksPair.AC).Item("Deck_A"))
            InitVirtualDeckComp(Decks.C, _Grp_Deck(DecksPair.AC).Item("Deck_C"))
            InitVirtualDeckComp(Decks.B, _Grp_Deck(DecksPair.BD).Item("Deck_B"))
            InitVirtualDeckComp(Decks.D, _Grp_Deck(DecksPair.BD).Item("Deck_D"))

            ' Links each deck collection by path to its deck's switch button. These lookups must
            ' come after the deck setup, because the dictionary indexer throws
            ' KeyNotFoundException for any deck without an entry.
            _Grp_Deck(DecksPair.AC).LinkedComposants.Add("Deck_A", NameAndComposant.SelectType.Path, _Btn_Switch_Deck(Decks.A))
            _Grp_Deck(DecksPair.AC).LinkedComposants.Add("Deck_C", NameAndComposant.SelectType.Path, _Btn_Switch_Deck(Decks.C))
            _Grp_Deck(DecksPair.BD).LinkedComposants.Add("Deck_B", NameAndComposant.SelectType.Path, _Btn_Switch_Deck(Decks.B))
            _Grp_Deck(DecksPair.BD).LinkedComposants.Add("Deck_D", NameAndComposant.SelectType.Path, _Btn_Switch_Deck(Decks.D))
        End Sub

#End Region

    End Class

End Class

End Namespace
