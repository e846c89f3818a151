' Each nonzero value matches the high nibble of its MIDI status byte.
Imports System

Namespace Actionners
    Namespace Midi
        Public Enum Func As Byte
            None = &H0
            NoteOff = &H8
            NoteOn = &H9
            ControlChange = &HB
        End Enum
    End Namespace
End Namespace
