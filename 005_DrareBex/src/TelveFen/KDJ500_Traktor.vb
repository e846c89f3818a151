' Declares the Traktor Pro default preset. Its per-deck dictionaries, keyed by Decks, hold groups
' and a button for loop and effect mode selection, plus potentiometers, buttons and LEDs for four
' chained effect slots. Virtual setup runs the base preset first and then InitComp once for each
' deck.
Imports System.Collections.Generic
Imports TelveFenNET_DLL
Imports TelveFenNET_DLL.Actionners
Imports TelveFenNET_DLL.Networks
Imports TelveFenNET_DLL.Midi.Types

Namespace TelveFen
    Partial Public Class KDJ500

#Region "Preset"
#Region "Traktor Pro Default Preset"
        <Serializable()> _
        Partial Private Class TraktorProDefaultPreset
            Inherits TraktorBasePreset

#Region "Init Virtual Composants"
            ''' <summary>
            ''' Private mode-selection components belong to this class only. The chained-effect
            ''' dictionaries below are protected and shared with subclasses.
            ''' </summary>
            Private _Grp_Loop_Mode_Select As New Dictionary(Of Decks, Group)
            Private _Grp_Effect_Mode_Select As New Dictionary(Of Decks, Group)
            Private _Btn_Loop_Mode_Select As New Dictionary(Of Decks, Button)

            ''' <summary>
            ''' Four parallel dictionaries, one per chained effect slot. Each maps a deck to that
            ''' slot's potentiometer, and the button and LED dictionaries below follow the same
            ''' layout.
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

            Public Sub New(ByVal name As String, ByVal realComposants As ComposantCollection)
                MyBase.New(name, realComposants)
            End Sub

            ''' <summary>
            ''' The base setup comes first, so the base components already exist when InitComp runs
            ''' for each deck.
            ''' </summary>
            Public Overrides Sub InitVirtualComposants(ByVal parent As Controllers.Controller)
                MyBase.InitVirtualComposants(parent)

                ' Enum.GetValues returns decks A to D in order, so InitComp runs four times.
                For Each d As Decks In [Enum].GetValues(GetType(Decks))
                    InitComp(d)
                Next
            End Sub
#End Region

#Region "InitComposantsVariable()"
#End Region

#Region "Configuration Management"
#Region "Save"
#End Region
#End Region
        End Class
#End Region
#End Region
    End Class
End Namespace
