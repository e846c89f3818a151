' Describes one controller model for the shared controller framework. The constructor passes the
' model name to the base, builds the physical component list, then the presets, then the options.
' Presets come after components because each preset is handed the component list when it is
' created. Every component is named after an enum member and given a numeric id, and four timers
' with on/off step sequences are added to the same list. InitKDJ talks to the unit itself: it can
' flash LEDs, reads firmware details, sends encoder settings and reads back button and pot states,
' and a per-instance Static flag limits the LED work to the first call.
Imports TelveFenNET_DLL.Controllers.Controller
Imports TelveFenNET_DLL.Midi.Converter
Imports TelveFenNET_DLL.Actionners
Imports TelveFenNET_DLL.Midi
Imports TelveFenNET_DLL.Midi.Types
Imports TelveFenNET_DLL.Core
Imports TelveFenNET_DLL

Namespace TelveFen

    ''' <summary>
    ''' Represents a controller TelveFen
    ''' </summary>
    <Serializable()> Partial Public Class KDJ500

        Inherits TelveFenNET_DLL.Controllers.Controller

#Region "CONSTANTES"

        ''' <summary>
        ''' Model name handed to the base constructor by every instance of this class.
        ''' </summary>
        Private Const _InternalName As String = "KDJ500" 'do not modify this

        ''' <summary>
        ''' LED count, 16. InitKDJ loops j from 0 to 15 and passes each value through CByte as an
        ''' LED number, so a count above 256 would make CByte throw.
        ''' </summary>
        Const _LedNumber As ULong = &H10 'ce que peut supporter l'unite

#End Region

#Region "ATTRIBUTES"

        ''' <summary>
        ''' Declared WithEvents so handler methods can subscribe to its events with Handles clauses.
        ''' </summary>
        Private WithEvents _FT As FTD2XX

        ''' <summary>
        ''' Keeps references to the four timers that InitRealComposants creates and also adds to
        ''' RealComposants; each stays Nothing until that method runs.
        ''' </summary>
        Private _SynchroBlinkAB As TelveFenNET_DLL.Actionners.ExtTimer = Nothing
        Private _SynchroDoubleBlinkAB As TelveFenNET_DLL.Actionners.ExtTimer = Nothing
        Private _SynchroBlinkCD As TelveFenNET_DLL.Actionners.ExtTimer = Nothing
        Private _SynchroDoubleBlinkCD As TelveFenNET_DLL.Actionners.ExtTimer = Nothing

        ''' <summary>
        ''' Set by InitHandlesRealComposants before it attaches handlers, so later calls return at
        ''' once.
        ''' </summary>
        Private _HandlesRealCompsAdded As Boolean = False
        Private _HandlesVirtualCompsAdded As Boolean = False

        Private disposedValue As Boolean = False

#End Region

#Region "PROPERTIES"



#End Region

#Region "CONSTRUCTEURS"

        ''' <summary>
        ''' Builds an instance with an empty serial number and runs the same initialisation as the
        ''' other constructor.
        ''' </summary>
        Public Sub New()
            Me.New("")
        End Sub

        ''' <summary>
        ''' Order matters here. InitPresets hands Me.RealComposants() to every preset, so the
        ''' components must exist first. InitOptions runs last and clears whatever Options held
        ''' before refilling it.
        ''' </summary>
        Public Sub New(ByVal serialNumber As String)

            MyBase.New(_InternalName, serialNumber)

            Me.InitRealComposants()
            Me.InitPresets()
            Me.InitOptions()


        End Sub

#End Region

#Region "METHODES"
        ''' <summary>
        ''' Registers six presets, each built over the current component list and given a two-line
        ''' description joined by CrLf, then makes the first one the active preset.
        ''' </summary>
        Private Sub InitPresets()
            Dim Defaultpreset As New TraktorProDefaultPreset(("TraktorPro 1.0.1 (Default)"), Me.RealComposants())
            Defaultpreset.Description = ("TraktorPro default" + ControlChars.CrLf + "4 decks, led feedback, softtakeover, beatmonitor, hotplug, ...")

            Me.Presets.Add(Defaultpreset)

            Dim DefaultTraktorPro2 As New TraktorProDefaultPreset2(("TraktorPro 1.0.1 (2)"), Me.RealComposants())
            DefaultTraktorPro2.Description = ("TraktorPro default" + ControlChars.CrLf + "Traktor Pro default preset, but pitch work like in konverter")

            Me.Presets.Add(DefaultTraktorPro2)

            Dim DefaultTraktor As New TraktorDefault(("Traktor 3.4 (Default)"), Me.RealComposants())
            DefaultTraktor.Description = ("Traktor default" + ControlChars.CrLf + "4 decks, led feedback, softtakeover, beatmonitor, hotplug, ...")

            Me.Presets.Add(DefaultTraktor)


            Dim DefaultTraktorPresetWithNoSoftTakeOver As New TraktorDefaultPresetWithNoSoftTakeOver(("Traktor 3.4 (Default) With no SoftTakeOver"), Me.RealComposants())
            DefaultTraktorPresetWithNoSoftTakeOver.Description = ("Traktor default with no SoftTakeover" + ControlChars.CrLf + "4 decks, led feedback, beatmonitor, hotplug, ...")
            Me.Presets.Add(DefaultTraktorPresetWithNoSoftTakeOver)


            Dim DefaultTraktorNew As New TraktorDefaultPreset2(("Traktor 3.4 (2)"), Me.RealComposants())
            DefaultTraktorNew.Description = ("Traktor (preset 2)" + ControlChars.CrLf + "Traktor default preset, but pitch work like in konverter")
            Me.Presets.Add(DefaultTraktorNew)


            Dim AblteonLivePreset As New AbletonLivePreset(("Ableton Live (Beta)"), Me.RealComposants())
            AblteonLivePreset.Description = "Ableton Live Preset (Beta, use it only for testing)"
            Me.Presets.Add(AblteonLivePreset)


            ' The selection points at the object created first, not at a position in the list.
            Me.Presets.PresetSelected = Defaultpreset
        End Sub
        ''' <summary>
        ''' Brings the unit into a known state. In VB a Static local in an instance method is kept
        ''' per instance, so the start-up flash and the LED-off pass run only on this object's first
        ''' call. The firmware queries, encoder settings and state reads repeat on every call.
        ''' </summary>
        Private Sub InitKDJ()

            Static done As Boolean = False

            ' Runs only when the option is on and this is the first call. LEDs are switched off
            ' first, so the flash starts from all dark.
            If Me.Options("All Leds Off On Init").Value And Not done Then
                Dim j As Integer
                For j = 0 To (Me._LedNumber - 1)

                    'on eteint
                    Me.SetLedState(CByte(j), False)

                Next j
                Dim i As Integer
                ' Six flash cycles (i = 0 to 5), each with a 50 ms on and a 50 ms off, so about
                ' 600 ms of Thread.Sleep blocking the calling thread.
                For i = &H0 To &H5
                    For j = &H0 To (Me._LedNumber - 1)

                        Me.SetLedState(CByte(j), True)

                    Next j
                    System.Threading.Thread.Sleep(50)
                    For j = &H0 To (Me._LedNumber - 1)

                        Me.SetLedState(CByte(j), False)

                    Next j
                    System.Threading.Thread.Sleep(50)
                Next i

            End If
            ' These firmware queries are sent on every call, not only the first.
            Me.GetFirmwareProduct()
            Me.GetFirmwareCreator()
            Me.GetFirmwareVersion()
            Me.GetFirmwareDate()


            ' Seven encoder parameters are sent to the unit, then read back straight away with
            ' GetEncsSettings.
            Me.SetEncsSettings(4, 15, &HA0, 0, &H40, 0, &H66)

            Me.GetEncsSettings()

            ' First call only: all 16 LEDs are switched off again whether or not the flash ran, so
            ' the unit starts dark either way.
            If Not done Then

                Dim j As Integer
                For j = 0 To (Me._LedNumber - 1)

                    'on eteint
                    Me.SetLedState(CByte(j), False)

                Next j

            End If


            ' Reads the current button states, then each pot in KDJPotType, so the controller's
            ' values match the hardware before use.
            Me.GetBtnsStates()


            Dim PotType As KDJPotType

            ' Enum.GetValues returns every declared member, so adding a member to KDJPotType adds
            ' a read here without other changes.
            For Each PotType In [Enum].GetValues(GetType(KDJPotType))
                Me.GetPotValue(PotType)
            Next

            ' Set only at the end, so if any earlier call throws, the next call repeats the
            ' first-time LED work.
            done = True
        End Sub


        ''' <summary>
        ''' Rebuilds RealComposants from scratch. Each component's name is its enum member name,
        ''' since ToString("g") gives the name, e.g. "pot_crossfader". The number after the name is
        ''' the id given to the constructor. A Button and a Led for the same control share an id:
        ''' button_pfl_A and led_pfl_A both use &amp;H2C. Different kinds can also reuse a number,
        ''' as pot_crossfader and button_shift_A both use &amp;HD.
        ''' </summary>
        Private Sub InitRealComposants()

            Dim Composant As TelveFenNET_DLL.Actionners.Composant

            With Me.RealComposants

                'on supprime tout
                .Clear()

                Composant = New TelveFenNET_DLL.Actionners.Potentiometer(KDJPotType.pot_crossfader.ToString("g"), &HD)
                .Add(Composant)
                Composant = New TelveFenNET_DLL.Actionners.Potentiometer(KDJPotType.pot_volume_A.ToString("g"), &HB)
                .Add(Composant)
                Composant = New TelveFenNET_DLL.Actionners.Potentiometer(KDJPotType.pot_volume_B.ToString("g"), &HC)
                .Add(Composant)
                Composant = New TelveFenNET_DLL.Actionners.Potentiometer(KDJPotType.pot_one_A.ToString("g"), &H4)
                .Add(Composant)
                Composant = New TelveFenNET_DLL.Actionners.Potentiometer(KDJPotType.pot_two_A.ToString("g"), &H3)
                .Add(Composant)
                Composant = New TelveFenNET_DLL.Actionners.Potentiometer(KDJPotType.pot_three_A.ToString("g"), &H2)
                .Add(Composant)
                Composant = New TelveFenNET_DLL.Actionners.Potentiometer(KDJPotType.pot_one_B.ToString("g"), &H8)
                .Add(Composant)
                Composant = New TelveFenNET_DLL.Actionners.Potentiometer(KDJPotType.pot_two_B.ToString("g"), &H7)
                .Add(Composant)
                Composant = New TelveFenNET_DLL.Actionners.Potentiometer(KDJPotType.pot_three_B.ToString("g"), &H6)
                .Add(Composant)

                Composant = New TelveFenNET_DLL.Actionners.Button(KDJBtnType.button_pfl_A.ToString("g"), &H2C)
                .Add(Composant)

                Composant = New TelveFenNET_DLL.Actionners.Led(KDJLedType.led_pfl_A.ToString("g"), (&H2C))
                .Add(Composant)

                Composant = New TelveFenNET_DLL.Actionners.Button(KDJBtnType.button_pfl_B.ToString("g"), &H2E)
                .Add(Composant)

                Composant = New TelveFenNET_DLL.Actionners.Led(KDJLedType.led_pfl_B.ToString("g"), &H2E)
                .Add(Composant)

                Composant = New TelveFenNET_DLL.Actionners.Button(KDJBtnType.button_pot_bank_A.ToString("g"), &H14)
                .Add(Composant)

                Composant = New TelveFenNET_DLL.Actionners.Led(KDJLedType.led_pot_bank_A.ToString("g"), &H14)
                .Add(Composant)

                Composant = New TelveFenNET_DLL.Actionners.Button(KDJBtnType.button_pot_bank_B.ToString("g"), &H28)
                .Add(Composant)

                Composant = New TelveFenNET_DLL.Actionners.Led(KDJLedType.led_pot_bank_B.ToString("g"), &H28)
                .Add(Composant)


                Composant = New TelveFenNET_DLL.Actionners.Potentiometer(KDJPotType.pot_four_A.ToString("g"), &H1)
                .Add(Composant)
                Composant = New TelveFenNET_DLL.Actionners.Potentiometer(KDJPotType.pot_four_B.ToString("g"), &H5)
                .Add(Composant)

                Composant = New TelveFenNET_DLL.Actionners.Button(KDJBtnType.button_bank_A.ToString("g"), &H0)
                .Add(Composant)

                Composant = New TelveFenNET_DLL.Actionners.Button(KDJBtnType.button_one_A.ToString("g"), &H1)
                .Add(Composant)

                Composant = New TelveFenNET_DLL.Actionners.Led(KDJLedType.led_one_A.ToString("g"), (&H1))
                .Add(Composant)

                Composant = New TelveFenNET_DLL.Actionners.Button(KDJBtnType.button_two_A.ToString("g"), &H2)
                .Add(Composant)

                Composant = New TelveFenNET_DLL.Actionners.Led(KDJLedType.led_two_A.ToString("g"), &H2)
                .Add(Composant)

                Composant = New TelveFenNET_DLL.Actionners.Button(KDJBtnType.button_three_A.ToString("g"), &H3)
                .Add(Composant)

                Composant = New TelveFenNET_DLL.Actionners.Led(KDJLedType.led_three_A.ToString("g"), &H3)
                .Add(Composant)

                Composant = New TelveFenNET_DLL.Actionners.Button(KDJBtnType.button_four_A.ToString("g"), &H4)
                .Add(Composant)

                Composant = New TelveFenNET_DLL.Actionners.Led(KDJLedType.led_four_A.ToString("g"), &H4)
                .Add(Composant)

                Composant = New TelveFenNET_DLL.Actionners.Button(KDJBtnType.button_shift_A.ToString("g"), &HD)
                .Add(Composant)


                Composant = New TelveFenNET_DLL.Actionners.Button(KDJBtnType.button_stop_A.ToString("g"), &HE)
                .Add(Composant)

                Composant = New TelveFenNET_DLL.Actionners.Led(KDJLedType.led_stop_A.ToString("g"), &HE)
                .Add(Composant)

                Composant = New TelveFenNET_DLL.Actionners.Button(KDJBtnType.button_play_A.ToString("g"), &H10)
                .Add(Composant)

                Composant = New TelveFenNET_DLL.Actionners.Led(KDJLedType.led_play_A.ToString("g"), &H10)
                .Add(Composant)

                Composant = New TelveFenNET_DLL.Actionners.Button(KDJBtnType.button_lever_A.ToString("g"), &H12)
                .Add(Composant)

                Composant = New TelveFenNET_DLL.Actionners.Button(KDJBtnType.button_select_A.ToString("g"), &H30)
                .Add(Composant)

                ' Encoders take three numbers instead of one, e.g. &H34, &H67 and &H66 for
                ' encoder_track_A.
                Composant = New TelveFenNET_DLL.Actionners.Encoder(KDJEncType.encoder_track_A.ToString("g"), &H34, &H67, &H66)
                .Add(Composant)

                Composant = New TelveFenNET_DLL.Actionners.Encoder(KDJEncType.encoder_jog_A.ToString("g"), &H62, &H61, &H60)
                .Add(Composant)

                Composant = New TelveFenNET_DLL.Actionners.Potentiometer(KDJPotType.pot_pitch_A.ToString("g"), &H9)
                .Add(Composant)

                'B

                Composant = New TelveFenNET_DLL.Actionners.Button(KDJBtnType.button_bank_B.ToString("g"), &H31)
                .Add(Composant)

                Composant = New TelveFenNET_DLL.Actionners.Button(KDJBtnType.button_one_B.ToString("g"), &H17)
                .Add(Composant)

                Composant = New TelveFenNET_DLL.Actionners.Led(KDJLedType.led_one_B.ToString("g"), &H17)
                .Add(Composant)

                Composant = New TelveFenNET_DLL.Actionners.Button(KDJBtnType.button_two_B.ToString("g"), &H18)
                .Add(Composant)

                Composant = New TelveFenNET_DLL.Actionners.Led(KDJLedType.led_two_B.ToString("g"), &H18)
                .Add(Composant)

                Composant = New TelveFenNET_DLL.Actionners.Button(KDJBtnType.button_three_B.ToString("g"), &H19)
                .Add(Composant)

                Composant = New TelveFenNET_DLL.Actionners.Led(KDJLedType.led_three_B.ToString("g"), &H19)
                .Add(Composant)

                Composant = New TelveFenNET_DLL.Actionners.Button(KDJBtnType.button_four_B.ToString("g"), &H1A)
                .Add(Composant)

                Composant = New TelveFenNET_DLL.Actionners.Led(KDJLedType.led_four_B.ToString("g"), &H1A)
                .Add(Composant)

                Composant = New TelveFenNET_DLL.Actionners.Button(KDJBtnType.button_shift_B.ToString("g"), &H23)
                .Add(Composant)


                Composant = New TelveFenNET_DLL.Actionners.Button(KDJBtnType.button_stop_B.ToString("g"), &H24)
                .Add(Composant)

                Composant = New TelveFenNET_DLL.Actionners.Led(KDJLedType.led_stop_B.ToString("g"), &H24)
                .Add(Composant)

                Composant = New TelveFenNET_DLL.Actionners.Button(KDJBtnType.button_play_B.ToString("g"), &H26)
                .Add(Composant)

                Composant = New TelveFenNET_DLL.Actionners.Led(KDJLedType.led_play_B.ToString("g"), &H26)
                .Add(Composant)

                Composant = New TelveFenNET_DLL.Actionners.Button(KDJBtnType.button_lever_B.ToString("g"), &H2A)
                .Add(Composant)

                ' Uses &H31, the same number as button_bank_B above.
                Composant = New TelveFenNET_DLL.Actionners.Button(KDJBtnType.button_select_B.ToString("g"), &H31)
                .Add(Composant)

                Composant = New TelveFenNET_DLL.Actionners.Encoder(KDJEncType.encoder_track_B.ToString("g"), &H38, &H6B, &H6A)
                .Add(Composant)

                Composant = New TelveFenNET_DLL.Actionners.Encoder(KDJEncType.encoder_jog_B.ToString("g"), &H65, &H64, &H63)
                .Add(Composant)

                Composant = New TelveFenNET_DLL.Actionners.Potentiometer(KDJPotType.pot_pitch_B.ToString("g"), &HA)
                .Add(Composant)

            End With

            'on supprime tout

            For Each Composant In Me.RealComposants

                ' Every component added above gets exactly one NoteEvent in and one out, both with
                ' the same arguments, and these replace any events its constructor set. The timers
                ' are added after this loop, so they never receive these events.
                With Composant

                    .NotesIn.Clear()
                    .NotesIn.Add(New NoteEvent(NoteEvent.EventType.Prot_Type_Is_Equal_To, NoteEvent.NoteFuncType. _
                                               Off_OR_Nothing, Nothing, Nothing, _
                                               NoteEvent.CompareSourceType.Data0, _
                                            NoteEvent.OperationType.Equal_To, NoteEvent. _
                                                CompareSourceType.B_Type, Nothing))
                    'faut mettre quelque chose
                    .NotesOut.Clear()
                    .NotesOut.Add(New NoteEvent(NoteEvent.EventType.Prot_Type_Is_Equal_To, NoteEvent.NoteFuncType. _
                                               Off_OR_Nothing, Nothing, Nothing, _
                                               NoteEvent.CompareSourceType.Data0, _
                                            NoteEvent.OperationType.Equal_To, NoteEvent. _
                                                CompareSourceType.B_Type, Nothing))
                End With
            Next

            ' The timers go into the same component list. Each step sequence sums to one period.
            ' The AB blink is 500 + 500 = 1000, and the AB double blink is 150 + 150 + 150 + 550 =
            ' 1000. The CD blink is 250 + 250 = 500, and the CD double blink is 75 + 75 + 75 + 275
            ' = 500. So the CD patterns run at half the AB period, and each double blink has the
            ' same period as its single blink.
            With Me.RealComposants

                'le timer sync
                Me._SynchroBlinkAB = New ExtTimer("SynchroBlinkAB")
                Me._SynchroBlinkAB.Mode = ExtTimer.TimerType.On_Off
                With Me._SynchroBlinkAB.TimerEvents
                    .Clear()
                    .Add(New ExtTimerEvent(ExtTimerEvent.EventType.Turn_Off, &H1F4, 0))
                    .Add(New ExtTimerEvent(ExtTimerEvent.EventType.Turn_On, &H1F4, 0))
                End With
                .Add(Me._SynchroBlinkAB)

                Me._SynchroDoubleBlinkAB = New ExtTimer("SynchroDoubleBlinkAB")
                Me._SynchroDoubleBlinkAB.Mode = ExtTimer.TimerType.On_Off
                With Me._SynchroDoubleBlinkAB.TimerEvents
                    .Clear()
                    .Add(New ExtTimerEvent(ExtTimerEvent.EventType.Turn_Off, &H96, 0))
                    .Add(New ExtTimerEvent(ExtTimerEvent.EventType.Turn_On, &H96, 0))
                    .Add(New ExtTimerEvent(ExtTimerEvent.EventType.Turn_Off, &H96, 0))
                    .Add(New ExtTimerEvent(ExtTimerEvent.EventType.Turn_On, &H226, 0))
                End With
                .Add(Me._SynchroDoubleBlinkAB)

                Me._SynchroBlinkCD = New ExtTimer("SynchroBlinkCD")
                Me._SynchroBlinkCD.Mode = ExtTimer.TimerType.On_Off
                With Me._SynchroBlinkCD.TimerEvents
                    .Clear()
                    .Add(New ExtTimerEvent(ExtTimerEvent.EventType.Turn_Off, &HFA, 0))
                    .Add(New ExtTimerEvent(ExtTimerEvent.EventType.Turn_On, &HFA, 0))
                End With
                .Add(Me._SynchroBlinkCD)

                Me._SynchroDoubleBlinkCD = New ExtTimer("SynchroDoubleBlinkCD")
                Me._SynchroDoubleBlinkCD.Mode = ExtTimer.TimerType.On_Off
                With Me._SynchroDoubleBlinkCD.TimerEvents
                    .Clear()
                    .Add(New ExtTimerEvent(ExtTimerEvent.EventType.Turn_Off, &H4B, 0))
                    .Add(New ExtTimerEvent(ExtTimerEvent.EventType.Turn_On, &H4B, 0))
                    .Add(New ExtTimerEvent(ExtTimerEvent.EventType.Turn_Off, &H4B, 0))
                    .Add(New ExtTimerEvent(ExtTimerEvent.EventType.Turn_On, &H113, 0))
                End With
                .Add(Me._SynchroDoubleBlinkCD)

                ' Mode is set again once all four timers are in the list; each was already set to
                ' On_Off when it was created.
                Me._SynchroBlinkAB.Mode = ExtTimer.TimerType.On_Off
                Me._SynchroDoubleBlinkAB.Mode = ExtTimer.TimerType.On_Off

                Me._SynchroBlinkCD.Mode = ExtTimer.TimerType.On_Off
                Me._SynchroDoubleBlinkCD.Mode = ExtTimer.TimerType.On_Off

            End With


        End Sub

        ''' <summary>
        ''' Moves the entries of DefaultOptions into Options one at a time. It always takes index 0,
        ''' so removing an item never makes the loop skip the next one. The loop ends when Count
        ''' reaches 0, because a nonzero Integer converts to True. The collection obtained from
        ''' DefaultOptions is left empty.
        ''' </summary>
        Private Sub InitOptions()
            Me.Options.Clear()


            Dim MyOptions As Controllers.ControllerOptionCollection = Me.DefaultOptions

            While MyOptions.Count

                Dim o As Controllers.ControllerOption = MyOptions(0)

                MyOptions.RemoveAt(0)

                Me.Options.Add(o)

            End While
        End Sub

        ''' <summary>
        ''' Attaches handlers to the real components once per instance by passing RealComposants to
        ''' the overload that takes a collection. The flag is set before that call, so if the
        ''' overload fails, a later call does not retry it.
        ''' </summary>
        Private Sub InitHandlesRealComposants()

            If Me._HandlesRealCompsAdded Then
                Exit Sub
            End If

            Me._HandlesRealCompsAdded = True

            Me.InitHandlesRealComposants(Me.RealComposants)
        End Sub

#End Region

    End Class

End Namespace
