' Wraps the FTDI D2XX driver (FTD2XX.dll) for one device chosen by serial number, exchanging fixed
' 8-byte messages over a 115200-baud, 8N1 line with RTS/CTS flow control. The shared
' GetDisconnectedDevices lists attached devices whose serial starts with "KDJ". An instance is
' built with a serial, and Connect then opens and configures the device and starts a background
' MessageThread that does the polled reads and queued writes. SendMessage puts outgoing messages
' into a queue that it shares with the worker under a lock. The worker reports back through
' delegates that raise Message, ErrorMessage, Unplug and Disconnected. Disconnect stops the worker
' before closing the handle, while the worker's unplug path closes the handle itself after 100
' accumulated I/O errors.
Imports System.Runtime.InteropServices

Namespace FTD2XX

    Public Class FTD2XX
        Implements IDisposable

#Region "Common Variables Declaration"

        ''' <summary>
        ''' Set true by Connect just before the worker starts, and false by Disconnect or the unplug
        ''' path; SendMessage refuses to queue anything while it is false.
        ''' </summary>
        Private _IsConnected As Boolean = False
        ''' <summary>
        ''' Native handle filled by FT_OpenEx in Connect and reset to IntPtr.Zero on close; the
        ''' worker keeps its own copy taken when it is built, so clearing this field does not change
        ''' the value the worker uses.
        ''' </summary>
        Private _Handle As IntPtr
        ''' <summary>
        ''' Serial used to open the device; only the constructor sets it.
        ''' </summary>
        Private _SerialNumber As String
        ''' <summary>
        ''' Description read back from the device during Connect; Nothing until a Connect succeeds.
        ''' </summary>
        Private _Description As String

        ''Communication variables

        Private _MessageToSend As New Queue(Of Byte())
        ''' <summary>
        ''' Write and read timeouts in milliseconds handed to FT_SetTimeouts; they are applied only
        ''' inside Connect, so changing them through the properties affects the next Connect, not a
        ''' device already open.
        ''' </summary>
        Private _WriteTimeOut As Integer = 15
        Private _ReadTimeOut As Integer = 15
        ''' <summary>
        ''' Worker that polls and writes the device; it holds the same _MessageToSend queue object
        ''' that SendMessage fills, which is why both sides lock on that queue.
        ''' </summary>
        Private _MessageThread As MessageThread
        ''' <summary>
        ''' Thread running _MessageThread.ThreadProc; Disconnect and Dispose use it to wait for the
        ''' worker or abort it.
        ''' </summary>
        Private _thread As Threading.Thread    'MessageThread

        'usb product and vendor ID
        Private Const KDJ_Vid As Integer = &H403
        Private Const KDJ_Pid As Integer = &HDB18

#End Region
        '''///
        '''///CONSTRUCTOR
        '''///

#Region "Constructor"

        ''' <summary>
        ''' Only records the serial; no driver call is made until Connect, so an unknown serial
        ''' shows up there as a failed open.
        ''' </summary>
        Public Sub New(ByVal serialNumber As String)
            _MessageToSend.Clear()
            _SerialNumber = serialNumber
        End Sub

#End Region

        '''///
        '''///CONSTANTS, USB ENUMERATIONS
        '''///

#Region "Enumerations"

        ''' <summary>
        ''' Flag words for FT_ListDevices; LIST_NUMBER_ONLY is written as the signed Integer with
        ''' only the top bit set, and LIST_BY_INDEX is added to an OpenCode value to choose which
        ''' string of an indexed device comes back.
        ''' </summary>
        Private Enum ListCode As Integer
            LIST_NUMBER_ONLY = -2147483648
            LIST_BY_INDEX = &H40000000
            LIST_ALL = &H20000000
        End Enum

        ''' <summary>
        ''' Only BAUD_115200 is used, in SetBaudRate; each member's value is the rate itself and
        ''' goes straight to FT_SetBaudRate.
        ''' </summary>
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
        <Flags()> _
        Private Enum BitModeCode As UInteger
            RESET_BITMODE = &H0
            ASYNCHRONOUS_BIT_BANG = &H1
            MPSSE = &H2
            SYNCHRONOUS_BIT_BANG = &H4
            MCU_HOST = &H8
            OPTO_ISOLATE = &H10
        End Enum
        Private Enum DataBitsCode As UInteger
            DATA_BITS_7 = 7
            DATA_BITS_8 = 8
        End Enum
        ''' <summary>
        ''' Only FLOW_RTS_CTS (&amp;H100) is passed, in SetFlowControl.
        ''' </summary>
        Private Enum FlowControlCode As UInteger
            FLOW_NONE = &H0
            FLOW_RTS_CTS = &H100
            FLOW_DTR_DSR = &H200
            FLOW_XON_XOFF = &H400
        End Enum
        Private Enum ModemStatusCode As UInteger
            MODEM_STATUS_CTS = &H10
            MODEM_STATUS_DSR = &H20
            MODEM_STATUS_RI = &H40
            MODEM_STATUS_DCD = &H80
        End Enum
        Private Enum NotificationEventMaskCode As UInteger
            EVENT_RXCHAR = &H1
            EVENT_MODEM_STATUS = &H2
            WAIT_ABANDONED = &H80
            WAIT_OBJECT_0 = &H0
            WAIT_TIMEOUT = &H102
        End Enum
        Private Enum OpenCode As UInteger
            OPEN_BY_SERIAL_NUMBER = &H1
            OPEN_BY_DESCRIPTION = &H2
        End Enum
        Private Enum ParityCode As UInteger
            PARITY_NONE = &H0
            PARITY_ODD = &H1
            PARITY_EVEN = &H2
            PARITY_MARK = &H3
            PARITY_SPACE = &H4
        End Enum
        <Flags()> _
        Private Enum PurgeCommands As UInteger
            PURGE_RX = &H1
            PURGE_TX = &H2
        End Enum
        ''' <summary>
        ''' Mirrors the status values the driver returns; every call's Integer result is compared
        ''' with OK, and retval.ToString("g") puts the member name into messages, e.g. 2 becomes
        ''' DEVICE_NOT_FOUND, while a value outside the list prints as its number.
        ''' </summary>
        Private Enum StatusCode As UInteger
            OK = &H0
            INVALID_HANDLE = &H1
            DEVICE_NOT_FOUND = &H2
            DEVICE_NOT_OPENED = &H3
            IO_ERROR = &H4
            INSUFFICIENT_RESOURCES = &H5
            INVALID_PARAMETER = &H6
            INVALID_BAUD_RATE = &H7
            DEVICE_NOT_OPENED_FOR_ERASE = &H8
            DEVICE_NOT_OPENED_FOR_WRITE = &H9
            FAILED_TO_WRITE_DEVICE = &HA
            EEPROM_READ_FAILED = &HB
            EEPROM_WRITE_FAILED = &HC
            EEPROM_ERASE_FAILED = &HD
            EEPROM_NOT_PRESENT = &HE
            EEPROM_NOT_PROGRAMMED = &HF
            INVALID_ARGS = &H10
            NOT_SUPPORTED = &H11
            OTHER_ERROR = &H12
        End Enum
        Private Enum StopBitsCode As UInteger
            STOP_BITS_1 = &H0
            STOP_BITS_2 = &H2
        End Enum

#End Region

#Region "Imported Functions from FTD2XX.dll"

        ''' <summary>
        ''' FT_ListDevices is declared twice under different names because its first argument
        ''' changes meaning with the flag: with LIST_NUMBER_ONLY it receives the device count by
        ''' reference, and with LIST_BY_INDEX it carries the index by value.
        ''' </summary>
        <DllImport("FTD2XX.dll", SetLastError:=True, _
         CharSet:=CharSet.Ansi, _
         ExactSpelling:=True, _
         EntryPoint:="FT_ListDevices")> _
        Private Shared Function FT_GetNumberOfDevices( _
                 ByRef lngNumberOfDevices As Integer, _
                 <MarshalAs(UnmanagedType.VBByRefStr)> ByRef pvArg2 As String, _
                 ByVal lngFlags As Integer) As Integer
        End Function

        ''' <summary>
        ''' VBByRefStr marshals the string as a writable ANSI buffer and copies the driver's text
        ''' back, so the caller must pass a string already sized for the result, as
        ''' GetDisconnectedDevices does with Space(64).
        ''' </summary>
        <DllImport("FTD2XX.dll", SetLastError:=True, _
         CharSet:=CharSet.Ansi, _
         ExactSpelling:=True, _
         EntryPoint:="FT_ListDevices")> _
        Private Shared Function FT_GetDeviceString( _
                 ByVal lngDeviceIndex As Integer, _
                 <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpszDeviceString As String, _
                 ByVal lngFlags As Integer) As Integer
        End Function

        ''' <summary>
        ''' The type and ID arguments are by reference, but Connect passes literals and ignores what
        ''' comes back; only the serial and description buffers are read.
        ''' </summary>
        <DllImport("FTD2XX.dll", SetLastError:=True, _
              CharSet:=CharSet.Ansi, _
              ExactSpelling:=True, _
              EntryPoint:="FT_GetDeviceInfo")> _
        Private Shared Function FT_GetDeviceInfo( _
              ByVal lngHandle As IntPtr, _
              ByRef lngFT_Type As Int32, _
              ByRef lngID As Int32, _
              <MarshalAs(UnmanagedType.VBByRefStr)> ByRef pucSerialNumber As String, _
              <MarshalAs(UnmanagedType.VBByRefStr)> ByRef pucDescription As String, _
              ByRef pvDummy As Byte _
              ) As Integer
        End Function

        ''' <summary>
        ''' Reports how many received bytes are waiting; the worker and GetFTMessage call FT_Read
        ''' only when this count is nonzero.
        ''' </summary>
        <DllImport("FTD2XX.dll", SetLastError:=True, _
         CharSet:=CharSet.Ansi, _
         ExactSpelling:=True, _
         EntryPoint:="FT_GetQueueStatus")> _
        Private Shared Function FT_GetQueueStatus( _
                 ByVal lngHandle As IntPtr, _
                 ByRef lpdwAmountInRxQueue As UInt16 _
                ) As Integer
        End Function


        '''///
        '''///FTDI FUNCTIONS
        '''///

        '''/// OPEN AND PREPARE

        <DllImport("FTD2XX.dll", SetLastError:=True, _
         CharSet:=CharSet.Ansi, _
         ExactSpelling:=True, _
         EntryPoint:="FT_OpenEx")> _
        Private Shared Function FT_OpenBySerialNumber( _
                 <MarshalAs(UnmanagedType.VBByRefStr)> ByRef SerialNumber As String, _
                 ByVal lngFlags As Integer, _
                 ByRef lngHandle As IntPtr _
                ) As Integer
        End Function

        ''' <summary>
        ''' Called by Disconnect, by the unplug path and by Connect's failure cleanup; Disconnect
        ''' calls it even when nothing is open and reports a failure only while IsConnected is true.
        ''' </summary>
        <DllImport("FTD2XX.dll", SetLastError:=True, _
         CharSet:=CharSet.Ansi, _
         ExactSpelling:=True, _
         EntryPoint:="FT_Close")> _
        Private Shared Function FT_Close( _
                 ByVal lngHandle As IntPtr _
                ) As Integer
        End Function

        <DllImport("FTD2XX.dll", SetLastError:=True, _
          CharSet:=CharSet.Ansi, _
          ExactSpelling:=True, _
          EntryPoint:="FT_ResetDevice")> _
        Private Shared Function FT_ResetDevice( _
                 ByVal lngHandle As IntPtr _
                ) As Integer
        End Function

        <DllImport("FTD2XX.dll", SetLastError:=True, _
          CharSet:=CharSet.Ansi, _
          ExactSpelling:=True, _
          EntryPoint:="FT_Purge")> _
        Private Shared Function FT_Purge( _
                 ByVal lngHandle As IntPtr, _
                 ByVal lngMask As Integer _
                ) As Integer
        End Function

        '''/ SET PARAMETERS

        <DllImport("FTD2XX.dll", SetLastError:=True, _
          CharSet:=CharSet.Ansi, _
          ExactSpelling:=True, _
          EntryPoint:="FT_SetBaudRate")> _
        Private Shared Function FT_SetBaudRate( _
                 ByVal lngHandle As IntPtr, _
                 ByVal lngBaudRate As Integer _
                ) As Integer
        End Function

        ''' <summary>
        ''' Word length, stop bits and parity go over as single bytes; SetParameters narrows the
        ''' enum values, giving 8, 0 and 0 for 8N1.
        ''' </summary>
        <DllImport("FTD2XX.dll", SetLastError:=True, _
         CharSet:=CharSet.Ansi, _
         ExactSpelling:=True, _
         EntryPoint:="FT_SetDataCharacteristics")> _
        Private Shared Function FT_SetDataCharacteristics( _
                 ByVal lngHandle As IntPtr, _
                 ByVal byWordLength As Byte, _
                 ByVal byStopBits As Byte, _
                 ByVal byParity As Byte _
                ) As Integer
        End Function

        ''' <summary>
        ''' The Xon and Xoff characters matter only with FLOW_XON_XOFF; SetFlowControl picks RTS/CTS
        ''' and passes zero for both.
        ''' </summary>
        <DllImport("FTD2XX.dll", SetLastError:=True, _
         CharSet:=CharSet.Ansi, _
         ExactSpelling:=True, _
         EntryPoint:="FT_SetFlowControl")> _
        Private Shared Function FT_SetFlowControl( _
                 ByVal lngHandle As IntPtr, _
                 ByVal intFlowControl As Integer, _
                 ByVal byXonChar As Byte, _
                 ByVal byXoffChar As Byte _
                ) As Integer
        End Function

        <DllImport("FTD2XX.dll", SetLastError:=True, _
         CharSet:=CharSet.Ansi, _
         ExactSpelling:=True, _
         EntryPoint:="FT_SetDtr")> _
        Private Shared Function FT_SetDtr( _
                 ByVal lngHandle As IntPtr _
                ) As Integer
        End Function

        <DllImport("FTD2XX.dll", SetLastError:=True, _
         CharSet:=CharSet.Ansi, _
         ExactSpelling:=True, _
         EntryPoint:="FT_SetRts")> _
        Private Shared Function FT_SetRts( _
                 ByVal lngHandle As IntPtr _
                ) As Integer
        End Function

        '''/ READ AND WRITE

        'FT_Read
        <DllImport("FTD2XX.dll", SetLastError:=True, _
          CharSet:=CharSet.Ansi, _
          ExactSpelling:=True, _
          EntryPoint:="FT_Read")> _
        Private Shared Function FT_Read( _
                 ByVal lngHandle As IntPtr, _
            <Out()> ByVal lpvBuffer As Byte(), _
                 ByVal lngBufferSize As Integer, _
                 ByRef lngBytesReturned As Integer _
                ) As Integer
        End Function

        'FT_Write
        <DllImport("FTD2XX.dll", SetLastError:=True, _
          CharSet:=CharSet.Ansi, _
          ExactSpelling:=True, _
          EntryPoint:="FT_Write")> _
        Private Shared Function FT_Write( _
                 ByVal lngHandle As IntPtr, _
            <[In]()> ByVal lpvBuffer As Byte(), _
                 ByVal lngBufferSize As Integer, _
                 ByRef lngBytesWritten As Integer _
                ) As Integer
        End Function

        'FT_SetTimeouts
        <DllImport("FTD2XX.dll", SetLastError:=True, _
          CharSet:=CharSet.Ansi, _
          ExactSpelling:=True, _
          EntryPoint:="FT_SetTimeouts")> _
        Private Shared Function FT_SetTimeouts( _
                ByVal lngHandle As IntPtr, _
                ByVal lngReadTimeout As Integer, _
                ByVal lngWriteTimeout As Integer _
               ) As Integer
        End Function

#End Region

#Region "Events Declaration"

        ''' The message event will fire when a message is received
        Public Event Connected As EventHandler(Of EventArgs)
        ''' <summary>
        ''' Raised by Disconnect on the caller's thread and by the unplug path on the worker thread,
        ''' so handlers may run on either.
        ''' </summary>
        Public Event Disconnected As EventHandler(Of EventArgs)
        ''' <summary>
        ''' Raised from the worker thread once 100 accumulated I/O errors are reached, before the
        ''' handle is closed and Disconnected follows.
        ''' </summary>
        Public Event Unplug As EventHandler(Of EventArgs)
        ''' <summary>
        ''' Raised on the worker thread for each full 8-byte read; the worker passes the same array
        ''' every time and overwrites it on the next read, so a handler that keeps the bytes must
        ''' copy them.
        ''' </summary>
        Public Event Message As EventHandler(Of FTD2XXMessageEventArgs)
        ''' <summary>
        ''' Carries driver and worker problems together with a severity; most come from the worker
        ''' thread, the rest from Disconnect and the unplug path.
        ''' </summary>
        Public Event ErrorMessage As EventHandler(Of FTD2XXErrorMessageEventArgs)

        ''' <summary>
        ''' A higher value means more severe; the worker reports an error streak as Information at
        ''' its 1st error, Warning at the 50th and Error at the 100th.
        ''' </summary>
        Public Enum ErrorLevel As Integer
            Information = 0
            Warning = 10
            [Error] = 99
        End Enum
#End Region

#Region "Public Functions for End Users"

        ''' <summary>
        ''' Asks FT_ListDevices for the number of attached devices; the dummy string only fills the
        ''' unused second argument, and a non-OK status throws FTD2XXException instead of returning
        ''' zero.
        ''' </summary>
        Private Shared Function CountDevices() As Integer
            Dim retval As StatusCode
            Dim number_devices As Integer
            Dim dummy As String = vbNullChar

            retval = FT_GetNumberOfDevices(number_devices, dummy, ListCode.LIST_NUMBER_ONLY)
            If Not retval = StatusCode.OK Then
                Throw New FTD2XXException("Failed to count devices. (FT_GetNumberOfDevice)")
            End If
            Return number_devices
        End Function

        ''' <summary>
        ''' Lists attached devices whose serial begins with "KDJ", each marked with the Disconnected
        ''' state. Devices whose serial or description query fails, or whose serial has another
        ''' prefix, are skipped silently. An exception from CountDevices reaches the caller.
        ''' </summary>
        Public Shared Function GetDisconnectedDevices() As TelveFenNET_DLL.Controllers.DetectedControllerCollection
            Dim number_devices As Integer
            Dim detectedcontterList As New TelveFenNET_DLL.Controllers.DetectedControllerCollection("TelveFen KDJ500")
            Dim retval As StatusCode = FTD2XX.StatusCode.OK

            'get number of connected devices
            number_devices = CountDevices()
            ' With zero devices the loop does not run and an empty collection is returned.
            For i As Integer = 0 To number_devices - 1
                Dim serialNumber As String = Space(64)
                Dim descripion As String = Space(64)
                ' LIST_BY_INDEX plus OPEN_BY_SERIAL_NUMBER (&H40000001) asks for the serial of
                ' device i; the next call uses OPEN_BY_DESCRIPTION to get its description.
                retval = FT_GetDeviceString(i, serialNumber, ListCode.LIST_BY_INDEX + OpenCode.OPEN_BY_SERIAL_NUMBER)
                If retval = StatusCode.OK Then
                    retval = FT_GetDeviceString(i, descripion, ListCode.LIST_BY_INDEX + OpenCode.OPEN_BY_DESCRIPTION)
                    If retval = StatusCode.OK Then
                        Dim SerialNumberClean As String = Space(16)
                        Dim DescClean As String = Space(64)
                        ' The driver writes a null-terminated string into the 64-space buffer;
                        ' InStr finds the first Chr(0) and Left keeps what comes before it, e.g.
                        ' "KDJ1" & Chr(0) followed by padding gives "KDJ1".
                        SerialNumberClean = Strings.Left(serialNumber, InStr(1, serialNumber, Strings.Chr(0)) - 1)
                        DescClean = Strings.Left(descripion, InStr(1, descripion, Strings.Chr(0)) - 1)
                        ' String.StartsWith with one argument compares case-sensitively, so a
                        ' serial beginning "kdj" is not listed.
                        If SerialNumberClean.StartsWith("KDJ") Then
                            ' The model strings, the Disconnected state and the final True are the
                            ' same for every match; only the serial and the description differ.
                            Dim detectedcont As New TelveFenNET_DLL.Controllers.DetectedController("KDJ500s", "KDJ500", SerialNumberClean, TelveFenNET_DLL.Controllers.Controller.StateType.Disconnected, True)
                            detectedcont.Description = DescClean
                            detectedcontterList.Add(detectedcont)
                        End If
                    End If
                End If
            Next
            Return detectedcontterList
        End Function

        '''/// 
        '''/// USB connection state
        '''/// 
        Public ReadOnly Property IsConnected() As Boolean
            Get
                Return _IsConnected
            End Get
        End Property

        Public ReadOnly Property SerialNumber() As String
            Get
                Return _SerialNumber
            End Get
        End Property

        Public ReadOnly Property Description() As String
            Get
                Return _Description
            End Get
        End Property


        '''/// 
        '''/// Open the FTDI device by its serial number, set the line up and start the worker
        '''/// 
        Public Sub Connect()
            Dim retval As StatusCode
            ' A local copy is passed because the VBByRefStr argument is ByRef and can be rewritten
            ' by marshalling; this keeps _SerialNumber untouched.
            Dim serialNumber As String = _SerialNumber
            ' Pre-sized buffers for FT_GetDeviceInfo to write the null-terminated serial and
            ' description into.
            Dim serialBuffer As String = Space(16)
            Dim descriptionBuffer As String = Space(64)

            ' On a non-OK status nothing was opened, so the method throws without closing
            ' anything; the message includes the status name.
            retval = FT_OpenBySerialNumber(serialNumber, OpenCode.OPEN_BY_SERIAL_NUMBER, _Handle)
            If Not retval = StatusCode.OK Then
                Throw New FTD2XXException("Failed to open " & _SerialNumber & " (Status=" & retval.ToString("g") & ").")
            End If
            ' From here on the handle is open, so a failure in the info query or in any setup step
            ' reaches the Catch, which closes and clears the handle before rethrowing the same
            ' exception.
            Try
                retval = FT_GetDeviceInfo(_Handle, 0, 0, serialBuffer, descriptionBuffer, 0)
                If Not retval = StatusCode.OK Then
                    Throw New FTD2XXException("Failed to get device info (Status=" & retval.ToString("g") & ").")
                End If
                ' Appending vbNullChar makes sure InStr finds a terminator, so a description that
                ' fills all 64 characters is kept whole and Left never gets a negative length.
                _Description = Strings.Left(descriptionBuffer, InStr(descriptionBuffer & vbNullChar, vbNullChar) - 1)
                ' Setup runs in order: reset, empty both driver buffers, set 115200 baud and 8N1
                ' with RTS/CTS, raise DTR and RTS, then the timeouts. Each step throws
                ' FTD2XXException on a non-OK status, which ends the sequence.
                ResetDevice()
                PurgeDevice()
                SetBaudRate()
                SetParameters()
                SetFlowControl()
                SetDTR()
                SetRTS()
                SetTimeOuts()
            Catch
                FT_Close(_Handle)
                _Handle = IntPtr.Zero
                Throw
            End Try

            ' Throws away anything left from an earlier session before the new worker starts
            ' draining the queue.
            _MessageToSend.Clear()
            ' The worker gets the handle by value and the same queue object as SendMessage; its
            ' callbacks lead back into OnMessage, OnErrorMessage and OnUnplug, running on the
            ' worker thread.
            _MessageThread = New MessageThread(_Handle, AddressOf OnMessage, AddressOf OnErrorMessage, _MessageToSend, AddressOf OnUnplug)
            _thread = New Threading.Thread(AddressOf _MessageThread.ThreadProc)
            ' Marked as a background thread so it does not keep the process alive if Disconnect is
            ' never called.
            _thread.IsBackground = True
            ' Set before Start so SendMessage accepts messages as soon as the worker can run.
            _IsConnected = True
            _thread.Start()

            ' Raised on the calling thread after the worker is already running, so a Message event
            ' can arrive before Connected handlers have finished.
            RaiseEvent Connected(Me, New EventArgs)
        End Sub

        '''/// 
        '''/// Close the FTDI device
        '''/// 
        Public Sub Disconnect()
            Dim retval As StatusCode

            '' Stop & Kill  MessageThread if its active
            If Not _thread Is Nothing Then
                ' Stop only sets a flag that ThreadProc checks between steps, so the worker first
                ' finishes its current driver call.
                If _thread.IsAlive Then
                    _MessageThread.Stop()
                End If
                ' Polls 101 times at 10 ms, giving the worker about one second to exit on its own
                ' before it is aborted.
                For i As Integer = 0 To 100
                    Threading.Thread.Sleep(10)
                    If Not _thread.IsAlive Then
                        Exit For
                    End If
                Next
                ' Only a thread still alive after the wait is aborted and dropped; a thread that
                ' ended normally stays referenced in _thread.
                If _thread.IsAlive Then
                    _thread.Abort()
                    _thread = Nothing
                End If
            End If

            '' DisConnecting keys to USB

            retval = FT_Close(_Handle)
            ' When nothing is connected, a failed close of the zero handle goes unreported because
            ' _IsConnected is false; Disconnected is raised either way.
            If _IsConnected And Not retval = StatusCode.OK Then
                RaiseEvent ErrorMessage(Me, New FTD2XXErrorMessageEventArgs(ErrorLevel.Information, "Error on close (Status=" & retval.ToString("g") & ").", Nothing))
            End If

            '''Set Handle
            _Handle = IntPtr.Zero

            '''Update Status
            _IsConnected = False

            RaiseEvent Disconnected(Me, New EventArgs)

        End Sub

        ''' <summary>
        ''' Target of the worker's MessageCallback; the array is passed on without copying.
        ''' </summary>
        Public Sub OnMessage(ByVal msg As Byte())
            RaiseEvent Message(Me, New FTD2XXMessageEventArgs(msg))
        End Sub

        Public Sub OnErrorMessage(ByVal Level As ErrorLevel, ByVal msg As String, ByVal ex As Exception)
            RaiseEvent ErrorMessage(Me, New FTD2XXErrorMessageEventArgs(Level, msg, ex))
        End Sub

        ''' <summary>
        ''' Runs on the worker thread just before the worker leaves its loop after 100 errors.
        ''' Unplug is raised first, while the handle is still open. A failed close is reported as
        ''' Information, and the state is then cleared as in Disconnect, without waiting for any
        ''' thread because the caller is the worker itself.
        ''' </summary>
        Private Sub OnUnplug()
            RaiseEvent Unplug(Me, New EventArgs)

            Dim retval As StatusCode

            retval = FT_Close(_Handle)
            If Not retval = StatusCode.OK Then
                RaiseEvent ErrorMessage(Me, New FTD2XXErrorMessageEventArgs(ErrorLevel.Information, "Unable to close on unplug (Status=" & retval.ToString("g") & ").", Nothing))
            End If
            RaiseEvent ErrorMessage(Me, New FTD2XXErrorMessageEventArgs(ErrorLevel.Information, "AutoDisconnected", Nothing))

            '''Set Handle
            _Handle = IntPtr.Zero

            '''Update Status
            _IsConnected = False

            RaiseEvent Disconnected(Me, New EventArgs)

        End Sub

        '''/// 
        '''/// Post Message to FTDI device
        '''/// 
        Public Function SendMessage(ByVal message As Byte()) As Boolean
            ' Returns False instead of throwing when not connected; True only means the message
            ' was queued, because the worker writes it later and reports write failures through
            ' ErrorMessage.
            If _IsConnected = False Then Return False

            If message Is Nothing Then
                Throw New ArgumentNullException("message")
            End If

            If message.Length = 0 Then
                Throw New FTD2XXException("Message is empty!")
            End If

            ' Messages are fixed at 8 bytes (4 * 2) because the worker always writes exactly 8
            ' bytes; a 7-byte or 9-byte array throws here.
            If message.Length <> 4 * 2 Then
                Throw New FTD2XXException("Message size isn't " + (4 * 2).ToString + " bytes!")
            End If

            ' Locks the shared queue because the worker dequeues from it at the same time.
            SyncLock _MessageToSend
                _MessageToSend.Enqueue(message)
            End SyncLock

            Return True
        End Function

        ''' <summary>
        ''' Uses the current _ReadTimeOut and _WriteTimeOut, 15 ms each unless changed before
        ''' Connect; with these short values a read that cannot collect 8 bytes soon returns a short
        ''' count, which the worker counts as an I/O error.
        ''' </summary>
        Private Sub SetTimeOuts()
            Dim retval As StatusCode

            retval = FT_SetTimeouts(_Handle, _ReadTimeOut, _WriteTimeOut)
            If Not retval = StatusCode.OK Then
                Throw New FTD2XXException("Failed to set timeouts (Status=" & retval.ToString("g") & ").")
            End If
        End Sub

        Private Sub ResetDevice()
            Dim retval As StatusCode

            retval = FT_ResetDevice(_Handle)
            If Not retval = StatusCode.OK Then
                Throw New FTD2XXException("Failed to reset device (Status=" & retval.ToString("g") & ").")
            End If
        End Sub

        Private Sub PurgeDevice()
            Dim retval As StatusCode

            retval = FT_Purge(_Handle, PurgeCommands.PURGE_RX Or PurgeCommands.PURGE_TX) 'Purge receive And transmit buffers
            If Not retval = StatusCode.OK Then
                Throw New FTD2XXException("Failed to purge buffers (Status=" & retval.ToString("g") & ").")
            End If
        End Sub

        Private Sub SetBaudRate()
            Dim retval As StatusCode

            retval = FT_SetBaudRate(_Handle, BaudCode.BAUD_115200)
            If Not retval = StatusCode.OK Then
                Throw New FTD2XXException("Failed to Set Baud Rate (Status=" & retval.ToString("g") & ").")
            End If
        End Sub

        Private Sub SetParameters()
            Dim retval As StatusCode

            retval = FT_SetDataCharacteristics(_Handle, DataBitsCode.DATA_BITS_8, StopBitsCode.STOP_BITS_1, ParityCode.PARITY_NONE)
            If Not retval = StatusCode.OK Then
                Throw New FTD2XXException("Failed to Set Parameters (Status=" & retval.ToString("g") & ").")
            End If
        End Sub

        Private Sub SetFlowControl()
            Dim retval As StatusCode

            retval = FT_SetFlowControl(_Handle, FlowControlCode.FLOW_RTS_CTS, 0, 0)
            If Not retval = StatusCode.OK Then
                Throw New FTD2XXException("Failed to Set Flow Control (Status=" & retval.ToString("g") & ").")
            End If
        End Sub

        Private Sub SetRTS()
            Dim retval As StatusCode

            retval = FT_SetRts(_Handle)
            If Not retval = StatusCode.OK Then
                Throw New FTD2XXException("Failed to Set RTS (Status=" & retval.ToString("g") & ").")
            End If
        End Sub

        Private Sub SetDTR()
            Dim retval As StatusCode

            retval = FT_SetDtr(_Handle)
            If Not retval = StatusCode.OK Then
                Throw New FTD2XXException("Failed to Set DTR (Status=" & retval.ToString("g") & ").")
            End If
        End Sub

        ''' <summary>
        ''' Synchronous write that bypasses the queue and the worker. Success depends on the byte
        ''' count: if all Msg.Length bytes were written it returns True even when the status is not
        ''' OK, and any shortfall throws FTD2XXException carrying the status name.
        ''' </summary>
        Friend Function SendFTMessage(ByVal Msg As Byte()) As Boolean
            Dim bytesWritten As Integer = 0
            Dim retval As StatusCode = StatusCode.OK

            retval = FT_Write(_Handle, Msg, Msg.Length, bytesWritten)

            If retval = StatusCode.OK Then
                If bytesWritten = Msg.Length Then
                    Return True
                Else
                    Throw New FTD2XXException("SendFTMessage, FT_Write_String Error (Status: " & retval.ToString("g") & ", bytesWritten<>Msg.length)!")
                End If
            Else
                If bytesWritten = Msg.Length Then
                    Return True
                Else
                    Throw New FTD2XXException("SendFTMessage, FT_Write_String Error (Status: " & retval.ToString("g") & ")")
                End If
            End If

        End Function

        ''' <summary>
        ''' Synchronous read of one 8-byte message outside the worker. It throws instead of waiting
        ''' when the driver reports no bytes queued, and also when fewer than 8 bytes arrive within
        ''' the read timeout; on success it returns a new array on each call.
        ''' </summary>
        Friend Function GetFTMessage() As Byte()
            Dim bytesReturned As Integer
            Dim retval As StatusCode = StatusCode.OK
            Dim ByteMsg As Byte()
            Dim ShortByteReceived As UInt16
            ReDim ByteMsg(0 To 4 * 2 - 1)
            bytesReturned = 0

            'Get Queue Status
            ShortByteReceived = 0
            retval = FT_GetQueueStatus(_Handle, ShortByteReceived)
            If retval = StatusCode.OK Then
                ' Any nonzero count triggers an 8-byte read, so with e.g. 3 bytes waiting, FT_Read
                ' waits up to the read timeout for the rest, and a short count throws below.
                If Not ShortByteReceived = 0 Then
                    retval = FT_Read(_Handle, ByteMsg, 4 * 2, bytesReturned)

                    If retval = StatusCode.OK Then
                        If bytesReturned = 4 * 2 Then
                            Return ByteMsg
                        Else
                            Throw New FTD2XXException("GetFTMessage, FT_Read_String Error (Status: " & retval.ToString("g") & ", byteReceived<>bytetoRead!)")
                        End If
                    Else
                        Throw New FTD2XXException("GetFTMessage, FT_Read_String Error (Status: " & retval.ToString("g") & ")")
                    End If
                Else
                    Throw New FTD2XXException("GetFTMessage, FT_GetQueueStatus Error (Status: " & retval.ToString("g") & ", No Data to Read, ShortByteReceived=0)")

                End If
            Else
                Throw New FTD2XXException("GetFTMessage, FT_GetQueueStatus Error (Status: " & retval.ToString("g") & ")")
            End If

        End Function

        Public Property WriteTimeOut() As Integer
            Get
                Return Me._WriteTimeOut
            End Get
            Set(ByVal Value As Integer)
                Me._WriteTimeOut = Value
            End Set
        End Property

        Public Property ReadTimeOut() As Integer
            Get
                Return Me._ReadTimeOut
            End Get
            Set(ByVal Value As Integer)
                Me._ReadTimeOut = Value
            End Set
        End Property
#End Region

#Region "Classes"

        ''' <summary>
        ''' Background worker that does the device I/O while connected. Each pass of ThreadProc
        ''' polls the receive queue and reads one 8-byte message when any byte is waiting, then
        ''' drains pending outgoing messages. It sleeps 5 ms only after a pass with nothing to read
        ''' and nothing to send. It talks back to its owning FTD2XX object only through the three
        ''' delegates.
        ''' </summary>
        Private Class MessageThread
            ''' <summary>
            ''' Copy of the handle taken when the worker is built; later changes to the owner's
            ''' _Handle are not seen here.
            ''' </summary>
            Private _Handle As IntPtr
            Private _MessageCallBack As MessageCallback
            Private _ErrorMessageCallBack As ErrorMessageCallback
            ''' <summary>
            ''' The same Queue object the owner adds to, so dequeues here lock on it as well.
            ''' </summary>
            Private _MessageToSend As Queue(Of Byte())
            Private _UnPlugCallBack As UnPlugCallBack
            ''' <summary>
            ''' Set by Stop from another thread and checked before driver calls and between
            ''' messages; ThreadProc never clears it, so a stopped MessageThread exits at once if
            ''' run again, and Connect builds a new one each time.
            ''' </summary>
            Private _Stop As Boolean = False
            Public Sub New(ByVal Handle As IntPtr, ByVal MessageCallDelegate As MessageCallback, ByVal ErrorMessageDelegate As ErrorMessageCallback, ByRef MessageToSend As Queue(Of Byte()), ByRef UnPlug As UnPlugCallBack)
                _Handle = Handle
                _MessageCallBack = MessageCallDelegate
                _ErrorMessageCallBack = ErrorMessageDelegate
                _MessageToSend = MessageToSend
                _UnPlugCallBack = UnPlug
            End Sub

            Public Sub [Stop]()
                _Stop = True
            End Sub

            ''' <summary>
            ''' The loop ends on Stop, on an exception from the message callback, after 100
            ''' accumulated I/O errors (calling the unplug callback first), or on any other
            ''' exception, which is reported as Error; an abort exits silently.
            ''' </summary>
            Public Sub ThreadProc()
                Dim retval As StatusCode = StatusCode.OK
                Dim bytesReturned As Integer
                Dim ByteMsg As Byte()
                Dim SleepingTime As Boolean
                ' One error streak shared by reads, queue-status queries and writes; any
                ' successful read or full write resets it to zero. Reports fire only at counts 1,
                ' 50 and 100 or more, e.g. 60 failed reads in a row give one Information and one
                ' Warning message.
                Dim ErrorIOCount As UInt32
                Dim ShortByteReceived As UInt16

                ' Allocated once and reused for every read; the callback receives this same array
                ' each time.
                ReDim ByteMsg(0 To 4 * 2 - 1)
                bytesReturned = 0
                ' SleepingTime is set by a poll that found no data or returned a failed status,
                ' and cleared by the 5 ms sleep, so while bytes keep arriving the loop polls
                ' back-to-back without pausing.
                SleepingTime = True
                ErrorIOCount = 0

                Try
                    Do
                        'Get Queue Status
                        ShortByteReceived = 0
                        If _Stop Then Exit Do
                        retval = FT_GetQueueStatus(_Handle, ShortByteReceived)
                        If retval = StatusCode.OK Then
                            If Not ShortByteReceived = 0 Then
                                ' Asks for exactly 8 bytes whenever any byte is waiting; if fewer
                                ' arrive before the read timeout, the short count is treated as an
                                ' I/O error and the partial bytes are never delivered.
                                retval = FT_Read(_Handle, ByteMsg, 4 * 2, bytesReturned)
                                If retval = StatusCode.OK Then
                                    If ErrorIOCount > 0 Then
                                        ErrorIOCount = 0
                                        _ErrorMessageCallBack(ErrorLevel.Information, "Reset I/O error counter! (Read Ok)", Nothing)
                                    End If
                                    '''Read full Buffer from FTDI Drivers
                                    If bytesReturned = 4 * 2 Then
                                        Try
                                            ' A handler exception ends the worker: it is reported
                                            ' as Error and the loop exits without calling the
                                            ' unplug callback, so IsConnected stays true.
                                            _MessageCallBack(ByteMsg)
                                        Catch ex As Exception
                                            _ErrorMessageCallBack(ErrorLevel.Error, "Error when sending MessageCallBack", ex)
                                            Exit Do
                                        End Try
                                    Else
                                        'it's mostly caused by disconnect because non-sync reading/sending
                                        ErrorIOCount = ErrorIOCount + 1
                                        If ErrorIOCount = 1 Then
                                            _ErrorMessageCallBack(ErrorLevel.Information, "+1 I/O error on Receiving Data (Status: " & retval.ToString("g") & ", byteReceived<>bytetoRead!)", Nothing)
                                            _ErrorMessageCallBack(ErrorLevel.Information, "(byteReceived= " & bytesReturned.ToString & ")!", Nothing)
                                        ElseIf ErrorIOCount = 50 Then
                                            _ErrorMessageCallBack(ErrorLevel.Warning, ">=50 I/O error on Receiving Data (Status: " & retval.ToString("g") & ", byteReceived<>bytetoRead!)", Nothing)
                                        ElseIf ErrorIOCount >= 100 Then
                                            _ErrorMessageCallBack(ErrorLevel.Error, "Too many I/O error (100) on Receiving Data (Status: " & retval.ToString("g") & ", byteReceived<>bytetoRead!)", Nothing)
                                            _ErrorMessageCallBack(ErrorLevel.Information, "KDJ is unplug?", Nothing)
                                            ' The unplug callback closes the handle and raises
                                            ' Disconnected on this thread; the Exit Do right after
                                            ' keeps the worker from using the closed handle.
                                            _UnPlugCallBack()
                                            Exit Do
                                        End If

                                    End If
                                Else
                                    'in case of FT_Read did not return OK status
                                    ErrorIOCount = ErrorIOCount + 1
                                    If ErrorIOCount = 1 Then
                                        _ErrorMessageCallBack(ErrorLevel.Information, "+1 I/O error on Receiving Data (Status: " & retval.ToString("g") & "!)", Nothing)
                                    ElseIf ErrorIOCount = 50 Then
                                        _ErrorMessageCallBack(ErrorLevel.Warning, ">=50 I/O error on Receiving Data (Status: " & retval.ToString("g") & "!)", Nothing)
                                    ElseIf ErrorIOCount >= 100 Then
                                        _ErrorMessageCallBack(ErrorLevel.Error, "Too many I/O error (100) on Receiving Data (Status: " & retval.ToString("g") & "!)", Nothing)
                                        _ErrorMessageCallBack(ErrorLevel.Information, "KDJ is unplug?", Nothing)
                                        _UnPlugCallBack()
                                        Exit Do
                                    End If
                                End If

                            Else
                                'it's not error when No data to read
                                SleepingTime = True
                            End If
                        Else
                            'in case of FT_GetQueueStatus did not return OK status
                            SleepingTime = True
                            ErrorIOCount = ErrorIOCount + 1
                            If ErrorIOCount = 1 Then
                                _ErrorMessageCallBack(ErrorLevel.Information, "+1 I/O error on Get Queue Status (Status: " & retval.ToString("g") & "!)", Nothing)
                            ElseIf ErrorIOCount = 50 Then
                                _ErrorMessageCallBack(ErrorLevel.Warning, ">=50 I/O error on Get Queue Status (Status: " & retval.ToString("g") & "!)", Nothing)
                            ElseIf ErrorIOCount >= 100 Then
                                _ErrorMessageCallBack(ErrorLevel.Error, "Too many I/O error (100) on Get Queue Status (Status: " & retval.ToString("g") & "!)", Nothing)
                                _ErrorMessageCallBack(ErrorLevel.Information, "KDJ is unplug?", Nothing)
                                _UnPlugCallBack()
                                Exit Do
                            End If
                        End If

                        ' The write phase runs only after the read phase of the same pass.
                        If _Stop Then Exit Do
                        Dim ByteWritten As Integer = 0

                        If _MessageToSend.Count > 0 Then
                            While _MessageToSend.Count > 0
                                If _Stop Then Exit While
                                Dim bufls As Byte()
                                ' RetryCount starts at 1 and the loop runs while it is below 3, so
                                ' each message gets at most two FT_Write attempts; each failed
                                ' attempt below the 100-error limit moves RetryCount up.
                                Dim RetryCount As Integer = 1
                                Dim MaxRetryCount As Integer = 3
                                ' The message leaves the queue before it is written, so a message
                                ' whose attempts all fail is dropped.
                                SyncLock _MessageToSend
                                    bufls = _MessageToSend.Dequeue
                                End SyncLock

                                'Write RetryCount!
                                While RetryCount < MaxRetryCount
                                    If _Stop Then Exit While
                                    If RetryCount > 1 Then _ErrorMessageCallBack(ErrorLevel.Information, "Write RetryCount=" & RetryCount.ToString & "/" & MaxRetryCount.ToString, Nothing)

                                    ' Always writes 8 bytes; SendMessage has already enforced that
                                    ' size.
                                    retval = FT_Write(_Handle, bufls, 4 * 2, ByteWritten)

                                    If retval = StatusCode.OK Then
                                        If ByteWritten = 4 * 2 Then
                                            If ErrorIOCount > 0 Then
                                                ErrorIOCount = 0
                                                _ErrorMessageCallBack(ErrorLevel.Information, "Reset I/O error counter! (Write Ok & Status=OK)", Nothing)
                                            End If
                                            Exit While
                                        Else
                                            ErrorIOCount = ErrorIOCount + 1
                                            If ErrorIOCount = 1 Then
                                                _ErrorMessageCallBack(ErrorLevel.Information, "+1 I/O error on Sending Data (MsgToSend.Length<>byteWritten)!", Nothing)
                                                _ErrorMessageCallBack(ErrorLevel.Information, "(byteWritten= " & ByteWritten.ToString & ")!", Nothing)
                                                RetryCount = RetryCount + 1
                                            ElseIf ErrorIOCount = 50 Then
                                                _ErrorMessageCallBack(ErrorLevel.Warning, ">=50 I/O error! on Sending Data (MsgToSend.Length<>byteWritten)!", Nothing)
                                                RetryCount = RetryCount + 1
                                            ElseIf ErrorIOCount >= 100 Then
                                                _ErrorMessageCallBack(ErrorLevel.Error, "Too many I/O error (100) On Sending Data (MsgToSend.Length<>byteWritten)!", Nothing)
                                                _ErrorMessageCallBack(ErrorLevel.Information, "KDJ is unplug?", Nothing)
                                                ' Exit Do leaves the retry loop and the drain loop
                                                ' together, right after the unplug callback has
                                                ' closed the handle.
                                                _UnPlugCallBack()
                                                Exit Do
                                            Else
                                                RetryCount = RetryCount + 1
                                            End If
                                        End If
                                    Else
                                        ' As in SendFTMessage, a full byte count is treated as
                                        ' success even when the status is not OK.
                                        If ByteWritten = 4 * 2 Then
                                            If ErrorIOCount > 0 Then
                                                ErrorIOCount = 0
                                                _ErrorMessageCallBack(ErrorLevel.Information, "Reset I/O error counter! (Write Ok Status: " & retval.ToString("g") & ")", Nothing)
                                            End If
                                            Exit While
                                        Else
                                            ErrorIOCount = ErrorIOCount + 1
                                            If ErrorIOCount = 1 Then
                                                _ErrorMessageCallBack(ErrorLevel.Information, "+1 I/O error on Sending Data (Status: " & retval.ToString("g") & "!)", Nothing)
                                                RetryCount = RetryCount + 1
                                            ElseIf ErrorIOCount = 50 Then
                                                _ErrorMessageCallBack(ErrorLevel.Warning, ">=50 I/O error! on Sending Data (Status: " & retval.ToString("g") & "!)", Nothing)
                                                RetryCount = RetryCount + 1
                                            ElseIf ErrorIOCount >= 100 Then
                                                _ErrorMessageCallBack(ErrorLevel.Error, "Too many I/O error (100) On Sending Data (Status: " & retval.ToString("g") & "!)", Nothing)
                                                _ErrorMessageCallBack(ErrorLevel.Information, "KDJ is unplug?", Nothing)
                                                _UnPlugCallBack()
                                                Exit Do
                                            Else
                                                RetryCount = RetryCount + 1
                                            End If
                                        End If
                                    End If
                                End While

                                If _Stop Then Exit While
                                ' Once a message has used up its attempts, draining stops for this
                                ' pass, and the remaining messages wait until after the next read
                                ' poll.
                                If RetryCount >= MaxRetryCount Then Exit While
                            End While
                            If _Stop Then Exit Do
                        Else
                            If _Stop Then Exit Do
                            ' Sleeps at most once per idle stretch, keeping the loop from spinning
                            ' when there is neither data to read nor anything to send.
                            If SleepingTime Then
                                Threading.Thread.Sleep(5)
                                SleepingTime = False
                            End If
                        End If

                    Loop

                Catch ex As Threading.ThreadAbortException
                    'here, do nothing as it means that the thread is 'Killed'
                Catch ex As Exception
                    ' Any other exception ends the worker after one Error report; the unplug
                    ' callback is not called, so the handle stays open until Disconnect.
                    _ErrorMessageCallBack(ErrorLevel.Error, "Unknown I/O Error", ex)
                End Try

            End Sub
        End Class

#End Region

        Public Const INFINITE As Integer = -1

        '''Viewer Delegates
        Private Delegate Sub ErrorMessageCallback(ByVal Level As ErrorLevel, ByVal msg As String, ByVal ex As Exception)
        ''' <summary>
        ''' The worker calls back into its owner only through these delegates, and every call runs
        ''' on the worker thread.
        ''' </summary>
        Private Delegate Sub MessageCallback(ByVal msg As Byte())
        Private Delegate Sub UnPlugCallBack()

#Region "IDisposable Support"
        Private disposedValue As Boolean = False        ' To detect redundant calls

        ''' <summary>
        ''' Only aborts a live worker; it does not close the device handle or raise Disconnected,
        ''' which is left to Disconnect.
        ''' </summary>
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    If Not _thread Is Nothing Then
                        If _thread.IsAlive Then
                            _thread.Abort()
                        End If
                        _thread = Nothing
                    End If
                End If
            End If
            ' Set even when disposing is False, so a second call does nothing.
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class

End Namespace
