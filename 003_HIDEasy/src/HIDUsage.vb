''' <summary>
''' Names of usage pages and usage IDs from the USB HID Usage Tables, used for display and to
''' build the items' friendly names. Pages and usages missing from the tables below are named
''' by their number.
''' </summary>
<CLSCompliant(False)> _
Public NotInheritable Class HIDUsage

    ''' <summary>
    ''' The private constructor keeps code outside the class from creating instances, so the class
    ''' is used only through its shared functions.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns a display name for a usage page. Listed pages get a fixed name; others fall back to
    ''' their number. Example: page 0xFF01 lands in the vendor range and gives "Vendor-defined
    ''' 0xFF01", while page 0x20 gives "Usage Page 0x20".
    ''' </summary>
    Public Shared Function GetUsagePageString(ByVal UsagePage As UInt16) As String
        Select Case UsagePage
            Case &H1 : Return "Generic Desktop"
            Case &H2 : Return "Simulation Controls"
            Case &H3 : Return "VR Controls"
            Case &H4 : Return "Sport Controls"
            Case &H5 : Return "Game Controls"
            Case &H6 : Return "Generic Device Controls"
            Case &H7 : Return "Keyboard/Keypad"
            Case &H8 : Return "LED"
            Case &H9 : Return "Button"
            Case &HA : Return "Ordinal"
            Case &HB : Return "Telephony"
            Case &HC : Return "Consumer"
            Case &HD : Return "Digitizer"
            Case &HF : Return "Physical Input Device"
            Case &H10 : Return "Unicode"
            Case &H14 : Return "Alphanumeric Display"
            Case &H40 : Return "Medical Instruments"
            ' The vendor range is padded to four hex digits, while the Else case uses as few
            ' digits as needed, so page 0xE gives "Usage Page 0xE".
            Case &HFF00 To &HFFFF : Return "Vendor-defined 0x" & UsagePage.ToString("X4")
            Case Else : Return "Usage Page 0x" & UsagePage.ToString("X")
        End Select
    End Function

    ''' <summary>
    ''' Name stays Nothing when no case sets it, both for an unlisted page and for a listed page
    ''' with an unlisted ID, and the check before the return then supplies a hex name. Example: page
    ''' 1 with ID 0x3A gives "Usage 0x3A".
    ''' </summary>
    Public Shared Function GetUsageIDString(ByVal UsagePage As UInt16, ByVal UsageID As UInt16) As String
        Dim Name As String = Nothing
        Select Case UsagePage
            Case &H1 'Generic Desktop
                Select Case UsageID
                    Case &H1 : Name = "Pointer"
                    Case &H2 : Name = "Mouse"
                    Case &H4 : Name = "Joystick"
                    Case &H5 : Name = "Game Pad"
                    Case &H6 : Name = "Keyboard"
                    Case &H7 : Name = "Keypad"
                    Case &H8 : Name = "Multi-axis Controller"
                    Case &H30 : Name = "X"
                    Case &H31 : Name = "Y"
                    Case &H32 : Name = "Z"
                    Case &H33 : Name = "Rx"
                    Case &H34 : Name = "Ry"
                    Case &H35 : Name = "Rz"
                    Case &H36 : Name = "Slider"
                    Case &H37 : Name = "Dial"
                    Case &H38 : Name = "Wheel"
                    Case &H39 : Name = "Hat switch"
                End Select
            Case &H8 'LED
                Select Case UsageID
                    Case &H1 : Name = "Num Lock"
                    Case &H2 : Name = "Caps Lock"
                    Case &H3 : Name = "Scroll Lock"
                    Case &H6 : Name = "Power"
                    Case &H33 : Name = "Stop"
                    Case &H36 : Name = "Play"
                    Case &H37 : Name = "Pause"
                    Case &H38 : Name = "Record"
                    Case &H3C : Name = "Usage Multi Mode Indicator"
                    Case &H4B : Name = "Generic Indicator"
                End Select
            Case &H9 'Button: usage N is button N
                ' Every Button ID gets a name here: 0 has its own text, and ID 3 gives "Button 3".
                If UsageID = 0 Then Name = "No button pressed" Else Name = "Button " & UsageID.ToString
            Case &HA 'Ordinal: usage N is instance N
                ' Ordinal ID 0 leaves Name as Nothing, so it ends up as "Usage 0x0".
                If UsageID <> 0 Then Name = "Instance " & UsageID.ToString
            Case &HC 'Consumer
                Select Case UsageID
                    Case &H1 : Name = "Consumer Control"
                    Case &HE2 : Name = "Mute"
                    Case &HE9 : Name = "Volume Increment"
                    Case &HEA : Name = "Volume Decrement"
                End Select
        End Select
        ' The fallback name shows only the usage ID, not the page, so unlisted IDs from different
        ' pages can share one name.
        If Name Is Nothing Then Name = "Usage 0x" & UsageID.ToString("X")
        Return Name
    End Function
End Class
