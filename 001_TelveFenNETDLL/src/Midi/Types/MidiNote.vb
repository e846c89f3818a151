' MIDI channel and function codes: Channel maps Chan1 to Chan16 onto 0 to 15, and Func holds each
' message kind's status-byte high nibble.
Namespace Midi.Types

Public Enum Channel As Byte
    Chan1 = &H0
    Chan2 = &H1
    Chan3 = &H2
    Chan4 = &H3
    Chan5 = &H4
    Chan6 = &H5
    Chan7 = &H6
    Chan8 = &H7
    Chan9 = &H8
    Chan10 = &H9
    Chan11 = &HA
    Chan12 = &HB
    Chan13 = &HC
    Chan14 = &HD
    Chan15 = &HE
    Chan16 = &HF
End Enum

Public Enum Func As Byte
    None = &H0
    NoteOff = &H8
    NoteOn = &H9
    ControlChange = &HB
End Enum
End Namespace
