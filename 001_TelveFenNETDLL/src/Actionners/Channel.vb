' Names the sixteen MIDI channels as byte values: Chan1 is 0 and each later channel adds one, up
' to Chan16 at 15.
Imports System

Namespace Actionners
    Namespace Midi
        Public Enum Channel As Byte
            Chan1
            Chan2
            Chan3
            Chan4
            Chan5
            Chan6
            Chan7
            Chan8
            Chan9
            Chan10
            Chan11
            Chan12
            Chan13
            Chan14
            Chan15
            Chan16
        End Enum
    End Namespace
End Namespace
