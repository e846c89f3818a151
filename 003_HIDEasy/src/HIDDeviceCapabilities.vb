' Wraps a HID capabilities structure in a read-only object that exposes its report lengths and
' capability counts as unsigned 16-bit properties, and adds text names for its usage page and
' usage. The names are looked up once in the constructor through HIDUsage and kept in two fields,
' so later reads never repeat the lookup. The constructor is Friend, so only code in this assembly
' can build an instance from a structure it already holds. The properties read the stored
' structure, and ToString gathers them into a multi-line report.
Option Strict On
Option Explicit On 
Option Infer Off

Imports System
Imports System.Runtime.InteropServices ' Allows access to function in unmanaged DLLs.
Imports System.Text ' Allows access to Stringbuilder and UnicodeEncoding.
Imports Microsoft.Win32.SafeHandles



<CLSCompliant(False)> _
Public Class HIDDeviceCapabilities

    ''' <summary>
    ''' Holds the structure passed to the constructor; every numeric property reads from it, and
    ''' nothing in this class assigns to it after construction.
    ''' </summary>
    Private _capa As HIDClass.HIDP_CAPS
    ''' <summary>
    ''' These initial values are always replaced, because the constructor is the only one and it
    ''' assigns both name fields.
    ''' </summary>
    Private _UsagePageString As String = "(unknown)"
    Private _UsageIDString As String = "(unknown)"

    Friend Sub New(ByVal capabilities As HIDClass.HIDP_CAPS)
        _capa = capabilities
        ' CUShort is a checked conversion, so a UsagePage value outside 0 to 65535 raises
        ' OverflowException here and no instance is created. The usage lookup on the next line
        ' also takes the page, because a usage number only has meaning within its page.
        _UsagePageString = HIDUsage.GetUsagePageString(CUShort(_capa.UsagePage))
        _UsageIDString = HIDUsage.GetUsageIDString(CUShort(_capa.UsagePage), _capa.Usage)
    End Sub

    Public ReadOnly Property Usage() As UShort
        Get
            Return _capa.Usage
        End Get
    End Property

    Public ReadOnly Property UsagePage() As UInt16
        Get
            ' Uses the same conversion as the constructor, so the page shown here is the one the
            ' name lookup used.
            Return CUShort(_capa.UsagePage)
        End Get
    End Property

    Public ReadOnly Property InputReportByteLength() As UInt16
        Get
            Return _capa.InputReportByteLength
        End Get
    End Property

    Public ReadOnly Property OutputReportByteLength() As UInt16
        Get
            Return _capa.OutputReportByteLength
        End Get
    End Property

    Public ReadOnly Property FeatureReportByteLength() As UInt16
        Get
            Return _capa.FeatureReportByteLength
        End Get
    End Property

    Private ReadOnly Property Reserved() As Int16()
        Get
            Return _capa.Reserved
        End Get
    End Property

    Public ReadOnly Property NumberLinkCollectionNodes() As UInt16
        Get
            Return _capa.NumberLinkCollectionNodes
        End Get
    End Property

    Public ReadOnly Property NumberInputButtonCaps() As UInt16
        Get
            Return _capa.NumberInputButtonCaps
        End Get
    End Property

    Public ReadOnly Property NumberInputValueCaps() As UInt16
        Get
            Return _capa.NumberInputValueCaps
        End Get
    End Property

    Public ReadOnly Property NumberInputDataIndices() As UInt16
        Get
            Return _capa.NumberInputDataIndices
        End Get
    End Property

    Public ReadOnly Property NumberOutputButtonCaps() As UInt16
        Get
            Return _capa.NumberOutputButtonCaps
        End Get
    End Property

    Public ReadOnly Property NumberOutputValueCaps() As UInt16
        Get
            Return _capa.NumberOutputValueCaps
        End Get
    End Property

    Public ReadOnly Property NumberOutputDataIndices() As UInt16
        Get
            Return _capa.NumberOutputDataIndices
        End Get
    End Property

    Public ReadOnly Property NumberFeatureButtonCaps() As UInt16
        Get
            Return _capa.NumberFeatureButtonCaps
        End Get
    End Property

    Public ReadOnly Property NumberFeatureValueCaps() As UInt16
        Get
            Return _capa.NumberFeatureValueCaps
        End Get
    End Property

    Public ReadOnly Property NumberFeatureDataIndices() As UInt16
        Get
            Return _capa.NumberFeatureDataIndices
        End Get
    End Property

    Public ReadOnly Property UsagePageString() As String
        Get
            Return _UsagePageString
        End Get
    End Property

    Public ReadOnly Property UsageIDString() As String
        Get
            Return _UsageIDString
        End Get
    End Property

    ''' <summary>
    ''' Builds one CRLF-terminated line per property, indented three spaces under a header line. For
    ''' example, a usage page of 1 prints "   UsagePage: 0x1 - " followed by its looked-up name,
    ''' because format "X" gives uppercase hex without leading zeros.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim rString As String = ""
        rString += "HIDDeviceCapabilities:" + Chr(13) + Chr(10)
        rString += "   UsagePage: 0x" + UsagePage.ToString("X") + " - " + Me.UsagePageString + Chr(13) + Chr(10)
        rString += "   UsageID: 0x" + Usage.ToString("X") + " - " + Me.UsageIDString + Chr(13) + Chr(10)
        ' An empty format string gives the plain decimal form, so a length of 65 prints as "65".
        rString += "   InputReportByteLength: " + InputReportByteLength.ToString("") + Chr(13) + Chr(10)
        rString += "   OutputReportByteLength: " + OutputReportByteLength.ToString("") + Chr(13) + Chr(10)
        rString += "   FeatureReportByteLength: " + FeatureReportByteLength.ToString("") + Chr(13) + Chr(10)
        rString += "   NumberLinkCollectionNodes: " + NumberLinkCollectionNodes.ToString("") + Chr(13) + Chr(10)
        rString += "   NumberInputButtonCaps: " + NumberInputButtonCaps.ToString("") + Chr(13) + Chr(10)
        rString += "   NumberInputValueCaps: " + NumberInputValueCaps.ToString("") + Chr(13) + Chr(10)
        rString += "   NumberInputDataIndices: " + NumberInputDataIndices.ToString("") + Chr(13) + Chr(10)
        rString += "   NumberOutputButtonCaps: " + NumberOutputButtonCaps.ToString("") + Chr(13) + Chr(10)
        rString += "   NumberOutputValueCaps: " + NumberOutputValueCaps.ToString("") + Chr(13) + Chr(10)
        rString += "   NumberOutputDataIndices: " + NumberOutputDataIndices.ToString("") + Chr(13) + Chr(10)
        rString += "   NumberFeatureButtonCaps: " + NumberFeatureButtonCaps.ToString("") + Chr(13) + Chr(10)
        rString += "   NumberFeatureValueCaps: " + NumberFeatureValueCaps.ToString("") + Chr(13) + Chr(10)
        rString += "   NumberFeatureDataIndices: " + NumberFeatureDataIndices.ToString("") + Chr(13) + Chr(10)
        ' The result ends with a CRLF after the last count, and calling ToString on a String
        ' returns that same string.
        Return rString.ToString
    End Function

End Class
