' Drives a USB controller board through an FTD2XX device. It builds the board's buttons, LEDs,
' potentiometers, encoders and blink timers as named composants. It sends 8-byte command frames
' and turns the board's 8-byte replies and events back into composant changes. Each frame has a
' command code in byte 0 and a CRC of bytes 0 to 6 in byte 7, written by CalculateCRC and checked
' by TestCRC. The Get methods only send a request; the answer arrives later in OnMessage, which
' dispatches on byte 0. Enum member names double as composant names, so every lookup by name
' depends on the two staying identical.
Imports System.Threading
Imports TelveFenNET_DLL
Imports TelveFenNET_DLL.Controllers
Imports TelveFenNET_DLL.Controllers.Presets
Imports TelveFenNET_DLL.Actionners.Composants
Imports TelveFenNET_DLL.Actionners.Midi
Imports TelveFenNET_DLL.Controllers.Options
Imports TelveFenNET_DLL.Actionners

''' <summary>
''' Controller subclass whose hardware composants live in the inherited RealComposants collection
''' and whose device traffic all goes through _FT, under the inherited SyncRoot lock.
''' </summary>
<Serializable()> _
Public Class KDJ500
    Inherits Controller

#Region "Declaration"
    'General Params
    Private Const _InternalName As String = "KDJ500"
    ''' <summary>
    ''' Set in the constructor to the number of KDJLedType names (16). InitKDJ loops integers from 0
    ''' to _LedsCount - 1 and passes them as LED values, so the LED enum values must stay contiguous
    ''' from 0.
    ''' </summary>
    Private _LedsCount As Integer = 0
    ''' <summary>
    ''' One entry per LED, filled with False by the constructor. It holds the whole LED picture,
    ''' because each SetLedState call rebuilds and sends the complete LED frame from it rather than
    ''' a single LED change.
    ''' </summary>
    Private _LedsState As New Dictionary(Of KDJLedType, Boolean)
    ''' <summary>
    ''' Guards _LedsState between SetLedState, SendLedsStates and GetInformations, which can run on
    ''' different threads.
    ''' </summary>
    Private _LedsStateLock As New Object
    ''' <summary>
    ''' Created on the first Connect and set to Nothing by Dispose. WithEvents lets the Handles
    ''' clauses below bind OnConnect, OnDisconnect, OnMessage, OnErrorMessage and OnUnPlug to it.
    ''' </summary>
    Private WithEvents _FT As FTD2XX.FTD2XX

    'SynchroTimer
    Private _SynchroBlinkAB As ExtTimer = Nothing
    ''' <summary>
    ''' Repeating blink patterns built in InitRealComposants and added to RealComposants so presets
    ''' can drive LEDs from them. Each AB pattern has exactly twice the cycle length of the matching
    ''' CD pattern.
    ''' </summary>
    Private _SynchroDoubleBlinkAB As ExtTimer = Nothing
    Private _SynchroBlinkCD As ExtTimer = Nothing
    Private _SynchroDoubleBlinkCD As ExtTimer = Nothing
    Private _SynchroQuickBlink As ExtTimer = Nothing
    Private _SynchroSlowBlink As ExtTimer = Nothing
    Private _SynchroTripleBlinkAB As ExtTimer = Nothing
    Private _SynchroTripleBlinkCD As ExtTimer = Nothing
    Private _SynchroFourBlinkAB As ExtTimer = Nothing
    Private _SynchroFourBlinkCD As ExtTimer = Nothing
#End Region

#Region "Structure et declaration des types"
    ''' <summary>
    ''' Each value is a bit position in the 32-bit word of a KDJ_BUTTONS_STATES reply and the button
    ''' index in byte 1 of press and release events. Channel A uses 0 to 15 and channel B uses 16 to
    ''' 31. The reserved entries get no composant and ButtonChange ignores them.
    ''' </summary>
    Public Enum KDJBtnType As Byte
        button_two_A = 0
        button_three_A = 1
        button_four_A = 2
        button_play_A = 3
        button_bank_A = 4
        button_shift_A = 5
        button_one_A = 6
        button_stop_A = 7
        reserved_track2_A = 8
        reserved_track1_A = 9
        reserved_jog2_A = 10
        reserved_jog1_A = 11
        button_lever_A = 12
        button_pfl_A = 13
        button_select_A = 14
        button_pot_bank_A = 15
        button_two_B = 16
        button_three_B = 17
        button_four_B = 18
        button_play_B = 19
        button_bank_B = 20
        button_shift_B = 21
        button_one_B = 22
        button_stop_B = 23
        reserved_track2_B = 24
        reserved_track1_B = 25
        reserved_jog2_B = 26
        reserved_jog1_B = 27
        button_lever_B = 28
        button_pfl_B = 29
        button_select_B = 30
        button_pot_bank_B = 31
    End Enum
    ''' <summary>
    ''' Codes sent or matched in byte 0 of a frame. Within a group the reply code is the base value,
    ''' the request is base + 1 and the setter is base + 2 (for example LED_STATE 64, GET 65, SET
    ''' 66). OnMessage matches the reply codes; the request methods send the GET and SET codes.
    ''' </summary>
    Public Enum KDJCommandType As Byte
        KDJ_ACK = 6I
        KDJ_UNK = 9I
        KDJ_NAK = 15I

        KDJ_TEST_POLL = 1I
        KDJ_READ_FAIL = 4I

        KDJ_FIRMWARE_PRODUCT = 16I
        KDJ_GET_FIRMWARE_PRODUCT = 17I
        KDJ_FIRMWARE_VERSION = 18I
        KDJ_GET_FIRMWARE_VERSION = 19I
        KDJ_FIRMWARE_DATE = 20I
        KDJ_GET_FIRMWARE_DATE = 21I
        KDJ_FIRMWARE_CREATOR = 22I
        KDJ_GET_FIRMWARE_CREATOR = 23I

        KDJ_CONTROLLER_MODE = 48I
        KDJ_GET_CONTROLLER_MODE = 49I
        KDJ_SET_CONTROLLER_MODE = 50I

        KDJ_LED_STATE = 64I
        KDJ_GET_LED_STATE = 65I
        KDJ_SET_LED_STATE = 66I
        KDJ_LEDS_STATES = 67I
        KDJ_GET_LEDS_STATES = 68I
        KDJ_SET_LEDS_STATES = 69I

        KDJ_POTENTIOMETER_VALUE = 70I
        KDJ_GET_POTENTIOMETER_VALUE = 71I

        KDJ_BUTTONS_STATES = 72I
        KDJ_GET_BUTTONS_STATES = 73I
        KDJ_BUTTON_CHANGE = 80I
        KDJ_BUTTON_PRESS = 81I
        KDJ_BUTTON_RELEASE = 82I
        KDJ_BUTTONS_SETTINGS = 83I
        KDJ_GET_BUTTONS_SETTINGS = 84I
        KDJ_SET_BUTTONS_SETTINGS = 85I

        KDJ_ENCODER_CHANGE = 96I
        KDJ_ENCODER_INCREMENT = 97I
        KDJ_ENCODER_DECREMENT = 98I
        KDJ_ENCODER_START = 99I
        KDJ_ENCODER_STOP = 100I
        KDJ_ENCODERS_SETTINGS = 101I
        KDJ_GET_ENCODERS_SETTINGS = 102I
        KDJ_SET_ENCODERS_SETTINGS = 103I

        KDJ_RECEIVE_MIDI_MESSAGE = 128I
        KDJ_MERGER_MODE = 129I
        KDJ_GET_MERGER_MODE = 130I
        KDJ_SET_MERGER_MODE = 131I

        KDJ_POTENTIOMETER_CHANGE = 112I

        KDJ_RESET = 255I
    End Enum
    ''' <summary>
    ''' Sent in byte 1 by SetControllerMode and read from byte 1 of a KDJ_CONTROLLER_MODE reply.
    ''' </summary>
    Public Enum KDJControllerModeType As Byte
        Master = 0
        Slave = 1
    End Enum
    ''' <summary>
    ''' Encoder index carried in byte 1 of encoder increment, decrement, start and stop events.
    ''' </summary>
    Public Enum KDJEncType As Byte
        encoder_track_A = 0
        encoder_jog_A = 1
        encoder_track_B = 2
        encoder_jog_B = 3
    End Enum
    ''' <summary>
    ''' Each value is the bit position of the LED in the LED word. Bits 0 to 7 are channel B and
    ''' bits 8 to 15 are channel A, which SendLedsStates places in frame bytes 2 and 1.
    ''' </summary>
    Public Enum KDJLedType As Byte
        'Channel B
        led_pot_bank_B = 0
        led_pfl_B = 1
        led_play_B = 2
        led_four_B = 3

        led_three_B = 4
        led_stop_B = 5
        led_one_B = 6
        led_two_B = 7

        'Channel A
        led_pot_bank_A = 8
        led_pfl_A = 9
        led_play_A = 10
        led_four_A = 11

        led_three_A = 12
        led_stop_A = 13
        led_one_A = 14
        led_two_A = 15
    End Enum
    ''' <summary>
    ''' Potentiometer index carried in byte 1 of value replies and change events, and sent in byte 1
    ''' by GetPotValue.
    ''' </summary>
    Public Enum KDJPotType As Byte
        pot_crossfader = 0
        pot_two_A = 1
        pot_three_A = 2
        pot_four_A = 3
        pot_pitch_A = 4
        pot_one_A = 5
        pot_volume_B = 6
        pot_volume_A = 7
        pot_three_B = 8
        pot_two_B = 9
        pot_four_B = 10
        pot_one_B = 11
        pot_pitch_B = 12
    End Enum
#End Region

#Region "Init"
    Public Sub New()
        Me.New("")
    End Sub
    ''' <summary>
    ''' The order matters. The LED dictionary must exist before anything sets an LED, and
    ''' InitPresets binds presets to RealComposants, so InitRealComposants must run first. Nothing
    ''' here opens the device; that waits for Connect.
    ''' </summary>
    Public Sub New(ByVal serialNumber As String)
        MyBase.New("KDJ500s", "KDJ500", serialNumber)

        ' With the 16 members of KDJLedType this gives 16. Enum.GetValues then seeds one False
        ' entry per LED.
        _LedsCount = [Enum].GetNames(GetType(KDJLedType)).Length
        Dim LedType As KDJLedType
        For Each LedType In [Enum].GetValues(GetType(KDJLedType))
            _LedsState.Add(LedType, False)
        Next

        InitRealComposants()
        InitPresets()
        InitOptions()
    End Sub
    ''' <summary>
    ''' Runs inside Connect, after the device is open, and holds SyncRoot throughout. It sends the
    ''' wanted controller mode and reads it back, flashes all LEDs once, and asks for firmware
    ''' details and encoder settings. It then requests current button and potentiometer states. The
    ''' Static flag is kept per instance, so the LED test and clearing run only on the first
    ''' connection; reconnects skip them.
    ''' </summary>
    Private Sub InitKDJ()
        SyncLock SyncRoot
            Static AlreadyInitialized As Boolean = False

            ' Gives each connection a fresh budget of retries in ControllerModeChange before it
            ' throws.
            _ControllerModeTryNumber = 0
            ' The read-back request that follows makes the board answer with KDJ_CONTROLLER_MODE,
            ' which ControllerModeChange compares against _ControllerMode.
            SetControllerMode(_ControllerMode)
            GetControllerMode()

            'Test on Leds
            If AlreadyInitialized = False Then
                Dim LedType As Integer
                ' The LED test first sets every LED off, then runs six cycles of all on for 50 ms
                ' and all off for 50 ms, about 600 ms in all. Each SetLedState sends a whole
                ' frame, so one pass over 16 LEDs sends 16 frames.
                For LedType = 0 To _LedsCount - 1
                    SetLedState(LedType, False)
                Next
                For CLN As Integer = 0 To 5
                    For LedType = 0 To _LedsCount - 1
                        SetLedState(LedType, True)
                    Next
                    Call Thread.Sleep(50)
                    For LedType = 0 To _LedsCount - 1
                        SetLedState(LedType, False)
                    Next
                    Call Thread.Sleep(50)
                Next

            End If

            ' These only send requests. The replies fill the _strKDJ_Firmware_ fields
            ' asynchronously in OnMessage, so GetInformations shows "[Unknown]" until they arrive.
            GetFirmwareProduct()
            GetFirmwareCreator()
            GetFirmwareVersion()
            GetFirmwareDate()

            ' Going by how OnMessage decodes the settings reply, byte 5 is the time before a stop
            ' is sent in ms (&H40 = 64 ms). Bit 0 of byte 6 selects double jog resolution, so the
            ' value 1 is logged as "Yes (72)". The read-back that follows only logs the board's
            ' answer.
            SetEncsSettings(&H4, &HF, &HA0, &H0, &H40, 1)
            GetEncsSettings()

            ' Leaves every LED off after the first-connection test so the composants start from a
            ' known dark state.
            If AlreadyInitialized = False Then
                Dim LedType As Integer
                For LedType = 0 To _LedsCount - 1
                    SetLedState(LedType, False)
                Next
            End If

            ' Asks the board for its current button and potentiometer states so composants start
            ' at the physical positions. The replies go through ButtonChange and
            ' PotentiometerSetInitValue.
            GetBtnsStates()

            For Each PotType As KDJPotType In [Enum].GetValues(GetType(KDJPotType))
                GetPotValue(PotType)
            Next

            AlreadyInitialized = True
        End SyncLock
    End Sub
    ''' <summary>
    ''' Rebuilds the hardware composant list under both locks. Each composant is named by its enum
    ''' member, which is the key ButtonChange, LedChange and the other lookups use later. The
    ''' numeric argument is the board's own number for the control; a button and its LED receive the
    ''' same number.
    ''' </summary>
    Private Sub InitRealComposants()
        SyncLock SyncRoot
            SyncLock RealComposants.SyncRoot
                RealComposants.Clear()
                ' ** REAL COMPOSANTS **
                'Button Bank
                'Bank A
                RealComposants.Add(New Potentiometer([Enum].GetName(GetType(KDJPotType), KDJPotType.pot_crossfader), &HD))

                RealComposants.Add(New Potentiometer([Enum].GetName(GetType(KDJPotType), KDJPotType.pot_volume_A), &HB))
                RealComposants.Add(New Potentiometer([Enum].GetName(GetType(KDJPotType), KDJPotType.pot_volume_B), &HC))

                'Deck A
                RealComposants.Add(New Potentiometer([Enum].GetName(GetType(KDJPotType), KDJPotType.pot_one_A), &H4))
                RealComposants.Add(New Potentiometer([Enum].GetName(GetType(KDJPotType), KDJPotType.pot_two_A), &H3))
                RealComposants.Add(New Potentiometer([Enum].GetName(GetType(KDJPotType), KDJPotType.pot_three_A), &H2))

                RealComposants.Add(New Potentiometer([Enum].GetName(GetType(KDJPotType), KDJPotType.pot_one_B), &H8))
                RealComposants.Add(New Potentiometer([Enum].GetName(GetType(KDJPotType), KDJPotType.pot_two_B), &H7))
                RealComposants.Add(New Potentiometer([Enum].GetName(GetType(KDJPotType), KDJPotType.pot_three_B), &H6))

                RealComposants.Add(New Button([Enum].GetName(GetType(KDJBtnType), KDJBtnType.button_pfl_A), &H2C))
                RealComposants.Add(New Led([Enum].GetName(GetType(KDJLedType), KDJLedType.led_pfl_A), &H2C))

                RealComposants.Add(New Button([Enum].GetName(GetType(KDJBtnType), KDJBtnType.button_pfl_B), &H2E))
                RealComposants.Add(New Led([Enum].GetName(GetType(KDJLedType), KDJLedType.led_pfl_B), &H2E))

                RealComposants.Add(New Button([Enum].GetName(GetType(KDJBtnType), KDJBtnType.button_pot_bank_A), &H14))
                RealComposants.Add(New Led([Enum].GetName(GetType(KDJLedType), KDJLedType.led_pot_bank_A), &H14))
                RealComposants.Add(New Button([Enum].GetName(GetType(KDJBtnType), KDJBtnType.button_pot_bank_B), &H28))
                RealComposants.Add(New Led([Enum].GetName(GetType(KDJLedType), KDJLedType.led_pot_bank_B), &H28))

                'Encoder
                RealComposants.Add(New Potentiometer([Enum].GetName(GetType(KDJPotType), KDJPotType.pot_four_A), &H1))
                RealComposants.Add(New Potentiometer([Enum].GetName(GetType(KDJPotType), KDJPotType.pot_four_B), &H5))

                'Button
                RealComposants.Add(New Button([Enum].GetName(GetType(KDJBtnType), KDJBtnType.button_bank_A), &H0))
                'Deck A
                RealComposants.Add(New Button([Enum].GetName(GetType(KDJBtnType), KDJBtnType.button_one_A), &H1))
                RealComposants.Add(New Led([Enum].GetName(GetType(KDJLedType), KDJLedType.led_one_A), &H1))
                RealComposants.Add(New Button([Enum].GetName(GetType(KDJBtnType), KDJBtnType.button_two_A), &H2))
                RealComposants.Add(New Led([Enum].GetName(GetType(KDJLedType), KDJLedType.led_two_A), &H2))
                RealComposants.Add(New Button([Enum].GetName(GetType(KDJBtnType), KDJBtnType.button_three_A), &H3))
                RealComposants.Add(New Led([Enum].GetName(GetType(KDJLedType), KDJLedType.led_three_A), &H3))

                RealComposants.Add(New Button([Enum].GetName(GetType(KDJBtnType), KDJBtnType.button_four_A), &H4))
                RealComposants.Add(New Led([Enum].GetName(GetType(KDJLedType), KDJLedType.led_four_A), &H4))
                RealComposants.Add(New Button([Enum].GetName(GetType(KDJBtnType), KDJBtnType.button_shift_A), &HD))
                RealComposants.Add(New Button([Enum].GetName(GetType(KDJBtnType), KDJBtnType.button_stop_A), &HE))
                RealComposants.Add(New Led([Enum].GetName(GetType(KDJLedType), KDJLedType.led_stop_A), &HE))
                RealComposants.Add(New Button([Enum].GetName(GetType(KDJBtnType), KDJBtnType.button_play_A), &H10))
                RealComposants.Add(New Led([Enum].GetName(GetType(KDJLedType), KDJLedType.led_play_A), &H10))
                RealComposants.Add(New Button([Enum].GetName(GetType(KDJBtnType), KDJBtnType.button_lever_A), &H12))
                RealComposants.Add(New Button([Enum].GetName(GetType(KDJBtnType), KDJBtnType.button_select_A), &H30))

                'Encoder BankA
                RealComposants.Add(New Encoder([Enum].GetName(GetType(KDJEncType), KDJEncType.encoder_track_A), &H34, &H67, &H66))
                RealComposants.Add(New Encoder([Enum].GetName(GetType(KDJEncType), KDJEncType.encoder_jog_A), &H62, &H61, &H60))

                'Pitch Bend
                RealComposants.Add(New Potentiometer([Enum].GetName(GetType(KDJPotType), KDJPotType.pot_pitch_A), &H9))

                'Deck B
                RealComposants.Add(New Button([Enum].GetName(GetType(KDJBtnType), KDJBtnType.button_bank_B), &H31))
                RealComposants.Add(New Button([Enum].GetName(GetType(KDJBtnType), KDJBtnType.button_one_B), &H17))
                RealComposants.Add(New Led([Enum].GetName(GetType(KDJLedType), KDJLedType.led_one_B), &H17))

                RealComposants.Add(New Button([Enum].GetName(GetType(KDJBtnType), KDJBtnType.button_two_B), &H18))
                RealComposants.Add(New Led([Enum].GetName(GetType(KDJLedType), KDJLedType.led_two_B), &H18))

                RealComposants.Add(New Button([Enum].GetName(GetType(KDJBtnType), KDJBtnType.button_three_B), &H19))
                RealComposants.Add(New Led([Enum].GetName(GetType(KDJLedType), KDJLedType.led_three_B), &H19))

                RealComposants.Add(New Button([Enum].GetName(GetType(KDJBtnType), KDJBtnType.button_four_B), &H1A))
                RealComposants.Add(New Led([Enum].GetName(GetType(KDJLedType), KDJLedType.led_four_B), &H1A))

                RealComposants.Add(New Button([Enum].GetName(GetType(KDJBtnType), KDJBtnType.button_shift_B), &H23))
                RealComposants.Add(New Button([Enum].GetName(GetType(KDJBtnType), KDJBtnType.button_stop_B), &H24))
                RealComposants.Add(New Led([Enum].GetName(GetType(KDJLedType), KDJLedType.led_stop_B), &H24))

                RealComposants.Add(New Button([Enum].GetName(GetType(KDJBtnType), KDJBtnType.button_play_B), &H26))
                RealComposants.Add(New Led([Enum].GetName(GetType(KDJLedType), KDJLedType.led_play_B), &H26))

                RealComposants.Add(New Button([Enum].GetName(GetType(KDJBtnType), KDJBtnType.button_lever_B), &H2A))
                RealComposants.Add(New Button([Enum].GetName(GetType(KDJBtnType), KDJBtnType.button_select_B), &H31))

                'Encoder BankB
                RealComposants.Add(New Encoder([Enum].GetName(GetType(KDJEncType), KDJEncType.encoder_track_B), &H38, &H6B, &H6A))
                RealComposants.Add(New Encoder([Enum].GetName(GetType(KDJEncType), KDJEncType.encoder_jog_B), &H65, &H64, &H63))

                'Pitch Bend
                RealComposants.Add(New Potentiometer([Enum].GetName(GetType(KDJPotType), KDJPotType.pot_pitch_B), &HA))

                'Reinit Realcomposanttype
                For Each rc As Composant In RealComposants
                    ' Resets every hardware composant to one NoMidiNote input event (on Max) and
                    ' one output event (on Change). This loop runs before the timers are added, so
                    ' the timers keep their own event lists.
                    With rc
                        .NotesIn.Clear()
                        .NotesIn.Add(New NoteEvent(Composant.EventType.Max, NoteEvent.NoteFuncType.NoMidiNote, Channel.Chan1, 0, NoteEvent.CompareSourceType.ComposantValue, NoteEvent.OperationType.AEqualB, NoteEvent.CompareSourceType.ComposantMaxValue, 0))
                        .NotesOut.Clear()
                        .NotesOut.Add(New NoteEvent(Composant.EventType.Change, NoteEvent.NoteFuncType.NoMidiNote, Channel.Chan1, 0, NoteEvent.CompareSourceType.ComposantValue, NoteEvent.OperationType.AEqualB, NoteEvent.CompareSourceType.ComposantMaxValue, 0))
                    End With
                Next

                'Virtual Composants
                With RealComposants
                    'Synchro
                    '_SynchroBlinkAB
                    _SynchroBlinkAB = New ExtTimer("SynchroBlinkAB")
                    ' Repeat mode with Max for 500 then Min for 500 gives a 1000-unit cycle.
                    _SynchroBlinkAB.Mode = ExtTimer.TimerType.Repeat
                    With _SynchroBlinkAB.TimerEvents
                        .Clear()
                        .Add(New ExtTimerEvent(Composant.EventType.Max, 500))
                        .Add(New ExtTimerEvent(Composant.EventType.Min, 500))
                    End With
                    .Add(_SynchroBlinkAB)
                    '_SynchroDoubleBlinkAB
                    _SynchroDoubleBlinkAB = New ExtTimer("SynchroDoubleBlinkAB")
                    ' Two flashes, 150 on, 150 off, 150 on and 550 off, total the same 1000 units
                    ' as SynchroBlinkAB, so both patterns restart together.
                    _SynchroDoubleBlinkAB.Mode = ExtTimer.TimerType.Repeat
                    With _SynchroDoubleBlinkAB.TimerEvents
                        .Clear()
                        .Add(New ExtTimerEvent(Composant.EventType.Max, 150))
                        .Add(New ExtTimerEvent(Composant.EventType.Min, 150))
                        .Add(New ExtTimerEvent(Composant.EventType.Max, 150))
                        .Add(New ExtTimerEvent(Composant.EventType.Min, 550))
                    End With
                    .Add(_SynchroDoubleBlinkAB)
                    '_SynchroTripleBlinkAB
                    _SynchroTripleBlinkAB = New ExtTimer("SynchroTripleBlinkAB")
                    ' Three flashes: 5 × 150 + 550 = 1300 units per cycle.
                    _SynchroTripleBlinkAB.Mode = ExtTimer.TimerType.Repeat
                    With _SynchroTripleBlinkAB.TimerEvents
                        .Clear()
                        .Add(New ExtTimerEvent(Composant.EventType.Max, 150))
                        .Add(New ExtTimerEvent(Composant.EventType.Min, 150))
                        .Add(New ExtTimerEvent(Composant.EventType.Max, 150))
                        .Add(New ExtTimerEvent(Composant.EventType.Min, 150))
                        .Add(New ExtTimerEvent(Composant.EventType.Max, 150))
                        .Add(New ExtTimerEvent(Composant.EventType.Min, 550))
                    End With
                    .Add(_SynchroTripleBlinkAB)
                    '_SynchroFourBlinkAB
                    _SynchroFourBlinkAB = New ExtTimer("SynchroFourBlinkAB")
                    ' Four flashes: 7 × 150 + 550 = 1600 units per cycle.
                    _SynchroFourBlinkAB.Mode = ExtTimer.TimerType.Repeat
                    With _SynchroFourBlinkAB.TimerEvents
                        .Clear()
                        .Add(New ExtTimerEvent(Composant.EventType.Max, 150))
                        .Add(New ExtTimerEvent(Composant.EventType.Min, 150))
                        .Add(New ExtTimerEvent(Composant.EventType.Max, 150))
                        .Add(New ExtTimerEvent(Composant.EventType.Min, 150))
                        .Add(New ExtTimerEvent(Composant.EventType.Max, 150))
                        .Add(New ExtTimerEvent(Composant.EventType.Min, 150))
                        .Add(New ExtTimerEvent(Composant.EventType.Max, 150))
                        .Add(New ExtTimerEvent(Composant.EventType.Min, 550))
                    End With
                    .Add(_SynchroFourBlinkAB)

                    '_SynchroBlinkCD
                    _SynchroBlinkCD = New ExtTimer("SynchroBlinkCD")
                    ' Half the AB timing: 250 on plus 250 off gives a 500-unit cycle.
                    _SynchroBlinkCD.Mode = ExtTimer.TimerType.Repeat
                    With _SynchroBlinkCD.TimerEvents
                        .Clear()
                        .Add(New ExtTimerEvent(Composant.EventType.Max, 250))
                        .Add(New ExtTimerEvent(Composant.EventType.Min, 250))
                    End With
                    .Add(_SynchroBlinkCD)
                    '_SynchroDoubleBlinkCD
                    _SynchroDoubleBlinkCD = New ExtTimer("SynchroDoubleBlinkCD")
                    ' 3 × 75 + 275 = 500 units, the same period as SynchroBlinkCD.
                    _SynchroDoubleBlinkCD.Mode = ExtTimer.TimerType.Repeat
                    With _SynchroDoubleBlinkCD.TimerEvents
                        .Clear()
                        .Add(New ExtTimerEvent(Composant.EventType.Max, 75))
                        .Add(New ExtTimerEvent(Composant.EventType.Min, 75))
                        .Add(New ExtTimerEvent(Composant.EventType.Max, 75))
                        .Add(New ExtTimerEvent(Composant.EventType.Min, 275))
                    End With
                    .Add(_SynchroDoubleBlinkCD)
                    '_SynchroTripleBlinkCD
                    _SynchroTripleBlinkCD = New ExtTimer("SynchroTripleBlinkCD")
                    ' 5 × 75 + 275 = 650 units, half of SynchroTripleBlinkAB.
                    _SynchroTripleBlinkCD.Mode = ExtTimer.TimerType.Repeat
                    With _SynchroTripleBlinkCD.TimerEvents
                        .Clear()
                        .Add(New ExtTimerEvent(Composant.EventType.Max, 75))
                        .Add(New ExtTimerEvent(Composant.EventType.Min, 75))
                        .Add(New ExtTimerEvent(Composant.EventType.Max, 75))
                        .Add(New ExtTimerEvent(Composant.EventType.Min, 75))
                        .Add(New ExtTimerEvent(Composant.EventType.Max, 75))
                        .Add(New ExtTimerEvent(Composant.EventType.Min, 275))
                    End With
                    .Add(_SynchroTripleBlinkCD)
                    '_SynchroFourBlinkCD
                    _SynchroFourBlinkCD = New ExtTimer("SynchroFourBlinkCD")
                    ' 7 × 75 + 275 = 800 units, half of SynchroFourBlinkAB.
                    _SynchroFourBlinkCD.Mode = ExtTimer.TimerType.Repeat
                    With _SynchroFourBlinkCD.TimerEvents
                        .Clear()
                        .Add(New ExtTimerEvent(Composant.EventType.Max, 75))
                        .Add(New ExtTimerEvent(Composant.EventType.Min, 75))
                        .Add(New ExtTimerEvent(Composant.EventType.Max, 75))
                        .Add(New ExtTimerEvent(Composant.EventType.Min, 75))
                        .Add(New ExtTimerEvent(Composant.EventType.Max, 75))
                        .Add(New ExtTimerEvent(Composant.EventType.Min, 75))
                        .Add(New ExtTimerEvent(Composant.EventType.Max, 75))
                        .Add(New ExtTimerEvent(Composant.EventType.Min, 275))
                    End With
                    .Add(_SynchroFourBlinkCD)

                    '_SynchroQuickBlink
                    _SynchroQuickBlink = New ExtTimer("SynchroQuickBlink")
                    ' 125 on and 125 off gives a 250-unit cycle, the shortest pattern here.
                    _SynchroQuickBlink.Mode = ExtTimer.TimerType.Repeat
                    With _SynchroQuickBlink.TimerEvents
                        .Clear()
                        .Add(New ExtTimerEvent(Composant.EventType.Max, 125))
                        .Add(New ExtTimerEvent(Composant.EventType.Min, 125))
                    End With
                    .Add(_SynchroQuickBlink)
                    '_SynchroSlowBlink
                    _SynchroSlowBlink = New ExtTimer("SynchroSlowBlink")
                    ' Same 250/250 sequence as SynchroBlinkCD, kept as a separately named timer.
                    _SynchroSlowBlink.Mode = ExtTimer.TimerType.Repeat
                    With _SynchroSlowBlink.TimerEvents
                        .Clear()
                        .Add(New ExtTimerEvent(Composant.EventType.Max, 250))
                        .Add(New ExtTimerEvent(Composant.EventType.Min, 250))
                    End With
                    .Add(_SynchroSlowBlink)

                    'Set Modes for Timer
                    _SynchroBlinkAB.Mode = ExtTimer.TimerType.Repeat
                    _SynchroDoubleBlinkAB.Mode = ExtTimer.TimerType.Repeat
                    _SynchroBlinkCD.Mode = ExtTimer.TimerType.Repeat
                    _SynchroDoubleBlinkCD.Mode = ExtTimer.TimerType.Repeat
                    _SynchroQuickBlink.Mode = ExtTimer.TimerType.Repeat
                    _SynchroSlowBlink.Mode = ExtTimer.TimerType.Repeat
                    _SynchroTripleBlinkAB.Mode = ExtTimer.TimerType.Repeat
                    _SynchroFourBlinkAB.Mode = ExtTimer.TimerType.Repeat
                    _SynchroTripleBlinkCD.Mode = ExtTimer.TimerType.Repeat
                    _SynchroFourBlinkCD.Mode = ExtTimer.TimerType.Repeat

                    'Set StartOn for All time Slices from Immeditae to Synchro
                    _SynchroBlinkAB.StartOnMode = ExtTimer.StartOnType.ControllerConnected
                    ' All ten timers wait for the controller to connect before starting, instead
                    ' of starting as soon as they are created.
                    _SynchroDoubleBlinkAB.StartOnMode = ExtTimer.StartOnType.ControllerConnected
                    _SynchroBlinkCD.StartOnMode = ExtTimer.StartOnType.ControllerConnected
                    _SynchroDoubleBlinkCD.StartOnMode = ExtTimer.StartOnType.ControllerConnected
                    _SynchroQuickBlink.StartOnMode = ExtTimer.StartOnType.ControllerConnected
                    _SynchroSlowBlink.StartOnMode = ExtTimer.StartOnType.ControllerConnected
                    _SynchroTripleBlinkAB.StartOnMode = ExtTimer.StartOnType.ControllerConnected
                    _SynchroFourBlinkAB.StartOnMode = ExtTimer.StartOnType.ControllerConnected
                    _SynchroTripleBlinkCD.StartOnMode = ExtTimer.StartOnType.ControllerConnected
                    _SynchroFourBlinkCD.StartOnMode = ExtTimer.StartOnType.ControllerConnected
                End With
            End SyncLock
        End SyncLock

    End Sub
    ''' <summary>
    ''' Replaces Options with a fresh DefaultOptions set. Each item is removed from the temporary
    ''' collection before it is added to Options. Connect later reads two of these options by name.
    ''' </summary>
    Private Sub InitOptions()
        SyncLock SyncRoot
            Options.Clear()

            Dim DefaultOpts As ControllerOptionCollection = DefaultOptions()
            While DefaultOpts.Count <> 0
                Dim AnOption As ControllerOption = DefaultOpts.Item(0)
                DefaultOpts.RemoveAt(0)
                Me.Options.Add(AnOption)
            End While
        End SyncLock
    End Sub
    ''' <summary>
    ''' Builds seven presets, each bound to the current RealComposants, and selects the first one
    ''' (TraktorPro 2) as the default. InitRealComposants must already have run.
    ''' </summary>
    Private Sub InitPresets()
        ' ** Preset **
        Dim AControllerPreset As ControllerPreset
        Dim DefaultPreset As ControllerPreset
        AControllerPreset = New Presets.TraktorPro2DefaultPreset("TraktorPro 2.0.1", RealComposants)
        AControllerPreset.Description = "TraktorPro 2" & vbCrLf & "4 decks or sample deck, led feedback, softtakeover, beatmonitor, hotplug, ..."
        Me.Presets.Add(AControllerPreset)
        DefaultPreset = AControllerPreset
        AControllerPreset = New Presets.TraktorProDefaultPreset("TraktorPro 1.2.x (Default)", RealComposants)
        AControllerPreset.Description = "TraktorPro default" & vbCrLf & "4 decks, led feedback, softtakeover, beatmonitor, hotplug, ..."
        Me.Presets.Add(AControllerPreset)
        AControllerPreset = New Presets.TraktorProDefaultPreset2("TraktorPro 1.2.x (2)", RealComposants)
        AControllerPreset.Description = "TraktorPro default" & vbCrLf & "Traktor Pro default preset, but pitch work like in konverter"
        Me.Presets.Add(AControllerPreset)
        AControllerPreset = New Presets.TraktorDefault("Traktor 3.4 (Default)", RealComposants)
        AControllerPreset.Description = "Traktor default" & vbCrLf & "4 decks, led feedback, softtakeover, beatmonitor, hotplug, ..."
        Me.Presets.Add(AControllerPreset)
        AControllerPreset = New Presets.TraktorDefaultPresetWithNoSoftTakeOver("Traktor 3.4 (Default) With no SoftTakeOver", RealComposants)
        AControllerPreset.Description = "Traktor default with no SoftTakeover" & vbCrLf & "4 decks, led feedback, beatmonitor, hotplug, ..."
        Me.Presets.Add(AControllerPreset)
        AControllerPreset = New Presets.TraktorDefaultPreset2("Traktor 3.4 (2)", RealComposants)
        AControllerPreset.Description = "Traktor (preset 2)" & vbCrLf & "Traktor default preset, but pitch work like in konverter"
        Me.Presets.Add(AControllerPreset)
        AControllerPreset = New Presets.AbletonLivePreset("Ableton Live (Beta)", RealComposants)
        AControllerPreset.Description = "Ableton Live Preset (Beta, use it only for testing)"
        Me.Presets.Add(AControllerPreset)

        ' DefaultPreset keeps the first preset built, so adding presets above or below does not
        ' change the default.
        Me.Presets.PresetSelected = DefaultPreset
    End Sub
#End Region

#Region "Connect & DisConnect"
    ''' <summary>
    ''' Returns True at once if already connected. If a device object exists and is still open, it
    ''' only reruns the base Connect. Otherwise it creates the device, applies timeouts, sets
    ''' Connecting, opens the device, copies its description and runs InitKDJ. Most failing steps
    ''' report a connection error, call Disconnect and return False. An InitKDJ failure only closes
    ''' the device and returns False.
    ''' </summary>
    Public Overrides Function Connect() As Boolean
        Dim RetValue As Boolean = False
        SyncLock SyncRoot
            If MyBase.State = Controllers.Controller.StateType.Connected Then Return True
            'INIT FT
            If _FT Is Nothing Then
                Try
                    ' UniqueIdentifier comes from the base class, which received the serial number
                    ' passed to the constructor.
                    _FT = New FTD2XX.FTD2XX(Me.UniqueIdentifier)
                Catch ex As Exception
                    SendConnectionError(New ControllerConnectionErrorException("Unable to init FTD2XX", ex))
                    Disconnect()
                    Return False
                End Try
            ElseIf _FT.IsConnected Then
                Return MyBase.Connect()
            End If

            'Options
            Try
                ' The option names must match those created in DefaultOptions exactly. Both
                ' timeouts are in ms, defaulting to 15 with a range of 10 to 100.
                _FT.WriteTimeOut = Options.Item("Write TimeOut").Value
                _FT.ReadTimeOut = Options.Item("Read TimeOut").Value
            Catch ex As Exception
                SendConnectionError(New ControllerConnectionErrorException("Unable to get Options", ex))
                Disconnect()
                Return False
            End Try

            'Connecting
            Try
                ' Entering Connecting before the device opens means OnDisconnect reacts if the
                ' device drops during the rest of the sequence.
                MyBase.SetState(Controllers.Controller.StateType.Connecting)
            Catch ex As Exception
                SendConnectionError(New ControllerConnectionErrorException("Unable to set state.", ex))
                Disconnect()
                Return False
            End Try
            'Connect FT
            Try
                _FT.Connect()
            Catch ex As Exception
                SendConnectionError(New ControllerConnectionErrorException("Unable to connect (FT.Connect failed).", ex))
                Disconnect()
                Return False
            End Try
            'Init Descrption
            Try
                MyBase.Description = _FT.Description
            Catch ex As Exception
                SendConnectionError(New ControllerConnectionErrorException("Unable to get description from FTD2XX", ex))
                Disconnect()
                Return False
            End Try
            'Init KDJ
            Try
                ' InitKDJ sends frames and can throw from a send or from ControllerModeChange. The
                ' catch below closes the device directly instead of calling Disconnect.
                InitKDJ()
            Catch ex As Exception
                SendConnectionError(New ControllerConnectionErrorException("Unable to init KDJ", ex))
                If _FT IsNot Nothing Then
                    _FT.Disconnect()
                End If
                Return False
            End Try
            'Connected
            RetValue = MyBase.Connect()
        End SyncLock
        Return RetValue
    End Function
    ''' <summary>
    ''' Sets the state to Disconnected before closing the device. When the close raises the device's
    ''' Disconnected event, OnDisconnect then sees a state that is neither Connecting nor Connected
    ''' and does not call Disconnect again. The device object is kept, so the next Connect reuses
    ''' it.
    ''' </summary>
    Public Overrides Function Disconnect() As Boolean
        Dim RetValue As Boolean
        SyncLock SyncRoot
            SetState(Controllers.Controller.StateType.Disconnected)
            If _FT IsNot Nothing Then
                If _FT.IsConnected Then
                    _FT.Disconnect()
                End If
            End If
            RetValue = MyBase.Disconnect()
        End SyncLock
        Return RetValue
    End Function
#End Region

#Region "Override Function"
    ''' <summary>
    ''' Builds a text report of firmware details, mode, LED states and device settings. It stores
    ''' the report under the "KDJ500" key of the base class's dictionary, replacing any earlier
    ''' entry with that key.
    ''' </summary>
    Public Overrides Function GetInformations() As Dictionary(Of String, String)
        Dim TmpStr As String = ""
        SyncLock SyncRoot
            TmpStr += "TelveFen KDJ500" & Environment.NewLine
            TmpStr += "    Firmware Product=" & _strKDJ_Firmware_Product & Environment.NewLine
            TmpStr += "    Firmware Version=" & _strKDJ_Firmware_version & Environment.NewLine
            TmpStr += "    Firmware Creator=" & _strKDJ_Firmware_Creator & Environment.NewLine
            TmpStr += "    Firmware Date=" & _strKDJ_Firmware_Date & Environment.NewLine
            TmpStr += "    Controller Mode=" & [Enum].GetName(GetType(KDJControllerModeType), _ControllerMode) & Environment.NewLine
            TmpStr += "    Leds Count=" & _LedsCount.ToString & Environment.NewLine
            'LedsStates
            TmpStr += "    Leds States:" & Environment.NewLine
            ' LED states are read under their own lock so a concurrent SetLedState cannot change
            ' the dictionary while it is being enumerated.
            SyncLock _LedsStateLock
                For Each LedState As KeyValuePair(Of KDJLedType, Boolean) In _LedsState
                    TmpStr += "        " & [Enum].GetName(GetType(KDJLedType), LedState.Key) + "=" & IIf(LedState.Value = True, "ON", "OFF").ToString & Environment.NewLine
                Next
            End SyncLock
            TmpStr += Environment.NewLine
            ' _FT is Nothing before the first Connect and after Dispose, so the report cannot
            ' touch its properties then.
            If _FT Is Nothing Then
                TmpStr += "    FTD2XX: [Nothing]" & Environment.NewLine
            Else
                TmpStr += "    FTD2XX:" & Environment.NewLine
                If _FT.SerialNumber Is Nothing Then
                    TmpStr += "        Serial Number= [Nothing]" & Environment.NewLine
                Else
                    TmpStr += "        Serial Number=" & _FT.SerialNumber & Environment.NewLine
                End If
                TmpStr += "        Is Connected=" & IIf(_FT.IsConnected = True, "Yes", "No").ToString & Environment.NewLine
                If _FT.Description Is Nothing Then
                    TmpStr += "        Description= [Nothing]" & Environment.NewLine
                Else
                    TmpStr += "        Description=" & _FT.Description & Environment.NewLine
                End If
                TmpStr += "        Read Time Out=" & _FT.ReadTimeOut.ToString & "ms" & Environment.NewLine
                TmpStr += "        Write Time Out=" & _FT.WriteTimeOut.ToString & "ms" & Environment.NewLine
            End If
        End SyncLock

        Dim RetValue As Dictionary(Of String, String) = MyBase.GetInformations()
        If RetValue.ContainsKey(_InternalName) = True Then
            RetValue.Item(_InternalName) = TmpStr
        Else
            RetValue.Add(_InternalName, TmpStr)
        End If

        Return RetValue
    End Function
    ''' <summary>
    ''' Mirrors real composant changes onto the hardware. Max and Min events on an LED turn it on or
    ''' off. A Change event on an LED compares its value with MaxValue and MinValue. The LED is
    ''' looked up by Enum.Parse on its name, which throws if the name is not a KDJLedType member.
    ''' </summary>
    Protected Overrides Sub SendRealComposantChange(ByVal sender As Actionners.Composants.Composant, ByVal e As Actionners.Composants.ComposantChangeEventArgs)
        Select Case e.Event
            Case Composant.EventType.Max
                SyncLock sender.SyncRoot
                    'Si Led
                    If sender.GetType.Equals(GetType(Led)) = True Then
                        SyncLock SyncRoot
                            SetLedState([Enum].Parse(GetType(KDJLedType), sender.Name), True)
                        End SyncLock
                    End If
                End SyncLock
            Case Composant.EventType.Min
                SyncLock sender.SyncRoot
                    'Si Led
                    If sender.GetType.Equals(GetType(Led)) = True Then
                        SyncLock SyncRoot
                            SetLedState([Enum].Parse(GetType(KDJLedType), sender.Name), False)
                        End SyncLock
                    End If
                End SyncLock
            ' Only the exact extremes change the LED. A value strictly between MinValue and
            ' MaxValue leaves the hardware LED as it was.
            Case Composant.EventType.Change
                'Si Led
                If sender.GetType.Equals(GetType(Led)) = True Then
                    SyncLock sender.SyncRoot
                        'Set Led Value
                        If sender.Value = sender.MaxValue Then
                            SetLedState([Enum].Parse(GetType(KDJLedType), sender.Name), True)
                        ElseIf sender.Value = sender.MinValue Then
                            SetLedState([Enum].Parse(GetType(KDJLedType), sender.Name), False)
                        End If
                    End SyncLock
                ElseIf sender.GetType.Equals(GetType(Button)) = True AndAlso (sender.Name = [Enum].GetName(GetType(KDJBtnType), KDJBtnType.button_pot_bank_A) Or sender.Name = [Enum].GetName(GetType(KDJBtnType), KDJBtnType.button_pot_bank_B)) = True Then
                    'Si Button pot_bank
                    SendMessage(String.Format("Please, don't use the button '{0}' under potentiometers", sender.Name))
                    ' Pressing either pot-bank button produces both a user message and a
                    ' connection error, but the change is still forwarded below.
                    SendConnectionError(New KDJ500Exception(String.Format("Please, don't use the button '{0}' under potentiometers", sender.Name)))
                End If
        End Select

        ' Every event reaches the base class whatever branch ran above, so preset processing
        ' happens after the LED frame is sent.
        MyBase.SendRealComposantChange(sender, e)
    End Sub
    ''' <summary>
    ''' A virtual LED that is linked to a real composant drives the hardware LED named by that
    ''' linked composant, using the virtual LED's IsOn. All other virtual changes are only forwarded
    ''' to the base class.
    ''' </summary>
    Protected Overrides Sub SendVirtualComposantChange(ByVal sender As Composant, ByVal e As ComposantChangeEventArgs)
        SyncLock sender.SyncRoot
            Dim msg As String = ""
            If sender.GetType.Equals(GetType(Actionners.Composants.Led)) = True AndAlso sender.LinkedComposant.Composant IsNot Nothing Then
                SetLedState([Enum].Parse(GetType(KDJLedType), sender.LinkedComposant.Composant.Name), CType(sender, Led).IsOn)
            End If

            MyBase.SendVirtualComposantChange(sender, e)
        End SyncLock
    End Sub
#End Region

#Region "FTD Events"
    Private Sub OnConnect(sender As Object, e As EventArgs) Handles _FT.Connected
        'Nothing
    End Sub
    ''' <summary>
    ''' The state check keeps a device drop from triggering Disconnect while Disconnect itself is
    ''' closing the device.
    ''' </summary>
    Private Sub OnDisconnect(sender As Object, e As EventArgs) Handles _FT.Disconnected
        If State = Controllers.Controller.StateType.Connecting _
        Or State = Controllers.Controller.StateType.Connected Then
            'FTDdisconnected in FT
            Disconnect()
        End If
    End Sub
    ''' <summary>
    ''' Handles every frame from the device. A frame that passes TestCRC is dispatched on byte 0;
    ''' any exception thrown while it is processed, including the one ControllerModeChange throws
    ''' after repeated mode mismatches, is caught and logged as warnings with its inner exceptions.
    ''' A frame that fails the CRC is only dumped in hex.
    ''' </summary>
    Private Sub OnMessage(sender As Object, e As FTD2XX.FTD2XXMessageEventArgs) Handles _FT.Message
        If TestCRC(e.NewMessage) Then
            Try
                Dim NewMessage() As Byte
                ReDim NewMessage(0 To e.NewMessage.Length - 1)
                NewMessage = e.NewMessage
                ' Event frames carry a three-byte MIDI message in bytes 4 to 6, which each event
                ' case copies into MidiNote.
                Dim MidiNote As New MidiNote
                Dim MidiNoteData(0 To 2) As Byte

                Select Case NewMessage(0)
                    ' Byte 1 is the KDJBtnType index. Press maps to SetMax and release to SetMin
                    ' in ButtonChange.
                    Case KDJCommandType.KDJ_BUTTON_PRESS
                        ' Btn Press
                        MidiNoteData(0) = NewMessage(4)
                        MidiNoteData(1) = NewMessage(5)
                        MidiNoteData(2) = NewMessage(6)
                        MidiNote.SetResult(MidiNoteData)
                        ButtonChange(NewMessage(1), True)
                    Case KDJCommandType.KDJ_BUTTON_RELEASE
                        ' Btn Release
                        MidiNoteData(0) = NewMessage(4)
                        MidiNoteData(1) = NewMessage(5)
                        MidiNoteData(2) = NewMessage(6)
                        MidiNote.SetResult(MidiNoteData)
                        ButtonChange(NewMessage(1), False)
                    ' Byte 1 is the KDJEncType index and byte 3 is passed as the value. Increment
                    ' and decrement choose the direction.
                    Case KDJCommandType.KDJ_ENCODER_INCREMENT
                        ' Enc Inc
                        MidiNoteData(0) = NewMessage(4)
                        MidiNoteData(1) = NewMessage(5)
                        MidiNoteData(2) = NewMessage(6)
                        MidiNote.SetResult(MidiNoteData)
                        EncoderChange(NewMessage(1), True, NewMessage(3))
                    Case KDJCommandType.KDJ_ENCODER_DECREMENT
                        ' Enc Dec
                        MidiNoteData(0) = NewMessage(4)
                        MidiNoteData(1) = NewMessage(5)
                        MidiNoteData(2) = NewMessage(6)
                        MidiNote.SetResult(MidiNoteData)
                        EncoderChange(NewMessage(1), False, NewMessage(3))
                    Case KDJCommandType.KDJ_ENCODER_START
                        ' Enc Start
                        MidiNoteData(0) = NewMessage(4)
                        MidiNoteData(1) = NewMessage(5)
                        MidiNoteData(2) = NewMessage(6)
                        MidiNote.SetResult(MidiNoteData)
                        EncoderStartStop(NewMessage(1), True)
                    Case KDJCommandType.KDJ_ENCODER_STOP
                        ' Enc Stop
                        MidiNoteData(0) = NewMessage(4)
                        MidiNoteData(1) = NewMessage(5)
                        MidiNoteData(2) = NewMessage(6)
                        MidiNote.SetResult(MidiNoteData)
                        EncoderStartStop(NewMessage(1), False)
                    ' A live potentiometer move. Byte 1 is the KDJPotType index and byte 3 the new
                    ' value; an initial-value reply uses byte 2 instead.
                    Case KDJCommandType.KDJ_POTENTIOMETER_CHANGE
                        ' Pot Value
                        MidiNoteData(0) = NewMessage(4)
                        MidiNoteData(1) = NewMessage(5)
                        MidiNoteData(2) = NewMessage(6)
                        MidiNote.SetResult(MidiNoteData)
                        PotentiometerChange(NewMessage(1), NewMessage(3))
                    ' The board reports its mode in byte 1. ControllerModeChange resends the
                    ' wanted mode if it differs.
                    Case KDJCommandType.KDJ_CONTROLLER_MODE
                        ' MasterMode
                        SendMessage("ControllerMode -> " & [Enum].GetName(GetType(KDJControllerModeType), NewMessage(1)) + " ")
                        ControllerModeChange(CType(NewMessage(1), KDJControllerModeType))
                    ' Reply to a single-LED request: byte 1 is the KDJLedType value and a nonzero
                    ' byte 2 means on.
                    Case KDJCommandType.KDJ_LED_STATE
                        ' Led State
                        SendMessage("GetLedState -> " + [Enum].GetName(GetType(KDJLedType), NewMessage(1)) + "  (" & CBool(NewMessage(2)).ToString & ")")
                        LedChange(NewMessage(1), CBool(NewMessage(2)))
                    Case KDJCommandType.KDJ_LEDS_STATES
                        ' Bytes 1 to 4 are inverted and packed with byte 1 highest. The loop then
                        ' treats a 0 bit as on. For example, a raw byte 4 of &H01 becomes &HFE,
                        ' bit 0 reads 0, and led_pot_bank_B is set on, so a set bit in the raw
                        ' frame means on.
                        Dim LedsStates As UInt32 = CUInt(((Not NewMessage(4)) And &HFFUL) + _
                                                  (((Not NewMessage(3)) And &HFFUL) << 8) + _
                                                  (((Not NewMessage(2)) And &HFFUL) << 16) + _
                                                  (((Not NewMessage(1)) And &HFFUL) << 24))
                        'Debug
                        SendMessage("GetLedsStates -> " + [Enum].GetName(GetType(KDJLedType), (NewMessage(1) And &HFF) * 256I + (NewMessage(2) And &HFF)))
                        For Each LedType As KDJLedType In [Enum].GetValues(GetType(KDJLedType))
                            ' In VB the shift binds tighter than And, so this extracts bit n of
                            ' LedsStates. ToString("d") yields the LED's numeric value, which is
                            ' n.
                            Select Case LedsStates >> CInt(LedType.ToString("d")) And &H1L
                                Case 0L
                                    LedSetInitValue(LedType, True)
                                Case 1L
                                    LedSetInitValue(LedType, False)
                            End Select
                        Next
                    Case KDJCommandType.KDJ_BUTTONS_STATES
                        ' Same inverted packing as the LED word, but here a 1 bit means pressed.
                        ' For example, a raw byte 4 of &HFE becomes &H01, bit 0 reads 1 and
                        ' button_two_A is pressed, so a cleared raw bit means pressed.
                        Dim BtnsStates As UInt32 = CUInt(((Not NewMessage(4)) And &HFFUL) + _
                                                  (((Not NewMessage(3)) And &HFFUL) << 8) + _
                                                  (((Not NewMessage(2)) And &HFFUL) << 16) + _
                                                  (((Not NewMessage(1)) And &HFFUL) << 24))
                        For Each BtnType As KDJBtnType In [Enum].GetValues(GetType(KDJBtnType))
                            Select Case BtnsStates >> CInt(BtnType.ToString("d")) And &H1L
                                Case 0L
                                    ButtonChange(BtnType, False)
                                Case 1L
                                    ButtonChange(BtnType, True)
                            End Select
                        Next
                    ' Reply to GetPotValue. Byte 1 is the pot and byte 2 the value, stored through
                    ' PotentiometerSetInitValue rather than PotentiometerChange.
                    Case KDJCommandType.KDJ_POTENTIOMETER_VALUE
                        ' Pot Value
                        PotentiometerSetInitValue(NewMessage(1), NewMessage(2))
                    Case KDJCommandType.KDJ_MERGER_MODE
                        ' Merge
                    Case KDJCommandType.KDJ_RECEIVE_MIDI_MESSAGE
                        ' ReceiveMidiMessage
                        MidiNoteData(0) = NewMessage(4)
                        MidiNoteData(1) = NewMessage(5)
                        MidiNoteData(2) = NewMessage(6)
                        MidiNote.SetResult(MidiNoteData)
                        SendMessage("ReceiveMidiMessage -> &H" + MidiNote.ToString)
                    ' Packs bytes 1 to 7 into a 56-bit value with byte 1 highest and logs it as 14
                    ' hex digits, left-padded with zeros by Right. Each raw byte is then logged
                    ' separately.
                    Case KDJCommandType.KDJ_GET_BUTTONS_SETTINGS, KDJCommandType.KDJ_BUTTONS_SETTINGS, KDJCommandType.KDJ_SET_BUTTONS_SETTINGS
                        ' Btn Settings
                        Dim BtnsStates As UInt64 = (NewMessage(7) And &HFFUL) + _
                                                  ((NewMessage(6) And &HFFUL) << 8) + _
                                                  ((NewMessage(5) And &HFFUL) << 16) + _
                                                  ((NewMessage(4) And &HFFUL) << 24) + _
                                                  ((NewMessage(3) And &HFFUL) << 32) + _
                                                  ((NewMessage(2) And &HFFUL) << 40) + _
                                                  ((NewMessage(1) And &HFFUL) << 48)
                        SendMessage("Btns Settings: &H" + Right("00000000000000" + BtnsStates.ToString("X"), 14))
                        For i As Integer = 1 To NewMessage.Length - 1
                            SendMessage("Btns Settings: " + i.ToString("d") + "- &H" + NewMessage(i).ToString("X"))
                        Next
                    ' Same packing as the button settings. Byte 5 is then reported as a stop delay
                    ' in ms and bit 0 of byte 6 as the jog resolution flag, 72 when set and 36
                    ' when clear.
                    Case KDJCommandType.KDJ_ENCODERS_SETTINGS, KDJCommandType.KDJ_GET_ENCODERS_SETTINGS, KDJCommandType.KDJ_SET_ENCODERS_SETTINGS
                        ' Enc Settings
                        Dim BtnsStates As UInt64 = (NewMessage(7) And &HFFUL) + _
                                                  ((NewMessage(6) And &HFFUL) << 8) + _
                                                  ((NewMessage(5) And &HFFUL) << 16) + _
                                                  ((NewMessage(4) And &HFFUL) << 24) + _
                                                  ((NewMessage(3) And &HFFUL) << 32) + _
                                                  ((NewMessage(2) And &HFFUL) << 40) + _
                                                  ((NewMessage(1) And &HFFUL) << 48)
                        SendMessage("Encs Settings: &H" + Right("00000000000000" + BtnsStates.ToString("X"), 14))
                        SendMessage("Encs Settings: Time before send stop: " + NewMessage(5).ToString("d") + "ms")
                        SendMessage("Encs Settings: Double Jog Resolution: " + IIf(((NewMessage(6) And 1I) <> 0I), "Yes (72)", "No (36)").ToString)
                    ' Reads bytes 1 up to Length - 2, so the CRC byte is excluded, and stops at
                    ' the first zero byte. Each byte becomes one character, so an 8-byte frame
                    ' yields at most 6 characters.
                    Case KDJCommandType.KDJ_FIRMWARE_CREATOR
                        ' Mode ou Controller
                        Dim Mode As String = ""
                        For i As Integer = 1 To NewMessage.Length - 2
                            If NewMessage(i) = 0 Then Exit For
                            Mode += ChrW(NewMessage(i))
                        Next
                        _strKDJ_Firmware_Creator = Mode
                        SendMessage("KDJ_Firmware_Creator: " + Mode)
                    ' Each of bytes 1 to 3 becomes its last two decimal digits after zero-padding.
                    ' A byte of 7 gives "07" and a byte of 123 gives "23".
                    Case KDJCommandType.KDJ_FIRMWARE_DATE
                        ' Mode ou Controller
                        Dim Mode As String = ""
                        Mode += Right("000" + NewMessage(1).ToString("d"), 2) + "/"
                        Mode += Right("000" + NewMessage(2).ToString("d"), 2) + "/"
                        Mode += Right("000" + NewMessage(3).ToString("d"), 2)
                        _strKDJ_Firmware_Date = Mode
                        SendMessage("KDJ_Firmware_Date: " + Mode)
                    Case KDJCommandType.KDJ_FIRMWARE_PRODUCT
                        ' Mode ou Controller
                        Dim Mode As String = ""
                        For i As Integer = 1 To NewMessage.Length - 2
                            If NewMessage(i) = 0 Then Exit For
                            Mode += ChrW(NewMessage(i))
                        Next
                        _strKDJ_Firmware_Product = Mode
                        SendMessage("KDJ_Firmware_Product: " + Mode)
                    ' Unlike the text replies, this does not stop at zero. Every byte from 1 to
                    ' Length - 2 is joined with dots; for example, bytes 1, 4, 0, 0, 0, 0 give
                    ' "1.4.0.0.0.0" once the trailing dot is removed.
                    Case KDJCommandType.KDJ_FIRMWARE_VERSION
                        ' Mode ou Controller
                        Dim Mode As String = ""
                        For i As Integer = 1 To NewMessage.Length - 2
                            Mode += NewMessage(i).ToString("d") + "."
                        Next
                        If Mode.Length > 0 Then Mode = Left(Mode, Mode.Length - 1)
                        _strKDJ_Firmware_version = Mode
                        SendMessage("KDJ_Firmware_version: " + Mode)
                    ' Logs the code's enum name, which is Nothing for a code outside
                    ' KDJCommandType, and then a hex dump with each byte padded to two digits.
                    Case Else
                        SendMessage("Unknown Message: " + [Enum].GetName(GetType(KDJCommandType), NewMessage(0)))
                        'DoSomethingWithUnknownMessage
                        Dim Msg As String = ""
                        For i As Integer = 0 To NewMessage.Length - 1
                            Msg += "&H" + Right("00" + NewMessage(i).ToString("X"), 2) + " "
                        Next
                        Me.SendMessage(" Data: " + Left(Msg, Msg.Length - 1) + " - (" + NewMessage.Length.ToString + "value(s))")
                End Select
            Catch ex As Exception
                ' Walks the InnerException chain so every nested cause is reported. Nothing is
                ' rethrown, so the device's event source never sees the exception.
                SendMessage("Warning-> Error on Processing FTD2XX Message")
                Dim TmpException As Exception = ex
                Do While (TmpException IsNot Nothing)
                    SendMessage("Warning-> Exception:" + TmpException.Message)
                    TmpException = TmpException.InnerException
                Loop
            End Try
        Else
            ' The dump here is not zero-padded, so a byte of 5 prints as &H5 instead of &H05.
            Dim NewMessage() As Byte
            ReDim NewMessage(0 To e.NewMessage.Length - 1)
            NewMessage = e.NewMessage
            SendMessage("Warning-> CRC Error!")
            'DoSomethingWithUnknownMessage
            Dim Msg As String = ""
            For i As Integer = 0 To NewMessage.Length - 1
                Msg += "&H" + NewMessage(i).ToString("X") + " "
            Next
            Me.SendMessage(" Data: " + Left(Msg, Msg.Length - 1) + " - (" + NewMessage.Length.ToString + "value(s))")
        End If
    End Sub
    ''' <summary>
    ''' Prefixes each line with the name of the device's error level and then reports every
    ''' exception in the InnerException chain.
    ''' </summary>
    Private Sub OnErrorMessage(ByVal sender As Object, ByVal e As FTD2XX.FTD2XXErrorMessageEventArgs) Handles _FT.ErrorMessage
        SendMessage([Enum].GetName(GetType(FTD2XX.FTD2XX.ErrorLevel), e.Level) + "-> " + e.NewMessage)
        Dim TmpException As Exception = e.Exception
        Do While (TmpException IsNot Nothing)
            SendMessage([Enum].GetName(GetType(FTD2XX.FTD2XX.ErrorLevel), e.Level) + "-> Exception:" + TmpException.Message)
            TmpException = TmpException.InnerException
        Loop
    End Sub
    ''' <summary>
    ''' Marks this controller as unplugged and asks the user to plug it in. The connection state is
    ''' not changed here.
    ''' </summary>
    Private Sub OnUnPlug(sender As Object, e As EventArgs) Handles _FT.Unplug
        SetPlugState(Me, PlugStateType.IsUnplug)
        SendMessage("Please Plug your " & Name & "!!!")

    End Sub
#End Region

#Region "Options"
    ''' <summary>
    ''' Shared, so callers can build the option set without an instance. It defines two integer
    ''' options named "Read TimeOut" and "Write TimeOut", each defaulting to 15 ms within a range of
    ''' 10 to 100. Connect reads them by these exact names.
    ''' </summary>
    Public Shared Function DefaultOptions() As ControllerOptionCollection
        Dim RetValue As New ControllerOptionCollection("Options")
        With RetValue
            Dim Option1 As New ControllerOptionInteger("Read TimeOut", 15, 15, True)
            Option1.Description = "Time out for read (ms). Default value=15ms"
            Option1.MinValue = 10
            Option1.MaxValue = 100
            .Add(Option1)
            Dim Option2 As New ControllerOptionInteger("Write TimeOut", 15, 15, True)
            Option2.Description = "Time out for write (ms). Default value=15ms"
            Option2.MinValue = 10
            Option2.MaxValue = 100
            .Add(Option2)
        End With
        Return RetValue
    End Function
#End Region

#Region "IDisposable Support"
    Private disposedValue As Boolean = False        ' To detect redundant calls
    ''' <summary>
    ''' Closes and releases the device only when called with disposing True. The flag makes any
    ''' later call skip the device work, while the base Dispose(disposing) still runs each time.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If _FT IsNot Nothing Then
                    If _FT.IsConnected Then
                        _FT.Disconnect()
                    End If
                    _FT.Dispose()
                    _FT = Nothing
                End If
            End If

            _FT = Nothing
        End If
        Me.disposedValue = True
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' Runs Dispose(True) and then the base Dispose. If the base calls Dispose(disposing) again,
    ''' disposedValue keeps the device from being released twice.
    ''' </summary>
    Public Overridable Overloads Sub Dispose()
        Dispose(True)
        MyBase.Dispose()
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#Region "Specific Functions"
    ''' <summary>
    ''' Records one LED change and sends the full LED frame while still holding the lock. Each frame
    ''' sent therefore reflects every LED as it stood at that moment, and concurrent callers send
    ''' their frames one after another.
    ''' </summary>
    Private Sub SetLedState(ByVal Led As KDJLedType, ByVal IsOn As Boolean)
        SyncLock _LedsStateLock
            _LedsState.Item(Led) = IsOn
            SendLedsStates()
        End SyncLock
    End Sub
    ''' <summary>
    ''' Builds a bit mask with bit n set for each LED whose value n is on. For example, led_play_A
    ''' (10) and led_stop_B (5) give &amp;H400 Or &amp;H20 = &amp;H420, so byte 1 is &amp;H04 and
    ''' byte 2 is &amp;H20. With only 16 LEDs, bytes 3 and 4 stay 0.
    ''' </summary>
    Private Sub SendLedsStates()
        Dim LedBits As Integer
        SyncLock _LedsStateLock
            For Each LedState As KeyValuePair(Of KDJLedType, Boolean) In _LedsState
                Dim IsOn As Boolean = LedState.Value
                If IsOn = True Then
                    LedBits = LedBits Or (1 << LedState.Key)
                End If
            Next
        End SyncLock
        Dim NewMessage(0 To 7) As Byte

        NewMessage(0) = KDJCommandType.KDJ_SET_LEDS_STATES
        ' The layout puts bits 8 to 15 (channel A) in byte 1, bits 0 to 7 (channel B) in byte 2,
        ' bits 24 to 31 in byte 3 and bits 16 to 23 in byte 4. Bytes 5 and 6 stay 0.
        NewMessage(1) = LedBits >> 8 And &HFF
        NewMessage(2) = LedBits And &HFF
        NewMessage(3) = LedBits >> 24 And &HFF
        NewMessage(4) = LedBits >> 16 And &HFF
        ' Writes the CRC into byte 7. It must be the last step, because the CRC covers bytes 0 to
        ' 6 as filled above.
        CalculateCRC(NewMessage)

        ' Without a device the frame is dropped, but _LedsState still keeps the change, so the
        ' next frame sent after Connect includes it.
        If _FT IsNot Nothing Then _FT.SendMessage(NewMessage)
    End Sub

    ''' <summary>
    ''' The answer comes back as KDJ_LEDS_STATES and is decoded in OnMessage into LedSetInitValue
    ''' calls.
    ''' </summary>
    Private Sub GetLedsStates()
        Dim NewMessage(0 To 7) As Byte

        NewMessage(0) = KDJCommandType.KDJ_GET_LEDS_STATES
        CalculateCRC(NewMessage)

        ' Like the other request methods below, this dereferences _FT without a check, so it must
        ' only run once Connect has created the device.
        _FT.SendMessage(NewMessage)
    End Sub

    ''' <summary>
    ''' The reply is KDJ_BUTTONS_STATES, which OnMessage unpacks into one ButtonChange call per
    ''' KDJBtnType member.
    ''' </summary>
    Private Sub GetBtnsStates()
        Dim NewMessage(0 To 7) As Byte

        NewMessage(0) = KDJCommandType.KDJ_GET_BUTTONS_STATES
        CalculateCRC(NewMessage)

        _FT.SendMessage(NewMessage)
    End Sub

    Private Sub GetBtnsSettings()
        Dim NewMessage(0 To 7) As Byte

        NewMessage(0) = KDJCommandType.KDJ_GET_BUTTONS_SETTINGS
        CalculateCRC(NewMessage)

        _FT.SendMessage(NewMessage)
    End Sub

    ''' <summary>
    ''' Copies the six option bytes into bytes 1 to 6 unchanged. The board's reply is only logged,
    ''' by the settings case in OnMessage.
    ''' </summary>
    Private Sub SetBtnsSettings(Optional ByVal Option1 As Byte = 0, Optional ByVal Option2 As Byte = 0, Optional ByVal Option3 As Byte = 0, Optional ByVal Option4 As Byte = 0, Optional ByVal Option5 As Byte = 0, Optional ByVal Option6 As Byte = 0)
        Dim NewMessage(0 To 7) As Byte

        NewMessage(0) = KDJCommandType.KDJ_SET_BUTTONS_SETTINGS
        NewMessage(1) = Option1
        NewMessage(2) = Option2
        NewMessage(3) = Option3
        NewMessage(4) = Option4
        NewMessage(5) = Option5
        NewMessage(6) = Option6
        CalculateCRC(NewMessage)

        _FT.SendMessage(NewMessage)
    End Sub
    ''' <summary>
    ''' Checks that Pot is a defined KDJPotType before sending its index in byte 1. An undefined
    ''' value such as 13 matches no member and raises KDJ500Exception instead of sending a frame.
    ''' </summary>
    Private Sub GetPotValue(ByVal Pot As KDJPotType)
        For Each PotType As KDJPotType In [Enum].GetValues(GetType(KDJPotType))
            If PotType = Pot Then
                Dim NewMessage(0 To 7) As Byte
                NewMessage(0) = KDJCommandType.KDJ_GET_POTENTIOMETER_VALUE
                NewMessage(1) = Pot
                CalculateCRC(NewMessage)
                _FT.SendMessage(NewMessage)
                Return
            End If
        Next
        Throw New KDJ500Exception("Potentiometer not found in KDJ")
    End Sub
    Private Sub GetEncsSettings()
        Dim NewMessage(0 To 7) As Byte

        NewMessage(0) = KDJCommandType.KDJ_GET_ENCODERS_SETTINGS
        CalculateCRC(NewMessage)

        _FT.SendMessage(NewMessage)
    End Sub

    ''' <summary>
    ''' The defaults equal the values InitKDJ passes, except the last one, which InitKDJ sets to 1.
    ''' TimeBeforeStop goes to byte 5 and the jog flag to byte 6, matching how OnMessage decodes the
    ''' reply.
    ''' </summary>
    Private Sub SetEncsSettings(Optional ByVal Option1 As Byte = &H4, Optional ByVal Option2 As Byte = &HF, Optional ByVal Option3 As Byte = &HA0, Optional ByVal Option4 As Byte = &H0, Optional ByVal TimeBeforeStop As Byte = &H40, Optional ByVal DougleJogResolution As Byte = 0)
        Dim NewMessage(0 To 7) As Byte

        NewMessage(0) = KDJCommandType.KDJ_SET_ENCODERS_SETTINGS
        NewMessage(1) = Option1
        NewMessage(2) = Option2
        NewMessage(3) = Option3
        NewMessage(4) = Option4
        NewMessage(5) = TimeBeforeStop
        NewMessage(6) = DougleJogResolution
        CalculateCRC(NewMessage)

        _FT.SendMessage(NewMessage)
    End Sub

    ''' <summary>
    ''' The four firmware requests carry only the command code and CRC. Their replies set the
    ''' _strKDJ_Firmware_ fields in OnMessage.
    ''' </summary>
    Private Sub GetFirmwareCreator()
        Dim NewMessage(0 To 7) As Byte

        NewMessage(0) = KDJCommandType.KDJ_GET_FIRMWARE_CREATOR
        CalculateCRC(NewMessage)

        _FT.SendMessage(NewMessage)
    End Sub

    Private Sub GetFirmwareDate()
        Dim NewMessage(0 To 7) As Byte

        NewMessage(0) = KDJCommandType.KDJ_GET_FIRMWARE_DATE
        CalculateCRC(NewMessage)

        _FT.SendMessage(NewMessage)
    End Sub

    Private Sub GetFirmwareProduct()
        Dim NewMessage(0 To 7) As Byte

        NewMessage(0) = KDJCommandType.KDJ_GET_FIRMWARE_PRODUCT
        CalculateCRC(NewMessage)

        _FT.SendMessage(NewMessage)
    End Sub

    Private Sub GetFirmwareVersion()
        Dim NewMessage(0 To 7) As Byte

        NewMessage(0) = KDJCommandType.KDJ_GET_FIRMWARE_VERSION
        CalculateCRC(NewMessage)

        _FT.SendMessage(NewMessage)
    End Sub

    ''' <summary>
    ''' Sends the mode in byte 1. Whether it took effect is only known when the board's reply
    ''' reaches ControllerModeChange.
    ''' </summary>
    Private Sub SetControllerMode(ByVal Mode As KDJControllerModeType)
        Dim NewMessage(0 To 7) As Byte

        NewMessage(0) = KDJCommandType.KDJ_SET_CONTROLLER_MODE
        NewMessage(1) = Mode
        CalculateCRC(NewMessage)

        _FT.SendMessage(NewMessage)
    End Sub

    Private Sub GetControllerMode()
        Dim NewMessage(0 To 7) As Byte

        NewMessage(0) = KDJCommandType.KDJ_GET_CONTROLLER_MODE
        CalculateCRC(NewMessage)

        _FT.SendMessage(NewMessage)
    End Sub
    ''' <summary>
    ''' The mode this driver wants the board in. InitKDJ sends it and ControllerModeChange compares
    ''' every mode reply against it.
    ''' </summary>
    Private _ControllerMode As KDJControllerModeType = KDJControllerModeType.Slave
#End Region

#Region "Change Unknow And Unspec Composant"
    ''' <summary>
    ''' Maps a button index to its composant and sets it to Max when pressed or Min when released.
    ''' Reserved indexes match no Case, so FoundComposant stays Nothing and the event is dropped.
    ''' </summary>
    Private Sub ButtonChange(ByVal Btn As KDJBtnType, ByVal IsPressed As Boolean)
        Dim FoundComposant As Button = Nothing
        Select Case Btn
            Case KDJBtnType.button_two_A _
             , KDJBtnType.button_three_A _
             , KDJBtnType.button_four_A _
             , KDJBtnType.button_play_A _
             , KDJBtnType.button_bank_A _
             , KDJBtnType.button_shift_A _
             , KDJBtnType.button_one_A _
             , KDJBtnType.button_stop_A _
             , KDJBtnType.button_lever_A _
             , KDJBtnType.button_pfl_A _
             , KDJBtnType.button_select_A _
             , KDJBtnType.button_pot_bank_A _
             , KDJBtnType.button_two_B _
             , KDJBtnType.button_three_B _
             , KDJBtnType.button_four_B _
             , KDJBtnType.button_play_B _
             , KDJBtnType.button_bank_B _
             , KDJBtnType.button_shift_B _
             , KDJBtnType.button_one_B _
             , KDJBtnType.button_stop_B _
             , KDJBtnType.button_lever_B _
             , KDJBtnType.button_pfl_B _
             , KDJBtnType.button_select_B _
             , KDJBtnType.button_pot_bank_B
                ' The lookup key is the enum member name, which InitRealComposants used when
                ' creating the composant.
                FoundComposant = RealComposants.Item([Enum].GetName(GetType(KDJBtnType), Btn))
        End Select
        SyncLock SyncRoot
            If FoundComposant IsNot Nothing Then
                SyncLock FoundComposant.SyncRoot
                    If IsPressed = True Then
                        FoundComposant.SetMax()
                    Else
                        FoundComposant.SetMin()
                    End If
                End SyncLock
            End If
        End SyncLock
    End Sub
    ''' <summary>
    ''' Looks up the encoder by its enum name and steps it once: Increment selects SetUp, otherwise
    ''' SetDown. An index outside KDJEncType leaves FoundComposant Nothing and does nothing.
    ''' </summary>
    Private Sub EncoderChange(ByVal Enc As KDJEncType, ByVal Increment As Boolean, ByVal value As Byte)
        Dim FoundComposant As Encoder = Nothing
        SyncLock SyncRoot
            Select Case Enc
                Case KDJEncType.encoder_track_A _
                 , KDJEncType.encoder_jog_A _
                 , KDJEncType.encoder_track_B _
                 , KDJEncType.encoder_jog_B
                    FoundComposant = RealComposants.Item([Enum].GetName(GetType(KDJEncType), Enc))
            End Select
            If FoundComposant IsNot Nothing Then
                SyncLock FoundComposant.SyncRoot
                    If Increment = True Then
                        FoundComposant.SetUp()
                    Else
                        FoundComposant.SetDown()
                    End If
                End SyncLock
            End If
        End SyncLock
    End Sub
    Private Sub EncoderStartStop(ByVal Enc As KDJEncType, ByVal Start As Boolean)
    End Sub
    ''' <summary>
    ''' Live moves pass SendStateType.All, whereas PotentiometerSetInitValue passes None for the
    ''' same value setter.
    ''' </summary>
    Private Sub PotentiometerChange(ByVal Pot As KDJPotType, ByVal value As Integer)
        Dim FoundComposant As Potentiometer = Nothing
        SyncLock SyncRoot
            FoundComposant = RealComposants.Item([Enum].GetName(GetType(KDJPotType), Pot))
            If FoundComposant IsNot Nothing Then
                SyncLock FoundComposant.SyncRoot
                    FoundComposant.SetValue(value, Composant.SendStateType.All, Composant.SendStateType.None)
                End SyncLock
            End If
        End SyncLock
    End Sub
    ''' <summary>
    ''' Stores the reply to GetPotValue with SendStateType.None in both send-state arguments, unlike
    ''' the All that live moves use in PotentiometerChange.
    ''' </summary>
    Private Sub PotentiometerSetInitValue(ByVal Pot As KDJPotType, ByVal value As Integer)
        Dim FoundComposant As Potentiometer = Nothing
        SyncLock SyncRoot
            FoundComposant = RealComposants.Item([Enum].GetName(GetType(KDJPotType), Pot))
            If FoundComposant IsNot Nothing Then
                SyncLock FoundComposant.SyncRoot
                    FoundComposant.SetValue(value, Composant.SendStateType.None, Composant.SendStateType.None)
                End SyncLock
            End If
        End SyncLock
    End Sub
    ''' <summary>
    ''' Sets the LED composant from a single-LED reply using the plain SetOn and SetOff calls.
    ''' </summary>
    Private Sub LedChange(ByVal Led As KDJLedType, ByVal IsOn As Boolean)
        Dim FoundComposant As Led = Nothing
        SyncLock SyncRoot
            FoundComposant = RealComposants.Item([Enum].GetName(GetType(KDJLedType), Led))
            If FoundComposant IsNot Nothing Then
                SyncLock FoundComposant.SyncRoot
                    If IsOn = True Then
                        FoundComposant.SetOn()
                    Else
                        FoundComposant.SetOff()
                    End If
                End SyncLock
            End If
        End SyncLock
    End Sub
    ''' <summary>
    ''' Used for the full LED-state reply. It passes False to SetOn and SetOff, unlike LedChange.
    ''' </summary>
    Private Sub LedSetInitValue(ByVal Led As KDJLedType, ByVal IsOn As Boolean)
        Dim FoundComposant As Led = Nothing
        SyncLock SyncRoot
            FoundComposant = RealComposants.Item([Enum].GetName(GetType(KDJLedType), Led))
            If FoundComposant IsNot Nothing Then
                SyncLock FoundComposant.SyncRoot
                    If IsOn = True Then
                        FoundComposant.SetOn(False)
                    Else
                        FoundComposant.SetOff(False)
                    End If
                End SyncLock
            End If
        End SyncLock
    End Sub
    ''' <summary>
    ''' Counts consecutive mode mismatches. InitKDJ resets it at each connection, and
    ''' ControllerModeChange resets it after throwing.
    ''' </summary>
    Private _ControllerModeTryNumber As Integer = 0
    ''' <summary>
    ''' If the board reports a different mode from _ControllerMode, the retry count goes up, a
    ''' warning is logged and the mode is sent and read back again. For example, four Master replies
    ''' while Slave is wanted give four retries; the fifth resets the counter and throws, and
    ''' OnMessage logs that exception as warnings. A matching reply changes nothing.
    ''' </summary>
    Private Sub ControllerModeChange(ByVal Mode As KDJControllerModeType)
        SyncLock SyncRoot
            If Mode <> _ControllerMode Then
                _ControllerModeTryNumber += 1
                If _ControllerModeTryNumber >= 5 Then
                    _ControllerModeTryNumber = 0
                    Throw New KDJ500Exception("Unable to set ControllerMode=" & [Enum].GetName(GetType(KDJControllerModeType), _ControllerMode) & " (TryNumber=" & _ControllerModeTryNumber.ToString & ").")

                Else
                    Me.SendMessage([Enum].GetName(GetType(FTD2XX.FTD2XX.ErrorLevel), FTD2XX.FTD2XX.ErrorLevel.Warning) + " -> ControllerMode=" & [Enum].GetName(GetType(KDJControllerModeType), Mode) + _
                        ", expected '" + [Enum].GetName(GetType(KDJControllerModeType), _ControllerMode) + "' (TryNumber=" & _ControllerModeTryNumber.ToString & ").")
                    SetControllerMode(_ControllerMode)
                    GetControllerMode()
                End If
            End If
        End SyncLock
    End Sub
#End Region

#Region "FTD -> KDJ"
    ''' <summary>
    ''' Filled from firmware replies in OnMessage and shown by GetInformations. Each keeps
    ''' "[Unknown]" until its reply arrives.
    ''' </summary>
    Private _strKDJ_Firmware_Creator As String = "[Unknown]"
    Private _strKDJ_Firmware_Date As String = "[Unknown]"
    Private _strKDJ_Firmware_Product As String = "[Unknown]"
    Private _strKDJ_Firmware_version As String = "[Unknown]"
    ''' <summary>
    ''' Recomputes the CRC with the same algorithm as CalculateCRC. It starts from &amp;HFF, feeds
    ''' bytes 0 to 6 least-significant bit first with the reflected polynomial &amp;H8C, and
    ''' compares the result with byte 7. The message must have at least 8 bytes.
    ''' </summary>
    Private Function TestCRC(ByVal msg() As Byte) As Boolean
        Dim bit As Byte = 0
        Dim byteIndex As Byte = 0
        Dim bitIndex As Byte = 0
        Dim crc As Byte = &HFF

        ' loop through all the page bytes
        For byteIndex = 0 To 6
            ' loop through all the bits in the byte
            For bitIndex = 0 To 7
                ' The feedback bit is the data bit XOR the CRC's low bit. For example, from crc
                ' &HFF with a data bit of 0 the feedback is 1, so crc becomes &H7F XOR &H8C =
                ' &HF3.
                bit = ((msg(byteIndex) >> (bitIndex And &H7)) And &H1) Xor (crc And &H1)
                crc = crc >> 1
                If bit = 1 Then
                    ' The &H8C literal makes the XOR an Integer, so it is masked back to a byte
                    ' before being stored in the Byte crc.
                    Dim iCRC As Integer = crc Xor &H8C
                    crc = iCRC And &HFF
                End If
            Next bitIndex
        Next byteIndex

        Return (crc = msg(7))
    End Function
    ''' <summary>
    ''' Same loop as TestCRC, but it writes the result into byte 7 of the caller's array. Every
    ''' outgoing frame must call it after its bytes 0 to 6 are final, and both functions must change
    ''' together or the board and this class will reject each other's frames.
    ''' </summary>
    Private Function CalculateCRC(ByRef msg() As Byte) As Byte
        ' loop constants

        Dim bit As Byte = 0
        Dim byteIndex As Byte = 0
        Dim bitIndex As Byte = 0
        Dim crc As Byte = &HFF

        ' loop through all the page bytes
        For byteIndex = 0 To 6
            ' loop through all the bits in the byte
            For bitIndex = 0 To 7
                bit = ((msg(byteIndex) >> (bitIndex And &H7)) And &H1) Xor (crc And &H1)
                crc = crc >> 1
                If bit = 1 Then
                    Dim iCRC As Integer = crc Xor &H8C
                    crc = iCRC And &HFF
                End If
            Next bitIndex
        Next byteIndex

        ' Byte 7 is overwritten, so callers must leave it free and must never put payload there.
        msg(7) = crc
        Return crc
    End Function
#End Region

End Class
