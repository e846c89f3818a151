' Declares the Win32 functions, flag enumerations and interop structures used to find HID devices
' and exchange reports with them, grouped by kernel32, setupapi and hid. The usual path starts
' with HidD_GetHidGuid and passes that GUID to SetupDiGetClassDevs. SetupDiEnumDeviceInterfaces
' and SetupDiGetDeviceInterfaceDetail then yield a device path, CreateFile opens it, and
' HidD_GetPreparsedData returns the pointer every HidP_ function takes. The device information set
' must stay open until SetupDiDestroyDeviceInfoList, and the preparsed data valid until
' HidD_FreePreparsedData. Boolean-returning SetupDi and HidD_ functions put the cause of a failure
' in Marshal.GetLastWin32Error, while HidP_ functions return a HIDClass.HID_ERROR_CODE status
' instead.
#Region "Option Statements"

Option Strict On
Option Explicit On

#End Region

Imports System.Runtime.InteropServices

''' <summary>
''' CLSCompliant(False) is required because several signatures use UShort, UInteger and ULong, which
''' are not CLS-compliant. Every function here is Shared, so the class is never instantiated.
''' </summary>
<CLSCompliant(False)>
Friend NotInheritable Class NativeMethods

#Region "Enums"

    ''' <summary>
    ''' Specifies aspects of the disk access.
    ''' </summary>
    ''' <remarks>
    ''' http://msdn.microsoft.com/en-us/library/aa363858(VS.85).aspx
    ''' </remarks>
    <Flags()> _
    Public Enum FLAGS_AND_ATTRIBUTES As Integer
        ''' <summary>
        ''' These bits combine with Or into one CreateFile argument. For example,
        ''' FILE_FLAG_OVERLAPPED Or FILE_ATTRIBUTE_NORMAL gives &amp;H40000080 for a handle used
        ''' with OVERLAPPED reads.
        ''' </summary>
        FILE_ATTRIBUTE_ARCHIVE = &H20
        FILE_ATTRIBUTE_ENCRYPTED = &H4000
        FILE_ATTRIBUTE_HIDDEN = &H2
        FILE_ATTRIBUTE_NORMAL = &H80
        FILE_ATTRIBUTE_OFFLINE = &H1000
        FILE_ATTRIBUTE_READONLY = &H1
        FILE_ATTRIBUTE_SYSTEM = &H4
        FILE_ATTRIBUTE_TEMPORARY = &H100
        FILE_FLAG_BACKUP_SEMANTICS = &H2000000
        FILE_FLAG_DELETE_ON_CLOSE = &H4000000
        FILE_FLAG_NO_BUFFERING = &H20000000
        FILE_FLAG_OPEN_NO_RECALL = &H100000
        FILE_FLAG_OPEN_REPARSE_POINT = &H200000
        FILE_FLAG_OVERLAPPED = &H40000000
        FILE_FLAG_POSIX_SEMANTICS = &H1000000
        FILE_FLAG_RANDOM_ACCESS = &H10000000
        FILE_FLAG_SEQUENTIAL_SCAN = &H8000000
        ''' <summary>
        ''' In an Integer enum this literal sets only the sign bit, so its value is -2147483648, yet
        ''' it still combines bitwise with the others.
        ''' </summary>
        FILE_FLAG_WRITE_THROUGH = &H80000000
    End Enum

    <Flags()> _
    Public Enum FILE_SHARE_MODE As Short
        ''' <summary>
        ''' Zero shares nothing with other opens. FILE_SHARE_READ Or FILE_SHARE_WRITE is 3, which
        ''' lets other handles to the same device read and write alongside this one.
        ''' </summary>
        None = 0
        FILE_SHARE_DELETE = &H4
        FILE_SHARE_READ = &H1
        FILE_SHARE_WRITE = &H2
    End Enum

    <Flags()> _
    Public Enum DEVICE_ACCESS As Integer
        ACCESS_NONE = 0
        ''' <summary>
        ''' GENERIC_READ Or GENERIC_WRITE is &amp;HC0000000, for a handle that both reads and
        ''' writes. ACCESS_NONE requests neither.
        ''' </summary>
        GENERIC_READ = &H80000000
        GENERIC_WRITE = &H40000000
    End Enum

    ''' <summary>
    ''' Not a Flags enum: CreateFile takes exactly one of these, and an existing device path is
    ''' opened with OPEN_EXISTING (3).
    ''' </summary>
    Public Enum CREATION_DISPOSITION As Integer
        CREATE_ALWAYS = 2
        CREATE_NEW = 1
        OPEN_ALWAYS = 4
        OPEN_EXISTING = 3
        TRUNCATE_EXISTING = 5
    End Enum

    <Flags()> _
    Public Enum FLAGS_DIGCF As Integer
        ''' <summary>
        ''' DIGCF_PRESENT Or DIGCF_DEVICEINTERFACE is 2 Or 16 = 18. It limits SetupDiGetClassDevs to
        ''' attached devices exposing the interface class of the given GUID.
        ''' </summary>
        DIGCF_DEFAULT = 1
        DIGCF_PRESENT = 2
        DIGCF_ALLCLASSES = 4
        DIGCF_PROFILE = 8
        DIGCF_DEVICEINTERFACE = 16
    End Enum

    ''' <summary>
    ''' Each code selects a single property for one SetupDiGetDeviceRegistryProperty call; these are
    ''' codes, not bits, and are never combined.
    ''' </summary>
    Public Enum FLAGS_SPDRP As Integer
        SPDRP_ADDRESS = 28
        SPDRP_BUSNUMBER = 21
        SPDRP_BUSTYPEGUID = 19
        SPDRP_CAPABILITIES = 15
        SPDRP_CHARACTERISTICS = 27
        SPDRP_CLASS = 7
        SPDRP_CLASSGUID = 8
        SPDRP_COMPATIBLEIDS = 2
        SPDRP_CONFIGFLAGS = 10
        SPDRP_DEVICE_POWER_DATA = 30
        SPDRP_DEVICEDESC = 0
        SPDRP_DEVTYPE = 25
        SPDRP_DRIVER = 9
        SPDRP_ENUMERATOR_NAME = 22
        SPDRP_EXCLUSIVE = 26
        SPDRP_FRIENDLYNAME = 12
        SPDRP_HARDWAREID = 1
        SPDRP_LEGACYBUSTYPE = 20
        SPDRP_LOCATION_INFORMATION = 13
        SPDRP_LOWERFILTERS = 18
        SPDRP_MFG = 11
        SPDRP_PHYSICAL_DEVICE_OBJECT_NAME = 14
        SPDRP_REMOVAL_POLICY = 31
        SPDRP_REMOVAL_POLICY_HW_DEFAULT = 32
        SPDRP_REMOVAL_POLICY_OVERRIDE = 33
        SPDRP_SECURITY = 23
        SPDRP_SECURITY_SDS = 24
        SPDRP_SERVICE = 4
        SPDRP_UI_NUMBER = 16
        SPDRP_UI_NUMBER_DESC_FORMAT = 29
        SPDRP_UPPERFILTERS = 17
    End Enum

#End Region

#Region "Structures"

    ''' <summary>
    ''' nLength must hold the structure's own size from Marshal.SizeOf. bInheritHandle is a 32-bit
    ''' BOOL, and a nonzero value makes the handle inheritable.
    ''' </summary>
    Public Structure SECURITY_ATTRIBUTES
        Public nLength As Integer
        Public lpSecurityDescriptor As IntPtr
        Public bInheritHandle As Integer
    End Structure

    ''' <summary>
    ''' cbSize must be set to Marshal.SizeOf before any enumeration call. That is 28 bytes in a
    ''' 32-bit process (4 + 16 + 4 + 4) and 32 in a 64-bit process, where Reserved takes 8.
    ''' </summary>
    Structure SP_DEVICE_INTERFACE_DATA
        Public cbSize As Integer
        Public InterfaceClassGuid As Guid
        Public Flags As Integer
        Public Reserved As IntPtr
    End Structure

    ''' <summary>
    ''' Follows the same cbSize rule and has the same 28- or 32-byte size by process bitness.
    ''' </summary>
    Structure SP_DEVINFO_DATA
        Public cbSize As Integer
        Public ClassGuid As Guid
        Public DevInst As Integer
        Public Reserved As IntPtr
    End Structure

    ''' <summary>
    ''' The system writes Internal and InternalHigh until an overlapped operation completes, so the
    ''' structure must stay in place until then. Offset and OffsetHigh are the low and high halves
    ''' of a 64-bit position.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Friend Structure OVERLAPPED
        Dim Internal As IntPtr
        Dim InternalHigh As IntPtr
        Dim Offset As Integer
        Dim OffsetHigh As Integer
        Dim hEvent As IntPtr
    End Structure

#End Region

#Region "Kernel32"

    ''' <summary>
    ''' Creates or opens a file or I/O device.
    ''' </summary>
    ''' <remarks>
    ''' http://msdn.microsoft.com/en-us/library/aa363858(VS.85).aspx
    ''' </remarks>
    <System.Runtime.InteropServices.DllImport("kernel32.dll", CharSet:=Runtime.InteropServices.CharSet.Auto, SetLastError:=True)> _
    Public Shared Function CreateFile( _
        ByVal lpFileName As String, _
        ByVal dwDesiredAccess As DEVICE_ACCESS, _
        ByVal dwShareMode As FILE_SHARE_MODE, _
        ByRef lpSecurityAttributes As SECURITY_ATTRIBUTES, _
        ByVal dwCreationDisposition As CREATION_DISPOSITION, _
        ByVal dwFlagsAndAttributes As FLAGS_AND_ATTRIBUTES, _
        ByVal hTemplateFile As Integer) As Microsoft.Win32.SafeHandles.SafeFileHandle
    End Function

    ''' <summary>
    ''' With SetLastError set, the cause of a False result is read through Marshal.GetLastWin32Error
    ''' right after the call, before another interop call replaces it.
    ''' </summary>
    <Runtime.InteropServices.DllImport("kernel32.dll", SetLastError:=True)> _
    Public Shared Function CloseHandle(ByVal hObject As Microsoft.Win32.SafeHandles.SafeFileHandle) As Boolean
    End Function

#End Region

#Region "SetupDi"

    ''' <summary>
    ''' ClassGuid is passed ByRef so the native side receives a pointer, such as to the GUID from
    ''' HidD_GetHidGuid. An Enumerator of Nothing is marshaled as a null pointer.
    ''' </summary>
    <Runtime.InteropServices.DllImport("setupapi.dll", CharSet:=Runtime.InteropServices.CharSet.Unicode, SetLastError:=True)> _
    Public Shared Function SetupDiGetClassDevs( _
        ByRef ClassGuid As Guid, _
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPTStr)> _
        ByVal Enumerator As String, _
        ByVal hwndParent As Microsoft.Win32.SafeHandles.SafeFileHandle, _
        ByVal Flags As FLAGS_DIGCF _
    ) As Microsoft.Win32.SafeHandles.SafeFileHandle
    End Function

    ''' <summary>
    ''' Called with MemberIndex 0, 1, 2 and so on until it returns False. DeviceInfoData.cbSize must
    ''' be set before the first call.
    ''' </summary>
    <Runtime.InteropServices.DllImport("setupapi.dll", SetLastError:=True)> _
    Public Shared Function SetupDiEnumDeviceInfo( _
        ByVal DeviceInfoSet As Microsoft.Win32.SafeHandles.SafeFileHandle, _
        ByVal MemberIndex As Integer, _
        ByRef DeviceInfoData As SP_DEVINFO_DATA _
    ) As Boolean
    End Function

    ''' <summary>
    ''' Releases a set from SetupDiGetClassDevs. Success comes back as the native BOOL, a nonzero
    ''' Integer, not a Boolean.
    ''' </summary>
    <Runtime.InteropServices.DllImport("setupapi.dll", SetLastError:=True)> _
    Public Shared Function SetupDiDestroyDeviceInfoList( _
                    ByVal DeviceInfoSet As Microsoft.Win32.SafeHandles.SafeFileHandle) As Integer
    End Function


    ''' <summary>
    ''' Uses the same rising-index loop; each index yields the next interface of InterfaceClassGuid,
    ''' with cbSize set beforehand.
    ''' </summary>
    <Runtime.InteropServices.DllImport("setupapi.dll", SetLastError:=True)> _
    Public Shared Function SetupDiEnumDeviceInterfaces( _
        ByVal DeviceInfoSet As Microsoft.Win32.SafeHandles.SafeFileHandle, _
        ByRef DeviceInfoData As SP_DEVINFO_DATA, _
        ByRef InterfaceClassGuid As Guid, _
        ByVal MemberIndex As Integer, _
        ByRef DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA _
    ) As Boolean
    End Function

    ''' <summary>
    ''' Called twice: first with no buffer and size 0, which fails but fills RequiredSize in bytes.
    ''' The second call, with a buffer of that size, receives the device path that CreateFile opens.
    ''' </summary>
    <Runtime.InteropServices.DllImport("setupapi.dll", CharSet:=Runtime.InteropServices.CharSet.Auto, SetLastError:=True)> _
    Public Shared Function SetupDiGetDeviceInterfaceDetail( _
        ByVal DeviceInfoSet As Microsoft.Win32.SafeHandles.SafeFileHandle, _
        ByRef DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA, _
        ByVal DeviceInterfaceDetailData As Microsoft.Win32.SafeHandles.SafeFileHandle, _
        ByVal DeviceInterfaceDetailDataSize As Integer, _
        ByRef RequiredSize As Integer, _
        ByVal DeviceInfoData As Microsoft.Win32.SafeHandles.SafeFileHandle _
    ) As Boolean
    End Function

    ''' <summary>
    ''' Sizes are in bytes, and PropertyRegDataType tells how to read the buffer. Strings are
    ''' UTF-16, so three characters plus a terminator need 8 bytes.
    ''' </summary>
    <Runtime.InteropServices.DllImport("setupapi.dll", CharSet:=Runtime.InteropServices.CharSet.Unicode, SetLastError:=True)> _
    Public Shared Function SetupDiGetDeviceRegistryProperty( _
        ByVal DeviceInfoSet As Microsoft.Win32.SafeHandles.SafeFileHandle, _
        ByRef DeviceInfoData As SP_DEVINFO_DATA, _
        ByVal [Property] As FLAGS_SPDRP, _
        ByRef PropertyRegDataType As Integer, _
        ByVal PropertyBuffer() As Byte, _
        ByVal PropertyBufferSize As Integer, _
        ByRef RequiredSize As Integer _
        ) As Boolean
    End Function

    ''' <summary>
    ''' An IntPtr.Zero buffer with size 0 makes this overload the sizing call, which only reports
    ''' RequiredSize.
    ''' </summary>
    <Runtime.InteropServices.DllImport("setupapi.dll", CharSet:=Runtime.InteropServices.CharSet.Unicode, SetLastError:=True)> _
    Public Shared Function SetupDiGetDeviceRegistryProperty( _
        ByVal DeviceInfoSet As Microsoft.Win32.SafeHandles.SafeFileHandle, _
        ByRef DeviceInfoData As SP_DEVINFO_DATA, _
        ByVal [Property] As FLAGS_SPDRP, _
        ByRef PropertyRegDataType As Integer, _
        ByVal PropertyBuffer As IntPtr, _
        ByVal PropertyBufferSize As Integer, _
        ByRef RequiredSize As Integer _
        ) As Boolean
    End Function

#End Region

#Region "Hid.dll"

    ''' <summary>
    ''' Fills HidGuid with the HID interface class GUID; it returns nothing and declares no
    ''' SetLastError, so there is no error to check.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("hid.dll")> _
    Public Shared Sub HidD_GetHidGuid(ByRef HidGuid As Guid)
    End Sub

    ''' <summary>
    ''' On success, PreparsedData points to memory that every HidP_ call needs. It must be freed
    ''' with HidD_FreePreparsedData and not used afterwards.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("hid.dll", SetLastError:=True)> _
    Public Shared Function HidD_GetPreparsedData( _
        ByVal HidDeviceObject As Microsoft.Win32.SafeHandles.SafeFileHandle, _
        ByRef PreparsedData As IntPtr _
    ) As Boolean
    End Function

    ''' <summary>
    ''' Called once for each successful HidD_GetPreparsedData.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("hid.dll", SetLastError:=True)> _
    Public Shared Function HidD_FreePreparsedData( _
        ByVal PreparsedData As IntPtr _
    ) As Boolean
    End Function

    <System.Runtime.InteropServices.DllImport("hid.dll", SetLastError:=True)> _
    Public Shared Function HidD_GetAttributes( _
        ByVal HidDeviceObject As Microsoft.Win32.SafeHandles.SafeFileHandle, _
        ByRef Attributes As HIDClass.HIDD_ATTRIBUTES _
    ) As Boolean
    End Function

    ''' <summary>
    ''' Buffer is caller-allocated unmanaged memory, and BufferLength is its size in bytes. The text
    ''' is UTF-16, so 127 characters plus a terminator need 256 bytes.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("hid.dll", SetLastError:=True)> _
    Public Shared Function HidD_GetProductString( _
        ByVal HidDeviceObject As Microsoft.Win32.SafeHandles.SafeFileHandle, _
        ByVal Buffer As IntPtr, _
        ByVal BufferLength As UInteger _
    ) As Boolean
    End Function

    ''' <summary>
    ''' Uses the same byte-length buffer rules as HidD_GetProductString.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("hid.dll", SetLastError:=True)> _
    Public Shared Function HidD_GetManufacturerString( _
        ByVal HidDeviceObject As Microsoft.Win32.SafeHandles.SafeFileHandle, _
        ByVal Buffer As IntPtr, _
        ByVal BufferLength As UInteger _
    ) As Boolean
    End Function

    ''' <summary>
    ''' Uses the same buffer rules, for the serial number string.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("hid.dll", SetLastError:=True)> _
    Public Shared Function HidD_GetSerialNumberString( _
        ByVal HidDeviceObject As Microsoft.Win32.SafeHandles.SafeFileHandle, _
        ByVal Buffer As IntPtr, _
        ByVal BufferLength As UInteger _
    ) As Boolean
    End Function

    ''' <summary>
    ''' StringIndex picks a device string descriptor by its index; the buffer rules are the same as
    ''' above.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("hid.dll", SetLastError:=True)> _
    Public Shared Function HidD_GetIndexedString( _
        ByVal HidDeviceObject As Microsoft.Win32.SafeHandles.SafeFileHandle, _
        ByVal StringIndex As UInteger, _
        ByVal Buffer As IntPtr, _
        ByVal BufferLength As UInteger _
    ) As Boolean
    End Function

    ''' <summary>
    ''' Byte 0 of ReportBuffer holds the report ID, or 0 when the device uses none. The length is
    ''' the input report length from HidP_GetCaps, which counts that byte.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("hid.dll", SetLastError:=True)> _
    Public Shared Function HidD_GetInputReport( _
        ByVal HidDeviceObject As Microsoft.Win32.SafeHandles.SafeFileHandle, _
        ByVal ReportBuffer As IntPtr, _
        ByVal ReportBufferLength As UInteger _
    ) As Boolean
    End Function

    ''' <summary>
    ''' Byte 0 holds the report ID, followed by the output data, sized to the device's output report
    ''' length.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("hid.dll", SetLastError:=True)> _
    Public Shared Function HidD_SetOutputReport( _
        ByVal HidDeviceObject As Microsoft.Win32.SafeHandles.SafeFileHandle, _
        ByVal ReportBuffer As IntPtr, _
        ByVal ReportBufferLength As UInteger _
    ) As Boolean
    End Function

    ''' <summary>
    ''' Feature reports follow the same rule: report ID first, and a buffer as long as the feature
    ''' report length.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("hid.dll", SetLastError:=True)> _
    Public Shared Function HidD_SetFeature( _
        ByVal HidDeviceObject As Microsoft.Win32.SafeHandles.SafeFileHandle, _
        ByVal ReportBuffer As IntPtr, _
        ByVal ReportBufferLength As UInteger _
    ) As Boolean
    End Function

    ''' <summary>
    ''' Returns a status, not a Boolean. Its counts and report lengths size the buffers for the
    ''' other HidP_ calls and the report functions.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("hid.dll")> _
    Public Shared Function HidP_GetCaps( _
    ByVal PreparsedData As IntPtr, _
    ByRef Capabilities As HIDClass.HIDP_CAPS _
    ) As HIDClass.HID_ERROR_CODE
    End Function

    ''' <summary>
    ''' The length goes in as the number of node structures the buffer holds and comes back as the
    ''' number written. The starting capacity comes from the node count in the capabilities.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("hid.dll")> _
    Public Shared Function HidP_GetLinkCollectionNodes( _
        ByVal lpLinkCollectionNodes As IntPtr, _
        ByRef LinkCollectionNodesLength As ULong, _
        ByVal PreparsedData As IntPtr _
    ) As HIDClass.HID_ERROR_CODE
    End Function

    ''' <summary>
    ''' ButtonCapsLength goes in as the array's capacity in structures and comes back as how many
    ''' were written for this report type.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("hid.dll")> _
    Public Shared Function HidP_GetButtonCaps( _
        ByVal ReportType As HIDClass.HIDP_REPORT_TYPE, _
        ByVal ButtonCaps As IntPtr, _
        ByRef ButtonCapsLength As UShort, _
        ByVal PreparsedData As IntPtr _
    ) As HIDClass.HID_ERROR_CODE
    End Function

    ''' <summary>
    ''' Uses the same in-and-out count as HidP_GetButtonCaps, for value capabilities.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("hid.dll")> _
    Public Shared Function HidP_GetValueCaps( _
        ByVal ReportType As HIDClass.HIDP_REPORT_TYPE, _
        ByVal ValueCaps As IntPtr, _
        ByRef ValueCapsLength As UShort, _
        ByVal PreparsedData As IntPtr _
    ) As HIDClass.HID_ERROR_CODE
    End Function
    ''' <summary>
    ''' Gives the most data items one report of this type can yield, which sets the DataList
    ''' capacity for HidP_GetData and HidP_SetData.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("hid.dll")> _
    Public Shared Function HidP_MaxDataListLength( _
    ByVal ReportType As HIDClass.HIDP_REPORT_TYPE, _
    ByVal PreparsedData As IntPtr _
) As UInteger
    End Function

    ''' <summary>
    ''' DataLength enters as the DataList capacity in items and leaves as the count taken from a
    ''' Report of ReportLength bytes.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("hid.dll")> _
    Public Shared Function HidP_GetData( _
        ByVal ReportType As HIDClass.HIDP_REPORT_TYPE, _
        ByVal DataList As IntPtr, _
        ByRef DataLength As UInteger, _
        ByVal PreparsedData As IntPtr, _
        ByVal Report As IntPtr, _
        ByVal ReportLength As UInteger _
    ) As HIDClass.HID_ERROR_CODE
    End Function

    ''' <summary>
    ''' Writes the DataList items into Report; Datalength works in and out as in HidP_GetData.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("hid.dll")> _
    Public Shared Function HidP_SetData( _
        ByVal ReportType As HIDClass.HIDP_REPORT_TYPE, _
        ByVal DataList As IntPtr, _
        ByRef Datalength As UInteger, _
        ByVal PreparsedData As IntPtr, _
        ByVal Report As IntPtr, _
        ByVal ReportLength As UInteger _
    ) As HIDClass.HID_ERROR_CODE
    End Function

    ''' <summary>
    ''' LengthAttributes gives the byte size of Attributes on the way in and is updated by the call.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("hid.dll")> _
    Public Shared Function HidP_GetExtendedAttributes( _
        ByVal ReportType As HIDClass.HIDP_REPORT_TYPE, _
        ByVal DataIndex As UShort, _
        ByVal PreparsedData As IntPtr, _
        ByVal Attributes As IntPtr, _
        ByRef LengthAttributes As UInteger _
    ) As HIDClass.HID_ERROR_CODE
    End Function

    ''' <summary>
    ''' The result is scaled into the usage's physical range and can be negative, hence the Integer.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("hid.dll")> _
    Public Shared Function HidP_GetScaledUsageValue( _
        ByVal ReportType As HIDClass.HIDP_REPORT_TYPE, _
        ByVal UsagePage As UShort, _
        ByVal LinkCollection As UShort, _
        ByVal Usage As UShort, _
        ByRef UsageValue As Integer, _
        ByVal PreparsedData As IntPtr, _
        ByVal Report As IntPtr, _
        ByVal ReportLength As UInteger _
    ) As HIDClass.HID_ERROR_CODE
    End Function

    ''' <summary>
    ''' Writes UsageValueByteLength bytes taken from where UsageValue lies, for a usage made of
    ''' several fields.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("hid.dll")> _
    Public Shared Function HidP_SetUsageValueArray( _
        ByVal ReportType As HIDClass.HIDP_REPORT_TYPE, _
        ByVal UsagePage As UShort, _
        ByVal LinkCollection As UShort, _
        ByVal Usage As UShort, _
        ByRef UsageValue As Integer, _
        ByVal UsageValueByteLength As UShort, _
        ByVal PreparsedData As IntPtr, _
        ByVal Report As IntPtr, _
        ByVal ReportLength As UInteger _
    ) As HIDClass.HID_ERROR_CODE
    End Function

    ''' <summary>
    ''' Writes a raw, unscaled value for one usage into the report buffer.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("hid.dll")> _
    Public Shared Function HidP_SetUsageValue( _
        ByVal ReportType As HIDClass.HIDP_REPORT_TYPE, _
        ByVal UsagePage As UShort, _
        ByVal LinkCollection As UShort, _
        ByVal Usage As UShort, _
        ByVal UsageValue As UInteger, _
        ByVal PreparsedData As IntPtr, _
        ByVal Report As IntPtr, _
        ByVal ReportLength As UInteger _
    ) As HIDClass.HID_ERROR_CODE
    End Function

    ''' <summary>
    ''' Usages points to an array of UShort usage codes, and UsageLength holds its count on input.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("hid.dll")> _
    Public Shared Function HidP_SetUsages( _
        ByVal ReportType As HIDClass.HIDP_REPORT_TYPE, _
        ByVal UsagePage As UShort, _
        ByVal LinkCollection As UShort, _
        ByVal Usages As IntPtr, _
        ByRef UsageLength As UInteger, _
        ByVal PreparsedData As IntPtr, _
        ByVal Report As IntPtr, _
        ByVal ReportLength As UInteger _
    ) As HIDClass.HID_ERROR_CODE
    End Function

    ''' <summary>
    ''' Clears the listed usages in the report, mirroring HidP_SetUsages.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("hid.dll")> _
    Public Shared Function HidP_UnsetUsages( _
        ByVal ReportType As HIDClass.HIDP_REPORT_TYPE, _
        ByVal UsagePage As UShort, _
        ByVal LinkCollection As UShort, _
        ByVal Usages As IntPtr, _
        ByRef UsageLength As UInteger, _
        ByVal PreparsedData As IntPtr, _
        ByVal Report As IntPtr, _
        ByVal ReportLength As UInteger _
    ) As HIDClass.HID_ERROR_CODE
    End Function

    ''' <summary>
    ''' Puts ReportID in the first byte and resets the rest of the report. It must run before the
    ''' HidP_Set calls that fill the same buffer.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("hid.dll")> _
    Public Shared Function HidP_InitializeReportForID( _
        ByVal ReportType As HIDClass.HIDP_REPORT_TYPE, _
        ByVal ReportID As Byte, _
        ByVal PreparsedData As IntPtr, _
        ByVal Report As IntPtr, _
        ByVal ReportLength As UInteger _
    ) As HIDClass.HID_ERROR_CODE
    End Function

#End Region

End Class
