Imports System.Runtime.InteropServices

''' <summary>
''' Enums and structures of the Windows HID API (hidpi.h, hidsdi.h) as NativeMethods passes
''' them. Field order, sizes and offsets follow the Windows definitions; only the members the
''' library reads or writes are named, the rest is kept as padding or reserved space.
''' </summary>
<CLSCompliant(False)> _
Public NotInheritable Class HIDClass

#Region "Enums"
    ''' <summary>
    ''' NTSTATUS values returned by the HidP_ functions (facility 0x11).
    ''' </summary>
    Public Enum HID_ERROR_CODE As Integer
        HIDP_STATUS_SUCCESS = &H110000
        HIDP_STATUS_USAGE_NOT_FOUND = &HC0110004
        HIDP_STATUS_BUFFER_TOO_SMALL = &HC0110007
        HIDP_STATUS_BUTTON_NOT_PRESSED = &HC011000F
    End Enum

    ''' <summary>
    ''' Same numbering as HIDReport.ReportType, which is passed where this is expected.
    ''' </summary>
    Public Enum HIDP_REPORT_TYPE As Integer
        HidP_Input = 0
        HidP_Output = 1
        HidP_Feature = 2
    End Enum
#End Region

#Region "Structures"
    ''' <summary>
    ''' Size must hold Marshal.SizeOf of this structure (12) before HidD_GetAttributes.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure HIDD_ATTRIBUTES
        Public Size As UInt32
        Public VendorID As UInt16
        Public ProductID As UInt16
        Public VersionNumber As UInt16
    End Structure

    ''' <summary>
    ''' 64 bytes. The report lengths include the report ID byte.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure HIDP_CAPS
        Public Usage As UShort
        Public UsagePage As UShort
        Public InputReportByteLength As UInt16
        Public OutputReportByteLength As UInt16
        Public FeatureReportByteLength As UInt16
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=17)> _
        Public Reserved As Int16()
        Public NumberLinkCollectionNodes As UInt16
        Public NumberInputButtonCaps As UInt16
        Public NumberInputValueCaps As UInt16
        Public NumberInputDataIndices As UInt16
        Public NumberOutputButtonCaps As UInt16
        Public NumberOutputValueCaps As UInt16
        Public NumberOutputDataIndices As UInt16
        Public NumberFeatureButtonCaps As UInt16
        Public NumberFeatureValueCaps As UInt16
        Public NumberFeatureDataIndices As UInt16
    End Structure

    ''' <summary>
    ''' CollectionType (8 bits) and IsAlias (1 bit) share one ULONG bit field; UserContext is
    ''' pointer-sized, so the node is 20 bytes in a 32-bit process and 24 in a 64-bit one.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure HIDP_LINK_COLLECTION_NODE
        Public LinkUsage As UInt16
        Public LinkUsagePage As UInt16
        Public Parent As UInt16
        Public NumberOfChildren As UInt16
        Public NextSibling As UInt16
        Public FirstChild As UInt16
        Private BitField As UInt32
        Public UserContext As IntPtr
        Public ReadOnly Property CollectionType() As Byte
            Get
                Return CByte(BitField And &HFFUI)
            End Get
        End Property
        Public ReadOnly Property IsAlias() As Boolean
            Get
                Return (BitField And &H100UI) <> 0
            End Get
        End Property
    End Structure

    ''' <summary>
    ''' The ULONG union of RawValue and the BOOLEAN On. A pressed button reads as RawValue 1.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure HIDP_DATA_VALUES
        Public RawValue As UInt32
    End Structure

    ''' <summary>
    ''' One entry of a HidP_GetData/HidP_SetData list, 8 bytes.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure HIDP_DATA
        Public DataIndex As UInt16
        Public Reserved As UInt16
        Public Values As HIDP_DATA_VALUES
    End Structure

    ''' <summary>
    ''' The Range member of the caps union, 16 bytes.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure HIDP_RANGE
        Public UsageMin As UInt16
        Public UsageMax As UInt16
        Public StringMin As UInt16
        Public StringMax As UInt16
        Public DesignatorMin As UInt16
        Public DesignatorMax As UInt16
        Public DataIndexMin As UInt16
        Public DataIndexMax As UInt16
    End Structure

    ''' <summary>
    ''' The NotRange member of the caps union, at the same place as Range.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure HIDP_NOT_RANGE
        Public Usage As UInt16
        Public Reserved1 As UInt16
        Public StringIndex As UInt16
        Public Reserved2 As UInt16
        Public DesignatorIndex As UInt16
        Public Reserved3 As UInt16
        Public DataIndex As UInt16
        Public Reserved4 As UInt16
    End Structure

    ''' <summary>
    ''' 72 bytes; the union of Range and NotRange starts at byte 56.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit, Size:=72)> _
    Public Structure HIDP_BUTTON_CAPS
        <FieldOffset(0)> Public UsagePage As UInt16
        <FieldOffset(2)> Public ReportID As Byte
        <FieldOffset(3), MarshalAs(UnmanagedType.U1)> Public IsAlias As Boolean
        <FieldOffset(4)> Public BitField As UInt16
        <FieldOffset(6)> Public LinkCollection As UInt16
        <FieldOffset(8)> Public LinkUsage As UInt16
        <FieldOffset(10)> Public LinkUsagePage As UInt16
        <FieldOffset(12), MarshalAs(UnmanagedType.U1)> Public IsRange As Boolean
        <FieldOffset(13), MarshalAs(UnmanagedType.U1)> Public IsStringRange As Boolean
        <FieldOffset(14), MarshalAs(UnmanagedType.U1)> Public IsDesignatorRange As Boolean
        <FieldOffset(15), MarshalAs(UnmanagedType.U1)> Public IsAbsolute As Boolean
        <FieldOffset(56)> Public Range As HIDP_RANGE
        <FieldOffset(56)> Public NotRange As HIDP_NOT_RANGE
    End Structure

    ''' <summary>
    ''' 72 bytes; the union of Range and NotRange starts at byte 56.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit, Size:=72)> _
    Public Structure HIDP_VALUE_CAPS
        <FieldOffset(0)> Public UsagePage As UInt16
        <FieldOffset(2)> Public ReportID As Byte
        <FieldOffset(3), MarshalAs(UnmanagedType.U1)> Public IsAlias As Boolean
        <FieldOffset(4)> Public BitField As UInt16
        <FieldOffset(6)> Public LinkCollection As UInt16
        <FieldOffset(8)> Public LinkUsage As UInt16
        <FieldOffset(10)> Public LinkUsagePage As UInt16
        <FieldOffset(12), MarshalAs(UnmanagedType.U1)> Public IsRange As Boolean
        <FieldOffset(13), MarshalAs(UnmanagedType.U1)> Public IsStringRange As Boolean
        <FieldOffset(14), MarshalAs(UnmanagedType.U1)> Public IsDesignatorRange As Boolean
        <FieldOffset(15), MarshalAs(UnmanagedType.U1)> Public IsAbsolute As Boolean
        <FieldOffset(16), MarshalAs(UnmanagedType.U1)> Public HasNull As Boolean
        <FieldOffset(18)> Public BitSize As UInt16
        <FieldOffset(20)> Public ReportCount As UInt16
        <FieldOffset(32)> Public UnitsExp As UInt32
        <FieldOffset(36)> Public Units As UInt32
        <FieldOffset(40)> Public LogicalMin As Int32
        <FieldOffset(44)> Public LogicalMax As Int32
        <FieldOffset(48)> Public PhysicalMin As Int32
        <FieldOffset(52)> Public PhysicalMax As Int32
        <FieldOffset(56)> Public Range As HIDP_RANGE
        <FieldOffset(56)> Public NotRange As HIDP_NOT_RANGE
    End Structure

    ''' <summary>
    ''' 8 bytes: the token byte, three reserved bytes, then its ULONG bit field.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure HIDP_UNKNOWN_TOKEN
        Public Token As Byte
        Public Reserved0 As Byte
        Public Reserved1 As Byte
        Public Reserved2 As Byte
        Public BitField As UInt32
    End Structure

    ''' <summary>
    ''' Header of HidP_GetExtendedAttributes; GlobalUnknowns points at the tokens that follow it
    ''' in the same buffer. 16 bytes in a 32-bit process, 24 in a 64-bit one.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure HIDP_EXTENDED_ATTRIBUTES
        Public NumGlobalUnknowns As Byte
        Public Reserved0 As Byte
        Public Reserved1 As Byte
        Public Reserved2 As Byte
        Public GlobalUnknowns As IntPtr
        Public Data As UInt32
    End Structure
#End Region

End Class
