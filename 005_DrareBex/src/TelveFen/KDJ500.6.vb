' Builds the KDJ500 Traktor presets as nested classes. A base preset supplies deck enums, a
' factory that creates a component from a type and MIDI keys, and a helper that writes a deck's
' number onto the channel of every note event of a component. Each derived preset first runs the
' base virtual-component setup and then changes the results. One preset walks the whole component
' tree and strips soft takeover and inbound notes from potentiometers. Another rebuilds each
' deck's pitch potentiometer around control change 0x44 on that deck's channel.
Imports TelveFenNET_DLL
Imports TelveFenNET_DLL.Actionners
Imports TelveFenNET_DLL.Networks
Imports TelveFenNET_DLL.Midi.Types

Namespace TelveFen
#Region "Partial"
    Partial Public Class KDJ500
        Inherits Controllers.Controller

#Region "Preset"
#Region "Traktor Base Preset"
        Partial Private Class TraktorBasePreset
            Inherits Controllers.ControllerPreset

#Region "Init Virtual Composants"
            ''' <summary>
            ''' Numeric values 0 to 3 matter: SetCompChannel turns the deck into its number and uses
            ''' it as the MIDI channel, so deck A is channel value 0 and deck D is value 3.
            ''' </summary>
            Protected Enum Decks
                A = 0
                B = 1
                C = 2
                D = 3
            End Enum

            ''' <summary>
            ''' Pairs deck A with C as 0 and deck B with D as 1.
            ''' </summary>
            Protected Enum DecksPair
                AC = 0
                BD = 1
            End Enum
#End Region

#Region "Init Real Composants"
            ''' <summary>
            ''' Chooses the constructor from CompType. Button, Led and Potentiometer use only Key1,
            ''' Encoder uses all three keys, and Group uses none. Keys that are not given default to
            ''' 0.
            ''' </summary>
            Protected Function CreateComposant(ByVal CompType As Composant.ComposantType, ByVal name As String, Optional ByVal Key1 As Byte = 0, Optional ByVal Key2 As Byte = 0, Optional ByVal Key3 As Byte = 0) As Composant
                Dim Comp As Composant = Nothing

                Select Case CompType
                    Case Composant.ComposantType.Button
                        Comp = New Button(name, Key1)

                    Case Composant.ComposantType.Encoder
                        Comp = New Encoder(name, Key1, Key2, Key3, Nothing)

                    Case Composant.ComposantType.Group
                        Comp = New Group(name, Nothing)

                    Case Composant.ComposantType.Led
                        Comp = New Led(name, Key1, Nothing)

                    Case Composant.ComposantType.Potentiometer
                        Comp = New Potentiometer(name, Key1, Nothing)

                    ' An unrecognised type throws instead of returning Nothing, so callers always
                    ' get a component back.
                    Case Else
                        Throw New Exception("Unknown Composant Type.")

                End Select

                Return Comp
            End Function

            ''' <summary>
            ''' Inbound and outbound events both get the same deck channel, so a component listens
            ''' and answers on one channel.
            ''' </summary>
            Protected Sub SetCompChannel(ByVal Comp As Composant, ByVal Deck As TraktorBasePreset.Decks)
                For Each ne As NoteEvent In Comp.NotesIn
                    ' Deck.ToString("d") gives the numeric text. For deck C, "2" parses to the
                    ' Channel value 2, and CByte stores 2.
                    ne.Channel = CByte([Enum].Parse(GetType(Midi.Types.Channel), Deck.ToString("d")))
                Next

                For Each ne As NoteEvent In Comp.NotesOut
                    ne.Channel = CByte([Enum].Parse(GetType(Midi.Types.Channel), Deck.ToString("d")))
                Next
            End Sub
#End Region

#Region "InitVirtualComposants()"
#End Region

#Region "InitRealComposants()"
#End Region

#Region "InitComposantsVariable()"
#End Region

#Region "Configuration Management"
#Region "Save"
#End Region
#End Region
        End Class
#End Region

#Region "Traktor Default Preset"
        ''' <summary>
        ''' Adds only a constructor, so it keeps the base preset's behaviour.
        ''' </summary>
        <Serializable()> _
        Private Class TraktorDefault
            Inherits TraktorBasePreset

#Region "Init Virtual Composants"
#End Region

#Region "Init Real Composants"
#End Region

#Region "Init Composants Variables"
            Public Sub New(ByVal name As String, ByVal realComposants As ComposantCollection)
                MyBase.New(name, realComposants)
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

#Region "Traktor Default Preset With No Soft Take Over"
        ''' <summary>
        ''' Turns off soft takeover on the potentiometers it finds and removes their inbound notes,
        ''' leaving only their outbound events.
        ''' </summary>
        <Serializable()> _
        Private Class TraktorDefaultPresetWithNoSoftTakeOver
            Inherits TraktorBasePreset

#Region "Init Virtual Composants"
            Public Sub New(ByVal name As String, ByVal realComposants As ComposantCollection)
                MyBase.New(name, realComposants)
            End Sub
#End Region

#Region "Init Real Composants"
            ''' <summary>
            ''' The base setup runs first, so the parent's virtual components exist before this
            ''' preset walks them.
            ''' </summary>
            Public Overrides Sub InitVirtualComposants(ByVal parent As Controllers.Controller)
                MyBase.InitVirtualComposants(parent)
                InitComposantCollection(parent.VirtualComposants)
            End Sub

            ''' <summary>
            ''' Recursive visit of one component. The type test is exact, so a class derived from
            ''' Potentiometer is left unchanged.
            ''' </summary>
            Private Sub InitComposant(ByVal Comp As Composant)

                If Comp.GetType.Equals(GetType(Potentiometer)) Then
                    With DirectCast(Comp, Potentiometer)
                        .SoftTakeover = False
                        .NotesIn.Clear()
                    End With
                End If

                ' A component enumerates its child collections, and each one is walked in the same
                ' way.
                For Each co As ComposantCollection In Comp
                    InitComposantCollection(co)
                Next

                ' Groups also hold linked components, which are reached through this separate
                ' path. Visiting one twice gives the same result, because the changes repeat the
                ' same values.
                If Comp.GetType.Equals(GetType(Group)) Then
                    With DirectCast(Comp, Group)
                        For Each c As NameAndComposant In .LinkedComposants
                            InitComposant(c.Composant)
                        Next
                    End With
                End If
            End Sub

            Private Sub InitComposantCollection(ByVal CompCol As ComposantCollection)
                For Each Comp As Composant In CompCol
                    InitComposant(Comp)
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

#Region "Traktor Default Preset2"
        ''' <summary>
        ''' Redefines only the pitch potentiometer of every deck and leaves the other base
        ''' components as they are.
        ''' </summary>
        <Serializable()> _
        Private Class TraktorDefaultPreset2
            Inherits TraktorBasePreset

#Region "Init Virtual Composants"
            Public Sub New(ByVal name As String, ByVal realComposants As ComposantCollection)
                MyBase.New(name, realComposants)
            End Sub

            Public Overrides Sub InitVirtualComposants(ByVal parent As Controllers.Controller)
                MyBase.InitVirtualComposants(parent)

                ' Enum.GetValues returns A, B, C and D, so every deck's pitch is rebuilt.
                For Each d As Decks In [Enum].GetValues(GetType(Decks))
                    InitPitch(d)
                Next
            End Sub

            ''' <summary>
            ''' Replaces the pitch note lists with one control change 0x44 event each. Channel1 is
            ''' only an initial value, because SetCompChannel overwrites it afterwards.
            ''' </summary>
            Private Sub InitPitch(ByVal Deck As Decks)
                With _Pot_Pitch(Deck)
                    .SoftTakeover = True
                    .IsEndless = False
                    With .NotesOut
                        .Clear()
                        ' The outbound list holds the same event as the inbound one, so the pitch
                        ' control sends and receives on CC 0x44.
                        .Add(New NoteEvent(NoteEvent.EventType.Send, NoteEvent.NoteFuncType.ControlChange, Channel.Channel1, &H44, NoteEvent.CompareSourceType.SourceData1, NoteEvent.OperationType.Equal, NoteEvent.CompareSourceType.None, 0))
                    End With
                    With .NotesIn
                        .Clear()
                        .Add(New NoteEvent(NoteEvent.EventType.Send, NoteEvent.NoteFuncType.ControlChange, Channel.Channel1, &H44, NoteEvent.CompareSourceType.SourceData1, NoteEvent.OperationType.Equal, NoteEvent.CompareSourceType.None, 0))
                    End With
                End With

                ' Must run after the events are added, or the new events would stay on Channel1.
                ' For deck B, both events end up on channel value 1.
                SetCompChannel(_Pot_Pitch(Deck), Deck)
            End Sub
#End Region

#Region "Init Real Composants"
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
#End Region
End Namespace
