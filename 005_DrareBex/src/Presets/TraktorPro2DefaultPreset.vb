' Holds the per-deck control layout that this preset adds on top of TraktorProDefaultPreset: deck
' flavor and mode groups, track, sample and live-input folders, four sample slots with their
' buttons, LEDs and knobs, and four live-input level and shift controls. Every field is a
' dictionary keyed by a TraktorBasePreset.Decks value, so one deck value selects one instance of
' each control. All dictionaries start empty, and the constructor adds no entries. The indexer
' throws KeyNotFoundException for a deck that was never registered, while TryGetValue or
' ContainsKey return False instead. Because the class is Serializable, these dictionaries are part
' of the instance's serialized state.
Imports System.Runtime.CompilerServices
Imports TelveFenNET_DLL.Actionners
Imports TelveFenNET_DLL.Actionners.Composants
Imports TelveFenNET_DLL.Controllers
Imports TelveFenNET_DLL.Pages
Imports TelveFenNET_DLL.Pages.Screens
Imports TelveFenNET_DLL.Pages.Screens.Widgets

Namespace Presets
    <Serializable()>
    Partial Friend Class TraktorPro2DefaultPreset
        Inherits TraktorProDefaultPreset

#Region "TraktorPro2 Structure"

#Region "Variables Décks"
        ''' <summary>
        ''' Each deck gets its own Group here and in _Grp_Deck_Mode. Looking up one deck never
        ''' touches another deck's entry, so the same key must be used when the group is stored and
        ''' when it is read back.
        ''' </summary>
        Protected _Grp_Deck_Flavor As New Dictionary(Of TraktorBasePreset.Decks, Group)
        Protected _Grp_Deck_Mode As New Dictionary(Of TraktorBasePreset.Decks, Group)

        'Track Deck
        Protected _Fld_Track_Deck As New Dictionary(Of TraktorBasePreset.Decks, Folder)

        'Sample Deck
        Protected _Fld_Sample_Deck As New Dictionary(Of TraktorBasePreset.Decks, Folder)

        'Live Input
        Protected _Fld_Live_Input As New Dictionary(Of TraktorBasePreset.Decks, Folder)

#End Region

#Region "Variables Sample Deck"
        ''' <summary>
        ''' The four sample slots use the same field layout, numbered 1 to 4 in the field name. Each
        ''' Play button has a Led dictionary with the same suffix, and both are looked up with the
        ''' same deck key. Slot 3 of deck B, for example, is _Btn_Sample_Deck_3_Play(B) together
        ''' with _Led_Sample_Deck_3_Play(B).
        ''' </summary>
        Protected _Btn_Sample_Deck_1_Play As New Dictionary(Of TraktorBasePreset.Decks, Button)
        Protected _Led_Sample_Deck_1_Play As New Dictionary(Of TraktorBasePreset.Decks, Led)
        Protected _Btn_Sample_Deck_2_Play As New Dictionary(Of TraktorBasePreset.Decks, Button)
        Protected _Led_Sample_Deck_2_Play As New Dictionary(Of TraktorBasePreset.Decks, Led)
        Protected _Btn_Sample_Deck_3_Play As New Dictionary(Of TraktorBasePreset.Decks, Button)
        Protected _Led_Sample_Deck_3_Play As New Dictionary(Of TraktorBasePreset.Decks, Led)
        Protected _Btn_Sample_Deck_4_Play As New Dictionary(Of TraktorBasePreset.Decks, Button)
        Protected _Led_Sample_Deck_4_Play As New Dictionary(Of TraktorBasePreset.Decks, Led)
        ''' <summary>
        ''' These are the cue and play mode controls for the deck as a whole rather than for one
        ''' slot. The Led comes before the Button here, which is the reverse of the slot fields
        ''' above, so match fields by name and not by position.
        ''' </summary>
        Protected _Led_Cue_Sample_Deck_Mode As New Dictionary(Of TraktorBasePreset.Decks, Led)
        Protected _Btn_Cue_Sample_Deck_Mode As New Dictionary(Of TraktorBasePreset.Decks, Button)
        Protected _Led_Play_Sample_Deck_Mode As New Dictionary(Of TraktorBasePreset.Decks, Led)
        Protected _Btn_Play_Sample_Deck_Mode As New Dictionary(Of TraktorBasePreset.Decks, Button)
        ''' <summary>
        ''' Unlike most of the LED fields, _Led_Cue_Load and _Led_Cue_IsLoading have no Button
        ''' dictionary with the same suffix.
        ''' </summary>
        Protected _Led_Cue_Load As New Dictionary(Of TraktorBasePreset.Decks, Led)
        Protected _Led_Cue_IsLoading As New Dictionary(Of TraktorBasePreset.Decks, Led)
        ''' <summary>
        ''' Load controls follow the same slot numbering and Button/Led pairing as the Play
        ''' controls.
        ''' </summary>
        Protected _Btn_Sample_Deck_1_Load As New Dictionary(Of TraktorBasePreset.Decks, Button)
        Protected _Led_Sample_Deck_1_Load As New Dictionary(Of TraktorBasePreset.Decks, Led)
        Protected _Btn_Sample_Deck_2_Load As New Dictionary(Of TraktorBasePreset.Decks, Button)
        Protected _Led_Sample_Deck_2_Load As New Dictionary(Of TraktorBasePreset.Decks, Led)
        Protected _Btn_Sample_Deck_3_Load As New Dictionary(Of TraktorBasePreset.Decks, Button)
        Protected _Led_Sample_Deck_3_Load As New Dictionary(Of TraktorBasePreset.Decks, Led)
        Protected _Btn_Sample_Deck_4_Load As New Dictionary(Of TraktorBasePreset.Decks, Button)
        Protected _Led_Sample_Deck_4_Load As New Dictionary(Of TraktorBasePreset.Decks, Led)
        ''' <summary>
        ''' The Button/Led filter pair here is separate from the _Pot_Sample_Deck_n_Filter
        ''' potentiometer dictionaries further down. A slot's filter can therefore have both a
        ''' switch entry and a knob entry under the same deck key.
        ''' </summary>
        Protected _Btn_Sample_Deck_1_Filter As New Dictionary(Of TraktorBasePreset.Decks, Button)
        Protected _Led_Sample_Deck_1_Filter As New Dictionary(Of TraktorBasePreset.Decks, Led)
        Protected _Btn_Sample_Deck_2_Filter As New Dictionary(Of TraktorBasePreset.Decks, Button)
        Protected _Led_Sample_Deck_2_Filter As New Dictionary(Of TraktorBasePreset.Decks, Led)
        Protected _Btn_Sample_Deck_3_Filter As New Dictionary(Of TraktorBasePreset.Decks, Button)
        Protected _Led_Sample_Deck_3_Filter As New Dictionary(Of TraktorBasePreset.Decks, Led)
        Protected _Btn_Sample_Deck_4_Filter As New Dictionary(Of TraktorBasePreset.Decks, Button)
        Protected _Led_Sample_Deck_4_Filter As New Dictionary(Of TraktorBasePreset.Decks, Led)
        ''' <summary>
        ''' Play_Mode fields use a different suffix from the Play fields above.
        ''' _Btn_Sample_Deck_1_Play and _Btn_Sample_Deck_1_Play_Mode are distinct dictionaries.
        ''' </summary>
        Protected _Btn_Sample_Deck_1_Play_Mode As New Dictionary(Of TraktorBasePreset.Decks, Button)
        Protected _Led_Sample_Deck_1_Play_Mode As New Dictionary(Of TraktorBasePreset.Decks, Led)
        Protected _Btn_Sample_Deck_2_Play_Mode As New Dictionary(Of TraktorBasePreset.Decks, Button)
        Protected _Led_Sample_Deck_2_Play_Mode As New Dictionary(Of TraktorBasePreset.Decks, Led)
        Protected _Btn_Sample_Deck_3_Play_Mode As New Dictionary(Of TraktorBasePreset.Decks, Button)
        Protected _Led_Sample_Deck_3_Play_Mode As New Dictionary(Of TraktorBasePreset.Decks, Led)
        Protected _Btn_Sample_Deck_4_Play_Mode As New Dictionary(Of TraktorBasePreset.Decks, Button)
        Protected _Led_Sample_Deck_4_Play_Mode As New Dictionary(Of TraktorBasePreset.Decks, Led)
        ''' <summary>
        ''' Mute controls repeat the Button/Led pairing for slots 1 to 4.
        ''' </summary>
        Protected _Btn_Sample_Deck_1_Mute As New Dictionary(Of TraktorBasePreset.Decks, Button)
        Protected _Led_Sample_Deck_1_Mute As New Dictionary(Of TraktorBasePreset.Decks, Led)
        Protected _Btn_Sample_Deck_2_Mute As New Dictionary(Of TraktorBasePreset.Decks, Button)
        Protected _Led_Sample_Deck_2_Mute As New Dictionary(Of TraktorBasePreset.Decks, Led)
        Protected _Btn_Sample_Deck_3_Mute As New Dictionary(Of TraktorBasePreset.Decks, Button)
        Protected _Led_Sample_Deck_3_Mute As New Dictionary(Of TraktorBasePreset.Decks, Led)
        Protected _Btn_Sample_Deck_4_Mute As New Dictionary(Of TraktorBasePreset.Decks, Button)
        Protected _Led_Sample_Deck_4_Mute As New Dictionary(Of TraktorBasePreset.Decks, Led)
        ''' <summary>
        ''' Volume knobs have no Led counterpart. Each slot's Potentiometer is reached by deck key
        ''' alone.
        ''' </summary>
        Protected _Pot_Sample_Deck_1_Volume As New Dictionary(Of TraktorBasePreset.Decks, Potentiometer)
        Protected _Pot_Sample_Deck_2_Volume As New Dictionary(Of TraktorBasePreset.Decks, Potentiometer)
        Protected _Pot_Sample_Deck_3_Volume As New Dictionary(Of TraktorBasePreset.Decks, Potentiometer)
        Protected _Pot_Sample_Deck_4_Volume As New Dictionary(Of TraktorBasePreset.Decks, Potentiometer)
        ''' <summary>
        ''' The filter knobs are indexed by slot number in the same way as the volume knobs.
        ''' </summary>
        Protected _Pot_Sample_Deck_1_Filter As New Dictionary(Of TraktorBasePreset.Decks, Potentiometer)
        Protected _Pot_Sample_Deck_2_Filter As New Dictionary(Of TraktorBasePreset.Decks, Potentiometer)
        Protected _Pot_Sample_Deck_3_Filter As New Dictionary(Of TraktorBasePreset.Decks, Potentiometer)
        Protected _Pot_Sample_Deck_4_Filter As New Dictionary(Of TraktorBasePreset.Decks, Potentiometer)
#End Region

#Region "Variables Live Input"
        ''' <summary>
        ''' Live input level controls number their inputs 1 to 4. All four Led fields are declared
        ''' before the four Button fields, but they still pair by number: Led_Live_Input_2_Level
        ''' goes with Btn_Live_Input_2_Level.
        ''' </summary>
        Protected _Led_Live_Input_1_Level As New Dictionary(Of TraktorBasePreset.Decks, Led)
        Protected _Led_Live_Input_2_Level As New Dictionary(Of TraktorBasePreset.Decks, Led)
        Protected _Led_Live_Input_3_Level As New Dictionary(Of TraktorBasePreset.Decks, Led)
        Protected _Led_Live_Input_4_Level As New Dictionary(Of TraktorBasePreset.Decks, Led)
        Protected _Btn_Live_Input_1_Level As New Dictionary(Of TraktorBasePreset.Decks, Button)
        Protected _Btn_Live_Input_2_Level As New Dictionary(Of TraktorBasePreset.Decks, Button)
        Protected _Btn_Live_Input_3_Level As New Dictionary(Of TraktorBasePreset.Decks, Button)
        Protected _Btn_Live_Input_4_Level As New Dictionary(Of TraktorBasePreset.Decks, Button)
        ''' <summary>
        ''' These are the cue and play controls for the deck's live input, the counterparts of the
        ''' sample deck mode fields.
        ''' </summary>
        Protected _Led_Cue_Live_Input As New Dictionary(Of TraktorBasePreset.Decks, Led)
        Protected _Btn_Cue_Live_Input As New Dictionary(Of TraktorBasePreset.Decks, Button)
        Protected _Led_Play_Live_Input As New Dictionary(Of TraktorBasePreset.Decks, Led)
        Protected _Btn_Play_Live_Input As New Dictionary(Of TraktorBasePreset.Decks, Button)
        ''' <summary>
        ''' Shift controls return to the Button-then-Led order, paired by the same 1 to 4 number.
        ''' </summary>
        Protected _Btn_Live_Input_Shift_1 As New Dictionary(Of TraktorBasePreset.Decks, Button)
        Protected _Led_Live_Input_Shift_1 As New Dictionary(Of TraktorBasePreset.Decks, Led)
        Protected _Btn_Live_Input_Shift_2 As New Dictionary(Of TraktorBasePreset.Decks, Button)
        Protected _Led_Live_Input_Shift_2 As New Dictionary(Of TraktorBasePreset.Decks, Led)
        Protected _Btn_Live_Input_Shift_3 As New Dictionary(Of TraktorBasePreset.Decks, Button)
        Protected _Led_Live_Input_Shift_3 As New Dictionary(Of TraktorBasePreset.Decks, Led)
        Protected _Btn_Live_Input_Shift_4 As New Dictionary(Of TraktorBasePreset.Decks, Button)
        Protected _Led_Live_Input_Shift_4 As New Dictionary(Of TraktorBasePreset.Decks, Led)
#End Region

#Region "Variables Global"
        ''' <summary>
        ''' This field sits in the Global region but is still keyed per deck. Each deck has its own
        ''' flavor button entry, matching the per-deck _Grp_Deck_Flavor groups.
        ''' </summary>
        Protected _Btn_Deck_Flavor As New Dictionary(Of TraktorBasePreset.Decks, Button)
#End Region

#End Region

        ''' <summary>
        ''' Both arguments are passed unchanged to TraktorProDefaultPreset.
        ''' </summary>
        Public Sub New(name As String, realComposants As ComposantCollection)
            ' In Visual Basic, the field initializers above run only after this base call returns.
            ' Any code reached from the base constructor therefore sees these dictionary fields as
            ' Nothing.
            MyBase.New(name, realComposants)
        End Sub

    End Class
End Namespace
