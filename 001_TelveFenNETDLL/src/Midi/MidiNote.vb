Option Strict On
Option Explicit On

Namespace Actionners.Midi

''' <summary>
''' Object representation of Midi Notes
''' </summary>
''' <remarks></remarks>
Public Class MidiNote

    ''' <summary>
    ''' Keep Channel and Functions
    ''' </summary>
    ''' <remarks></remarks>
    Private _Data0 As Byte = 0S

    ''' <summary>
    ''' Keep Key (nom de la note)
    ''' </summary>
    ''' <remarks></remarks>
    Private _Data1 As Byte = 0S

    ''' <summary>
    ''' Keep Velocity (Play velocity)
    ''' </summary>
    ''' <remarks></remarks>
    Private _Data2 As Byte = 0S

    ''' <summary>
    ''' Time of the note
    ''' </summary>
    ''' <remarks></remarks>
    Private _Timestamp As Date

    ''' <summary>
    ''' Create a empty Midinote
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()

        ' All three data bytes stay 0.
        _Timestamp = Now

    End Sub

    ''' <summary>
    ''' Create a midi note form the integer and the note time is the date is taken when Midinote is created
    ''' </summary>
    ''' <param name="msg">Integer to decode midi note</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal msg As Integer)

        ' Layout: status byte in bits 0-7, first data byte in bits 8-15, second in bits 16-23.
        SetResult(msg)

        _Timestamp = Now

    End Sub

    ''' <summary>
    ''' Create a midi note form the array of 3 Byte and the note time is the date is taken when Midinote is created
    ''' </summary>
    ''' <param name="msg">Array of 3 byte of midi note</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal msg() As Byte)

        SetResult(msg)

        _Timestamp = Now

    End Sub

    ''' <summary>
    ''' Create a midi note form function entered and the note time is the date is taken when Midinote is created
    ''' </summary>
    ''' <param name="chan">Channel of the note</param>
    ''' <param name="func">Function of the note</param>
    ''' <param name="keyOrControlNumber">Value of the note for Key</param>
    ''' <param name="controllerValueOrVelocity">Value of the note for function CC or Velocity</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal chan As Channel, ByVal func As Func, ByVal keyOrControlNumber As Byte, Optional ByVal controllerValueOrVelocity As Byte = 0S)

        ' Channel and Function each keep the other nibble of _Data0, so their order does not
        ' matter. Channel 2 with function value 9 gives &H92.
        Me.Channel = chan
        Me.Function = func
        Me.Key = keyOrControlNumber
        Me.ControllerValue = controllerValueOrVelocity

        _Timestamp = Now

    End Sub

    ''' <summary>
    ''' Access to Midi note function (decoding from _Data0 to Midi.Func)
    ''' </summary>
    ''' <value>Set Midi.Func</value>
    ''' <returns>Get Midi.Func</returns>
    ''' <remarks></remarks>
    Public Property [Function]() As Func
        Get
            ' Function is the high nibble of the status byte and Channel the low one, so &HB3
            ' gives function 11 and channel 3.
            Return CType((_Data0 >> 4S) And &HFS, Func)
        End Get
        Set(ByVal Value As Func)
            ' Clear the function nibble while keeping the channel, then OR in the new nibble. Only
            ' the low 4 bits of Value survive, so 18 is stored as 2.
            _Data0 = CType((_Data0 And &HFS), Byte)
            _Data0 = CType(_Data0 Or ((CByte(Value) << 4S) And &HF0S), Byte)
        End Set
    End Property

    ''' <summary>
    ''' Access to Midi note Chanel (decoding from _Data0 to Channel)
    ''' </summary>
    ''' <value>Set Channel</value>
    ''' <returns>Get Channel</returns>
    ''' <remarks></remarks>
    Public Property Channel() As Channel
        Get
            Return CType((_Data0 And &HFS), Channel)
        End Get
        Set(ByVal Value As Channel)
            ' Same for the channel: bits above the low 4 are dropped, and the function nibble is
            ' kept.
            _Data0 = CType((_Data0 And &HF0S), Byte)
            _Data0 = CType((_Data0 Or (CByte(Value) And &HFS)), Byte)
        End Set
    End Property

    ''' <summary>
    ''' Access to Midi note Key (but calling _Data1 with normal Midi note the data contains the key number (0 to 127) only if you call _Data1 with a controller you contains the control number
    ''' </summary>
    ''' <value>Set Byte</value>
    ''' <returns>Get Byte</returns>
    ''' <remarks></remarks>
    ''' <seealso cref="ControlNumber"/>
    Public Property Key() As Byte
        Get
            ' Key and ControlNumber share _Data1, and Velocity and ControllerValue share _Data2,
            ' so setting one changes the other. Values are not limited to 0 to 127.
            Return _Data1
        End Get
        Set(ByVal value As Byte)
            _Data1 = value
        End Set
    End Property

    ''' <summary>
    ''' Access to Midi note Velocity (but calling _Data2 with a normal Midi note the data contains the velocity (0 to 127) only if you call _Data2 with a controller you contains the control value)
    ''' </summary>
    ''' <value>Set Byte</value>
    ''' <returns>Get Byte</returns>
    ''' <remarks></remarks>
    ''' <seealso cref="ControllerValue"/>
    Public Property Velocity() As Byte
        Get
            Return _Data2
        End Get
        Set(ByVal value As Byte)
            _Data2 = value
        End Set
    End Property

    ''' <summary>
    ''' Access to Midi note Control (but calling _Data1 with normal Midi note the data contains the ControlNumber (0 to 127) only if you call _Data1 with a note you contains the key number)
    ''' </summary>
    ''' <value>Set Byte</value>
    ''' <returns>Get Byte</returns>
    ''' <remarks></remarks>
    ''' <seealso cref="Key"/>
    Public Property ControlNumber() As Byte
        Get
            Return _Data1
        End Get
        Set(ByVal value As Byte)
            _Data1 = value
        End Set
    End Property

    ''' <summary>
    ''' Access to Midi note Controller (but calling _Data2 with normal Midi note the data contains the ControllerValue (0 to 127) only if you call _Data@ with a note you contains the velocity)
    ''' </summary>
    ''' <value>Set Byte</value>
    ''' <returns>Get Byte</returns>
    ''' <remarks></remarks>
    ''' <seealso cref="Velocity"/>
    Public Property ControllerValue() As Byte
        Get
            Return _Data2
        End Get
        Set(ByVal value As Byte)
            _Data2 = value
        End Set
    End Property


    ''' <summary>
    ''' Decode Array of Byte to Midi note
    ''' </summary>
    ''' <param name="message">Array of Byte of Midi note</param>
    ''' <remarks>(!!) This routine only take the 3 first Byte of Array to decode notes</remarks>
    Public Sub SetResult(ByVal message() As Byte)

        ' Exactly 3 bytes are required; shorter and longer arrays both throw. A Nothing array
        ' throws NullReferenceException.
        If message.Length = 3 Then

            _Data0 = message(0)
            _Data1 = message(1)
            _Data2 = message(2)

        Else
            Throw New InvalidOperationException("message does not contain 3 items.")
        End If

    End Sub

    ''' <summary>
    ''' Decode Integer to Midi note
    ''' </summary>
    ''' <param name="message">Integer of Midi note</param>
    ''' <remarks></remarks>
    Public Sub SetResult(ByVal message As Integer)

        ' Bits above 23 are ignored. Example: &H403090 gives status &H90, key &H30 and velocity
        ' &H40.
        _Data2 = CType((message >> 16S) And &HFFS, Byte)
        _Data1 = CType((message >> 8S) And &HFFS, Byte)
        _Data0 = CType(message And &HFFS, Byte)

    End Sub

    ''' <summary>
    ''' Retrieve Integer from Midi note
    ''' </summary>
    ''' <returns>Integer from Midi note</returns>
    ''' <remarks></remarks>
    Public Function GetDataToSend() As Integer

        ' Inverse of SetResult(Integer). Status &H90, key 60 and velocity 100 give 100 << 16 Or 60
        ' << 8 Or 144 = 6569104.
        Return CType(_Data2, Integer) << 16 Or CType(_Data1, Integer) << 8 Or _Data0

    End Function

    ''' <summary>
    ''' ToString Midi note
    ''' </summary>
    ''' <returns>String from data in midi note (convert)</returns>
    ''' <remarks></remarks>
    Public Overrides Function ToString() As String

        Dim DataString As String = ""

        ' Zero-padded to 3 digits, so 7 becomes "007".
        Dim ControlNumber As String = Microsoft.VisualBasic.Right("000" & _Data1.ToString("d", System.Globalization.CultureInfo.InvariantCulture()), 3)
        Dim ControlValue As String = Microsoft.VisualBasic.Right("000" & _Data2.ToString("d", System.Globalization.CultureInfo.InvariantCulture()), 3)
        Dim FunctionString As String = Microsoft.VisualBasic.Right("000" & CByte(Me.Function).ToString("d", System.Globalization.CultureInfo.InvariantCulture()), 3)

        ' CC shows the control number and value, and note on/off show key and velocity. Other
        ' functions show the raw data bytes, and the channel is appended in parentheses.
        Select Case Me.Function
            Case Func.ControlChange
                DataString = DataString & "CC:    " & " CM= " & ControlNumber & " CV= " & ControlValue
            Case Func.NoteOff, Func.NoteOn
                DataString = DataString & CType(Microsoft.VisualBasic.IIf(Me.Function = Func.NoteOff, "Not Off:", "Not On:"), String).ToString & " Key=" & ControlNumber & " Vel=" & ControlValue
            Case Func.None
                DataString = DataString & "Func: None" & " D1=" & ControlNumber & " D2=" & ControlValue
            Case Else
                DataString = DataString & "Func: " & FunctionString & " D1=" & ControlNumber & " D2=" & ControlValue
        End Select

        ' "g" gives the enum member name, such as chan0, or the number when no member matches.
        DataString = DataString & " (" & Me.Channel.ToString("g") & ")"

        Return (DataString)
    End Function

    ''' <summary>
    ''' Get midi note timestamp date
    ''' </summary>
    ''' <returns>Date</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Timestamp() As Date
        Get
            ' Set when the object was constructed, so a later SetResult keeps the old time.
            Return (_Timestamp)
        End Get
    End Property

End Class


End Namespace
