' Wraps one Windows HID device path in a single object. The constructor opens a no-access handle
' just long enough to read the strings, attributes and capabilities. InitHIDItems briefly reopens
' the device to turn the preparsed button and value caps into the Input, Output and Feature
' HIDItem collections. Native calls work through the SafeFileHandle and preparsed-data pointer
' carried in the HandleAndRWSMethod structure, which the helpers take and return by value, so
' callers must store the copy they get back. ReadDataThread loops reading input reports and hands
' each buffer to a callback that ParseReadedData turns into item values, while outgoing reports
' are rebuilt per report ID from item values and sent by stream or HidD_ call. Close and Dispose
' stop the reader and write timer before releasing the stream, preparsed data and handle, and
' Close reports the outcome through the Closed or Removed event.
Option Explicit On

Imports System.ComponentModel
Imports System.Globalization
Imports HIDEasy.HIDClass
Imports System.Threading
Imports HIDEasy.HIDReport
Imports HIDEasy.HIDDeviceCapabilities
Imports System.IO
Imports Microsoft.Win32.SafeHandles
Imports System.Runtime.InteropServices

Partial Public Class HIDDevice
    Implements IDisposable

#Region "Structures"
    ''' <summary>
    ''' Selects how input reports are fetched. OpenFile asks for read access for every value except
    ''' NoRead, so Auto and ByHIDPCall also open the handle with GENERIC_READ. ReadDataThread
    ''' accepts only ByStreamCall and ByHIDPCall, so Auto has to be resolved into one of those
    ''' before a reader is built.
    ''' </summary>
    Public Enum ReadMethodType As Integer
        ''' <summary>
        ''' Automatically choose the read method for Input Report.
        ''' </summary>
        Auto = (-1)
        ''' <summary>
        ''' Read Input Report with a Stream object (FileStream).
        ''' </summary>
        ''' <remarks>
        ''' Async methods are not implemented because they call (InternalRead) SetEvent with a CancelIoEx methods, and, CancelIoEx require Windows Vista and Framework 3.
        ''' </remarks>
        ByStreamCall = 1
        ''' <summary>
        ''' Read Input Report with HidD_GetInputReport HIDClass method
        ''' </summary>
        ByHIDPCall = 2
        ''' <summary>
        ''' NoRead sits at Integer.MaxValue, well away from the real methods, and is what the
        ''' constructor and InitHIDItems use for their information-only handles.
        ''' </summary>
        NoRead = Integer.MaxValue
    End Enum
    ''' <summary>
    ''' Selects how output reports are sent. In OpenFile only ByStreamCall requests write access on
    ''' its own; with Auto no write access is requested at all, even when the feature method is
    ''' ByStreamCall.
    ''' </summary>
    Public Enum WriteOutputMethodType As Integer
        ''' <summary>
        ''' Automatically choose the write method for Output Report.
        ''' </summary>
        Auto = (-1)
        ''' <summary>
        ''' Write Output Report with a Stream object (FileStream).
        ''' </summary>
        ByStreamCall = 1
        ''' <summary>
        ''' Write Output Report with HidP_SetOutputReport HIDClass method
        ''' </summary>
        ByHIDPCall = 2
        ''' <summary>
        ''' NoWrite makes WriteOutputReport throw, and together with the feature NoWrite it also
        ''' blocks WriteAllModifiedOutputAndFeatureReports.
        ''' </summary>
        NoWrite = Integer.MaxValue
    End Enum
    ''' <summary>
    ''' The numeric values here are swapped relative to WriteOutputMethodType (ByHIDPCall is 1,
    ''' ByStreamCall is 2), so the two enums must not be converted into one another by value.
    ''' </summary>
    Public Enum WriteFeatureMethodType As Integer
        ''' <summary>
        ''' Automatically chose the write method for Feature Report.
        ''' </summary>
        Auto = (-1)
        ''' <summary>
        ''' Write Feature Report with HidP_SetFeatureReport HIDClass method
        ''' </summary>
        ByHIDPCall = 1
        ''' <summary>
        ''' Write Feature Report with a Stream object (FileStream).
        ''' </summary>
        ByStreamCall = 2
        NoWrite = Integer.MaxValue
    End Enum
    ''' <summary>
    ''' The values equal the Win32 FILE_SHARE_READ and FILE_SHARE_WRITE bits noted beside them, but
    ''' GetSystemFileShareMode still maps each one explicitly and rejects Auto. With Auto,
    ''' CreateHIDHandle walks the members in Enum.GetValues order, which sorts by unsigned
    ''' magnitude: None, Read, Write, ReadWrite, then Auto (-1, seen as 0xFFFFFFFF), which is
    ''' skipped.
    ''' </summary>
    Public Enum ShareMethodType As Integer
        ''' <summary>
        ''' Automatically choose the Share Method of File ()
        ''' </summary>
        Auto = (-1)
        ''' <summary>
        ''' Opens the file for exclusive access. When this flag is used with
        ''' dwDesiredAccess values of GENERIC_READ and/or GENERIC_WRITE, whenever
        ''' the file is opened (for read or write access) any attempt by another
        ''' process to open the file for read or write access results in a Windows
        ''' error, until the handle is closed.
        ''' </summary>
        None = 0 'FILE_SHARE_NONE = &H0
        ''' <summary>
        ''' Opens the file for reading.
        ''' </summary>
        Read = 1 'FILE_SHARE_READ = 0x00000001
        ''' <summary>
        ''' Opens the file for writing. 
        ''' </summary>
        Write = 2 'FILE_SHARE_WRITE = 0x00000002
        ''' <summary>
        ''' Opens the file for reading and writing.
        ''' </summary>
        ReadWrite = 3 ' = FILE_SHARE_READ Or FILE_SHARE_WRITE = 0x00000003
    End Enum
    ''' <summary>
    ''' Decides whether the explicit write calls may run. Only ByCallWriteReport lets them write.
    ''' Auto makes them throw, and it also makes the Output and Feature change handlers clear
    ''' HasChanged right after raising HIDDeviceItemChanged.
    ''' </summary>
    Public Enum WriteReportMethodType As Integer
        Auto = (-1)
        ByCallWriteReport = 1
    End Enum
    ''' <summary>
    ''' Bundles the four method choices. The class keeps two of these: _ExpectedRWS, edited by the
    ''' public setters, and the copy inside _HandleAndRWS, which describes the handle actually in
    ''' use.
    ''' </summary>
    Private Structure RWSMethod
        Public ReadInputMethod As ReadMethodType
        Public WriteOutputMethod As WriteOutputMethodType
        Public WriteFeatureMethod As WriteFeatureMethodType
        Public ShareMethod As ShareMethodType
        ''' <summary>
        ''' The "g" format prints each member's enum name, or the plain number when the value is not
        ''' a defined member.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return "Read Input Method: " & ReadInputMethod.ToString("g") & ", " & _
                "Write Output Method: " & WriteOutputMethod.ToString("g") & ", " & _
                "Write Feature Method: " & WriteFeatureMethod.ToString("g") & ", " & _
                "Share Method: " & ShareMethod.ToString("g")
        End Function
    End Structure
    ''' <summary>
    ''' Holds the vendor ID, product ID and version copied from HidD_GetAttributes.
    ''' </summary>
    Public Structure DeviceAttributes
        Public VendorID As UInt16
        Public ProductID As UInt16
        Public VersionNumber As UInt16
        Public Overrides Function ToString() As String
            ' Vendor and product are padded to four hex digits, so a VendorID of 171 prints as
            ' 0x00AB; the version prints without padding.
            Return String.Format("VendorID: 0x{0:X4}, ProductID: 0x{1:X4}, Version: 0x{2:X}", VendorID, ProductID, VersionNumber)
        End Function
    End Structure
    ''' <summary>
    ''' Groups everything tied to one open device handle: the SafeFileHandle, the preparsed-data
    ''' pointer with a flag saying it still has to be freed, and the methods the handle was opened
    ''' for. Being a Structure, it is copied on every assignment and ByVal call, which is why
    ''' OpenFile, GetPreparsedData, FreePreparsedData and CloseHIDHandle return the updated copy.
    ''' The SafeFileHandle inside is a reference, so every copy shares the same handle object.
    ''' </summary>
    Private Structure HandleAndRWSMethod
        Public Handle As SafeFileHandle
        Public PreparsedData As IntPtr
        Public PreparsedDataIsOpen As Boolean
        Public RWSMethod As RWSMethod
        Public Overrides Function ToString() As String
            Dim str As String = ""
            If Handle Is Nothing Then
                str &= "Handle (ptr): [Nothing], "
            Else
                ' DangerousGetHandle reads the raw value only for display; X8 gives at least eight
                ' hex digits, and more when a 64-bit pointer needs them.
                str &= "Handle (ptr): 0x" & Handle.DangerousGetHandle().ToString("X8") & ", "
            End If
            str &= "Preparsed Data (ptr): 0x" & PreparsedData.ToInt64.ToString("X8") & ", " & _
                "PreparsedDataIsOpen: " & IIf(PreparsedDataIsOpen, "Yes", "No").ToString & ", " & _
                "RWS Method : (" & RWSMethod.ToString & ")"
            Return str
        End Function
    End Structure
#End Region

#Region "Locals members"
    'Internal members
    Private _Path As String
    ''' <summary>
    ''' _Description starts as the caller's text, and the constructor prefixes it with the product
    ''' name when that string can be read.
    ''' </summary>
    Private _Description As String
    ''' <summary>
    ''' _IsOpen is cleared first thing in Close. WriteReport refuses to run while it is False;
    ''' InitHIDItems and the method setters refuse to run while it is True.
    ''' </summary>
    Private _IsOpen As Boolean = False
    ''' <summary>
    ''' _IsInit becomes True only when InitHIDItems finishes, and the LinkCollectionNode and
    ''' item-collection properties throw until then.
    ''' </summary>
    Private _IsInit As Boolean = False
    ''' <summary>
    ''' Holds the method choices requested through the public setters; the non-Current properties
    ''' read them back and GetInformations prints them as Expected RWS.
    ''' </summary>
    Private _ExpectedRWS As RWSMethod
    ''' <summary>
    ''' Holds the handle, preparsed data and methods of the live handle. After construction it holds
    ''' only the requested methods and no handle. InitHIDItems swaps in a temporary handle and
    ''' restores this value afterwards. DangerousGetPreparsedData and DangerousGetHIDHandle read
    ''' from this field.
    ''' </summary>
    Private _HandleAndRWS As HandleAndRWSMethod
    ''' <summary>
    ''' Stream over the handle. WriteReport writes through it for ByStreamCall, and Close and
    ''' Dispose close it before the handle is released.
    ''' </summary>
    Private _Stream As FileStream
    Private _Attributes As DeviceAttributes
    Private _Capabilities As HIDDeviceCapabilities
    ''' <summary>
    ''' Reader object and its thread. Close, Dispose and GetInformations touch them only while
    ''' holding _LockReadThread.
    ''' </summary>
    Private _ReadDataThread As ReadDataThread = Nothing
    Private _ReadThread As Thread = Nothing
    Private _LockReadThread As New Object
    ''' <summary>
    ''' Defaults to Auto, in which the explicit write calls throw, so set it to ByCallWriteReport
    ''' before writing. The setter refuses a different value while the device is open.
    ''' </summary>
    Private _WriteReportMethod As WriteReportMethodType = WriteReportMethodType.Auto
    Private _WriteTimerDelay As Integer = (5)
    ''' <summary>
    ''' Write timer. Close stops and disposes it under _WriteTimerLockObject, and OnWriteReports has
    ''' the matching callback shape.
    ''' </summary>
    Private _WriteTimer As Timer
    Private _WriteTimerLockObject As New Object

    ''' <summary>
    ''' Placeholders kept until the constructor reads the real strings; a failed read replaces each
    ''' one with its own fallback text instead.
    ''' </summary>
    Private _ManufacturerName As String = "(unknown)"
    Private _ProductName As String = "(unknown)"
    Private _SerialNumber As String = "(unknown)"
    ''' <summary>
    ''' Culture of the device strings, taken from GetStringCulture, or the application culture when
    ''' that call fails.
    ''' </summary>
    Private _Culture As CultureInfo

    ''' <summary>
    ''' One collection per report type, declared WithEvents so the On_*HIDItems_* handlers can
    ''' forward their item events as HIDDevice events tagged with the report type.
    ''' </summary>
    Private WithEvents _InputHIDItems As New HIDItemCollection(ReportType.Input)
    Private WithEvents _OutputHIDItems As New HIDItemCollection(ReportType.Output)
    Private WithEvents _FeatureHIDItems As New HIDItemCollection(ReportType.Feature)
#End Region

#Region "Events"
    Public Event HIDDeviceItemAdded As EventHandler(Of HIDDeviceItemAddedEventArgs)
    Public Event HIDDeviceItemRemoved As EventHandler(Of HIDDeviceItemRemovedEventArgs)
    Public Event HIDDeviceItemChanged As EventHandler(Of HIDDeviceItemChangedEventArgs)
    ''' <summary>
    ''' Raised for each parsed input report, and also after each output or feature report is sent.
    ''' </summary>
    Public Event HIDDeviceReportReceived As EventHandler(Of HIDDeviceReportReceivedEventArgs)
    ''' <summary>
    ''' Removed and Closed are alternative outcomes of Close. Removed is chosen for I/O exceptions
    ''' raised while reading or in the write callback; Closed covers everything else, including a
    ''' plain Close with no exception.
    ''' </summary>
    Public Event Removed As EventHandler(Of HIDDeviceRemovedEventArgs)
    Public Event Closed As EventHandler(Of HIDDeviceClosedEventArgs)
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Reads the device's fixed information right away, so an unusable path fails here rather than
    ''' later. The requested methods are only recorded, and no handle stays open once the
    ''' constructor returns.
    ''' </summary>
    Public Sub New(ByVal Path As String, ByVal Description As String, _
        Optional ByVal ReadInputMethod As HIDDevice.ReadMethodType = HIDDevice.ReadMethodType.Auto, _
        Optional ByVal WriteOutputMethod As HIDDevice.WriteOutputMethodType = WriteOutputMethodType.Auto, _
        Optional ByVal WriteFeatureMethod As HIDDevice.WriteFeatureMethodType = WriteFeatureMethodType.Auto, _
        Optional ByVal ShareMethod As HIDDevice.ShareMethodType = ShareMethodType.Auto _
        )

        MyBase.New()
        If Path Is Nothing AndAlso Path.Length = 0 Then
            Throw New ArgumentNullException("Path")
        End If
        If Description Is Nothing AndAlso Description.Length = 0 Then
            Throw New ArgumentNullException("Description")
        End If

        'Init InfoHaRWS to read and get some informations
        Dim InfoHaRWS As HandleAndRWSMethod
        ' InfoHaRWS is prepared before the Try so that the Finally can free and close it even when
        ' OpenFile throws.
        With InfoHaRWS
            .Handle = Nothing
            .PreparsedData = IntPtr.Zero
            .PreparsedDataIsOpen = False
            .RWSMethod.ReadInputMethod = ReadMethodType.NoRead
            .RWSMethod.WriteOutputMethod = WriteOutputMethodType.NoWrite
            .RWSMethod.WriteFeatureMethod = WriteFeatureMethodType.NoWrite
            .RWSMethod.ShareMethod = ShareMethodType.Auto
        End With
        'Set Path and Description
        _Path = Path
        _Description = Description
        'Set RWS to Init device and get some information.
        Dim generalRWS As New RWSMethod
        ' With NoRead and both NoWrite values, OpenFile requests neither GENERIC_READ nor
        ' GENERIC_WRITE, so the information handle is opened with no data access, using whichever
        ' share mode first succeeds.
        With generalRWS
            .ReadInputMethod = ReadMethodType.NoRead
            .WriteOutputMethod = WriteOutputMethodType.NoWrite
            .WriteFeatureMethod = WriteFeatureMethodType.NoWrite
            .ShareMethod = ShareMethodType.Auto
        End With
        'Get some informations

        Try
            ' Any failure below surfaces as a single HIDException carrying the cause as its inner
            ' exception. This covers an invalid handle, attributes, preparsed data and
            ' capabilities; only the culture and the three strings have local fallbacks. The
            ' capabilities are copied into a managed object before the Finally frees the preparsed
            ' data they came from.
            Try
                'Create Hid Handle
                InfoHaRWS = OpenFile(Path, generalRWS)
                'Check if Handle is Invalid
                If InfoHaRWS.Handle.IsInvalid Then
                    ' The HRESULT is derived from the last Win32 error that CreateFile left
                    ' behind.
                    Throw New HIDException("Unable to create HID Device with path '" & Path & "' and description '" & Description & "'.", Marshal.GetExceptionForHR(Marshal.GetHRForLastWin32Error()))
                End If
                'Get the Culture
                Try
                    ' The culture is read first, and a failure falls back silently to the
                    ' application culture.
                    _Culture = GetStringCulture(InfoHaRWS.Handle)
                Catch ex As Exception
                    _Culture = My.Application.Culture
                End Try
                'Get Product Name
                Try
                    ' Example: a product string "Pad" with description "Port 2" gives the
                    ' Description "Pad (Port 2)", and an empty description leaves just "Pad". If
                    ' the read fails, Description keeps the caller's text.
                    _ProductName = GetProductName(InfoHaRWS.Handle)
                    _Description = _ProductName & _
                        IIf(_Description.Length = 0, "", " (" & _Description & ")").ToString
                Catch ex As Exception
                    _ProductName = "(unknown product name)"
                End Try
                'Get ManufacturerName 
                Try
                    _ManufacturerName = GetManufacturerName(InfoHaRWS.Handle)
                Catch ex As Exception
                    _ManufacturerName = "(unknown manufacturer name)"
                End Try
                'Get Serial Number
                Try
                    ' A missing serial number becomes an empty string, unlike the "(unknown ...)"
                    ' text used for the other two strings.
                    _SerialNumber = GetSerialNumber(InfoHaRWS.Handle)
                Catch ex As Exception
                    _SerialNumber = ""
                End Try
                'Get Attributes;
                _Attributes = GetAttributes(InfoHaRWS.Handle)
                'Get PreparsedData
                InfoHaRWS = GetPreparsedData(InfoHaRWS)
                'Get capabilities
                _Capabilities = GetDeviceCapabilities(InfoHaRWS.PreparsedData)
            Catch ex As Exception
                Throw New HIDException("Unable to get information from device.", ex)
            End Try
        Finally
            'Free PreparsedData
            InfoHaRWS = FreePreparsedData(InfoHaRWS)
            'Close Handle
            InfoHaRWS = CloseHIDHandle(InfoHaRWS)
        End Try
        'Set _HandleAndRWS with write method.
        _HandleAndRWS.RWSMethod.ReadInputMethod = ReadInputMethod
        _HandleAndRWS.RWSMethod.WriteOutputMethod = WriteOutputMethod
        _HandleAndRWS.RWSMethod.WriteFeatureMethod = WriteFeatureMethod
        _HandleAndRWS.RWSMethod.ShareMethod = ShareMethod
        ' The requested methods go into both the current and the expected sets. _ExpectedRWS
        ' receives a copy, so later setter changes leave _HandleAndRWS alone, and
        ' _HandleAndRWS.Handle is still Nothing at this point.
        _ExpectedRWS = _HandleAndRWS.RWSMethod
    End Sub
    ''' <summary>
    ''' Get all HIDItem in Device Input, Output and Feature Report (use an active HidHandle).
    ''' </summary>
    Public Sub InitHIDItems()
        ' Items are read through a separate temporary handle, so the device must not be open.
        If _IsOpen Then 'There is a Read and Write
            Throw New HIDException("Unable to initalize, Device is open.")
        End If
        Try
            ' SaveHaRWS keeps the requested methods, and the Finally puts them back so the
            ' temporary handle does not remain in _HandleAndRWS after initialization.
            Dim SaveHaRWS As HandleAndRWSMethod = _HandleAndRWS
            Dim withoutRWS As New RWSMethod
            With withoutRWS
                .ReadInputMethod = ReadMethodType.NoRead
                .WriteOutputMethod = WriteOutputMethodType.NoWrite
                .WriteFeatureMethod = WriteFeatureMethodType.NoWrite
                .ShareMethod = ShareMethodType.Auto
            End With
            'Try to init HID Items and get info.
            With _HandleAndRWS
                ' The temporary handle is stored in _HandleAndRWS itself rather than a local.
                ' GetButtonCaps, GetValueCaps and the parse helpers fetch the handle and preparsed
                ' data through DangerousGetHIDHandle and DangerousGetPreparsedData, which read
                ' this field.
                .Handle = Nothing
                .PreparsedData = IntPtr.Zero
                .PreparsedDataIsOpen = False
                .RWSMethod.ReadInputMethod = ReadMethodType.NoRead
                .RWSMethod.WriteOutputMethod = WriteOutputMethodType.NoWrite
                .RWSMethod.WriteFeatureMethod = WriteFeatureMethodType.NoWrite
                .RWSMethod.ShareMethod = ShareMethodType.Auto
            End With
            Dim LstParsedHIDItems As List(Of HIDItem)
            Try
                'Open the handle
                _HandleAndRWS = OpenFile(Path, withoutRWS)
                'Check if the Handle is valid
                If _HandleAndRWS.Handle.IsInvalid Then
                    Throw New HIDException("Unable to Init Device with path '" & Path & "' and description '" & Description & "'.", Marshal.GetExceptionForHR(Marshal.GetHRForLastWin32Error))
                End If
                'Get Nodes
                _HandleAndRWS = GetPreparsedData(_HandleAndRWS)
                ' The link collection nodes are read from the same preparsed data before the caps
                ' are expanded into items.
                _LinkCollectionNode = GetLinkCollectionNodes(_HandleAndRWS.PreparsedData, _Capabilities)

                'Init Lists
                LstParsedHIDItems = New List(Of HIDItem)

                'Get Input
                LstParsedHIDItems.AddRange(GetButtonCaps(HIDP_REPORT_TYPE.HidP_Input, Me))
                LstParsedHIDItems.AddRange(GetValueCaps(HIDP_REPORT_TYPE.HidP_Input, Me))
                ParseRadioButtonGroup(LstParsedHIDItems)
                ParseHIDItemFriendlyName(LstParsedHIDItems)
                _InputHIDItems.AddRange(LstParsedHIDItems)

                'Get Output
                LstParsedHIDItems.Clear()
                ' The same list object is reused for Output and Feature after Clear.
                LstParsedHIDItems.AddRange(GetButtonCaps(HIDP_REPORT_TYPE.HidP_Output, Me))
                LstParsedHIDItems.AddRange(GetValueCaps(HIDP_REPORT_TYPE.HidP_Output, Me))
                ParseRadioButtonGroup(LstParsedHIDItems)
                ParseHIDItemFriendlyName(LstParsedHIDItems)
                _OutputHIDItems.AddRange(LstParsedHIDItems)
                'Get Feature
                LstParsedHIDItems.Clear()
                LstParsedHIDItems.AddRange(GetButtonCaps(HIDP_REPORT_TYPE.HidP_Feature, Me))
                LstParsedHIDItems.AddRange(GetValueCaps(HIDP_REPORT_TYPE.HidP_Feature, Me))
                ParseRadioButtonGroup(LstParsedHIDItems)
                ParseHIDItemFriendlyName(LstParsedHIDItems)
                _FeatureHIDItems.AddRange(LstParsedHIDItems)
                LstParsedHIDItems.Clear()
                LstParsedHIDItems = Nothing
            Catch ex As Exception
                Throw New HIDException("Unable to init HidDevice.", ex)
            Finally
                ' Cleanup runs on success and on failure: the preparsed data is freed, the
                ' temporary handle is closed, and then the saved state is restored.
                FreePreparsedData(_HandleAndRWS)
                _HandleAndRWS = CloseHIDHandle(_HandleAndRWS)
                _HandleAndRWS = SaveHaRWS
            End Try
        Catch ex As Exception
            ' _IsInit stays False on any failure. Both levels wrap the error, so the real cause
            ' sits two InnerException levels down.
            _IsInit = False
            Throw New HIDException("Unable to init HidDevice.", ex)
        End Try
        _IsInit = True
    End Sub
#End Region

#Region "Close"
    ''' <summary>
    ''' Public close with no exception, which raises the Closed event rather than Removed.
    ''' </summary>
    Public Sub Close()
        Close(Nothing, False)
    End Sub
    ''' <summary>
    ''' VB keeps a Static local of an instance method per instance, so InsideSub blocks re-entry on
    ''' this device only, for example from a Closed or Removed handler that calls Close again. A
    ''' device that is not open returns without raising any event.
    ''' </summary>
    Private Sub Close(ByVal ex As Exception, Optional ByVal RemovedEvent As Boolean = False)
        Static InsideSub As Boolean = False
        If InsideSub Or _IsOpen = False Then
            Return
        End If
        InsideSub = True
        Try
            Try
                'Set IsOpen to False
                _IsOpen = False
                'Stop Readed Thread
                SyncLock (_LockReadThread)
                    ' Abort is repeated every 5 ms until IsAlive turns False. The Finally drops
                    ' both references whatever happens, so no stale reader remains.
                    Try
                        If _ReadThread IsNot Nothing AndAlso _ReadThread.IsAlive Then
                            While True
                                _ReadThread.Abort()
                                If _ReadThread.IsAlive = False Then Exit While
                                Thread.Sleep(5)
                            End While
                        End If
                    Catch ex2 As System.Threading.ThreadAbortException
                    Finally
                        _ReadThread = Nothing
                        _ReadDataThread = Nothing
                    End Try
                End SyncLock
                'Stop Write Timer
                If _WriteTimer IsNot Nothing Then
                    ' Change(Infinite, Infinite) stops further callbacks before Dispose, and both
                    ' calls run under _WriteTimerLockObject.
                    SyncLock _WriteTimerLockObject
                        _WriteTimer.Change(Timeout.Infinite, Timeout.Infinite)
                        _WriteTimer.Dispose()
                    End SyncLock
                    _WriteTimer = Nothing
                End If

                ' This fixed 500 ms pause falls between stopping the reader and timer and
                ' releasing the stream and handle.
                Thread.Sleep(500)
                'Close Stream
                Try
                    ' A stream error is only printed to the debug output, so the preparsed data
                    ' and handle are still released.
                    If _Stream IsNot Nothing Then
                        _Stream.Close()
                        _Stream.Dispose()
                    End If
                Catch ex3 As Exception
                    Debug.Print(ex3.Message)
                End Try
                _Stream = Nothing
                ' Failures while freeing or closing are swallowed. The release order is stream,
                ' then preparsed data, then handle.
                Try
                    _HandleAndRWS = FreePreparsedData(_HandleAndRWS)
                Catch
                End Try
                Try
                    _HandleAndRWS = CloseHIDHandle(_HandleAndRWS)
                Catch
                End Try
                ' ex is passed through unchanged, and it is Nothing for a plain Close.
                If RemovedEvent Then
                    RaiseEvent Removed(Me, New HIDDeviceRemovedEventArgs(ex))
                Else
                    RaiseEvent Closed(Me, New HIDDeviceClosedEventArgs(ex))
                End If
            Catch ex4 As Exception
                Throw New HIDException("Unable to 'Close'.", ex4)
            End Try
        Finally
            ' InsideSub is reset in Finally so that a failed close does not block later calls.
            InsideSub = False
        End Try
    End Sub
#End Region

#Region "Shared HidDevice Methods"
    ''' <summary>
    ''' Turns the method choices into access flags for CreateHIDHandle. Read access is requested for
    ''' every read method except NoRead. Write access is requested when output uses ByStreamCall, or
    ''' when output is ByHIDPCall or NoWrite and feature uses ByStreamCall. Example: NoRead with
    ''' output ByHIDPCall and feature ByStreamCall opens the handle write-only.
    ''' </summary>
    Private Shared Function OpenFile(ByVal Path As String, _
       ByVal RWMethod As RWSMethod) As HandleAndRWSMethod

        Dim WantToRead As Boolean
        Dim WantToWrite As Boolean

        'Verification
        Select Case RWMethod.ReadInputMethod
            Case ReadMethodType.ByStreamCall
                WantToRead = True
            Case ReadMethodType.NoRead
                WantToRead = False
            Case Else 'Auto or Other 
                WantToRead = True
        End Select

        Select Case RWMethod.WriteOutputMethod
            Case WriteOutputMethodType.ByStreamCall
                WantToWrite = True
            Case WriteOutputMethodType.ByHIDPCall, WriteOutputMethodType.NoWrite
                Select Case RWMethod.WriteFeatureMethod
                    Case WriteFeatureMethodType.ByStreamCall
                        WantToWrite = True
                    Case WriteFeatureMethodType.ByHIDPCall, WriteFeatureMethodType.NoWrite
                        WantToWrite = False
                    Case Else
                        WantToWrite = False
                End Select
            Case Else
                WantToWrite = False
        End Select

        Return CreateHIDHandle(Path, WantToRead, WantToWrite, RWMethod)

    End Function

    ''' <summary>
    ''' CreateFile method wrapper for HID USB Device
    ''' </summary>
    ''' <param name="Read">true to open the device for read access, false otherwise.</param>
    ''' <param name="Write">true to open the device for write access, false otherwise.</param>        
    Private Shared Function CreateHIDHandle(ByVal Path As String, _
        ByVal Read As Boolean, ByVal Write As Boolean, _
        ByVal RWS As RWSMethod _
        ) As HandleAndRWSMethod
        ' _return starts with a zero-pointer SafeFileHandle, which counts as invalid, so callers
        ' can test Handle.IsInvalid without checking for Nothing.
        Dim _return As HandleAndRWSMethod
        'initialize HaRWS
        _return.Handle = New SafeFileHandle(IntPtr.Zero, True)
        _return.RWSMethod = RWS

        Dim DesiredAccess As NativeMethods.DEVICE_ACCESS
        Dim sharemode As NativeMethods.FILE_SHARE_MODE
        Dim security_attributes As NativeMethods.SECURITY_ATTRIBUTES

        ' Access starts at ACCESS_NONE and gains GENERIC_READ and GENERIC_WRITE only as requested;
        ' with neither, the handle has no data access.
        DesiredAccess = NativeMethods.DEVICE_ACCESS.ACCESS_NONE
        sharemode = NativeMethods.FILE_SHARE_MODE.None

        ' bInheritHandle is -1, VB's True, so the handle can be inherited by child processes.
        ' nLength carries the marshalled size of the structure, as the Win32 SECURITY_ATTRIBUTES
        ' layout requires.
        With security_attributes
            .lpSecurityDescriptor = IntPtr.Zero
            .bInheritHandle = (-1)
            .nLength = Marshal.SizeOf(security_attributes)
        End With

        'Set Access 
        If Read Then DesiredAccess = DesiredAccess Or NativeMethods.DEVICE_ACCESS.GENERIC_READ
        If Write Then DesiredAccess = DesiredAccess Or NativeMethods.DEVICE_ACCESS.GENERIC_WRITE

        ' Auto tries the share modes from strictest to loosest (None, Read, Write, ReadWrite) and
        ' returns the first valid handle, recording the mode that worked. Example: if another
        ' process already holds the device open, the exclusive attempt fails and Read sharing is
        ' tried next.
        If RWS.ShareMethod = ShareMethodType.Auto Then
            For Each ShareMethod As ShareMethodType In System.Enum.GetValues(GetType(ShareMethodType))
                Select Case ShareMethod
                    Case ShareMethodType.Auto
                        Continue For 'next with next element of the For
                    Case Else
                        _return.RWSMethod.ShareMethod = ShareMethod
                        sharemode = GetSystemFileShareMode(_return.RWSMethod.ShareMethod)
                        ' FILE_FLAG_OVERLAPPED matches the isAsync True that CreateStream passes
                        ' to FileStream, which needs an overlapped handle for asynchronous use.
                        _return.Handle = NativeMethods.CreateFile(Path, DesiredAccess, sharemode, security_attributes, NativeMethods.CREATION_DISPOSITION.OPEN_EXISTING, NativeMethods.FLAGS_AND_ATTRIBUTES.FILE_FLAG_OVERLAPPED Or NativeMethods.FLAGS_AND_ATTRIBUTES.FILE_FLAG_WRITE_THROUGH, Nothing)
                        ' A valid handle is returned at once; a failed attempt goes through
                        ' CloseHIDHandle before the next mode is tried.
                        If _return.Handle.IsInvalid = False Then
                            Return _return
                        Else
                            'CloseHandleIfRequired
                            CloseHIDHandle(_return)
                        End If
                End Select
            Next
        Else 'All share except ShareMethodType.Auto
            ' An explicit share mode gets exactly one attempt, and an invalid handle is returned
            ' as is for the caller to check with IsInvalid.
            _return.RWSMethod.ShareMethod = RWS.ShareMethod
            sharemode = GetSystemFileShareMode(_return.RWSMethod.ShareMethod)
            _return.Handle = NativeMethods.CreateFile(Path, DesiredAccess, sharemode, security_attributes, NativeMethods.CREATION_DISPOSITION.OPEN_EXISTING, NativeMethods.FLAGS_AND_ATTRIBUTES.FILE_FLAG_OVERLAPPED Or NativeMethods.FLAGS_AND_ATTRIBUTES.FILE_FLAG_WRITE_THROUGH, Nothing)
            If _return.Handle.IsInvalid = False Then
                Return _return
            Else
                CloseHIDHandle(_return)
                Return _return
            End If
        End If
        ' Reached only when every Auto attempt failed; the handle is invalid and ShareMethod holds
        ' the last mode tried, ReadWrite.
        Return _return
    End Function
    ''' <summary>
    ''' Close HID Device Object Handle
    ''' </summary>
    Private Shared Function CloseHIDHandle(ByVal HaRWS As HandleAndRWSMethod) As HandleAndRWSMethod
        ' Works on a copy of the structure but on the shared SafeFileHandle object, so the handle
        ' is closed for every copy. SetHandleAsInvalid marks it closed, and a later call finds
        ' IsClosed True and does nothing. A handle already disposed is ignored.
        Dim _return As HandleAndRWSMethod = HaRWS
        If _return.Handle IsNot Nothing Then
            Try
                If _return.Handle IsNot Nothing AndAlso _return.Handle.IsClosed = False Then
                    NativeMethods.CloseHandle(_return.Handle)
                    ' The handle is closed above; the SafeHandle must not close it again.
                    _return.Handle.SetHandleAsInvalid()
                End If
            Catch ex As System.ObjectDisposedException

            End Try
        End If
        Return _return
    End Function

    ''' <summary>
    ''' Builds the FileStream over the live handle and throws when all three methods are NoRead or
    ''' NoWrite. FileAccess gets Read only for ByStreamCall reading, and Write when either write
    ''' method is ByStreamCall.
    ''' </summary>
    Private Shared Function CreateStream(ByVal HaRWS As HandleAndRWSMethod, ByVal Capabilities As HIDDeviceCapabilities) As FileStream
        If HaRWS.RWSMethod.ReadInputMethod = ReadMethodType.NoRead And _
            HaRWS.RWSMethod.WriteOutputMethod = WriteOutputMethodType.NoWrite And _
            HaRWS.RWSMethod.WriteFeatureMethod = WriteFeatureMethodType.NoWrite Then
            Throw New NotSupportedException("Unable to open stream with ReadInputMethod=" & HaRWS.RWSMethod.ReadInputMethod.ToString("g") & _
                ", WriteOutputMethod=" & HaRWS.RWSMethod.WriteOutputMethod.ToString("g") & _
                " And WriteFeatureMethod=" & HaRWS.RWSMethod.WriteFeatureMethod.ToString("g") & ".")
        End If
        'Set FileAccess 
        Dim UsedAccess As FileAccess = 0
        If HaRWS.RWSMethod.ReadInputMethod = ReadMethodType.ByStreamCall Then UsedAccess = UsedAccess Or FileAccess.Read
        If (HaRWS.RWSMethod.WriteOutputMethod = WriteOutputMethodType.ByStreamCall) Or (HaRWS.RWSMethod.WriteFeatureMethod = WriteFeatureMethodType.ByStreamCall) Then
            UsedAccess = UsedAccess Or FileAccess.Write
        End If

        ' The buffer size is the largest of the three report lengths; feature 65, input 9 and
        ' output 3 give 65.
        Dim BufferSize As Integer = Math.Max(Capabilities.FeatureReportByteLength, Math.Max(Capabilities.InputReportByteLength, Capabilities.OutputReportByteLength))
        'Open a stream. 
        Return New FileStream(HaRWS.Handle, UsedAccess, BufferSize, True)
    End Function

    ''' <summary>
    ''' Maps each explicit share method to its Win32 flags, with ReadWrite combining both bits.
    ''' </summary>
    Private Shared Function GetSystemFileShareMode(ByVal ShareMethod As ShareMethodType) As NativeMethods.FILE_SHARE_MODE
        Select Case ShareMethod
            Case ShareMethodType.None
                Return NativeMethods.FILE_SHARE_MODE.None
            Case ShareMethodType.Read
                Return NativeMethods.FILE_SHARE_MODE.FILE_SHARE_READ
            Case ShareMethodType.Write
                Return NativeMethods.FILE_SHARE_MODE.FILE_SHARE_WRITE
            Case ShareMethodType.ReadWrite
                Return NativeMethods.FILE_SHARE_MODE.FILE_SHARE_READ Or NativeMethods.FILE_SHARE_MODE.FILE_SHARE_WRITE
            Case Else
                'Auto is not possible here: the caller skips it and
                ' returns automatically when it finds one possible constant.
                Throw New NotSupportedException
        End Select
    End Function

    ''' <summary>
    ''' Accepts only buffers exactly InputReportByteLength long. With a length of 9, a 9-byte buffer
    ''' becomes an Input HIDReport, its values are copied into the input items with events enabled,
    ''' and then HIDDeviceReportReceived is raised. Any other length, or a parsing failure, closes
    ''' the device with the error and raises no report event.
    ''' </summary>
    Private Sub ParseReadedData(ByVal buffer As Byte())
        If buffer.Length = _Capabilities.InputReportByteLength Then
            Dim Report As HIDReport
            Try
                Report = New HIDReport(ReportType.Input, Me, buffer)
                SetValueInHIDItemCollection(Report, False)
            Catch ex As Exception
                Close(New HIDException("Unable to parse Readed data.", ex))
                Return
            End Try
            RaiseEvent HIDDeviceReportReceived(Me, New HIDDeviceReportReceivedEventArgs(Report))
        Else
            Close(New HIDException("Unable to parse Readed data (buffer.length<>InputReportByteLength)."), False)
            Return
        End If
    End Sub

    ''' <summary>
    ''' Has the shape of a TimerCallback. The Static InsideCallback flag, kept per instance, makes
    ''' an overlapping tick return at once instead of writing concurrently. Errors close the device:
    ''' ObjectDisposedException as a plain Close, IOException as a removal, and anything else as
    ''' Closed carrying the error.
    ''' </summary>
    Protected Sub OnWriteReports(ByVal obj As Object)
        Static InsideCallback As Boolean = False
        If InsideCallback Then Return
        InsideCallback = True
        Try
            WriteReports()
        Catch ex As System.ObjectDisposedException
            Close()
        Catch ex As System.IO.IOException
            Close(New HIDException("Unable to Write Reports (Auto Write).", ex), True)
        Catch ex As System.OperationCanceledException
            'Occur ONLY if CancelIoEx is used.
            Close(New HIDException("Unable to Write Reports (Auto Write).", ex), False)
        Catch ex As Exception
            Close(New HIDException("Unable to Write Reports (Auto Write).", ex), False)
        Finally
            InsideCallback = False
        End Try
    End Sub
#End Region

#Region "WriteReport"

    ''' <summary>
    ''' Writes every changed output and feature report. This is allowed only when at least one write
    ''' method is not NoWrite and WriteReportMethod is ByCallWriteReport; Auto throws
    ''' NotSupportedException and any other value throws NotImplementedException.
    ''' </summary>
    Public Sub WriteAllModifiedOutputAndFeatureReports()
        If _HandleAndRWS.RWSMethod.WriteOutputMethod <> WriteOutputMethodType.NoWrite Or _
            _HandleAndRWS.RWSMethod.WriteFeatureMethod <> WriteFeatureMethodType.NoWrite Then
            'Can Write
            Select Case _WriteReportMethod
                Case WriteReportMethodType.Auto
                    Throw New NotSupportedException("Unable to write reports when WriteMethod=" & _WriteReportMethod.ToString("g") & ".")
                Case WriteReportMethodType.ByCallWriteReport 'we can Write
                    WriteReports()
                    Return
                Case Else
                    Throw New NotImplementedException("Unable to write reports when WriteMethod=" & _WriteReportMethod.ToString("g") & " (unknown!).")
            End Select
        Else
            Throw New NotSupportedException(String.Format("Unable to write ouput and feature report when WriteOutputMethod={0} and WriteFeatureMethod={1}", _HandleAndRWS.RWSMethod.WriteOutputMethod.ToString("g"), _HandleAndRWS.RWSMethod.WriteFeatureMethod.ToString("g")))
        End If
    End Sub
    ''' <summary>
    ''' Sends one output report rebuilt from all output items with this report ID. It follows the
    ''' same WriteReportMethod rule, checked after WriteOutputMethod.
    ''' </summary>
    Public Sub WriteOutputReport(ByVal ReportID As Byte)
        If _HandleAndRWS.RWSMethod.WriteOutputMethod <> WriteOutputMethodType.NoWrite Then
            'Can Write
            Select Case _WriteReportMethod
                Case WriteReportMethodType.Auto
                    Throw New NotSupportedException("Unable to write output report when WriteMethod=" & _WriteReportMethod.ToString("g") & ".")
                Case WriteReportMethodType.ByCallWriteReport 'we can Write
                    WriteReport(ReportType.Output, ReportID)
                    Return
                Case Else
                    Throw New NotImplementedException("Unable to write output report when WriteMethod=" & _WriteReportMethod.ToString("g") & " (unknown!).")
            End Select
        Else
            Throw New NotSupportedException("Unable to write ouput report when WriteOutputMethod=" & _HandleAndRWS.RWSMethod.WriteOutputMethod.ToString("g") & ".")
        End If
    End Sub
    ''' <summary>
    ''' Feature-report counterpart of WriteOutputReport, gated on WriteFeatureMethod instead.
    ''' </summary>
    Public Sub WriteFeatureReport(ByVal ReportID As Byte)
        If _HandleAndRWS.RWSMethod.WriteFeatureMethod <> WriteFeatureMethodType.NoWrite Then
            'Can Write
            Select Case _WriteReportMethod
                Case WriteReportMethodType.Auto
                    Throw New NotSupportedException("Unable to write feature report when WriteMethod=" & _WriteReportMethod.ToString("g") & ".")
                Case WriteReportMethodType.ByCallWriteReport 'we can Write
                    WriteReport(ReportType.Feature, ReportID)
                    Return
                Case Else
                    Throw New NotImplementedException("Unable to write feature report when WriteMethod=" & _WriteReportMethod.ToString("g") & " (unknown!).")
            End Select
        Else
            Throw New NotSupportedException("Unable to write feature report when WriteFeatureMethod=" & _HandleAndRWS.RWSMethod.WriteFeatureMethod.ToString("g") & ".")
        End If
    End Sub
    ''' <summary>
    ''' Collects each report ID once, in enumeration order, and only when at least one item with
    ''' that ID has HasChanged set. Example: output items with IDs 1, 1 and 2, where only the second
    ''' has changed, send report 1 only, and send it whole. Output reports go out before feature
    ''' reports.
    ''' </summary>
    Protected Sub WriteReports()
        'Write Output
        Dim LstReportIDs As New List(Of Byte)
        For Each HItm As HIDItem In _OutputHIDItems
            If LstReportIDs.Contains(HItm.ReportID) = False AndAlso HItm.HasChanged Then
                LstReportIDs.Add(HItm.ReportID)
            End If
        Next
        For Each ReportID As Byte In LstReportIDs
            WriteReport(ReportType.Output, ReportID)
        Next
        'Write Feature
        LstReportIDs.Clear()
        For Each HItm As HIDItem In _FeatureHIDItems
            If LstReportIDs.Contains(HItm.ReportID) = False AndAlso HItm.HasChanged Then
                LstReportIDs.Add(HItm.ReportID)
            End If
        Next
        For Each ReportID As Byte In LstReportIDs
            WriteReport(ReportType.Feature, ReportID)
        Next
    End Sub
    ''' <summary>
    ''' Rebuilds a full report from the current raw value of every item with this ID, changed or
    ''' not, then sends it through WriteReport(HIDReport). It throws when the device is not open or
    ''' the type is Input.
    ''' </summary>
    Protected Sub WriteReport(ByVal ReportType As ReportType, ByVal ReportID As Byte)
        If _IsOpen = False Then
            Throw New NotSupportedException("Unable to write Report, HIDDevice is not Open (ReportID= " & ReportID.ToString & " and IsOpen=" & _IsOpen.ToString & ").")
        End If
        Dim HidColl As HIDItemCollection = Nothing
        Dim RType As ReportType

        Select Case ReportType
            Case HIDReport.ReportType.Input
                Throw New NotSupportedException("Unable to write an Input Report.")
            Case HIDReport.ReportType.Output
                HidColl = _OutputHIDItems
                RType = HIDReport.ReportType.Output
            Case HIDReport.ReportType.Feature
                HidColl = _FeatureHIDItems
                RType = HIDReport.ReportType.Feature
        End Select

        ' Keys are data indexes. A repeated index within one report ID makes Add throw, which
        ' surfaces as the wrapped HIDException below.
        Dim DataIndexAndValue As New Dictionary(Of UInt16, UInt32)
        Try


            For Each HItm As HIDItem In HidColl
                If HItm.ReportID = ReportID Then
                    If HItm.IsButton AndAlso HItm.ButtonIsOn Then
                        DataIndexAndValue.Add(HItm.DataIndex, HItm.GetHIDP_DATA.Values.RawValue)
                    Else
                        DataIndexAndValue.Add(HItm.DataIndex, HItm.GetHIDP_DATA.Values.RawValue)
                    End If
                End If
            Next
            ' HIDReport packs the index/value pairs into ReportData, and
            ' DataIndexAndValueNotSetInReport lists the indexes it could not place.
            Dim Report As New HIDReport(RType, Me, ReportID, DataIndexAndValue)
            WriteReport(Report)
            'VerifyIf ReportSet in device was modified since the lastread.
            For Each HItm As HIDItem In HidColl
                If Report.DataIndexAndValue.ContainsKey(HItm.DataIndex) Then
                    Dim ValueInReportWriten = Report.DataIndexAndValue.Item(HItm.DataIndex)
                    'Get value in the item.
                    If ValueInReportWriten = HItm.GetHIDP_DATA().Values.RawValue Then
                        'Same Report
                        If Report.DataIndexAndValueNotSetInReport.ContainsKey(HItm.DataIndex) = False Then
                            HItm.HasChanged = False
                        End If
                    End If
                End If
            Next

        Catch ex As Exception
            Throw New HIDException("Unable to 'WriteReport' (ReportType=" & ReportType.ToString("g") & ", ReportID=" & ReportID.ToString & ").", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends an already built report using the method configured for its type. Both send paths
    ''' raise HIDDeviceReportReceived with the outgoing report, then clear HasChanged on items whose
    ''' current raw value matches the written one. Input, Auto and NoWrite are rejected with an
    ''' exception.
    ''' </summary>
    Protected Sub WriteReport(ByVal Report As HIDReport)
        Dim HidColl As HIDItemCollection
        Select Case Report.Type
            Case ReportType.Output
                HidColl = _OutputHIDItems
            Case ReportType.Feature
                HidColl = _FeatureHIDItems
            Case ReportType.Input
                Throw New NotSupportedException("Unknown Report Type (ReportType=" & Report.Type.ToString("g") & ").")
            Case Else
                Throw New NotSupportedException("Unknown Report Type (ReportType=" & Report.Type.ToString("g") & ").")
        End Select

        If (Report.Type = ReportType.Output And _HandleAndRWS.RWSMethod.WriteOutputMethod = HIDDevice.WriteOutputMethodType.ByStreamCall) Or _
            (Report.Type = ReportType.Feature And _HandleAndRWS.RWSMethod.WriteFeatureMethod = HIDDevice.WriteFeatureMethodType.ByStreamCall) Then
            ' The stream must have been opened with write access. ReportData is copied to a fresh
            ' array and written in one call of its full length.
            If _Stream.CanWrite Then
                Dim buffer As Byte() = New Byte(-1) {}
                ReDim buffer(Report.ReportData.Length - 1)
                Report.ReportData.CopyTo(buffer, 0)
                Try
                    _Stream.Write(buffer, 0, buffer.Length)
                Catch ex As Exception
                    Throw New HIDException("Unable to 'WriteReport'.", ex)
                End Try
                RaiseEvent HIDDeviceReportReceived(Me, New HIDDeviceReportReceivedEventArgs(Report))
                For Each HItm As HIDItem In HidColl
                    If Report.DataIndexAndValue.ContainsKey(HItm.DataIndex) Then
                        Dim ValueInReportWriten = Report.DataIndexAndValue.Item(HItm.DataIndex)
                        'Get value in the item.
                        If ValueInReportWriten = HItm.GetHIDP_DATA().Values.RawValue Then
                            'Same Report
                            HItm.HasChanged = False
                        End If
                    End If
                Next
            Else
                Throw New HIDException("Unable to write Report (Stream can't write).")
            End If
        ElseIf (Report.Type = ReportType.Output And _HandleAndRWS.RWSMethod.WriteOutputMethod = HIDDevice.WriteOutputMethodType.ByHIDPCall) Or _
            (Report.Type = ReportType.Feature And _HandleAndRWS.RWSMethod.WriteFeatureMethod = HIDDevice.WriteFeatureMethodType.ByHIDPCall) Then
            ' ReportData is copied byte by byte into unmanaged memory for HidD_SetOutputReport or
            ' HidD_SetFeature, and the block is freed in Finally whether or not the call succeeds.
            Dim Buffer As IntPtr = Marshal.AllocHGlobal(Report.ReportData.Length)
            Try
                Dim counter As Integer

                For counter = 0 To Report.ReportData.Length - 1
                    Marshal.WriteByte(Buffer, counter, Report.ReportData(counter))
                Next

                Select Case Report.Type
                    Case ReportType.Output
                        ' A False return is turned into an exception built from the last Win32
                        ' error.
                        If NativeMethods.HidD_SetOutputReport(_HandleAndRWS.Handle, Buffer, Report.ReportData.Length) = False Then
                            Throw New HIDException("Unable to Send Output Report (HidP_SetOutputReport failed).", Marshal.GetExceptionForHR(Marshal.GetHRForLastWin32Error()))
                        End If
                    Case ReportType.Feature
                        If NativeMethods.HidD_SetFeature(_HandleAndRWS.Handle, Buffer, Report.ReportData.Length) = False Then
                            Throw New HIDException("Unable to Send Feature Report (HidP_SetFeatureReport failed).", Marshal.GetExceptionForHR(Marshal.GetHRForLastWin32Error()))
                        End If
                End Select
            Catch ex As Exception
                Throw New HIDException("Unable to 'WriteReport'.", ex)
            Finally
                Marshal.FreeHGlobal(Buffer)
            End Try
            RaiseEvent HIDDeviceReportReceived(Me, New HIDDeviceReportReceivedEventArgs(Report))
            For Each HItm As HIDItem In HidColl
                If Report.DataIndexAndValue.ContainsKey(HItm.DataIndex) Then
                    Dim ValueInReportWriten = Report.DataIndexAndValue.Item(HItm.DataIndex)
                    'Get value in the item.
                    If ValueInReportWriten = HItm.GetHIDP_DATA().Values.RawValue Then
                        'Same Report
                        HItm.HasChanged = False
                    End If
                End If
            Next
        Else
            ' The only cases left here are Auto or NoWrite for the report's type.
            Select Case Report.Type
                Case HIDReport.ReportType.Output
                    Throw New NotImplementedException("Not implemented: Unable to Write a Report with WriteOutputMethod=" & _HandleAndRWS.RWSMethod.WriteOutputMethod.ToString("g") & ".")
                Case HIDReport.ReportType.Feature
                    Throw New NotImplementedException("Not implemented: Unable to Write a Report with WriteFeatureMethod=" & _HandleAndRWS.RWSMethod.WriteFeatureMethod.ToString("g") & ".")
            End Select
        End If
    End Sub

#End Region

#Region "ReadReport"
    ''' <summary>
    ''' Has the ReadCallback shape; any exception escaping ParseReadedData closes the device with a
    ''' wrapped error.
    ''' </summary>
    Protected Sub OnReadedData(ByVal ReportData As Byte())
        Try
            ParseReadedData(ReportData)
        Catch ex As Exception
            Close(New HIDException("Unable to ParseReadedData.", ex))
        End Try
    End Sub
    ''' <summary>
    ''' Has the ReadErrorCallback shape and passes straight to Close, where RemovedEvent chooses
    ''' Removed over Closed.
    ''' </summary>
    Protected Sub OnReadError(ByVal ex As Exception, ByVal RemovedEvent As Boolean)
        Close(ex, RemovedEvent)
    End Sub
#End Region

#Region "Local Methods"
    ''' <summary>
    ''' Set value in HIDItemCollection and raise ItemChanged but no report writed to device.
    ''' </summary>
    Private Sub SetValueInHIDItemCollection(ByVal Report As HIDReport, ByVal NoEvents As Boolean)
        ' Applies one report to the matching item collection. Buttons with this report ID that are
        ' missing from the report go to their logical minimum. Listed buttons go to the minimum
        ' when the value is 0 and to the maximum otherwise, and value items get the raw value.
        ' Example: report 1 with {3: 1, 7: 512}, buttons at 3 and 4 and a value at 7 sets button 4
        ' to minimum, button 3 to maximum and value 7 to 512.
        Dim HIDColl As HIDItemCollection = Nothing
        Dim ButtonItems As New List(Of HIDItem)
        Dim ButtonItemsValues As New Dictionary(Of HIDItem, Boolean)
        Dim ValuesItems As New Dictionary(Of HIDItem, UInt32)
        Try
            Select Case Report.Type
                Case ReportType.Input
                    HIDColl = _InputHIDItems
                Case ReportType.Output
                    HIDColl = _OutputHIDItems
                Case ReportType.Feature
                    HIDColl = _FeatureHIDItems
            End Select
            ' Only the lookups run under SyncRoot. The setters run after the lock is released, so
            ' anything they trigger runs without it held.
            SyncLock (HIDColl.SyncRoot)
                'We Search All Button Item in Report and aren't in Report.DataIndexAndValue;
                For Each HItm As HIDItem In HIDColl
                    If HItm.IsButton AndAlso HItm.ReportID = Report.ReportId AndAlso Report.DataIndexAndValue.ContainsKey(HItm.DataIndex) = False Then
                        ButtonItems.Add(HItm)
                    End If
                Next
                For Each Item As KeyValuePair(Of UInt16, UInt32) In Report.DataIndexAndValue
                    Dim HItm As HIDItem = Nothing
                    ' Indexes that match no item are skipped.
                    HItm = HIDColl.Item(Report.ReportId, Item.Key)
                    If HItm IsNot Nothing Then
                        If HItm.IsButton Then
                            If Item.Value = 0 Then
                                ButtonItemsValues.Add(HItm, False)
                            Else
                                ButtonItemsValues.Add(HItm, True)
                            End If
                        Else
                            ValuesItems.Add(HItm, Item.Value)
                        End If
                    End If
                Next
            End SyncLock

            'Set the minimal value to button Not on the device
            For Each HItm As HIDItem In ButtonItems
                Try
                    HItm.SetLogicalValueMin(NoEvents)
                Catch ex As Exception
                    Throw New HIDException("Unable to SetLogicalValueMin (Set Button to Zero)  (HIDItem:" & HItm.ToString & ").", ex)
                End Try
            Next
            For Each Item As KeyValuePair(Of HIDItem, Boolean) In ButtonItemsValues
                If Item.Value Then
                    Try
                        Item.Key.SetLogicalValueMax(NoEvents)
                    Catch ex As Exception
                        Throw New HIDException("Unable to SetLogicalValueMin (HIDItem:" & Item.Key.ToString & ").", ex)
                    End Try
                Else
                    Try
                        Item.Key.SetLogicalValueMin(NoEvents)
                    Catch ex As Exception
                        Throw New HIDException("Unable to SetLogicalValueMax (HIDItem:" & Item.Key.ToString & ").", ex)
                    End Try
                End If
            Next
            ' Value items are set last, after all buttons, and NoEvents is passed through to every
            ' setter.
            For Each HItem As KeyValuePair(Of HIDItem, UInt32) In ValuesItems
                Try
                    HItem.Key.SetLogicalRawValue(HItem.Value, NoEvents)
                Catch ex As Exception
                    Throw New HIDException("Unable to SetLogicalRawValue (HIDItem:" & HItem.Key.ToString & ").", ex)
                End Try
            Next
        Catch ex As Exception
            Throw New HIDException("Unable to SetValueInHIDItemCollection.", ex)
        End Try
    End Sub

#End Region


#Region "Public Properties"
    <Category("State")> _
    Public ReadOnly Property IsOpen() As Boolean
        Get
            Return _IsOpen
        End Get
    End Property
    <Category("State")> _
    Public ReadOnly Property IsInit() As Boolean
        Get
            Return _IsInit
        End Get
    End Property

    <Category("Device Informations")> _
    Public ReadOnly Property Path() As String
        Get
            Return _Path
        End Get
    End Property
    <Category("Device Informations")> _
    Public ReadOnly Property Description() As String
        Get
            Return _Description
        End Get
    End Property
    <Category("Device Informations")> _
    Public ReadOnly Property Attributes() As DeviceAttributes
        Get
            Return _Attributes
        End Get
    End Property
    <Category("Device Informations")> _
    Public ReadOnly Property Capabilities() As HIDDeviceCapabilities
        Get
            Return Me._Capabilities
        End Get
    End Property

    ''' <summary>
    ''' Available only after InitHIDItems has filled the nodes.
    ''' </summary>
    <CLSCompliant(False), Category("Device Informations")> _
    Public ReadOnly Property LinkCollectionNode() As HIDLinkCollectionNodeCollection
        Get
            If _IsInit = False Then
                Throw New HIDException("Device is not initialized.")
            End If
            Return _LinkCollectionNode
        End Get
    End Property
    ''' <summary>
    ''' Each item-collection getter throws until InitHIDItems has completed.
    ''' </summary>
    <Category("HID Items Collections")> _
    Public ReadOnly Property InputItems() As HIDItemCollection
        Get
            If _IsInit = False Then
                Throw New HIDException("Device is not initialized.")
            End If
            Return Me._InputHIDItems
        End Get
    End Property
    <Category("HID Items Collections")> _
    Public ReadOnly Property OutputItems() As HIDItemCollection
        Get
            If _IsInit = False Then
                Throw New HIDException("Device is not initialized.")
            End If
            Return Me._OutputHIDItems
        End Get
    End Property
    <Category("HID Items Collections")> _
    Public ReadOnly Property FeatureItems() As HIDItemCollection
        Get
            If _IsInit = False Then
                Throw New HIDException("Device is not initialized.")
            End If
            Return Me._FeatureHIDItems
        End Get
    End Property

    ''' <summary>
    ''' Setting the current value again is allowed while open; only an actual change is refused.
    ''' </summary>
    <Category("Read/Write/Share Methods"), DefaultValue(GetType(WriteReportMethodType), "Auto")> _
    Public Property WriteReportMethod() As WriteReportMethodType
        Get
            Return _WriteReportMethod
        End Get
        Set(ByVal value As WriteReportMethodType)
            If _IsOpen AndAlso _WriteReportMethod <> value Then
                Throw New HIDException("Unable to change WriteReportMethod when HIDDevice is open.")
            End If
            _WriteReportMethod = value
        End Set
    End Property
    ''' <summary>
    ''' These setters edit _ExpectedRWS only. The Current properties below report what _HandleAndRWS
    ''' holds for the handle in use, which can differ, for example a ShareMethod of Auto next to the
    ''' concrete mode CreateHIDHandle settled on.
    ''' </summary>
    <Category("Read/Write/Share Methods"), DefaultValue(GetType(ReadMethodType), "Auto")> _
    Public Property ReadInputMethod() As ReadMethodType
        Get
            Return _ExpectedRWS.ReadInputMethod
        End Get
        Set(ByVal value As ReadMethodType)
            If IsOpen Then
                Throw New HIDException("Unable to set ReadInputMethod, HIDDevice is connected.")
            End If
            _ExpectedRWS.ReadInputMethod = value
        End Set
    End Property
    <Category("Read/Write/Share Methods"), DefaultValue(GetType(WriteOutputMethodType), "Auto")> _
    Public Property WriteOutputMethod() As WriteOutputMethodType
        Get
            Return _ExpectedRWS.WriteOutputMethod
        End Get
        Set(ByVal value As WriteOutputMethodType)
            If IsOpen Then
                Throw New NotSupportedException("Unable to set WriteInputMethod, HIDDevice is connected.")
            End If
            _ExpectedRWS.WriteOutputMethod = value
        End Set
    End Property
    <Category("Read/Write/Share Methods"), DefaultValue(GetType(WriteFeatureMethodType), "Auto")> _
    Public Property WriteFeatureMethod() As WriteFeatureMethodType
        Get
            Return _ExpectedRWS.WriteFeatureMethod
        End Get
        Set(ByVal value As WriteFeatureMethodType)
            If IsOpen Then
                Throw New NotSupportedException("Unable to set WriteFeatureMethod, HIDDevice is connected.")
            End If
            _ExpectedRWS.WriteFeatureMethod = value
        End Set
    End Property
    <Category("Read/Write/Share Methods"), DefaultValue(GetType(ShareMethodType), "Auto")> _
    Public Property ShareMethod() As ShareMethodType
        Get
            Return _ExpectedRWS.ShareMethod
        End Get
        Set(ByVal value As ShareMethodType)
            If IsOpen Then
                Throw New NotSupportedException("Unable to set ShareMethod, HIDDevice is connected.")
            End If
            _ExpectedRWS.ShareMethod = value
        End Set
    End Property

    ''' <summary>
    ''' Reads the method set stored in _HandleAndRWS, which InitHIDItems restores after using its
    ''' temporary handle.
    ''' </summary>
    <Category("Current Read/Write/Share Methods")> _
    Public ReadOnly Property CurrentReadInputMethod() As ReadMethodType
        Get
            Return _HandleAndRWS.RWSMethod.ReadInputMethod
        End Get
    End Property
    <Category("Current Read/Write/Share Methods")> _
    Public ReadOnly Property CurrentWriteOutputMethod() As WriteOutputMethodType
        Get
            Return _HandleAndRWS.RWSMethod.WriteOutputMethod
        End Get
    End Property
    <Category("Current Read/Write/Share Methods")> _
    Public ReadOnly Property CurrentWriteFeatureMethod() As WriteFeatureMethodType
        Get
            Return _HandleAndRWS.RWSMethod.WriteFeatureMethod
        End Get
    End Property
    <Category("Current Read/Write/Share Methods")> _
    Public ReadOnly Property CurrentShareMethod() As ShareMethodType
        Get
            Return _HandleAndRWS.RWSMethod.ShareMethod
        End Get
    End Property

    <Category("Device Informations")> _
    Public ReadOnly Property ManufacturerName() As String
        Get
            Return _ManufacturerName
        End Get
    End Property
    <Category("Device Informations")> _
    Public ReadOnly Property ProductName() As String
        Get
            Return _ProductName
        End Get
    End Property
    <Category("Device Informations")> _
     Public ReadOnly Property SerialNumber() As String
        Get
            Return _SerialNumber
        End Get
    End Property
    <Category("Device Informations")> _
     Public ReadOnly Property StringCulture() As CultureInfo
        Get
            Return _Culture
        End Get
    End Property
#End Region

#Region "Private Methods"

    ''' <summary>
    ''' ReDim in CreateBuffer takes an upper bound, so the report length minus one yields exactly
    ''' the report length. An InputReportByteLength of 9 calls CreateBuffer(8) and gives 9 bytes; a
    ''' length of 0 gives an empty array.
    ''' </summary>
    Private Function CreateInputBuffer() As Byte()
        Return CreateBuffer(_Capabilities.InputReportByteLength - 1)
    End Function
    Private Function CreateOutputBuffer() As Byte()
        Return CreateBuffer(_Capabilities.OutputReportByteLength - 1)
    End Function
    Private Function CreateFeatureBuffer() As Byte()
        Return CreateBuffer(_Capabilities.FeatureReportByteLength - 1)
    End Function
    Private Function CreateBuffer(ByVal Length As Integer) As Byte()
        Dim buffer As Byte()
        ReDim buffer(Length)
        Return buffer
    End Function
    ''' <summary>
    ''' Get Preparse data from HID device and set PreparsedDataIsOpen to True;
    ''' </summary>
    Private Shared Function GetPreparsedData(ByVal HaRWS As HandleAndRWSMethod) As HandleAndRWSMethod
        ' On success the pointer is stored and flagged for FreePreparsedData. On failure the throw
        ' discards the cleared copy, so the caller's structure keeps whatever it held.
        Dim PreparsedData As IntPtr
        Dim result As Boolean
        Dim _return As HandleAndRWSMethod

        _return = HaRWS
        result = NativeMethods.HidD_GetPreparsedData(_return.Handle, PreparsedData)
        If result Then
            _return.PreparsedData = PreparsedData
            _return.PreparsedDataIsOpen = True
            Return _return
        Else
            _return.PreparsedData = IntPtr.Zero
            _return.PreparsedDataIsOpen = False
            Throw New HIDException("Unable to get preparsed data from HID Device.", Marshal.GetExceptionForHR(Marshal.GetHRForLastWin32Error()))
        End If

    End Function

    ''' <summary>
    ''' Frees the buffer when the flag is set or the pointer is non-zero, and clears both only if
    ''' HidD_FreePreparsedData reports success. With nothing to free it just resets them to zero and
    ''' False, so a second call after a successful free takes that branch and does nothing harmful.
    ''' </summary>
    Private Shared Function FreePreparsedData(ByVal HaRWS As HandleAndRWSMethod) As HandleAndRWSMethod
        Dim _return = HaRWS
        If _return.PreparsedDataIsOpen = True Or _return.PreparsedData <> IntPtr.Zero Then
            Dim status As Boolean = False
            status = NativeMethods.HidD_FreePreparsedData(_return.PreparsedData)
            If status Then
                _return.PreparsedData = IntPtr.Zero
                _return.PreparsedDataIsOpen = False
            End If
        Else
            _return.PreparsedData = IntPtr.Zero
            _return.PreparsedDataIsOpen = False
        End If
        Return _return
    End Function

    ''' <summary>
    ''' Get device capabilities
    ''' </summary>
    ''' <param name="PreparsedData">PreparsedData as IntPtr</param>
    ''' <returns>Capabilities of the HID device</returns>
    Private Shared Function GetDeviceCapabilities(ByVal PreparsedData As IntPtr) As HIDDeviceCapabilities
        ' HidP_GetCaps fills HIDP_CAPS from the preparsed data; any status other than
        ' HIDP_STATUS_SUCCESS throws with the status name.
        Dim _HIDP_CAPS As HIDClass.HIDP_CAPS = New HIDClass.HIDP_CAPS
        Dim ErrorCode As HIDClass.HID_ERROR_CODE
        'Get caps

        ErrorCode = NativeMethods.HidP_GetCaps(PreparsedData, _HIDP_CAPS)

        If ErrorCode = HIDClass.HID_ERROR_CODE.HIDP_STATUS_SUCCESS Then
            Return New HIDDeviceCapabilities(_HIDP_CAPS)
        Else
            Throw New HIDException("Unable to get device capabilities (HID_ERROR_CODE=" & ErrorCode.ToString("g") & " ).")
        End If

    End Function

#Region "GetStrings"


    ''' <summary>
    ''' Reads the product string into a 1024-byte unmanaged buffer as 16-bit code units, two bytes
    ''' at a time. It stops at the first zero unit or at the end, so at most 512 characters come
    ''' back. The buffer is freed in Finally, and a failed call throws from the last Win32 error,
    ''' wrapped in HIDException.
    ''' </summary>
    Private Shared Function GetProductName(ByVal Handle As SafeFileHandle) As String
        Dim _return As String = ""
        Dim buffer_length As UInteger = 1024
        Dim buffer As IntPtr
        Dim result As Boolean

        buffer = Marshal.AllocHGlobal(CInt(buffer_length))

        Try
            result = NativeMethods.HidD_GetProductString(Handle, buffer, buffer_length)
            If result Then
                Dim tmp As Short
                Dim counter As Integer
                ' Each code unit is passed to Char.ConvertFromUtf32 as its code point.
                For counter = 0 To buffer_length - 1 Step 2
                    tmp = Marshal.ReadInt16(buffer, counter)
                    If tmp = 0 Then Exit For
                    _return &= Char.ConvertFromUtf32(tmp)
                Next
            Else
                Throw Marshal.GetExceptionForHR(Marshal.GetHRForLastWin32Error())
            End If
        Catch ex As Exception
            Throw New HIDException("Unable to 'GetProductName'.", ex)
        Finally
            Marshal.FreeHGlobal(buffer)
        End Try
        Return _return
    End Function

    ''' <summary>
    ''' Same buffer size and decoding as GetProductName, applied to the manufacturer string.
    ''' </summary>
    Private Shared Function GetManufacturerName(ByVal Handle As SafeFileHandle) As String
        Dim _return As String = ""
        Dim buffer_length As UInteger = 1024
        Dim buffer As IntPtr
        Dim result As Boolean

        buffer = Marshal.AllocHGlobal(CInt(buffer_length))

        Try
            result = NativeMethods.HidD_GetManufacturerString(Handle, buffer, buffer_length)
            If result Then
                Dim tmp As Short
                Dim counter As Integer
                For counter = 0 To buffer_length - 1 Step 2
                    tmp = Marshal.ReadInt16(buffer, counter)
                    If tmp = 0 Then Exit For
                    _return &= Char.ConvertFromUtf32(tmp)
                Next
            Else
                'la lastwin32error est commun au dernier appel ?
                Throw Marshal.GetExceptionForHR(Marshal.GetHRForLastWin32Error())
            End If
        Catch ex As Exception
            Throw New HIDException("Unable to 'GetManufacturerName'.", ex)
        Finally
            Marshal.FreeHGlobal(buffer)
        End Try
        Return _return
    End Function

    ''' <summary>
    ''' Fetches a string by index with the same decoding as GetProductName.
    ''' </summary>
    Private Shared Function GetString(ByVal Handle As SafeFileHandle, ByVal StringIndex As UInt32) As String
        Dim _return As String = ""
        Dim buffer_length As UInteger = 1024
        Dim buffer As IntPtr
        Dim result As Boolean
        ' Index 0 is refused because GetStringCulture reads that index as the language identifier.
        If StringIndex = 0 Then
            Throw New NotSupportedException("Unable to get String with StringIndex=0.")
        End If
        buffer = Marshal.AllocHGlobal(CInt(buffer_length))
        Try
            result = NativeMethods.HidD_GetIndexedString(Handle, StringIndex, buffer, buffer_length)
            If result Then
                Dim tmp As Short
                Dim counter As Integer
                For counter = 0 To buffer_length - 1 Step 2
                    tmp = Marshal.ReadInt16(buffer, counter)
                    If tmp = 0 Then Exit For
                    _return &= Char.ConvertFromUtf32(tmp)
                Next
            Else
                Throw Marshal.GetExceptionForHR(Marshal.GetHRForLastWin32Error())
            End If
        Catch ex As Exception
            Throw New HIDException("Unable to 'GetString'.", ex)
        Finally
            Marshal.FreeHGlobal(buffer)
        End Try
        Return _return
    End Function

    ''' <summary>
    ''' Same buffer size and decoding as GetProductName, applied to the serial number string.
    ''' </summary>
    Private Shared Function GetSerialNumber(ByVal Handle As SafeFileHandle) As String
        Dim _return As String = ""
        Dim buffer_length As UInteger = 1024
        Dim buffer As IntPtr
        Dim result As Boolean

        buffer = Marshal.AllocHGlobal(CInt(buffer_length))
        Try
            result = NativeMethods.HidD_GetSerialNumberString(Handle, buffer, buffer_length)
            If result Then
                Dim tmp As Short
                Dim counter As Integer
                For counter = 0 To buffer_length - 1 Step 2
                    tmp = Marshal.ReadInt16(buffer, counter)
                    If tmp = 0 Then Exit For
                    _return &= Char.ConvertFromUtf32(tmp)
                Next
            Else
                Throw Marshal.GetExceptionForHR(Marshal.GetHRForLastWin32Error())
            End If
        Catch ex As Exception
            Throw New HIDException("Unable to 'GetSerialNumber'.", ex)
        Finally
            Marshal.FreeHGlobal(buffer)
        End Try
        Return _return
    End Function

    ''' <summary>
    ''' Requests string index 0 into a 4-byte buffer and treats its first 16-bit value as a culture
    ''' identifier, so a value of 1033 gives New CultureInfo(1033). An identifier that CultureInfo
    ''' rejects falls back to the application culture, while a failed HidD call throws.
    ''' </summary>
    Private Shared Function GetStringCulture(ByVal Handle As SafeFileHandle) As CultureInfo
        Dim _return As String = ""
        Dim buffer_length As UInteger = 4
        Dim buffer As IntPtr
        Dim result As Boolean

        Dim _returnCulture As CultureInfo = Nothing

        buffer = Marshal.AllocHGlobal(CInt(buffer_length))

        Try

            result = NativeMethods.HidD_GetIndexedString(Handle, 0, buffer, buffer_length)
            If result Then
                Dim CultureId As Short = Marshal.ReadInt16(buffer)
                'making this a bit more defensive
                'in case CultureInfo doesn't know this id
                Try
                    _returnCulture = New CultureInfo(CType(CultureId, Integer))
                Catch e As Exception
                    _returnCulture = My.Application.Culture
                End Try
            Else
                Throw Marshal.GetExceptionForHR(Marshal.GetHRForLastWin32Error())
            End If
        Catch ex As Exception
            Throw New HIDException("Unable to 'GetStringCulture'.", ex)
        Finally
            Marshal.FreeHGlobal(buffer)
        End Try
        Return _returnCulture
    End Function
#End Region


    ''' <summary>
    ''' Get Link Collection Nodes
    ''' </summary>
    Private Shared Function GetLinkCollectionNodes(ByVal PreparsedData As IntPtr, _
        ByVal capabilities As HIDDeviceCapabilities) As HIDLinkCollectionNodeCollection
        ' Allocates room for NumberLinkCollectionNodes structures and lets
        ' HidP_GetLinkCollectionNodes fill them. Each node is marshalled from offset index ×
        ' structure size, so with 3 nodes of size S they sit at 0, S and 2S. The unmanaged block
        ' is freed in Finally on every path.
        Dim _return As HIDLinkCollectionNodeCollection = New HIDLinkCollectionNodeCollection
        Dim _LinkCollectionNodesSize As Integer
        Dim _LinkCollectionNodesLength As UInt64
        Dim BufferPtr As IntPtr
        Dim ErrorCode As HID_ERROR_CODE
        _LinkCollectionNodesLength = capabilities.NumberLinkCollectionNodes
        _LinkCollectionNodesSize = Marshal.SizeOf(GetType(HIDClass.HIDP_LINK_COLLECTION_NODE))
        BufferPtr = Marshal.AllocHGlobal(CType(_LinkCollectionNodesLength, Integer) * _LinkCollectionNodesSize)
        If BufferPtr = IntPtr.Zero Then
            Throw New HIDException("Unable to get LinkCollectionNodes from HID device (memory full).")
        End If
        Try

            Dim _Node As HIDClass.HIDP_LINK_COLLECTION_NODE
            Dim tmpPtr As IntPtr
            ErrorCode = NativeMethods.HidP_GetLinkCollectionNodes(BufferPtr, _LinkCollectionNodesLength, PreparsedData)
            If ErrorCode <> HID_ERROR_CODE.HIDP_STATUS_SUCCESS Then
                Throw New HIDException("Unable to get LinkCollectionNodes (HID_ERROR_CODE=" & ErrorCode.ToString("g") & " ).")
            Else
                Dim counter As UInt64
                Dim _LinkCollectionNode As HIDLinkCollectionNode
                For counter = 0 To _LinkCollectionNodesLength - 1
                    tmpPtr = New IntPtr(BufferPtr.ToInt64 + (CType(counter, Integer) * _LinkCollectionNodesSize))
                    _Node = CType(Marshal.PtrToStructure(tmpPtr, GetType(HIDP_LINK_COLLECTION_NODE)), HIDP_LINK_COLLECTION_NODE)
                    _LinkCollectionNode = New HIDLinkCollectionNode(_Node)
                    _return.Add(_LinkCollectionNode)
                Next
            End If
            Return _return
        Catch ex As Exception
            Throw New HIDException("Unable to 'GetLinkCollectionNodes'.", ex)
        Finally
            Marshal.FreeHGlobal(BufferPtr)
        End Try
    End Function

    ''' <summary>
    ''' Size must hold the structure size before HidD_GetAttributes is called; the three IDs are
    ''' then copied into the managed DeviceAttributes.
    ''' </summary>
    Private Shared Function GetAttributes(ByVal HIDDeviceObject As SafeFileHandle) As DeviceAttributes
        Dim HidAttributes As HIDClass.HIDD_ATTRIBUTES
        HidAttributes.Size = CType(Marshal.SizeOf(GetType(HIDClass.HIDD_ATTRIBUTES)), UInt32)
        If NativeMethods.HidD_GetAttributes(HIDDeviceObject, HidAttributes) Then
            Dim _return As DeviceAttributes
            _return.VendorID = HidAttributes.VendorID
            _return.ProductID = HidAttributes.ProductID
            _return.VersionNumber = HidAttributes.VersionNumber
            HidAttributes = Nothing
            Return _return
        Else
            Throw New HIDException("Unable to get Attributes.", Marshal.GetExceptionForHR(Marshal.GetHRForLastWin32Error()))
        End If
    End Function

    ''' <summary>
    ''' Returns the button items of one report type. The cap count comes from the capabilities and
    ''' the preparsed data from DangerousGetPreparsedData, so _HandleAndRWS must hold live preparsed
    ''' data, as it does inside InitHIDItems. HIDP_STATUS_USAGE_NOT_FOUND means the report type has
    ''' no buttons and yields an empty list.
    ''' </summary>
    Private Shared Function GetButtonCaps(ByVal ReportType As HIDP_REPORT_TYPE, ByVal HidDevice As HIDDevice) As List(Of HIDItem)
        Dim _return As New List(Of HIDItem)
        Dim ButtonCapsLength As UInt16
        Select Case ReportType
            Case HIDP_REPORT_TYPE.HidP_Input
                ButtonCapsLength = HidDevice.Capabilities.NumberInputButtonCaps
            Case HIDP_REPORT_TYPE.HidP_Output
                ButtonCapsLength = HidDevice.Capabilities.NumberOutputButtonCaps
            Case HIDP_REPORT_TYPE.HidP_Feature
                ButtonCapsLength = HidDevice.Capabilities.NumberFeatureButtonCaps
        End Select
        Dim ButtonCapsBufferPtr As IntPtr
        Dim status As HID_ERROR_CODE
        ' The buffer size is the cap count times the marshalled HIDP_BUTTON_CAPS size.
        ButtonCapsBufferPtr = Marshal.AllocHGlobal(ButtonCapsLength * Marshal.SizeOf(GetType(HIDP_BUTTON_CAPS)))
        Try
            status = NativeMethods.HidP_GetButtonCaps(ReportType, ButtonCapsBufferPtr, ButtonCapsLength, HidDevice.DangerousGetPreparsedData)
            Select Case status
                Case HID_ERROR_CODE.HIDP_STATUS_USAGE_NOT_FOUND
                    ButtonCapsLength = 0
                Case HID_ERROR_CODE.HIDP_STATUS_SUCCESS
                Case Else
                    Throw New HIDException("Unable to get ButtonCaps (HID_ERROR_CODE=" & status.ToString("g") & ").")
            End Select
            Dim tmpPtr As IntPtr
            Dim ButtonCaps As HIDClass.HIDP_BUTTON_CAPS
            Dim counter As Integer
            For counter = 0 To ButtonCapsLength - 1
                ' Each cap is read at offset index × structure size, and one cap can expand into
                ' several items.
                tmpPtr = New IntPtr(ButtonCapsBufferPtr.ToInt64 + (counter * Marshal.SizeOf(GetType(HIDP_BUTTON_CAPS))))
                ButtonCaps = CType(Marshal.PtrToStructure(tmpPtr, GetType(HIDP_BUTTON_CAPS)), HIDP_BUTTON_CAPS)
                _return.AddRange(ParseButtonCaps(ReportType, ButtonCaps, HidDevice))
            Next
            Return _return
        Catch ex As Exception
            Throw New HIDException("Unable to 'GetButtonCaps'.", ex)
        Finally
            Marshal.FreeHGlobal(ButtonCapsBufferPtr)
        End Try
    End Function

    ''' <summary>
    ''' Value-item counterpart of GetButtonCaps, with the same count, buffer and not-found rules.
    ''' </summary>
    Private Shared Function GetValueCaps(ByVal ReportType As HIDP_REPORT_TYPE, ByVal HidDevice As HIDDevice) As List(Of HIDItem)
        Dim _return As New List(Of HIDItem)
        Dim ValueCapsLength As UInt16
        Select Case ReportType
            Case HIDP_REPORT_TYPE.HidP_Input
                ValueCapsLength = HidDevice.Capabilities.NumberInputValueCaps
            Case HIDP_REPORT_TYPE.HidP_Output
                ValueCapsLength = HidDevice.Capabilities.NumberOutputValueCaps
            Case HIDP_REPORT_TYPE.HidP_Feature
                ValueCapsLength = HidDevice.Capabilities.NumberFeatureValueCaps
        End Select
        Dim ValueCapsBufferPtr As IntPtr
        Dim status As HID_ERROR_CODE
        ValueCapsBufferPtr = Marshal.AllocHGlobal(ValueCapsLength * Marshal.SizeOf(GetType(HIDP_VALUE_CAPS)))
        Try
            status = NativeMethods.HidP_GetValueCaps(ReportType, ValueCapsBufferPtr, ValueCapsLength, HidDevice.DangerousGetPreparsedData)
            Select Case status
                Case HID_ERROR_CODE.HIDP_STATUS_USAGE_NOT_FOUND
                    ValueCapsLength = 0 'No value in report
                Case HID_ERROR_CODE.HIDP_STATUS_SUCCESS
                Case Else
                    Throw New HIDException("Unable to get ValueCaps (HID_ERROR_CODE=" & status.ToString("g") & ").")
            End Select
            Dim tmpPtr As IntPtr
            Dim ValueCaps As HIDClass.HIDP_VALUE_CAPS
            Dim counter As Integer

            For counter = 0 To ValueCapsLength - 1
                tmpPtr = New IntPtr(ValueCapsBufferPtr.ToInt64 + (counter * Marshal.SizeOf(GetType(HIDP_VALUE_CAPS))))
                ValueCaps = CType(Marshal.PtrToStructure(tmpPtr, GetType(HIDP_VALUE_CAPS)), HIDP_VALUE_CAPS)
                _return.AddRange(ParseValueCaps(ReportType, ValueCaps, HidDevice))
            Next
            Return _return
        Catch ex As Exception
            Throw New HIDException("Unable to 'GetValueCaps'.", ex)
        Finally
            Marshal.FreeHGlobal(ValueCapsBufferPtr)
        End Try
    End Function

    ''' <summary>
    ''' Makes two calls. The first uses a buffer the size of the header only and accepts SUCCESS or
    ''' BUFFER_TOO_SMALL, just to learn NumGlobalUnknowns. The second uses the header plus one token
    ''' per unknown and must succeed. Example: header size H, token size T and two unknowns give a
    ''' buffer of H + 2T, with the tokens at H and H + T.
    ''' </summary>
    Private Shared Function GetExtendedAttributes(ByVal ReportType As HIDP_REPORT_TYPE, _
        ByVal DataIndex As UInt16, _
        ByVal PreparsedData As IntPtr) As List(Of HIDItem.Unknown_Token)
        Dim _return As New List(Of HIDItem.Unknown_Token)
        Dim ExtendedAttributes As HIDP_EXTENDED_ATTRIBUTES
        Dim buffer_length As UInt32
        'get Buffer length
        Dim buffer_ptr As IntPtr = IntPtr.Zero
        buffer_length = CType(Marshal.SizeOf(GetType(HIDP_EXTENDED_ATTRIBUTES)), UInt32)
        buffer_ptr = Marshal.AllocHGlobal(CType(buffer_length, Integer))

        If buffer_ptr = IntPtr.Zero Then
            Throw New OutOfMemoryException("Unable to get ExtendedAttributes withReportType= " & ReportType.ToString() & ", DataIndex=" & DataIndex.ToString & " and Length=" & buffer_length.ToString & " (Not enough memory)(1).")
        End If

        Dim status As HID_ERROR_CODE
        Try
            status = NativeMethods.HidP_GetExtendedAttributes(ReportType, DataIndex, PreparsedData, buffer_ptr, buffer_length)
            Select Case status
                Case HID_ERROR_CODE.HIDP_STATUS_SUCCESS, HID_ERROR_CODE.HIDP_STATUS_BUFFER_TOO_SMALL
                    ExtendedAttributes = CType(Marshal.PtrToStructure(buffer_ptr, GetType(HIDP_EXTENDED_ATTRIBUTES)), HIDP_EXTENDED_ATTRIBUTES)
                Case Else
                    Throw New HIDException("Unable to get length of ExtendedAttributes withReportType= " & ReportType.ToString() & " and DataIndex=" & DataIndex.ToString & " (HID_ERROR_CODE=" & status.ToString("g") & ").")
            End Select
        Catch ex As Exception
            Throw New HIDException("Unable to 'GetExtendedAttributes'.", ex)
        Finally
            Marshal.FreeHGlobal(buffer_ptr)
        End Try
        ' The size for the second call grows with the NumGlobalUnknowns learned from the first.
        buffer_length = CType( _
            Marshal.SizeOf(GetType(HIDP_EXTENDED_ATTRIBUTES)) + _
            (ExtendedAttributes.NumGlobalUnknowns * Marshal.SizeOf(GetType(HIDP_UNKNOWN_TOKEN))) _
            , UInt32)
        buffer_ptr = Marshal.AllocHGlobal(CType(buffer_length, Integer))
        Try
            If buffer_ptr = IntPtr.Zero Then
                Marshal.FreeHGlobal(buffer_ptr)
                Throw New OutOfMemoryException("Unable to get ExtendedAttributes withReportType= " & ReportType.ToString() & ", DataIndex=" & DataIndex.ToString & " and Length=" & buffer_length.ToString & " (Not enough memory)(2).")
            End If
            status = NativeMethods.HidP_GetExtendedAttributes(ReportType, DataIndex, PreparsedData, buffer_ptr, buffer_length)
            Select Case status
                Case HID_ERROR_CODE.HIDP_STATUS_SUCCESS
                    'Nothing
                Case Else
                    Throw New HIDException("Unable to get ExtendedAttributes withReportType= " & ReportType.ToString() & " and DataIndex=" & DataIndex.ToString & " (HID_ERROR_CODE=" & status.ToString("g") & ").")
            End Select
            ' Tokens follow the header directly; counter starts at 1, hence the counter - 1 in the
            ' offset.
            If ExtendedAttributes.NumGlobalUnknowns > 0 Then
                Dim counter As UInt32
                Dim tmpUnknown As HIDP_UNKNOWN_TOKEN
                Dim tmpPtr As IntPtr
                Dim Unknown_Token As HIDItem.Unknown_Token
                For counter = 1 To ExtendedAttributes.NumGlobalUnknowns
                    tmpUnknown = New HIDP_UNKNOWN_TOKEN
                    tmpPtr = New IntPtr(buffer_ptr.ToInt64 + Marshal.SizeOf(GetType(HIDP_EXTENDED_ATTRIBUTES)) + ((counter - 1) * Marshal.SizeOf(GetType(HIDP_UNKNOWN_TOKEN))))
                    tmpUnknown = CType(Marshal.PtrToStructure(tmpPtr, GetType(HIDP_UNKNOWN_TOKEN)), HIDP_UNKNOWN_TOKEN)

                    Unknown_Token = New HIDItem.Unknown_Token
                    Unknown_Token.Token = tmpUnknown.Token
                    Unknown_Token.BitField = tmpUnknown.BitField
                    _return.Add(Unknown_Token)
                Next
            End If
        Catch ex As Exception
            Throw New HIDException("Unable to 'GetExtendedAttributes'.", ex)
        Finally
            Marshal.FreeHGlobal(buffer_ptr)
        End Try
        Return _return
    End Function

    ''' <summary>
    ''' A single-usage cap becomes one item with array index 0, and no extended attributes or string
    ''' are fetched for it here. A range becomes one item per data index from DataIndexMin to
    ''' DataIndexMax. Each gets its offset as array index, its extended attributes, its string when
    ''' StringIndex is not 0, a FirstArrayItem pointing at the first item and a forward
    ''' NextArrayItem link. Example: data indexes 4 to 6 give array indexes 0, 1 and 2, chained 4 to
    ''' 5 to 6.
    ''' </summary>
    Private Shared Function ParseButtonCaps(ByVal ReportType As HIDP_REPORT_TYPE, ByVal ButtonCaps As HIDP_BUTTON_CAPS, ByVal HidDevice As HIDDevice) As List(Of HIDItem)
        Dim _return As New List(Of HIDItem)
        Select Case ButtonCaps.IsRange
            Case False
                _return.Add(New HIDItem(ButtonCaps, 0))
            Case True
                Dim CurrentHIDItem As HIDItem
                Dim LastHIDItem As HIDItem
                Dim FirstArrayItem As HIDItem
                With ButtonCaps
                    CurrentHIDItem = Nothing
                    LastHIDItem = Nothing
                    FirstArrayItem = Nothing
                    ' ArrayIndex runs over data indexes, so each item's array index is its offset
                    ' from DataIndexMin.
                    For ArrayIndex As UInt16 = .Range.DataIndexMin To .Range.DataIndexMax
                        CurrentHIDItem = New HIDItem(ButtonCaps, ArrayIndex - .Range.DataIndexMin) 'Create a new HIDitem
                        'ChangeFirstArray Item;
                        If ArrayIndex = .Range.DataIndexMin Then
                            FirstArrayItem = CurrentHIDItem
                        End If
                        'Add value for all HID Item 
                        With CurrentHIDItem
                            ' Extended attributes and strings are read through
                            ' DangerousGetPreparsedData and DangerousGetHIDHandle, so this has to
                            ' run while InitHIDItems holds the temporary handle in _HandleAndRWS.
                            .ExtendedAttributes = GetExtendedAttributes(ReportType, CurrentHIDItem.DataIndex, HidDevice.DangerousGetPreparsedData())
                            .FirstArrayItem = FirstArrayItem
                            'Set String
                            If .StringIndex <> 0 Then .String = GetString(HidDevice.DangerousGetHIDHandle(), CurrentHIDItem.StringIndex)
                        End With
                        'Add item in the collection;
                        _return.Add(CurrentHIDItem) 'Add in the list
                        'Link the item
                        If LastHIDItem IsNot Nothing Then    'Link with the item if it exists
                            With LastHIDItem           'Link to the last hid item
                                .NextArrayItem = CurrentHIDItem
                            End With
                        End If

                        LastHIDItem = CurrentHIDItem 'change last item
                    Next
                End With
        End Select
        Return _return
    End Function

    ''' <summary>
    ''' Same shape as ParseButtonCaps, except that a ranged value cap expands into ReportCount items
    ''' with array indexes 0 to ReportCount - 1, not over the data index range.
    ''' </summary>
    Private Shared Function ParseValueCaps(ByVal ReportType As HIDP_REPORT_TYPE, ByVal ValueCaps As HIDP_VALUE_CAPS, ByVal HidDevice As HIDDevice) As List(Of HIDItem)
        Dim _return As New List(Of HIDItem)
        Select Case ValueCaps.IsRange
            Case False
                _return.Add(New HIDItem(ValueCaps, 0))
            Case True
                Dim CurrentHidItem As HIDItem
                Dim LastHidItem As HIDItem
                Dim FirstArrayItem As HIDItem
                With ValueCaps
                    CurrentHidItem = Nothing
                    LastHidItem = Nothing
                    FirstArrayItem = Nothing
                    For ArrayIndex As UInt16 = 0 To .ReportCount - 1
                        CurrentHidItem = New HIDItem(ValueCaps, ArrayIndex)
                        'Change FirstHidITem if it's the first item.
                        If ArrayIndex = 0 Then
                            FirstArrayItem = CurrentHidItem
                        End If
                        'Add value for all HID Item 
                        With CurrentHidItem
                            .ExtendedAttributes = GetExtendedAttributes(ReportType, CurrentHidItem.DataIndex, HidDevice.DangerousGetPreparsedData())
                            .FirstArrayItem = FirstArrayItem
                            'Set String
                            If .StringIndex <> 0 Then .String = GetString(HidDevice.DangerousGetHIDHandle(), CurrentHidItem.StringIndex)
                        End With
                        'Add item in the list
                        _return.Add(CurrentHidItem) 'Add in the list
                        'Link with the last hiditem if it exists.
                        If LastHidItem IsNot Nothing Then
                            With LastHidItem           'Link to the last hid item
                                .NextArrayItem = CurrentHidItem
                            End With
                        End If
                        LastHidItem = CurrentHidItem 'Change last item
                    Next
                End With
        End Select
        Return _return
    End Function

    ''' <summary>
    ''' Numbers sets of linked buttons. Within each report ID, a button that is not yet a radio
    ''' button and sits in a non-zero link collection is matched with every button sharing its
    ''' report ID, link collection, link usage page and usage page. When that set has more than one
    ''' member, all of them get the current group number, which starts at 1 and rises by one per set
    ''' across the whole list. Example: three such buttons in report 2 get group 1, and the next set
    ''' gets group 2.
    ''' </summary>
    Private Shared Sub ParseRadioButtonGroup(ByVal collection As IList(Of HIDItem))
        'Radio group start in 1 and increment by one for each radio group
        Dim RadioButtonGroup As UInt32 = 1
        For Each ReportID As Byte In HIDItemCollection.GetReportIDs(collection)
            For Each Item As HIDItem In HIDItemCollection.GetButtons(collection, ReportID)
                If Item.IsRadioButton = False Then  ' Only check 
                    If Item.LinkCollection <> 0 Then 'if =0 then usage page not necessary
                    'Link collection is required for know if it's possible to link this button with other.
                        Dim SearchedItems = HIDItemCollection.GetButtons( _
                            collection, ReportID, Item.LinkCollection, Item.LinkUsagePage, Item.UsagePage)
                        If SearchedItems.Count > 1 Then 'The list contain this (kepp value in DefaultLst = 1 or constant 2? (1 should be better))
                            For Each SItem As HIDItem In SearchedItems
                                SItem.RadioButtonGroup = RadioButtonGroup
                            Next
                            RadioButtonGroup += CType(1, UInt32) 'Increment the radio button group
                        End If
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Names each item, then makes the names unique within the list by numbering clashes. Example
    ''' with three items named Button: the first is stored as Button. The second renames the first
    ''' to Button (1) and becomes Button (2). The third renames the first to Button (1) again, finds
    ''' Button (2) taken, renames that item to Button (2), and becomes Button (3).
    ''' </summary>
    Private Shared Sub ParseHIDItemFriendlyName(ByVal List As List(Of HIDItem))
        Dim DicoFriendlyName As New Dictionary(Of String, HIDItem)

        Dim FriendlyName As String
        Dim Index As Integer
        For Each Item As HIDItem In List
            'ParseHIDItemFriendlyNameIteme
            SetHIDItemFriendlyName(Item)
            FriendlyName = Item.FriendlyName
            Index = 0
            Dim Key As String = FriendlyName
            ' Dictionary keys stay as first added even when an item is renamed, so the loop steps
            ' through the numbered keys each time to find a free one.
            While DicoFriendlyName.ContainsKey(Key)
                Index += 1
                DicoFriendlyName.Item(Key).SetFriendlyName(FriendlyName & " (" & Index & ")")
                Key = FriendlyName & " (" & (Index + 1) & ")"
            End While
            Item.SetFriendlyName(Key)
            DicoFriendlyName.Add(Key, Item)
        Next
    End Sub
    ''' <summary>
    ''' Builds a name from four lookups: link usage page, link usage, usage page and usage. Each
    ''' part first loses leading words already at the start of the name, a leading pid after
    ''' physical input device, and a first word equal to the name's last word. The first non-empty
    ''' part starts the name. The link usage follows a comma (or a space when words were dropped),
    ''' the usage page follows a slash, and the usage is appended directly.
    ''' </summary>
    Private Shared Sub SetHIDItemFriendlyName(ByVal item As HIDItem)
        Dim FriendlyName As String = "" 'temporary string 
        Dim sSearched As String
        Dim index As Integer
        ' Composition runs under the item's SyncRoot. Example: Generic Desktop, Joystick, Button
        ' and Button 1 give "Generic Desktop, Joystick / Button 1".
        SyncLock (item.SyncRoot)
            Try
                'Get LinkCollection FriendlyName
                Dim WordLst As New Queue(Of String)
                With WordLst
                    .Enqueue(HIDUsage.GetUsagePageString(item.LinkUsagePage))
                    .Enqueue(HIDUsage.GetUsageIDString(item.LinkUsagePage, item.LinkUsage))
                    .Enqueue(HIDUsage.GetUsagePageString(item.UsagePage))
                    .Enqueue(HIDUsage.GetUsageIDString(item.UsagePage, item.Usage))
                End With
                sSearched = ""
                index = 0
                While WordLst.Count <> 0
                    sSearched = WordLst.Dequeue
                    sSearched = sSearched.Replace("/", "_").Trim
                    Dim SearchedLst As New List(Of String)
                    Dim FriendlyNameLst As New List(Of String)
                    SearchedLst.AddRange(sSearched.Split(" "c))
                    FriendlyNameLst.AddRange(FriendlyName.Replace(",", "").Replace("/", "").Trim.Split(CType(" ", Char)))
                    Dim firstWordFound As Integer = 0
                    ' The For leaves firstWordFound at the first mismatching position, or at the
                    ' shorter list's length when every compared word matches. Generic Desktop
                    ' checked against a name starting with Generic Desktop gives 2, and both words
                    ' are then dropped.
                    For firstWordFound = 0 To CInt(IIf(SearchedLst.Count < FriendlyNameLst.Count, SearchedLst.Count, FriendlyNameLst.Count)) - 1
                        If FriendlyNameLst(firstWordFound).ToLower <> SearchedLst(firstWordFound).ToLower Then
                            Exit For
                        End If
                    Next
                    For RemoveIndex As Integer = 0 To firstWordFound - 1
                        sSearched = sSearched.Remove(0, SearchedLst.Item(RemoveIndex).Length).Trim
                    Next
                    sSearched = sSearched.Trim
                    ' After a name that starts with physical input device, a part beginning with
                    ' pid loses that prefix.
                    If FriendlyName.ToLower.StartsWith("physical input device") AndAlso sSearched.ToLower.StartsWith("pid") Then
                        sSearched = sSearched.Remove(0, "pid".Length).Trim
                    End If
                    ' Drops a first word that repeats the name's last word, so with the name
                    ' ending in Button the part Button 1 becomes 1.
                    If FriendlyNameLst.Count > 0 AndAlso sSearched.Length <> 0 AndAlso FriendlyNameLst.Item(FriendlyNameLst.Count - 1).ToLower = sSearched.ToLower.Split(CType(" ", Char))(0) Then
                        sSearched = sSearched.Remove(0, sSearched.ToLower.Split(CType(" ", Char))(0).Length).Trim
                    End If

                    ' Index 2 is the usage-page part, which adds the slash separator even when its
                    ' text is empty.
                    If sSearched.Length = 0 Then
                        If index = 2 Then
                            FriendlyName &= " / "
                        End If

                    ElseIf FriendlyName.Length = 0 Then
                        FriendlyName &= sSearched
                    ElseIf index = 2 Then
                        FriendlyName &= " / " & sSearched & " "
                    ElseIf index = 3 Then
                        FriendlyName &= sSearched
                    Else
                        If firstWordFound = 0 Then
                            FriendlyName &= ", "
                        Else
                            FriendlyName &= " "
                        End If
                        FriendlyName &= sSearched
                    End If
                    index += 1
                End While
            Catch ex As Exception
                item.SetDefaultFriendlyName()
            End Try
            item.SetFriendlyName(FriendlyName.Trim)
        End SyncLock
    End Sub
#End Region

#Region "Public Methods"

#Region "Internal methods"
    ''' <summary>
    ''' Both return live fields of _HandleAndRWS, which stay owned there and are released by Close,
    ''' Dispose or the cleanup in InitHIDItems.
    ''' </summary>
    Friend Function DangerousGetPreparsedData() As IntPtr
        Return _HandleAndRWS.PreparsedData
    End Function
    Friend Function DangerousGetHIDHandle() As SafeFileHandle
        Return _HandleAndRWS.Handle
    End Function

#End Region

    ''' <summary>
    ''' Builds a multi-line report of the device state. The reader thread is read under
    ''' _LockReadThread. The link collections and item lists appear only after InitHIDItems, each
    ''' collection read under its SyncRoot.
    ''' </summary>
    Public Function GetInformations() As String
        Dim _str As String = ""
        'Write Product Name and Manufacturer Info
        _str &= "Product : " & ProductName & vbCrLf
        _str &= "Manufacturer :" & ManufacturerName & vbCrLf
        _str &= "Serial Number: " & SerialNumber & vbCrLf
        _str &= "Path: " & Path & vbCrLf
        _str &= "Description: " & Description & vbCrLf
        _str &= "StringCulture: " & Me.StringCulture.ToString & vbCrLf
        _str &= "Is Open: " & IIf(Me.IsOpen, "Yes", "No").ToString & vbCrLf
        _str &= "Is Init: " & IIf(Me.IsInit, "Yes", "No").ToString & vbCrLf
        _str &= "Current RWS: " & _HandleAndRWS.ToString & vbCrLf
        _str &= "Expected RWS: " & _ExpectedRWS.ToString & vbCrLf
        _str &= "Attributes: " & Me.Attributes.ToString & vbCrLf
        _str &= "Capabilities: " & Me.Capabilities.ToString & vbCrLf
        SyncLock (_LockReadThread)
            'Writethread
            If _ReadThread IsNot Nothing Then
                _str &= "Read Thread Started: " & IIf(_ReadThread.IsAlive, "Yes", "No").ToString & vbCrLf
            Else
                _str &= "Read Thread Started: No (thread=[Nothing])" & vbCrLf
            End If
        End SyncLock
        'then
        _str &= "Write Report Method: " & _WriteReportMethod.ToString("g") & vbCrLf
        _str &= "Culture: " & _Culture.ToString & vbCrLf
        If _IsInit Then
            _str &= vbCrLf & "Link Collection: (Items:" & LinkCollectionNode.Count.ToString & ")" & vbCrLf
            For Each LinkCollectionItem As HIDLinkCollectionNode In LinkCollectionNode
                _str &= LinkCollectionItem.ToString & vbCrLf
            Next
            _str &= "Input HID Items: (Items:" & InputItems.Count.ToString & ")" & vbCrLf
            SyncLock (_InputHIDItems.SyncRoot)
                For Each InputItem As HIDItem In _InputHIDItems
                    _str &= InputItem.ToString & vbCrLf
                Next
            End SyncLock
            _str &= "Output HID Items: (Items:" & OutputItems.Count.ToString & ")" & vbCrLf
            SyncLock (_OutputHIDItems.SyncRoot)
                For Each OutputItem As HIDItem In _OutputHIDItems
                    _str &= OutputItem.ToString & vbCrLf
                Next
            End SyncLock
            _str &= "Feature HID Items: (Items:" & FeatureItems.Count.ToString & ")" & vbCrLf
            SyncLock (_FeatureHIDItems.SyncRoot)
                For Each FeatureItem As HIDItem In _FeatureHIDItems
                    _str &= FeatureItem.ToString & vbCrLf
                Next
            End SyncLock
        End If
        Return _str
    End Function

#Region "Dispose pattern"

    ' IDisposable
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Stops and drops the reader, then disposes the item collections, timer, stream, preparsed
        ' data, handle and link collection nodes. Unlike Close it raises neither Closed nor
        ' Removed.
        If Not Me.disposedValue Then
            If disposing Then
                'Then dispose managed resources.
                SyncLock (_LockReadThread)
                    ' Same abort-and-poll loop as Close, under the same lock.
                    If _ReadThread IsNot Nothing Then
                        If _ReadThread.IsAlive Then
                            While True
                                _ReadThread.Abort()
                                If _ReadThread.IsAlive = False Then Exit While
                                Thread.Sleep(5)
                            End While
                        End If
                        _ReadThread = Nothing
                    End If
                    If _ReadDataThread IsNot Nothing Then
                        _ReadDataThread.Dispose()
                        _ReadDataThread = Nothing
                    End If
                End SyncLock
                If _InputHIDItems IsNot Nothing Then
                    _InputHIDItems.Clear()
                    _InputHIDItems.Dispose()
                    _InputHIDItems = Nothing
                End If
                If _OutputHIDItems IsNot Nothing Then
                    _OutputHIDItems.Clear()
                    _OutputHIDItems.Dispose()
                    _OutputHIDItems = Nothing
                End If
                If _FeatureHIDItems IsNot Nothing Then
                    _FeatureHIDItems.Clear()
                    _FeatureHIDItems.Dispose()
                    _FeatureHIDItems = Nothing
                End If
                If _WriteTimer IsNot Nothing Then
                    _WriteTimer.Change(Timeout.Infinite, Timeout.Infinite)
                    _WriteTimer.Dispose()
                End If
                If _Stream IsNot Nothing Then
                    _Stream.Close()
                    _Stream.Dispose()
                End If
                ' Same free-then-close order as Close; both helpers accept state that Close has
                ' already released.
                _HandleAndRWS = FreePreparsedData(_HandleAndRWS)
                _HandleAndRWS = CloseHIDHandle(_HandleAndRWS)
                _Attributes = Nothing
                _Capabilities = Nothing
                If _LinkCollectionNode IsNot Nothing Then
                    _LinkCollectionNode.Clear()
                    _LinkCollectionNode.Dispose()
                    _LinkCollectionNode = Nothing
                End If
                _WriteTimer = Nothing
                _HandleAndRWS.Handle = Nothing
                _Stream = Nothing
            End If
        End If
        ' Set outside the disposing check, so any later Dispose call does nothing.
        Me.disposedValue = True
    End Sub


    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#End Region

#Region "Read Data Thread Class"
    ''' <summary>
    ''' Delegate shapes through which ReadDataThread hands data and errors back; OnReadedData and
    ''' OnReadError match them.
    ''' </summary>
    Private Delegate Sub ReadCallback(ByVal ReportData As Byte())
    Private Delegate Sub ReadErrorCallback(ByVal ex As Exception, ByVal RemovedEvent As Boolean)
    ''' <summary>
    ''' Reading loop meant to run on its own thread. It uses the device only to create input buffers
    ''' and to reach its handle. Each full report goes out through the read callback and each
    ''' failure through the error callback, whose Boolean selects the removal path.
    ''' </summary>
    Private Class ReadDataThread
        Implements IDisposable
        Private _HIDDevice As HIDDevice
        Private _ReadInputMethod As ReadMethodType
        Private _Stream As FileStream
        Private _ReadCallback As ReadCallback
        Private _ReadErrorCallback As ReadErrorCallback
        ''' <summary>
        ''' _StopRead ends the loop; fatal errors and Dispose set it.
        ''' </summary>
        Private _StopRead As Boolean = False
        ''' <summary>
        ''' Wakes ThreadProc when an asynchronous read completes in OnAsyncRead.
        ''' </summary>
        Private _AutoResetEvent As New AutoResetEvent(False)
        ''' <summary>
        ''' Only ByStreamCall with a stream, or ByHIDPCall, is accepted. Auto and NoRead throw
        ''' NotImplementedException, so the method must be resolved before a reader is built.
        ''' </summary>
        Public Sub New(ByRef HIDDevice As HIDDevice, ByVal ReadInputMethod As ReadMethodType, ByVal Stream As FileStream, ByVal ReadCallback As ReadCallback, ByVal ReadErrorCallback As ReadErrorCallback)
            If HIDDevice Is Nothing Then
                Throw New NotSupportedException("HID Device is nothing.")
            End If
            Select Case ReadInputMethod
                Case ReadMethodType.ByStreamCall
                    If Stream Is Nothing Then
                        Throw New System.NotSupportedException(String.Format("Unable to create a ReadDataThread with ReadInputMethod={0:G} and Stream=Nothing", ReadInputMethod)) 'Unable to Open a Stream
                    End If
                Case ReadMethodType.ByHIDPCall
                Case Else
                    Throw New NotImplementedException(String.Format("Unable to create a ReadDataThread with ReadInputMethod={0:G}", ReadInputMethod))
            End Select
            _HIDDevice = HIDDevice
            _ReadInputMethod = ReadInputMethod
            _Stream = Stream
            _ReadCallback = ReadCallback
            _ReadErrorCallback = ReadErrorCallback
        End Sub
        ''' <summary>
        ''' Loops until _StopRead is set. In stream mode each pass blocks in one Read of one input
        ''' report. A short read is reported but the loop goes on; a disposed or cancelled stream
        ''' stops quietly with a Nothing error; IOException stops with the removal flag; anything
        ''' else stops with the error. In HIDP mode each pass polls HidD_GetInputReport.
        ''' </summary>
        Public Sub ThreadProc()
            ' UseBeginRead stays False, so the synchronous Read branch below is the one taken.
            Dim UseBeginRead As Boolean = False
            ' An Abort issued by Close or Dispose lands in the ThreadAbortException catch at the
            ' end of this procedure.
            Try
                While _StopRead = False
                    Select Case _ReadInputMethod
                        Case ReadMethodType.ByStreamCall
                            Try
                                If _Stream IsNot Nothing Then
                                    If _Stream.CanRead Then
                                        Dim buffer As Byte() = _HIDDevice.CreateInputBuffer()
                                        If _Stream.IsAsync And UseBeginRead Then
                                            _Stream.BeginRead(buffer, 0, buffer.Length, New AsyncCallback(AddressOf OnAsyncRead), buffer)
                                            _AutoResetEvent.WaitOne()
                                        Else
                                            Dim AmountRead As Integer = _Stream.Read(buffer, 0, buffer.Length)
                                            If AmountRead <> buffer.Length Then
                                                ' The error callback is invoked but _StopRead stays
                                                ' False, so reading continues after a short read.
                                                _ReadErrorCallback.Invoke(New HIDException("Data Readed length <> ReportData.length."), False)
                                            Else
                                                Try
                                                    _ReadCallback.Invoke(buffer)
                                                Catch ex As Exception
                                                    _ReadErrorCallback.Invoke(New HIDException("Unable to parse Readed Data.", ex), False)
                                                End Try
                                            End If
                                        End If
                                    Else
                                        _StopRead = True
                                        _ReadErrorCallback.Invoke(New HIDException("Unable to read (Stream can't read)."), False)
                                    End If
                                Else
                                    _StopRead = True
                                    ' A Nothing error makes Close raise Closed without an
                                    ' exception.
                                    _ReadErrorCallback.Invoke(Nothing, False)
                                End If
                            Catch ex As System.ObjectDisposedException
                                _StopRead = True
                                _ReadErrorCallback.Invoke(Nothing, False)
                            Catch ex As OperationCanceledException
                                _StopRead = True
                                _ReadErrorCallback.Invoke(Nothing, False)
                            Catch ex As System.IO.IOException
                                _StopRead = True
                                ' IOException is reported with RemovedEvent True, which Close
                                ' turns into the Removed event.
                                _ReadErrorCallback.Invoke(New HIDException("Unable to read.", ex), True)
                            Catch ex As Exception
                                _StopRead = True
                                _ReadErrorCallback.Invoke(New HIDException("Unable to read.", ex), False)
                            Finally
                            End Try
                            Exit Select

                        Case ReadMethodType.ByHIDPCall
                            ' A zeroed buffer of the input length is copied to unmanaged memory,
                            ' filled by HidD_GetInputReport, and copied back before the callback.
                            ' A False return only waits 5 ms and polls again, so this mode keeps
                            ' polling without a fatal error.
                            Dim buffer As Byte() = _HIDDevice.CreateInputBuffer()
                            Dim bufferPtr As IntPtr = Marshal.AllocHGlobal(buffer.Length)
                            Try
                                For counter = 0 To buffer.Length - 1
                                    Marshal.WriteByte(bufferPtr, counter, buffer(counter))
                                Next
                                If NativeMethods.HidD_GetInputReport(_HIDDevice.DangerousGetHIDHandle(), bufferPtr, buffer.Length) Then
                                    For counter = 0 To buffer.Length - 1
                                        buffer(counter) = Marshal.ReadByte(bufferPtr, counter)
                                    Next
                                    Try
                                        _ReadCallback.Invoke(buffer)
                                    Catch ex As Exception
                                        _ReadErrorCallback.Invoke(New HIDException("Unable to parse Readed Data.", ex), False)
                                    End Try
                                Else
                                    'Occur when the device is in a inappropriate state ?
                                    Thread.Sleep(5)
                                End If
                            Catch ex As Exception
                                _StopRead = True
                                _ReadErrorCallback.Invoke(New HIDException("Unable to read.", ex), False)
                            Finally
                                Marshal.FreeHGlobal(bufferPtr)
                            End Try
                    End Select
                End While
            Catch ex As ThreadAbortException
            End Try
        End Sub

        ''' <summary>
        ''' Completion of BeginRead: the buffer travels as AsyncState, EndRead gives the byte count,
        ''' and only a full-length read is handed to the read callback.
        ''' </summary>
        Protected Sub OnAsyncRead(ByVal ar As IAsyncResult)
            Dim buffer As Byte() = CType(ar.AsyncState, Byte())
            Dim AmountRead As Integer
            Try
                If _Stream Is Nothing Then
                    _StopRead = True
                    _ReadErrorCallback.Invoke(New HIDException("Stream is Nothing"), False)
                Else
                    Try
                        AmountRead = _Stream.EndRead(ar)
                    Catch ex As OperationCanceledException
                        _StopRead = True
                        _ReadErrorCallback.Invoke(ex, False)
                        Exit Sub
                    Catch ex As System.IO.IOException
                        _StopRead = True
                        _ReadErrorCallback.Invoke(New HIDException("Unable to End Read.", ex), True)
                    End Try
                    If AmountRead <> buffer.Length Then
                        _ReadErrorCallback.Invoke(New HIDException("Data Readed length <> ReportData.length."), False)
                        Exit Sub
                    Else
                        Try
                            _ReadCallback.Invoke(buffer)
                        Catch ex As Exception
                            _ReadErrorCallback.Invoke(New HIDException("Unable to parse Readed Data.", ex), False)
                        End Try
                    End If
                End If
            Catch ex As System.ObjectDisposedException
            Catch ex As Exception
                _StopRead = True
                _ReadErrorCallback.Invoke(New HIDException("Unable to End Read.", ex), False)
            Finally
                ' Signalled in Finally on every path so that ThreadProc's WaitOne returns for the
                ' next pass.
                _AutoResetEvent.Set()
            End Try
        End Sub

#Region "IDisposable Support"
        Private disposedValue As Boolean ' To détecter les appels redondants

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            ' Stops the loop and closes the wait handle; ThreadProc checks _StopRead at the start
            ' of its next pass.
            If Not Me.disposedValue Then
                If disposing Then
                    _StopRead = True
                    _AutoResetEvent.Close()
                    _AutoResetEvent = Nothing
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' Ce code a été ajouté par Visual Basic pour correctement implémenter le modèle Disposable.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Ne modifiez pas ce code. Mettez le code de nettoyage dans Dispose(ByVal disposing As Boolean).
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class

#End Region

#Region "Events Methods "

    ''' <summary>
    ''' Forwarding handlers: each collection event is re-raised with the report type of the
    ''' collection it came from.
    ''' </summary>
    Private Sub On_InputHIDItems_HIDItemAdded(ByVal sender As Object, ByVal e As HIDItemCollectionAddedEventArgs) Handles _InputHIDItems.HIDItemAdded
        RaiseEvent HIDDeviceItemAdded(Me, New HIDDeviceItemAddedEventArgs(HIDReport.ReportType.Input, e.NewItem))
    End Sub
    Private Sub On_InputHIDItems_HIDItemRemoved(ByVal sender As Object, ByVal e As HIDItemCollectionRemovedEventArgs) Handles _InputHIDItems.HIDItemRemoved
        RaiseEvent HIDDeviceItemRemoved(Me, New HIDDeviceItemRemovedEventArgs(HIDReport.ReportType.Input, e.RemovedItem))
    End Sub
    Private Sub On_InputHIDItems_HIDItemChanged(ByVal sender As Object, ByVal e As HIDItemCollectionChangedEventArgs) Handles _InputHIDItems.HIDItemChanged
        RaiseEvent HIDDeviceItemChanged(Me, New HIDDeviceItemChangedEventArgs(HIDReport.ReportType.Input, e.ItemChanged))
    End Sub

    Private Sub On_OutputHIDItems_HIDItemAdded(ByVal sender As Object, ByVal e As HIDItemCollectionAddedEventArgs) Handles _OutputHIDItems.HIDItemAdded
        RaiseEvent HIDDeviceItemAdded(Me, New HIDDeviceItemAddedEventArgs(HIDReport.ReportType.Output, e.NewItem))
    End Sub
    Private Sub On_OutputHIDItems_HIDItemRemoved(ByVal sender As Object, ByVal e As HIDItemCollectionRemovedEventArgs) Handles _OutputHIDItems.HIDItemRemoved
        RaiseEvent HIDDeviceItemRemoved(Me, New HIDDeviceItemRemovedEventArgs(HIDReport.ReportType.Output, e.RemovedItem))
    End Sub
    ''' <summary>
    ''' In Auto write mode, output and feature items are marked unchanged right after
    ''' HIDDeviceItemChanged, so WriteReports finds nothing pending for them.
    ''' </summary>
    Private Sub On_OutputHIDItems_HIDItemChanged(ByVal sender As Object, ByVal e As HIDItemCollectionChangedEventArgs) Handles _OutputHIDItems.HIDItemChanged
        RaiseEvent HIDDeviceItemChanged(Me, New HIDDeviceItemChangedEventArgs(HIDReport.ReportType.Output, e.ItemChanged))
        If _WriteReportMethod = WriteReportMethodType.Auto Then
            e.ItemChanged.HasChanged = False
        End If
    End Sub

    Private Sub On_FeatureHIDItems_HIDItemAdded(ByVal sender As Object, ByVal e As HIDItemCollectionAddedEventArgs) Handles _FeatureHIDItems.HIDItemAdded
        RaiseEvent HIDDeviceItemAdded(Me, New HIDDeviceItemAddedEventArgs(HIDReport.ReportType.Feature, e.NewItem))
    End Sub
    Private Sub On_FeatureHIDItems_HIDItemRemoved(ByVal sender As Object, ByVal e As HIDItemCollectionRemovedEventArgs) Handles _FeatureHIDItems.HIDItemRemoved
        RaiseEvent HIDDeviceItemRemoved(Me, New HIDDeviceItemRemovedEventArgs(HIDReport.ReportType.Feature, e.RemovedItem))
    End Sub
    Private Sub On_FeatureHIDItems_HIDItemChanged(ByVal sender As Object, ByVal e As HIDItemCollectionChangedEventArgs) Handles _FeatureHIDItems.HIDItemChanged
        RaiseEvent HIDDeviceItemChanged(Me, New HIDDeviceItemChangedEventArgs(HIDReport.ReportType.Feature, e.ItemChanged))
        If _WriteReportMethod = WriteReportMethodType.Auto Then
            e.ItemChanged.HasChanged = False
        End If
    End Sub

#End Region

End Class
