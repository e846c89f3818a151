' Wraps the native FTD2XX.dll calls so that a KDJ controller can be listed, exchanged with in
' fixed 8-byte frames, and closed again. Shared methods count and enumerate the attached devices.
' An instance holds the open handle, a queue of outgoing frames and an optional worker thread.
' SendMessage only adds a frame to the queue. The nested MessageThread loop reads 8 bytes, then
' drains the queue with writes, and reports data and I/O trouble through delegates whose
' signatures match OnMessage, OnErrorMessage and OnUnplug. An Error-level report closes the handle
' and clears IsConnected. Disconnect and Dispose stop the worker before they close the handle.
Imports System.Runtime.InteropServices


Namespace TelveFen


''' <summary>
''' Carries a severity and a text for the ErrorMessage event. Both values are set only in the
''' constructor and cannot change afterwards.
''' </summary>
Public Class FTD2XXErrorMessageEventArgs
    Inherits EventArgs

    Private _newMessage As String
    Private _Level As FTD2XX.ErrorLevel
    Public Sub New(ByVal Level As FTD2XX.ErrorLevel, ByVal newMessage As String)
        _newMessage = newMessage
        _Level = Level
    End Sub

    Public ReadOnly Property NewMessage() As String
        Get
            Return _newMessage
        End Get
    End Property
    Public ReadOnly Property Level() As FTD2XX.ErrorLevel
        Get
            Return _Level
        End Get
    End Property

End Class

''' <summary>
''' Stores the array reference it is given and does not copy it. MessageThread passes the same
''' 8-byte Recieve buffer for every frame, so a handler that keeps the bytes past the event should
''' copy them first.
''' </summary>
Public Class FTD2XXMessageEventArgs

    Inherits EventArgs

    Private _newMessage() As Byte
    Public Sub New(ByVal newMessage() As Byte)
        _newMessage = newMessage
    End Sub

    Public ReadOnly Property NewMessage() As Byte()
        Get
            Return _newMessage
        End Get
    End Property

End Class

Public Class FTD2XX
    Implements IDisposable
#Region "Enums"
#Region "Kernel 32"
    Private Enum NotificationEventMaskCode As UInteger
        EVENT_RXCHAR = &H1
        EVENT_MODEM_STATUS = &H2
        WAIT_ABANDONED = &H80
        WAIT_OBJECT_0 = &H0
        WAIT_TIMEOUT = &H102
    End Enum
#End Region

#Region "FTD2XX"
    ''' <summary>
    ''' These values are combined with ListCode flags in GetDisconnectedDevices: &amp;H40000001 is
    ''' LIST_BY_INDEX Or OPEN_BY_SERIAL_NUMBER, and &amp;H40000002 is LIST_BY_INDEX Or
    ''' OPEN_BY_DESCRIPTION.
    ''' </summary>
    Private Enum OpenCode As UInteger
        OPEN_BY_SERIAL_NUMBER = 1
        OPEN_BY_DESCRIPTION = &H2
    End Enum
    Private Enum BaudCode As UInteger
        BAUD_300 = 300
        BAUD_600 = 600
        BAUD_1200 = 1200
        BAUD_2400 = 2400
        BAUD_4800 = 4800
        BAUD_9600 = 9600
        BAUD_14400 = 14400
        BAUD_19200 = 19200
        BAUD_38400 = 38400
        BAUD_57600 = 57600
        BAUD_115200 = 115200
        BAUD_230400 = 230400
        BAUD_460800 = 460800
        BAUD_921600 = 921600
    End Enum
    Private Enum DataBitsCode As UInteger
        DATA_BITS_7 = 7
        DATA_BITS_8 = 8
    End Enum
    ''' <summary>
    ''' The values are the driver's codes, not stop-bit counts: one stop bit is 0 and two stop bits
    ''' is 2.
    ''' </summary>
    Private Enum StopBitsCode As UInteger
        STOP_BITS_1 = 0
        STOP_BITS_2 = 2
    End Enum
    Private Enum ParityCode As UInteger
        PARITY_NONE = 0
        PARITY_ODD = 1
        PARITY_EVEN = 2
        PARITY_MARK = 3
        PARITY_SPACE = 4
    End Enum
    Private Enum FlowControlCode As UInteger
        FLOW_NONE = 0
        FLOW_RTS_CTS = &H100
        FLOW_DTR_DSR = &H200
        FLOW_XON_XOFF = &H400
    End Enum
    ''' <summary>
    ''' Flags enum, so PURGE_RX Or PURGE_TX (3) selects both buffers in a single FT_Purge mask.
    ''' </summary>
    <Flags()> _
    Private Enum PurgeCommands As UInteger
        PURGE_RX = 1
        PURGE_TX = 2
    End Enum
    <Flags()> _
    Private Enum BitModeCode As UInteger
        RESET_BITMODE = &H0
        ASYNCHRONOUS_BIT_BANG = &H1
        MPSSE = &H2
        SYNCHRONOUS_BIT_BANG = &H4
        MCU_HOST = &H8
        OPTO_ISOLATE = &H10
    End Enum
    Private Enum ModemStatusCode As UInteger
        MODEM_STATUS_CTS = &H10
        MODEM_STATUS_DSR = &H20
        MODEM_STATUS_RI = &H40
        MODEM_STATUS_DCD = &H80
    End Enum
#Region "statut"
    ''' <summary>
    ''' The values are numbered implicitly from OK = 0 upward, so INVALID_HANDLE is 1, IO_ERROR is 4
    ''' and OTHER_ERROR is 18. Native Integer results are compared directly against these members,
    ''' and status.ToString("g") in MessageThread prints the member name.
    ''' </summary>
    Private Enum StatusCode As UInteger
        OK = 0
        INVALID_HANDLE
        DEVICE_NOT_FOUND
        DEVICE_NOT_OPENED
        IO_ERROR
        INSUFFICIENT_RESOURCES
        INVALID_PARAMETER
        INVALID_BAUD_RATE
        DEVICE_NOT_OPENED_FOR_ERASE
        DEVICE_NOT_OPENED_FOR_WRITE
        FAILED_TO_WRITE_DEVICE
        EEPROM_READ_FAILED
        EEPROM_WRITE_FAILED
        EEPROM_ERASE_FAILED
        EEPROM_NOT_PRESENT
        EEPROM_NOT_PROGRAMMED
        INVALID_ARGS
        NOT_SUPPORTED
        OTHER_ERROR
    End Enum
#End Region
#Region "List"
    ''' <summary>
    ''' Flag bits for the last argument of FT_ListDevices. LIST_NUMBER_ONLY makes the call fill in
    ''' only the device count, and LIST_BY_INDEX makes the first argument an index.
    ''' </summary>
    Private Enum ListCode

        LIST_NUMBER_ONLY = &H80000000
        LIST_BY_INDEX = &H40000000
        LIST_ALL = &H20000000
    End Enum
#End Region
#End Region
    ''' <summary>
    ''' Only Error (99) triggers the automatic close in OnErrorMessage. Information and Warning are
    ''' only forwarded as events.
    ''' </summary>
    Public Enum ErrorLevel
        Information = 0
        Warning = 10
        [Error] = 99
    End Enum

#End Region
    Private _IsConnected As Boolean = False
    ''' <summary>
    ''' Native device handle, where 0 means no device is open. Disconnect, OnUnplug and Dispose test
    ''' it against 0, and every close path in this class sets it back to 0.
    ''' </summary>
    Private _Handle As Integer
    Private _SerialNumber As String
    Private _Description As String
    ''' <summary>
    ''' Outgoing frames, each an 8-character string holding one character per byte. The same queue
    ''' object is handed to MessageThread, and Enqueue and Dequeue both lock on the queue itself.
    ''' </summary>
    Private _MessageToSend As New Queue(Of String)
    Private _WriteTimeOut As Integer = 15
    Private _ReadTimeOut As Integer = 15
    Private _MessageThread As MessageThread
    ''' <summary>
    ''' Worker thread that Disconnect and Dispose abort while it is alive.
    ''' </summary>
    Private _thread As System.Threading.Thread
    ''' <summary>
    ''' Starts as Slave and can only be changed through ControllerMode while disconnected.
    ''' </summary>
    Private _ControllerMode As KDJ500.KDJControllerModeType = KDJ500.KDJControllerModeType.Slave

    Private Const KDJ_Vid As Integer = &H403
    Private Const KDJ_Pid As Integer = &HDB18

#Region "Kernel32"
    Public Const INFINITE As Integer = -1
#End Region

#Region "FTD2XX"
#Region "DLL Import"
    ''' <summary>
    ''' Two declarations bind the same FT_ListDevices entry point. This one passes the first
    ''' argument ByRef so that count mode can write the total into it. VBByRefStr lets native code
    ''' write into the VB string in place, so the string must already be long enough.
    ''' </summary>
    <DllImport("FTD2XX.dll", EntryPoint:="FT_ListDevices", ExactSpelling:=True, charset:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function FT_GetNumberOfDevices(ByRef lngNumberOfDevices As Integer, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef pvArg2 As String, ByVal lngFlags As Integer) As Integer
    End Function
    ''' <summary>
    ''' By-index variant of FT_ListDevices: the index is passed ByVal, and the result string is
    ''' written into the buffer the caller has preallocated (64 characters in
    ''' GetDisconnectedDevices).
    ''' </summary>
    <DllImport("FTD2XX.dll", EntryPoint:="FT_ListDevices", ExactSpelling:=True, charset:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function FT_GetDeviceString(ByVal lngDeviceIndex As Integer, <MarshalAs(UnmanagedType.VBByRefStr)> _
            ByRef lpszDeviceString As String, ByVal lngFlags As Integer) As Integer
    End Function

    <DllImport("FTD2XX.dll", EntryPoint:="FT_GetDeviceInfo", ExactSpelling:=True, charset:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function FT_GetDeviceInfo(ByVal lngHandle As Integer, ByRef lngFT_Type As Integer, _
            ByRef lngID As Integer, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef pucSerialNumber As String, _
            <MarshalAs(UnmanagedType.VBByRefStr)> ByRef pucDescription As String, ByRef pvDummy As Byte) As Integer
    End Function

    ''' <summary>
    ''' Binds FT_OpenEx. With OPEN_BY_SERIAL_NUMBER in lngFlags, the first argument is read as a
    ''' serial number, and the handle is written back through lngHandle.
    ''' </summary>
    <DllImport("FTD2XX.dll", EntryPoint:="FT_OpenEx", ExactSpelling:=True, charset:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function FT_OpenBySerialNumber(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef SerialNumber As String, ByVal lngFlags As Integer, ByRef lngHandle As Integer) As Integer
    End Function

    <DllImport("FTD2XX.dll", EntryPoint:="FT_Close", ExactSpelling:=True, charset:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function FT_Close(ByVal lngHandle As Integer) As Integer
    End Function


    <DllImport("FTD2XX.dll", EntryPoint:="FT_ResetDevice", ExactSpelling:=True, charset:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function FT_ResetDevice(ByVal lngHandle As Integer) As Integer
    End Function

    <DllImport("FTD2XX.dll", EntryPoint:="FT_Purge", ExactSpelling:=True, charset:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function FT_Purge(ByVal lngHandle As Integer, ByVal lngMask As Integer) As Integer
    End Function

    <DllImport("FTD2XX.dll", EntryPoint:="FT_SetBaudRate", ExactSpelling:=True, charset:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function FT_SetBaudRate(ByVal lngHandle As Integer, _
        ByVal lngBaudRate As Integer) As Integer
    End Function

    <DllImport("FTD2XX.dll", EntryPoint:="FT_SetDataCharacteristics", ExactSpelling:=True, charset:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function FT_SetDataCharacteristics(ByVal lngHandle As Integer, _
        ByVal byWordLength As Byte, ByVal byStopBits As Byte, ByVal byParity As Byte) As Integer
    End Function


    <DllImport("FTD2XX.dll", EntryPoint:="FT_SetFlowControl", ExactSpelling:=True, charset:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function FT_SetFlowControl(ByVal lngHandle As Integer, _
        ByVal intFlowControl As Integer, ByVal byXonChar As Byte, ByVal byXoffChar As Byte) As Integer
    End Function

    <DllImport("FTD2XX.dll", EntryPoint:="FT_SetDtr", ExactSpelling:=True, charset:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function FT_SetDtr(ByVal lngHandle As Integer) As Integer
    End Function


    <DllImport("FTD2XX.dll", EntryPoint:="FT_SetRts", ExactSpelling:=True, charset:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function FT_SetRts(ByVal lngHandle As Integer) As Integer
    End Function

    ''' <summary>
    ''' Reads into a preallocated String through Ansi marshaling, so each received byte becomes one
    ''' character. MessageThread passes an 8-character buffer with a size of 8.
    ''' </summary>
    <DllImport("FTD2XX.dll", EntryPoint:="FT_Read", ExactSpelling:=True, charset:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function FT_Read_String(ByVal lngHandle As Integer, <MarshalAs(UnmanagedType.VBByRefStr)> _
        ByRef lpvBuffer As String, ByVal lngBufferSize As Integer, ByRef lngBytesReturned As Integer) As Integer
    End Function


    ''' <summary>
    ''' Writes the characters of a String as Ansi bytes. MessageThread always passes a size of 8,
    ''' which matches the frames SendMessage builds.
    ''' </summary>
    <DllImport("FTD2XX.dll", EntryPoint:="FT_Write", ExactSpelling:=True, charset:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function FT_Write_String(ByVal lngHandle As Integer, <MarshalAs(UnmanagedType.VBByRefStr)> _
        ByRef lpvBuffer As String, ByVal lngBufferSize As Integer, ByRef lngBytesWritten As Integer) As Integer
    End Function

    <DllImport("FTD2XX.dll", EntryPoint:="FT_SetTimeouts", ExactSpelling:=True, charset:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function FT_SetTimeouts(ByVal lngHandle As Integer, ByVal lngReadTimeout As Integer, _
        ByVal lngWriteTimeout As Integer) As Integer
    End Function
#End Region
#End Region

#Region "Event"
    Public Event Connected As EventHandler(Of EventArgs)
    Public Event Disconnected As EventHandler(Of EventArgs)
    ''' <summary>
    ''' Lorsque le KDJ est débranché.
    ''' </summary>
    Public Event Unplug As EventHandler(Of EventArgs)
    Public Event Message As EventHandler(Of FTD2XXMessageEventArgs)
    Public Event ErrorMessage As EventHandler(Of FTD2XXErrorMessageEventArgs)
#End Region

    ''' <summary>
    ''' Only records the serial number. No native call is made and no device is opened here.
    ''' </summary>
    Public Sub New(ByVal serialNumber As String)
        _MessageToSend.Clear()
        _SerialNumber = serialNumber
    End Sub

    ''' <summary>
    ''' Calls FT_ListDevices in count-only mode, with vbNullChar filling the unused second argument.
    ''' Any non-OK status throws, so callers get either a full count or an exception, never a
    ''' partial result.
    ''' </summary>
    Private Shared Function CountDevices() As Integer
        Dim Status As StatusCode
        Dim total As Integer
        Dim s As String = vbNullChar
        'On récupère le nombre de KDJ connecté
        Status = FT_GetNumberOfDevices(total, s, ListCode.LIST_NUMBER_ONLY)
        If Status <> StatusCode.OK Then
            Throw New Exception("Failed to count devices. (FT_GetNumberOfDevice)")
        End If
        Return total
    End Function

    ''' <summary>
    ''' For each index from 0 to the count minus 1, it fetches the serial number into dsc and the
    ''' description into s. Entries whose serial starts with "KDJ" become DetectedController items.
    ''' An index where either call fails is skipped silently, and other serials are ignored. A
    ''' failure in CountDevices propagates as an exception.
    ''' </summary>
    Public Shared Function GetDisconnectedDevices() As TelveFenNET_DLL.Controllers.DetectedControllerCollection
        Dim total As Integer
        Dim DetectedControllerCollection = New TelveFenNET_DLL.Controllers.DetectedControllerCollection("TelveFen KDJ500")
        Dim Statut As StatusCode = StatusCode.OK
        total = CountDevices()
        Dim dsc As String
        Dim s As String

        For l As Integer = 0 To total - 1
            ' Both buffers are refilled with 64 spaces on every pass, because the native call
            ' writes into the existing string and must not see text left over from the previous
            ' device.
            dsc = Space(64)
            s = Space(64)
            Statut = FT_GetDeviceString(l, dsc, &H40000001)
            If Statut = StatusCode.OK Then
                Statut = FT_GetDeviceString(l, s, &H40000002)
                If Statut = StatusCode.OK Then
                    Dim str As String = Space(16)
                    ' Keeps the text before the first null character. For example, "KDJ12"
                    ' followed by a null and padding becomes "KDJ12", which then passes the
                    ' StartsWith("KDJ") test.
                    str = Left(dsc, InStr(1, dsc, vbNullChar) - 1)
                    Dim desc As String = Space(64)
                    desc = Left(s, InStr(1, s, vbNullChar) - 1)
                    If str.StartsWith("KDJ") Then
                        Dim dcc = New TelveFenNET_DLL.Controllers.DetectedController("KDJ500", str, 0, True)
                        dcc.Description = desc
                        DetectedControllerCollection.Add(dcc)
                    End If
                End If
            End If
        Next
        Return DetectedControllerCollection
    End Function

    'retourne Vrai si le KDJ est connecté
    Public ReadOnly Property IsConnected() As Boolean
        Get
            Return _IsConnected
        End Get
    End Property
    'Retourne le numéro de série
    Public ReadOnly Property SerialNumber() As String
        Get
            Return _SerialNumber
        End Get
    End Property
    'Retourne la description du KDJ
    Public ReadOnly Property Description() As String
        Get
            Return _Description
        End Get
    End Property

    ''' <summary>
    ''' The worker is stopped first, so that no read or write runs on a handle that is being closed.
    ''' Abort is followed by Join, which waits until ThreadProc has left its Catch. If FT_Close
    ''' fails, the method throws before _Handle is reset, so the instance stays flagged connected
    ''' and Disconnected is not raised. When nothing was open, Disconnected is still raised.
    ''' </summary>
    Public Sub Disconnect()
        If _thread IsNot Nothing Then
            If _thread.IsAlive Then
                _thread.Abort()
            End If
            _thread.Join()
            _thread = Nothing
        End If

        If _Handle <> 0 Then
            Dim status As StatusCode = FT_Close(_Handle)
            If status <> StatusCode.OK Then
                Throw New Exception("Unable to close.")
            End If
            _Handle = 0
        End If

        _IsConnected = False
        RaiseEvent Disconnected(Me, New EventArgs)

    End Sub

    Private Delegate Sub MessageCallback(ByVal msg() As Byte)
    ''' <summary>
    ''' Raises Message on whatever thread calls it, so handlers must not assume they run on the UI
    ''' thread.
    ''' </summary>
    Public Sub OnMessage(ByVal msg() As Byte)
        RaiseEvent Message(Me, New FTD2XXMessageEventArgs(msg))
    End Sub

    Private Delegate Sub ErrorMessageCallback(ByVal Level As ErrorLevel, ByVal msg As String)
    ''' <summary>
    ''' Every report is raised as ErrorMessage first. An Error-level report then raises Unplug, an
    ''' "AutoDisconnecting" note, the close result, "AutoDisconnected" and finally Disconnected, in
    ''' that order. Unlike Disconnect, this path sets _Handle to 0 even when FT_Close fails, and it
    ''' does not touch _thread.
    ''' </summary>
    Public Sub OnErrorMessage(ByVal Level As ErrorLevel, ByVal msg As String)
        RaiseEvent ErrorMessage(Me, New FTD2XXErrorMessageEventArgs(Level, msg))
        If Level = ErrorLevel.Error Then
            RaiseEvent Unplug(Me, New EventArgs)
            RaiseEvent ErrorMessage(Me, New FTD2XXErrorMessageEventArgs(ErrorLevel.Information, "AutoDisconnecting"))
            Dim status As StatusCode = FT_Close(_Handle)
            _Handle = 0
            If status <> StatusCode.OK Then
                RaiseEvent ErrorMessage(Me, New FTD2XXErrorMessageEventArgs(ErrorLevel.Information, "Unable to close."))
            End If
            RaiseEvent ErrorMessage(Me, New FTD2XXErrorMessageEventArgs(ErrorLevel.Information, "AutoDisconnected"))
            _IsConnected = False
            RaiseEvent Disconnected(Me, New EventArgs)
        End If
    End Sub
    Private Delegate Sub UnPlugCallBack()
    ''' <summary>
    ''' Raises Unplug only while a handle is open. If it runs after an Error-level OnErrorMessage
    ''' has already set _Handle to 0, it raises nothing, so Unplug is not raised a second time for
    ''' the same failure.
    ''' </summary>
    Private Sub OnUnplug()
        If _Handle <> 0 Then
            RaiseEvent Unplug(Me, New EventArgs)
        End If
    End Sub

    Public Property ControllerMode() As KDJ500.KDJControllerModeType
        Get
            Return _ControllerMode
        End Get
        Set(ByVal value As KDJ500.KDJControllerModeType)
            ' The mode may only change while disconnected. Any value other than Master or Slave,
            ' such as an integer cast to the enum, throws.
            If Me.IsConnected Then
                Throw New Exception("Unable to set ControllerMode if KDJ is connected.")
            End If
            Select Case value
                Case KDJ500.KDJControllerModeType.Master, KDJ500.KDJControllerModeType.Slave
                    _ControllerMode = value
                Case Else
                    Throw New Exception("Controller mode Unknown.")
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Returns False without throwing when not connected. A null array throws
    ''' NullReferenceException at the Length check. A length of 0 or anything other than 8 throws. A
    ''' True result means the frame was queued, not that it was written. Each byte goes through Chr,
    ''' so {1,2,3,4,5,6,7,8} becomes an 8-character string that the worker later writes as 8 bytes.
    ''' </summary>
    Public Function SendMessage(ByVal message() As Byte) As Boolean
        Dim t As New Integer()
        Dim status As StatusCode = StatusCode.OK

        Const maxLen As Integer = 8
        If Not _IsConnected Then
            Return False
        End If

        ' The empty case is checked separately only to give its own message; it would also fail
        ' the 8-byte check below.
        If message.Length = 0 Then
            Throw New Exception("Message is empty!")
        End If
        If message.Length <> maxLen Then
            Throw New Exception("Message size isn't 8 bytes!")
        End If

        Dim str As String = ""
        For i As Integer = 0 To message.Length - 1
            str &= Chr(message(i))
        Next
        ' Locked on the queue itself, which is the same object MessageThread dequeues from on its
        ' own thread.
        SyncLock _MessageToSend
            _MessageToSend.Enqueue(str)
        End SyncLock
        Return True
    End Function
    Public Property WriteTimeOut() As Integer
        Get
            Return _WriteTimeOut
        End Get
        Set(ByVal value As Integer)
            _WriteTimeOut = value
        End Set
    End Property
    Public Property ReadTimeOut() As Integer
        Get
            Return _ReadTimeOut
        End Get
        Set(ByVal value As Integer)
            _ReadTimeOut = value
        End Set
    End Property

    ''' <summary>
    ''' Holds its own copy of the handle value, so setting the owner's _Handle to 0 does not change
    ''' the handle this loop uses. The queue is the owner's object, because Queue is a reference
    ''' type.
    ''' </summary>
    Private Class MessageThread
        Private _Handle As Integer
        Private _MessageCallBack As MessageCallback
        Private _ErrorMessageCallBack As ErrorMessageCallback
        Private _MessageToSend As Queue(Of String)
        Private _UnPlugCallBack As UnPlugCallBack
        Public Sub New( _
                ByVal Handle As Integer, ByVal MessageCallDelegate As MessageCallback, _
                ByVal ErrorMessageDelegate As ErrorMessageCallback, _
                ByRef MessageToSend As Queue(Of String), ByRef UnPlug As UnPlugCallBack _
                )
            _Handle = Handle
            _MessageCallBack = MessageCallDelegate
            _ErrorMessageCallBack = ErrorMessageDelegate
            _MessageToSend = MessageToSend
            _UnPlugCallBack = UnPlug
        End Sub
        ''' <summary>
        ''' Each pass makes one read and then drains the outgoing queue. A single IO_Error counter
        ''' covers both read and write failures, and any success resets it with an Information note.
        ''' Reports go out on the 1st failure (Information), the 50th (Warning) and the 100th
        ''' (Error), after which UnPlug is invoked and the method returns, ending the thread.
        ''' Failures 2 to 49 and 51 to 99 are counted silently, so 100 failed reads in a row give
        ''' exactly three reports and then an exit.
        ''' </summary>
        Public Sub ThreadProc()
            Dim status As StatusCode = StatusCode.OK
            Dim t As Integer = 0
            Dim str8 As String = Space(8)
            Dim Recieve(7) As Byte
            Dim byteReturned As Integer = 0
            Dim IO_Error As UInteger = 0UI

            ' Catching ThreadAbortException lets the Abort in Disconnect or Dispose end the loop
            ' without an unhandled exception. The runtime re-raises it at the end of the Catch,
            ' and the thread finishes.
            Try
                While True
                    ' How long this call waits depends on the driver's read timeout. Queued frames
                    ' are written only after the call returns.
                    status = FT_Read_String(_Handle, str8, 8, byteReturned)
                    If status = StatusCode.OK Then
                        If IO_Error > 0 Then
                            IO_Error = 0
                            _ErrorMessageCallBack.Invoke(ErrorLevel.Information, "Reset I/O error counter! (Read Ok)")
                        End If
                        ' A read that returns fewer than 8 bytes is dropped without being kept for
                        ' the next pass. The next read starts over in the same buffer, and partial
                        ' frames are never joined together.
                        If byteReturned = 8 Then
                            For i As Integer = 0 To str8.Length - 1
                                ' Asc turns each character back into its byte, so this mirrors the
                                ' Chr conversion in SendMessage.
                                Recieve(i) = CByte(Asc(str8.Substring(i, 1)))
                            Next
                            _MessageCallBack.Invoke(Recieve)
                        End If
                    Else
                        IO_Error += 1UI
                        If IO_Error = 1 Then
                            _ErrorMessageCallBack.Invoke(ErrorLevel.Information, "+1 I/O error on Receiving Data (Statut: " & status.ToString("g") & "!)")
                        ElseIf IO_Error = 50 Then
                            _ErrorMessageCallBack.Invoke(ErrorLevel.Warning, ">=50 I/O error on Receiving Data (Statut: " & status.ToString("g") & "!)")
                        ElseIf IO_Error >= 100 Then
                            _ErrorMessageCallBack.Invoke(ErrorLevel.Error, "Too many I/O error (100) on Receiving Data (Statut: " & status.ToString("g") & "!)")
                            _ErrorMessageCallBack.Invoke(ErrorLevel.Information, "KDJ is unplug?")
                            _UnPlugCallBack.Invoke()
                            Return
                        End If
                    End If
                    Dim lpdwBytesWritten As Integer = 0

                    ' Count is read outside the lock, but no code shown here dequeues except this
                    ' loop, so between the check and Dequeue the queue can only grow.
                    While _MessageToSend.Count > 0
                        Dim msg As String
                        SyncLock _MessageToSend
                            msg = _MessageToSend.Dequeue
                        End SyncLock
                        status = FT_Write_String(_Handle, msg, 8, lpdwBytesWritten)
                        If status = StatusCode.OK Then
                            ' An OK status with a short write still counts as an error. The loop
                            ' then moves on to the next frame, and the short frame has already
                            ' been dequeued, so it is not sent again.
                            If lpdwBytesWritten = 8 Then
                                If IO_Error > 0 Then
                                    IO_Error = 0
                                    _ErrorMessageCallBack.Invoke(ErrorLevel.Information, "Reset I/O error counter! (Write Ok & Statut=OK)")
                                End If
                            Else
                                IO_Error += 1UI
                                If IO_Error = 1 Then
                                    _ErrorMessageCallBack.Invoke(ErrorLevel.Information, "+1 I/O error on Sending Data (MsgToSend.Length<>byteWritten) !")
                                ElseIf IO_Error = 50 Then
                                    _ErrorMessageCallBack.Invoke(ErrorLevel.Warning, ">=50 I/O error! on Sending Data (MsgToSend.Length<>byteWritten)!")
                                ElseIf IO_Error >= 100 Then
                                    _ErrorMessageCallBack.Invoke(ErrorLevel.Error, "Too many I/O error (100) On Sending Data (MsgToSend.Length<>byteWritten)!")
                                    _ErrorMessageCallBack.Invoke(ErrorLevel.Information, "KDJ is unplug?")
                                    _UnPlugCallBack.Invoke()
                                    Return
                                End If
                            End If
                        Else
                            ' A non-OK status is treated as success if all 8 bytes were reported
                            ' written. Otherwise the error is counted and Exit While leaves the
                            ' remaining frames queued for the next pass. The failed frame itself
                            ' has already been dequeued, and at 100 errors the method returns
                            ' instead.
                            If lpdwBytesWritten = 8 Then
                                If IO_Error > 0 Then
                                    IO_Error = 0UI
                                    _ErrorMessageCallBack.Invoke(ErrorLevel.Information, "Reset I/O error counter! (Write Ok Statut: " & status.ToString("g") & ")")
                                End If
                            Else
                                IO_Error += 1UI
                                If IO_Error = 1 Then
                                    _ErrorMessageCallBack.Invoke(ErrorLevel.Information, "+1 I/O error on Sending Data (Statut: " & status.ToString("g") & "!)")
                                    Exit While
                                ElseIf IO_Error = 50 Then
                                    _ErrorMessageCallBack.Invoke(ErrorLevel.Warning, ">=50 I/O error! on Sending Data (Statut: " & status.ToString("g") & "!)")
                                    Exit While
                                ElseIf IO_Error >= 100 Then
                                    _ErrorMessageCallBack.Invoke(ErrorLevel.Error, "Too many I/O error (100) On Sending Data (Statut: " & status.ToString("g") & "!)")
                                    _ErrorMessageCallBack.Invoke(ErrorLevel.Information, "KDJ is unplug?")
                                    _UnPlugCallBack.Invoke()
                                    Return
                                Else
                                    Exit While
                                End If
                            End If

                        End If
                    End While
                End While
            Catch ex As Threading.ThreadAbortException

            End Try
        End Sub
    End Class

    ''' <summary>
    ''' A handle still open is closed through Disconnect; otherwise only the worker thread is
    ''' stopped here, and without a Join. disposedValue is set even when
    ''' disposing is False, so later calls do nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' If FT_Close fails, Disconnect throws before disposedValue is set, so a later
                ' Dispose call will try again.
                If _Handle <> 0 Then
                    Disconnect()
                End If
                ' After a successful Disconnect, _thread is already Nothing. This branch matters
                ' only when no handle was open, and it aborts the thread without joining it.
                If _thread IsNot Nothing Then
                    If _thread.IsAlive Then
                        _thread.Abort()
                    End If
                    _thread = Nothing
                End If
            End If

        End If
        Me.disposedValue = True
    End Sub


    Private disposedValue As Boolean = False        ' Pour détecter les appels redondants

    ' Cette procédure est ajoutée par Visual Basic pour permettre une implémentation correcte de Disposable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Disposes managed state and then removes the object from the finalization queue.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

End Class

End Namespace
