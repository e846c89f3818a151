' Declares the winmm MIDI functions and the structures they fill, and wraps them in an input port
' class and an output port class that each hold a device handle. An input port is opened with a
' managed callback delegate, and each notification the driver sends is passed on through the
' MidiMsgArrived event. Input is used in the order Open, StartRecording, StopRecording, Close.
' Output is used in the order Open, SendMsg, Close. In both classes a DeviceHandle of zero marks a
' closed port, and Close sets it back to zero after releasing the device.
Imports System.Runtime.InteropServices

Module MIDIModule

#Region "Midi Constants"
    ''' <summary>
    ''' MHDR values are bit flags for MIDIHDR.Flags, MEVT values are stream event type codes, and
    ''' the CALLBACK values select how an opened device reports back.
    ''' </summary>
    Public Const MHDR_DONE As ULong = 1
    Public Const MHDR_ISSTRM As ULong = 8
    Public Const MHDR_PREPARED As ULong = 2
    Public Const MEVT_NOP As ULong = 2
    Public Const MEVT_SHORTMSG As ULong = 0
    Public Const MEVT_TEMPO As ULong = 1
    Public Const MHDR_INQUEUE As ULong = &H4

    Public Const CALLBACK_FUNCTION As ULong = &H30000
    Public Const CALLBACK_NULL As ULong = 0

#End Region

#Region "MIDI Out Constants"
    ''' <summary>
    ''' These are output-callback notification codes, but MIDIOutputPortType opens without a
    ''' callback, so nothing in this module receives them.
    ''' </summary>
    Public Const MOM_OPEN As ULong = 967
    Public Const MOM_CLOSE As ULong = 968
    Public Const MOM_DONE As ULong = 969
#End Region

#Region "Midi API"
    ''' <summary>
    ''' Declare Auto binds to the ANSI or wide export at run time, and the caps structures use
    ''' CharSet.Auto. As a result, Label's marshaled width and Marshal.SizeOf match what the called
    ''' function expects.
    ''' </summary>
    Public Class API
        'Capture
        Declare Auto Function midiInGetNumDevs Lib "winmm.dll" Alias "midiInGetNumDevs" () As Integer
        Declare Auto Function midiInGetDevCaps Lib "winmm.dll" Alias "midiInGetDevCaps" (ByVal DeviceID As Integer, ByRef DevCaps As MIDIINCAPS, ByVal Size As Integer) As Integer
        Declare Auto Function midiInOpen Lib "winmm.dll" Alias "midiInOpen" (ByRef DeviceHandle As Integer, ByVal DeviceID As Integer, ByVal CallbackPtr As System.Delegate, ByVal Instance As Integer, ByVal CallbackFlags As Integer) As Integer
        Declare Auto Function midiInClose Lib "winmm.dll" Alias "midiInClose" (ByVal DeviceHandle As Integer) As Integer
        Declare Auto Function midiInStart Lib "winmm.dll" Alias "midiInStart" (ByVal DeviceHandle As Integer) As Integer
        Declare Auto Function midiInStop Lib "winmm.dll" Alias "midiInStop" (ByVal DeviceHandle As Integer) As Integer
        ' Playback
        Declare Auto Function midiOutGetNumDevs Lib "winmm.dll" Alias "midiOutGetNumDevs" () As Integer
        Declare Auto Function midiOutGetDevCaps Lib "winmm.dll" Alias "midiOutGetDevCaps" (ByVal DeviceID As Integer, ByRef DevCaps As MIDIOUTCAPS, ByVal Size As Integer) As Integer
        Declare Auto Function midiOutOpen Lib "winmm.dll" Alias "midiOutOpen" (ByRef DeviceHandle As Integer, ByVal DeviceID As Integer, ByVal cbfunc As Integer, ByVal cbdata As Integer, ByVal cboptions As Integer) As Integer
        Declare Auto Function midiOutClose Lib "winmm.dll" Alias "midiOutClose" (ByVal DeviceHandle As Integer) As Integer
        Declare Auto Function midiOutShortMsg Lib "winmm.dll" Alias "midiOutShortMsg" (ByVal DeviceHandle As Integer, ByVal msg As Integer) As Integer
        'Error Handling
        Declare Auto Function midiInGetErrorText Lib "winmm.dll" Alias "midiInGetErrorText" (ByVal ErrorCode As Integer, ByVal Text As String, ByVal TextLength As Integer) As Integer
        Declare Auto Function midiOutGetErrorText Lib "winmm.dll" Alias "midiOutGetErrorText" (ByVal ErrorCode As Integer, ByVal Text As String, ByVal TextLength As Integer) As Integer

        ' Attribute-Functions:
        Public Shared Function NumInDevices() As Integer
            ' Valid device IDs for Open and GetDevCaps run from 0 to this count minus one. A count
            ' of zero means no device can be opened.
            Return midiInGetNumDevs()
        End Function

        Public Shared Function NumOutDevices() As Integer
            Return midiOutGetNumDevs()
        End Function
    End Class
#End Region

#Region "Port Wrapper (MidiInputPort / MidiOutputPort)"
    Public Class MidiInputPortType
        ' Member variables
        Public Info As MIDIINCAPS
        Public DeviceHandle As Integer

        Private Delegate Sub CallbackPtr(ByVal a As Integer, ByVal b As Integer, ByVal c As Integer, ByVal d As Integer, ByVal e As Integer)
        ''' <summary>
        ''' The delegate is kept in a field so it stays referenced for as long as the port object
        ''' lives, because the driver keeps calling its function pointer after midiInOpen returns.
        ''' </summary>
        Private CallbackProcedurePtr As New CallbackPtr(AddressOf CallbackProcedure)
        Public Event MidiMsgArrived(ByVal msg As Integer, ByVal timestamp As Integer)

        ' Member events and functions

        <System.Security.Permissions.EnvironmentPermissionAttribute(System.Security.Permissions.SecurityAction.LinkDemand, Unrestricted:=True)> _
        Public Shared Function GetDevCaps(ByVal DeviceId As Integer) As MIDIINCAPS
            Dim devCaps As New MIDIINCAPS
            API.midiInGetDevCaps(DeviceId, devCaps, Marshal.SizeOf(devCaps))
            Return (devCaps)
        End Function


        <System.Security.Permissions.EnvironmentPermissionAttribute(System.Security.Permissions.SecurityAction.LinkDemand, Unrestricted:=True)> _
        Public Function Open(ByVal DeviceID As Integer) As Integer
            ' Info is filled before the open attempt, so it holds the device's capabilities even
            ' when the open fails; the caps call's own result is discarded.
            API.midiInGetDevCaps(DeviceID, Info, Marshal.SizeOf(Info))
            ' Returns the winmm result code, where 0 means success; a non-zero code can be turned
            ' into text with GetErrorText. On success DeviceHandle receives the new handle.
            Return API.midiInOpen(DeviceHandle, DeviceID, CallbackProcedurePtr, 0, CALLBACK_FUNCTION)
        End Function

        Public Sub Close()
            ' Zeroing the handle afterwards makes repeated Close calls, and StopRecording after
            ' Close, skip the native call.
            If Not (DeviceHandle = 0) Then Call API.midiInClose(DeviceHandle)
            DeviceHandle = 0
        End Sub

        Public Sub StartRecording()
            Call API.midiInStart(DeviceHandle)
        End Sub

        Public Sub StopRecording()
            If Not (DeviceHandle = 0) Then Call API.midiInStop(DeviceHandle)
        End Sub

        ''' <summary>
        ''' The driver calls this on its own thread, so MidiMsgArrived handlers do not run on the
        ''' thread that opened the port. The event is raised for every notification type in MidiMsg,
        ''' not only incoming data. For short messages, Param1 is the packed message and Param2 the
        ''' timestamp.
        ''' </summary>
        Private Sub CallbackProcedure(ByVal DeviceHandle As Integer, ByVal MidiMsg As Integer, ByVal Instance As Integer, ByVal Param1 As Integer, ByVal Param2 As Integer)
            RaiseEvent MidiMsgArrived(Param1, Param2)
        End Sub

        Public Function GetErrorText(ByVal ErrorCode As Integer) As String
            Dim Text As String
            ' The 128-character buffer is filled in place by the native call and returned
            ' untrimmed, so the result keeps its full padded length.
            Text = Space(128)
            API.midiInGetErrorText(ErrorCode, Text, 128)
            Return Text
        End Function
    End Class

    Public Class MIDIOutputPortType
        Public Info As MIDIOUTCAPS
        Public DeviceHandle As Integer


        <System.Security.Permissions.EnvironmentPermissionAttribute(System.Security.Permissions.SecurityAction.LinkDemand, Unrestricted:=True)> _
        Public Shared Function GetDevCaps(ByVal DeviceId As Integer) As MIDIOUTCAPS
            Dim devCaps As New MIDIOUTCAPS
            API.midiOutGetDevCaps(DeviceId, devCaps, Marshal.SizeOf(devCaps))
            Return (devCaps)
        End Function

        <System.Security.Permissions.EnvironmentPermissionAttribute(System.Security.Permissions.SecurityAction.LinkDemand, Unrestricted:=True)> _
        Public Function Open(ByVal DeviceId As Integer) As Integer
            API.midiOutGetDevCaps(DeviceId, Info, Marshal.SizeOf(Info))
            ' The zero arguments select CALLBACK_NULL with no instance data, so output sends no
            ' completion notifications.
            Return API.midiOutOpen(DeviceHandle, DeviceId, 0, 0, 0)
        End Function

        Public Sub Close()
            If Not (DeviceHandle = 0) Then Call API.midiOutClose(DeviceHandle)
            DeviceHandle = 0
        End Sub

        Public Sub SendMsg(ByVal msg As Integer)
            ' The message is packed with the status byte lowest, then the first and second data
            ' bytes. For example, note-on channel 1, key 60, velocity 100 is &H90 Or (60 << 8) Or
            ' (100 << 16) = &H643C90.
            If Not (DeviceHandle = 0) Then Call API.midiOutShortMsg(DeviceHandle, msg)
        End Sub

        Public Function GetErrorText(ByVal ErrorCode As Integer) As String
            Dim Text As String
            Text = Space(128)
            API.midiOutGetErrorText(ErrorCode, Text, 128)
            Return Text
        End Function
    End Class
#End Region

#Region "Midi Structures"
    ''' <summary>
    ''' Field order and sizes follow the native capabilities record, because the driver writes into
    ''' it directly. Label is a fixed 32-character inline buffer.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)> _
    Public Structure MIDIINCAPS
        ' MIDIINCAPS
        Dim ManufacturerID As Short
        Dim ProductID As Short
        Dim DriverVersion As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> Dim [Label] As String
        Dim Support As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)> _
    Public Structure MIDIOUTCAPS
        ' MIDIOUTCAPS
        Dim ManufacturerID As Short
        Dim ProductID As Short
        Dim DriverVersion As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> Dim [Label] As String 'MAXPNAMELEN
        ''' <summary>
        ''' Technology through ChannelMask follow the name in native order and must keep that
        ''' position for Support to land correctly.
        ''' </summary>
        Dim Technology As Short
        Dim Voices As Short
        Dim Notes As Short
        Dim ChannelMask As Short
        Dim Support As Integer
    End Structure


    ''' <summary>
    ''' Mirrors the buffer header used for long or streamed MIDI data, whose Flags field carries the
    ''' MHDR bits above.
    ''' </summary>
    Public Structure MIDIHDR
        Public DataPtr As IntPtr
        Public BufferLength As Integer
        Public BytesRecorded As Integer
        Public MhdrID As Integer
        Public Flags As Integer
        Public Reserved1 As Integer
        Public Reserved2 As Integer
        Public CallbackOffset As Integer
        Public Reserved3a As Integer
        Public Reserved3b As Integer
        Public Reserved3c As Integer
        Public Reserved3d As Integer
    End Structure


    ''' <summary>
    ''' One stream event: a delta time in ticks, a stream ID, and a Message whose high byte holds an
    ''' MEVT type and whose low bytes hold the event data, such as a short message.
    ''' </summary>
    Public Structure THREEBYTE_MIDIEVENT
        Public DeltaTime As Integer
        Public StreamID As Integer
        Public Message As Integer
    End Structure
#End Region

End Module
