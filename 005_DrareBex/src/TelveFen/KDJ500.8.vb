' Defines the byte-valued identifiers the KDJ500 controller uses for its modes, LEDs, buttons,
' encoders, potentiometers and protocol commands, plus a preset variant that reworks the pitch
' potentiometers. The preset first lets its Traktor base preset build the virtual components, then
' walks each deck and replaces that deck's pitch pot settings and MIDI note events.
Imports System.Threading.Thread
Imports TelveFenNET_DLL.Actionners

Namespace TelveFen
Partial Public Class KDJ500
    Inherits TelveFenNET_DLL.Controllers.Controller

    Public Enum KDJControllerModeType As Byte
        Master = 0
        Slave = 1
    End Enum

    ''' <summary>
    ''' LED numbers put deck B first (0 to 7) and deck A after it (8 to 15) in the same order, so an
    ''' A LED is its B counterpart plus 8, e.g. led_play_B 2 and led_play_A 10.
    ''' </summary>
    Public Enum KDJLedType As Byte
        led_pot_bank_B = 0
        led_pfl_B = 1
        led_play_B = 2
        led_four_B = 3
        led_three_B = 4
        led_stop_B = 5
        led_one_B = 6
        led_two_B = 7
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
    ''' Buttons use the opposite block order to the LEDs: deck A holds 0 to 15 and deck B repeats
    ''' that order at 16 to 31, so button_stop_B is button_stop_A 7 plus 16, giving 23.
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

    Public Enum KDJEncType As Byte
        encoder_track_A = 0
        encoder_jog_A = 1
        encoder_track_B = 2
        encoder_jog_B = 3
    End Enum

    ''' <summary>
    ''' Pot numbers have no per-deck offset; the crossfader is 0 and deck A and B pots are
    ''' interleaved, so each value must be looked up rather than derived.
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

    ''' <summary>
    ''' Readable settings come in groups: the plain code, then its GET code one higher and, when
    ''' writable, its SET code two higher, e.g. KDJ_LED_STATE 0x40, GET 0x41, SET 0x42. Every value
    ''' is explicit, so KDJ_POTENTIOMETER_CHANGE at 0x70 can sit after the 0x8x codes.
    ''' </summary>
    Public Enum KDJCommandType As Byte
        KDJ_ACK = 6
        KDJ_UNK = 9
        KDJ_NAK = &HF
        KDJ_TEST_POLL = &H1
        KDJ_READ_FAIL = &H4


        KDJ_FIRMWARE_PRODUCT = &H10
        KDJ_GET_FIRMWARE_PRODUCT = &H11

        KDJ_FIRMWARE_VERSION = &H12
        KDJ_GET_FIRMWARE_VERSION = &H13

        KDJ_FIRMWARE_DATE = &H14
        KDJ_GET_FIRMWARE_DATE = &H15

        KDJ_FIRMWARE_CREATOR = &H16
        KDJ_GET_FIRMWARE_CREATOR = &H17

        KDJ_CONTROLLER_MODE = &H30
        KDJ_GET_CONTROLLER_MODE = &H31
        KDJ_SET_CONTROLLER_MODE = &H32

        KDJ_LED_STATE = &H40
        KDJ_GET_LED_STATE = &H41
        KDJ_SET_LED_STATE = &H42

        KDJ_LEDS_STATES = &H43
        KDJ_GET_LEDS_STATES = &H44
        KDJ_SET_LEDS_STATES = &H45

        KDJ_POTENTIOMETER_VALUE = &H46
        KDJ_GET_POTENTIOMETER_VALUE = &H47

        KDJ_BUTTONS_STATES = &H48
        KDJ_GET_BUTTONS_STATES = &H49

        KDJ_BUTTON_CHANGE = &H50
        KDJ_BUTTON_PRESS = &H51
        KDJ_BUTTON_RELEASE = &H52

        KDJ_BUTTONS_SETTINGS = &H53
        KDJ_GET_BUTTONS_SETTINGS = &H54
        KDJ_SET_BUTTONS_SETTINGS = &H55

        KDJ_ENCODER_CHANGE = &H60
        KDJ_ENCODER_INCREMENT = &H61
        KDJ_ENCODER_DECREMENT = &H62
        KDJ_ENCODER_START = &H63
        KDJ_ENCODER_STOP = &H64

        KDJ_ENCODERS_SETTINGS = &H65
        KDJ_GET_ENCODERS_SETTINGS = &H66
        KDJ_SET_ENCODERS_SETTINGS = &H67

        KDJ_RECEIVE_MIDI_MESSAGE = &H80

        KDJ_MERGER_MODE = &H81
        KDJ_GET_MERGER_MODE = &H82
        KDJ_SET_MERGER_MODE = &H83

        KDJ_POTENTIOMETER_CHANGE = &H70

        KDJ_RESET = &HFF

    End Enum

    <Serializable()> _
    Private Class TraktorProDefaultPreset2
        Inherits TraktorProDefaultPreset

        Public Sub New(ByVal name As String, ByVal realComposants As ComposantCollection)

            MyBase.New(name, realComposants)

        End Sub

        Public Overrides Sub InitVirtualComposants(ByVal parent As TelveFenNET_DLL.Controllers.Controller)
            ' The base setup runs first so the pitch settings applied below come last and are not
            ' replaced by it.
            MyBase.InitVirtualComposants(parent)

            ' Iterates every value of the Decks enum, so a deck added there is covered here too.
            For Each Deck As KDJ500.TraktorBasePreset.Decks In System.Enum.GetValues(GetType(KDJ500.TraktorBasePreset.Decks))
                InitPitch(Deck)
            Next
        End Sub

        Private Sub InitPitch(ByVal Deck As KDJ500.TraktorBasePreset.Decks)

            _Pot_Pitch(Deck).SoftTakeover = True

            _Pot_Pitch(Deck).IsEndless = False

            With _Pot_Pitch(Deck)

                With .NotesOut
                    ' Clearing first leaves exactly one event in each list whatever the base
                    ' preset put there; the same event is installed for output and input.
                    .Clear()
                    .Add(New NoteEvent(NoteEvent.EventType.EventOnChange, NoteEvent.NoteFuncType.[FUNC_SENDEVENT], CType(0, TelveFenNET_DLL.Midi.Types.Channel), CByte(68), NoteEvent.CompareSourceType.OutNumericValue, NoteEvent.OperationType.Mod, NoteEvent.CompareSourceType.OutMaxValue, CByte(0)))
                End With

                With .NotesIn
                    .Clear()
                    .Add(New NoteEvent(NoteEvent.EventType.EventOnChange, NoteEvent.NoteFuncType.[FUNC_SENDEVENT], CType(0, TelveFenNET_DLL.Midi.Types.Channel), CByte(68), NoteEvent.CompareSourceType.OutNumericValue, NoteEvent.OperationType.Mod, NoteEvent.CompareSourceType.OutMaxValue, CByte(0)))
                End With

            End With

            SetCompChannel(_Pot_Pitch(Deck), Deck)

        End Sub

    End Class

End Class
End Namespace
