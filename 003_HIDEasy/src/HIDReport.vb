Imports System
Imports System.Runtime.InteropServices
Imports System.Text

Imports Microsoft.Win32.SafeHandles
Imports System.Runtime.ConstrainedExecution
Imports System.Security
Imports System.Security.Permissions

Imports System.Collections.Generic


<CLSCompliant(False)> Public Class HIDReport
#Region "Declarations"

    ''' <summary>
    ''' HID Report Types
    ''' When a HID device is first connected to the computer, each report
    ''' type defined by a HID device (input, output/feature) is assigned memory
    ''' by the HID DLL for use during a data transfer.
    ''' NOte that a HID device can only have one each of input, ouput, and feature reports defined.
    ''' </summary>
    Public Enum ReportType As Integer
        ''' <summary>
        ''' These values are passed straight to the native calls as HIDP_REPORT_TYPE, so they must
        ''' keep the HidP_Input/HidP_Output/HidP_Feature numbering of 0, 1 and 2.
        ''' </summary>
        Input = 0
        Output = 1
        Feature = 2
    End Enum

    ''' <summary>
    ''' The Report ID. Used for transfers to and from the device.
    ''' </summary>
    Private _ReportId As Byte
    ''' <summary>
    ''' HIDDevice that contain this report.
    ''' </summary>
    Private _HidDevice As HIDDevice
    ''' <summary>
    ''' Type of this report.
    ''' </summary>
    Private _ReportType As ReportType
    ''' <summary>
    ''' Size of the report in bytes.
    ''' </summary>
    Private _ReportSize As UInt16
    ''' <summary>
    ''' Maximum number of HIDP_DATA structures.
    ''' </summary>
    Private _MaxDataListLength As UInt32
    ''' <summary>
    ''' True=DataIndex and DataValue are set
    ''' </summary>
    Private _IsDataIndexedAndValued As Boolean = False
    ''' <summary>
    ''' Array of data index to be parsed within the report.
    ''' </summary>
    Private _DataIndexedAndValued As New Dictionary(Of UInt16, UInt32)
    ''' <summary>
    ''' Value that were not set in the report (UsageValue out of range,
    ''' or attempt to set to many buttons of a same type in the same report)
    ''' </summary>
    Private _DataIndexAndValueNotSetInReport As New Dictionary(Of UInt16, HIDClass.HID_ERROR_CODE)
    ''' <summary>
    ''' True=ReportData is set
    ''' </summary>
    Private _IsReported As Boolean
    ''' <summary>
    ''' reportdata of the report.
    ''' </summary>
    Private _ReportData As Byte() = New Byte() {}
#End Region

#Region "Constructor"
    ''' <summary>
    ''' HIDReport constructor
    ''' </summary>
    ''' <param name="ReportType"></param>
    ''' <param name="HidDevice"></param>
    ''' <param name="newReport"></param>
    ''' <remarks>Constructor used to create the report from array of byte 
    ''' when reading from a device.</remarks>
    Public Sub New(ByVal ReportType As ReportType, ByVal HidDevice As HIDDevice, ByVal newReport As Byte())

        _IsReported = True 'ReportData has been set
        _IsDataIndexedAndValued = False 'DataIndex and Values not set

        _HidDevice = HidDevice
        _ReportType = ReportType

        'Get the maximum data structure list using for this report
        '(in order to call GetData only once when Marshalling received report)
        _MaxDataListLength = GetMaxDataListLength()

        'ReportData is already set
        _ReportData = newReport
        ' Set Basic Properties
        Select Case _ReportType
            Case HIDReport.ReportType.Input
                _ReportSize = _HidDevice.Capabilities.InputReportByteLength
            Case HIDReport.ReportType.Output
                _ReportSize = _HidDevice.Capabilities.OutputReportByteLength
            Case HIDReport.ReportType.Feature
                _ReportSize = _HidDevice.Capabilities.FeatureReportByteLength
        End Select

        ' This reads through the ReportData property. Because _IsReported is already True here,
        ' the property just returns newReport and builds nothing.
        If (ReportData.Length = 0) Then Throw New HIDException("Unable to Create HIDReport (Report.length=0).")

        ' A received report must be exactly the capability length for its type. A shorter array
        ' would be over-read when it is copied to unmanaged memory.
        If (_ReportData.Length <> _ReportSize) Then Throw New HIDException("Unable to Create HIDReport (Report.length<>ReportSize).")
        
        _ReportData = newReport
        ' Byte 0 of a HID report is the report ID.
        _ReportId = _ReportData(0)
    End Sub

    ''' <summary>
    ''' HIDReport constructor
    ''' </summary>
    ''' <param name="ReportType"></param>
    ''' <param name="HidDevice"></param>
    ''' <param name="ReportID"></param>
    ''' <param name="newDataIndexedAndValue"></param>
    ''' <remarks>Constructor used to created the report from DataIndex/Value pair
    ''' when writing to the device.</remarks>
    Public Sub New(ByVal ReportType As ReportType, ByVal HidDevice As HIDDevice, ByVal ReportID As Byte, ByVal newDataIndexedAndValue As Dictionary(Of UInt16, UInt32))

        _IsReported = False 'ReportData has not been set
        _IsDataIndexedAndValued = True 'DataIndex and Values has been set

        _HidDevice = HidDevice
        _ReportType = ReportType

        ' This must come after _HidDevice and _ReportType are set. It throws here, at
        ' construction, rather than later when the report is built.
        _MaxDataListLength = GetMaxDataListLength()


        ' An outgoing report needs at least one index/value pair. An empty dictionary is rejected.
        If newDataIndexedAndValue.Count = 0 Then
            Throw New HIDException("Unable to create a HIDReport with DataIndexAndValue.Count=0")
        End If

        'Set Basic Properties
        Select Case _ReportType
            Case HIDReport.ReportType.Input
                _ReportSize = _HidDevice.Capabilities.InputReportByteLength
            Case HIDReport.ReportType.Output
                _ReportSize = _HidDevice.Capabilities.OutputReportByteLength
            Case HIDReport.ReportType.Feature
                _ReportSize = _HidDevice.Capabilities.FeatureReportByteLength
        End Select

        _ReportId = ReportID
        ' The dictionary is stored by reference, not copied. Caller changes made before ReportData
        ' is first read are included in the built report.
        _DataIndexedAndValued = newDataIndexedAndValue
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' Read only Property that returns the Report ID of the report.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property ReportId() As Byte
        Get
            Return _ReportId
        End Get
    End Property

    ''' <summary>
    ''' Read only Property that returns the Type of the report.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property Type() As ReportType
        Get
            Return _ReportType
        End Get
    End Property

#Region "Report Data Access"
    ''' <summary>
    ''' Read only Property that returns the ReportData.
    ''' </summary>
    ''' <value></value>
    ''' <returns>An array of bytes containing the report data.</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ReportData() As Byte()
        Get
            ' The outgoing report is built once, on the first read. The dictionary is the caller's
            ' own object, so changes made to it after that first read never reach ReportData.
            If (Not _IsReported) Then
                ParseDataIndexToReport()
                _IsReported = True
            End If
            Return _ReportData
        End Get
    End Property

    ''' <summary>
    ''' Read only Property that returns the parsed data (data index and value).
    ''' </summary>
    ''' <value></value>
    ''' <returns>An Dictionary (index,value) containing usages and values.</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property DataIndexAndValue() As Dictionary(Of UInt16, UInt32)
        Get
            ' The received bytes are parsed only once. This matters because a second parse would
            ' add the same keys again, and Dictionary.Add throws on a duplicate key.
            If (Not _IsDataIndexedAndValued) Then
                ParseReportToDataIndex()
                _IsDataIndexedAndValued = True
            End If

            Return _DataIndexedAndValued
        End Get
    End Property

    ''' <summary>
    ''' Read only Property that returns the list of value that were not set
    ''' using the report class.
    ''' </summary>
    ''' <value></value>
    ''' <remarks>This property is of interest because it allows for validation of
    ''' the data actually set in a report. This is mandatory for the report consistency
    ''' if you set many item that are buttons (you could set more buttons that what
    ''' is possible... for example a button that must have a value 1 or 0 could not
    ''' have a value 1 and a value 0). The HID class will not allow that and
    ''' the report will not contain DataIndex/Value item corresponding to the property.</remarks>
    Public ReadOnly Property DataIndexAndValueNotSetInReport() As Dictionary(Of UInt16, HIDClass.HID_ERROR_CODE)
        Get
            ' For an outgoing report the flag is already True, so this list stays empty until
            ' ReportData has been read and the report built.
            If (Not _IsDataIndexedAndValued) Then
                ParseReportToDataIndex()
                _IsDataIndexedAndValued = True

            End If

            Return _DataIndexAndValueNotSetInReport
        End Get
    End Property
#End Region

#End Region

#Region "Private Methods/Functions"

    Private Sub ParseReportToDataIndex()
        'Get the maximum data structure list using for this report
        '(in order to call GetData only once when Marshalling received report)
        Dim reportDataListLength As UInt32 = _MaxDataListLength
        ' GetMaxDataListLength already rejects zero, so this only guards against
        ' _MaxDataListLength being left unset.
        If reportDataListLength = 0 Then Throw New HIDException("Unable to Parse Data (HidP_MaxDataListLength=0)")

        'Declarations 
        Dim newReportPointer As IntPtr
        Dim newReportLength As UInt64
        Dim newReportDataListOfHIDDataStructurePointer As IntPtr

        Dim Items As HIDItemCollection = Nothing
        Select Case _ReportType
            Case HIDReport.ReportType.Input
                Items = _HidDevice.InputItems
            Case HIDReport.ReportType.Output
                Items = _HidDevice.OutputItems
            Case HIDReport.ReportType.Feature
                Items = _HidDevice.FeatureItems
        End Select

        'Initialize pointers to data and report
        newReportLength = reportDataListLength * CULng(System.Runtime.InteropServices.Marshal.SizeOf(GetType(HIDClass.HIDP_DATA)))
        Dim ErrorCode As HIDClass.HID_ERROR_CODE
        Try
            'Allocate unmanaged memory to pointers
            newReportDataListOfHIDDataStructurePointer = System.Runtime.InteropServices.Marshal.AllocHGlobal(CInt(newReportLength))
            newReportPointer = System.Runtime.InteropServices.Marshal.AllocHGlobal(CInt(_ReportSize))
            'Copy byte by byte the report data in the unmanaged memory
            For x As Integer = 0 To _ReportSize - 1
                ' This reads _ReportSize bytes from _ReportData. The receiving constructor
                ' guarantees the array is exactly that long.
                Dim ptr As New IntPtr(newReportPointer.ToInt64 + x)
                System.Runtime.InteropServices.Marshal.WriteByte(ptr, _ReportData(x))
            Next

            ErrorCode = NativeMethods.HidP_GetData(_ReportType, newReportDataListOfHIDDataStructurePointer, _
                                                   reportDataListLength, _HidDevice.DangerousGetPreparsedData(), newReportPointer, _ReportSize)
            ' A non-success status throws here. The Catch below then wraps it again, so callers
            ' get a HIDException whose inner exception is this one.
            If (ErrorCode <> HIDClass.HID_ERROR_CODE.HIDP_STATUS_SUCCESS) Then Throw New HIDException(String.Concat("Unable to parse ReportData (HID_ERROR_CODE=", ErrorCode.ToString("g"), ")"))

            Dim strucitem As IntPtr
            Dim parsedReport As HIDClass.HIDP_DATA
            For x As Integer = 0 To reportDataListLength - 1
                strucitem = New IntPtr(newReportDataListOfHIDDataStructurePointer.ToInt64 + (x * (System.Runtime.InteropServices.Marshal.SizeOf(GetType(HIDClass.HIDP_DATA)))))

                parsedReport = CType(System.Runtime.InteropServices.Marshal.PtrToStructure(strucitem, GetType(HIDClass.HIDP_DATA)), HIDClass.HIDP_DATA)
                ' If HidP_GetData yields the same data index twice, Add throws. The error is then
                ' rethrown as a HIDException by the Catch below.
                _DataIndexedAndValued.Add(parsedReport.DataIndex, parsedReport.Values.RawValue)
            Next
        Catch ex As Exception
            Throw New HIDException("Unable to parse ReportData.", ex)
        Finally
            ' FreeHGlobal ignores IntPtr.Zero, so this Finally still works if either allocation
            ' never happened.
            System.Runtime.InteropServices.Marshal.FreeHGlobal(newReportDataListOfHIDDataStructurePointer)
            System.Runtime.InteropServices.Marshal.FreeHGlobal(newReportPointer)
        End Try
    End Sub

    Private Sub ParseDataIndexToReport()

        Dim tmpItems As HIDItemCollection = Nothing
        Dim Report As IntPtr
        Dim ReportLength As UInt16 = 0
        Select Case _ReportType
            Case HIDReport.ReportType.Input
                tmpItems = _HidDevice.InputItems
                ReportLength = _HidDevice.Capabilities.InputReportByteLength
            Case HIDReport.ReportType.Output
                tmpItems = _HidDevice.OutputItems
                ReportLength = _HidDevice.Capabilities.OutputReportByteLength
            Case HIDReport.ReportType.Feature
                tmpItems = _HidDevice.FeatureItems
                ReportLength = _HidDevice.Capabilities.FeatureReportByteLength
        End Select

        ' Locking the device's item collection means reports of the same type that share that
        ' collection are built one at a time.
        SyncLock tmpItems.SyncRoot
            Report = Marshal.AllocHGlobal(ReportLength)
            Dim errorCode As HIDClass.HID_ERROR_CODE
            Try
                'Initialize reportData (using ReportID)
                errorCode = NativeMethods.HidP_InitializeReportForID(_ReportType, _ReportId, _HidDevice.DangerousGetPreparsedData(), Report, ReportLength)
                ' If HidP_InitializeReportForID fails, the report is not abandoned. The buffer is
                ' zeroed and byte 0 is set to the report ID, and building continues.
                If (errorCode <> HIDClass.HID_ERROR_CODE.HIDP_STATUS_SUCCESS) Then
                    For x As Integer = 0 To ReportLength - 1
                        Marshal.WriteByte(Report, x, 0)
                    Next
                    ' This overload writes at offset 0, which is the report ID byte.
                    Marshal.WriteByte(Report, _ReportId)
                End If

                Dim UsagesLength As UInt32 = 1
                Dim HidpData As HIDClass.HIDP_DATA
                Dim tmpItem As HIDItem
                Dim currDataItem As UInt16
                If _DataIndexedAndValued.Count > 0 Then
                    For Each currDataItem In _DataIndexedAndValued.Keys
                        'Loop for each item
                        tmpItem = tmpItems(_ReportId, currDataItem)
                        'Set currItem's new Data to the report
                        HidpData.DataIndex = currDataItem
                        HidpData.Values.RawValue = _DataIndexedAndValued(currDataItem)
                        ' Every pair is written into the report: a value, or a button set on or
                        ' off.
                        errorCode = SetData(tmpItem, HidpData, _ReportType, Report, ReportLength)
                        ' A button that reports "not pressed" is taken as already in the wanted
                        ' state. Every other failure code is kept per data index instead of
                        ' aborting the whole report.
                        Select Case errorCode
                            Case HIDClass.HID_ERROR_CODE.HIDP_STATUS_BUTTON_NOT_PRESSED
                                'already done, ignore
                            Case HIDClass.HID_ERROR_CODE.HIDP_STATUS_SUCCESS
                                'ignore
                            Case Else
                                'value not set in the report
                                _DataIndexAndValueNotSetInReport.Add(tmpItem.DataIndex, errorCode)
                        End Select
                    Next
                End If

                ' _ReportData starts as an empty array, so it is resized to exactly the capability
                ' length of this report type before the native buffer is copied into it.
                ReDim Preserve _ReportData(ReportLength - 1)
                For x As Integer = 0 To ReportLength - 1
                    _ReportData(x) = Marshal.ReadByte(Report, x)
                Next
                ' The report ID is read back from byte 0 of the built buffer, so ReportId matches
                ' what will actually be sent.
                _ReportId = _ReportData(0)
            Catch ex As Exception
                Throw New HIDException("Unable to 'ParseDataIndexToReport'", ex)
            Finally
                Marshal.FreeHGlobal(Report)
            End Try
        End SyncLock
    End Sub


    Private Function SetButtonUsage(ByVal item As HIDItem, ByVal ReportType As HIDClass.HIDP_REPORT_TYPE, ByVal Report As IntPtr, ByVal ReportLength As UInt32) As HIDClass.HID_ERROR_CODE
        Dim pUsage As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(GetType(UInt16)))
        Dim UsagesLength As UInt32 = 1
        Try
            ' Usage values above 32767 do not fit a signed Int16, so they are wrapped to the same
            ' 16 bits as a negative number. For example, usage 40000 becomes 40000 - 65536 =
            ' -25536, which is still 0x9C40 in memory.
            If item.Usage > 32767 Then
                Marshal.WriteInt16(pUsage, CShort(CInt(item.Usage) - 65536))
            Else
                Marshal.WriteInt16(pUsage, item.Usage)
            End If
            'Setting button usage
            Return NativeMethods.HidP_SetUsages(ReportType, item.UsagePage, item.LinkCollection, pUsage, UsagesLength, _HidDevice.DangerousGetPreparsedData(), Report, ReportLength)
        Catch ex As Exception
            Throw New HIDException("Unable to 'SetButtonUsage'.", ex)
        Finally
            Marshal.FreeHGlobal(pUsage)
        End Try
    End Function

    Private Function UnsetButtonUsage(ByVal item As HIDItem, ByVal ReportType As HIDClass.HIDP_REPORT_TYPE, ByVal Report As IntPtr, ByVal ReportLength As UInt32) As HIDClass.HID_ERROR_CODE
        Dim pUsage As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(GetType(UInt16)))
        Dim UsagesLength As UInt32 = 1
        Try
            ' This applies the same 16-bit wrap as SetButtonUsage: 65535 is written as -1, which
            ' is the bit pattern 0xFFFF.
            If item.Usage > 32767 Then
                Marshal.WriteInt16(pUsage, CShort(CInt(item.Usage) - 65536))
            Else
                Marshal.WriteInt16(pUsage, item.Usage)
            End If
            'Setting button usage
            Return NativeMethods.HidP_UnsetUsages(ReportType, item.UsagePage, item.LinkCollection, pUsage, UsagesLength, _HidDevice.DangerousGetPreparsedData(), Report, ReportLength)
        Catch ex As Exception
            Throw New HIDException("Unable to 'UnsetButtonUsage'.", ex)
        Finally
            Marshal.FreeHGlobal(pUsage)
        End Try
    End Function

    Private Function SetData(ByVal item As HIDItem, ByVal Hidp_Data As HIDClass.HIDP_DATA, ByVal ReportType As HIDClass.HIDP_REPORT_TYPE, ByVal Report As IntPtr, ByVal ReportLength As UInt32) As HIDClass.HID_ERROR_CODE
        Dim DataLength As UInt32 = 1
        Dim pData As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(Hidp_Data))
        Try
            Marshal.StructureToPtr(Hidp_Data, pData, True)
            Return NativeMethods.HidP_SetData(ReportType, pData, DataLength, _HidDevice.DangerousGetPreparsedData(), Report, ReportLength)
        Catch ex As Exception
            Throw New HIDException("Unable to 'SetData'.", ex)
        Finally
            Marshal.FreeHGlobal(pData)
        End Try
    End Function


    ''' <summary>
    ''' Set the value of a numeric data item in a report.
    ''' </summary>
    ''' <remarks>This function sets a usage value in a report.</remarks>
    Private Function SetUsageValue(ByVal item As HIDItem, ByVal Hidp_Data As HIDClass.HIDP_DATA, ByVal ReportType As HIDClass.HIDP_REPORT_TYPE, ByVal Report As IntPtr, ByVal ReportLength As UInt32) As HIDClass.HID_ERROR_CODE
        Dim pUsage As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(GetType(UInt16)))
        Dim DataLength As UInt32 = 1
        Try
            ' This wraps the usage into the Int16 buffer the same way the button functions do.
            If item.Usage > 32767 Then
                Marshal.WriteInt16(pUsage, CShort(CInt(item.Usage) - 65536))
            Else
                Marshal.WriteInt16(pUsage, item.Usage)
            End If
            'Setting usage's value
            Dim errorCode As HIDClass.HID_ERROR_CODE = NativeMethods.HidP_SetUsageValue(ReportType, item.UsagePage, item.LinkCollection, _
                    item.Usage, Hidp_Data.Values.RawValue, _HidDevice.DangerousGetPreparsedData(), Report, ReportLength)


            Return errorCode
        Catch ex As Exception
            Throw New HIDException("Unable to 'SetUsageValue'.", ex)
        Finally
            Marshal.FreeHGlobal(pUsage)
        End Try
    End Function

    Private Function GetMaxDataListLength() As UInt32
        Dim MaxDataListLength As UInt32
        ' This returns 0 when the preparsed data has no items of this report type. That case is
        ' turned into an exception so that parsing never allocates an empty list.
        MaxDataListLength = NativeMethods.HidP_MaxDataListLength(_ReportType, _HidDevice.DangerousGetPreparsedData())
        If MaxDataListLength = 0 Then Throw New HIDException("Unable to Get MaxDataListLength (HidP_MaxDataListLength=0).")
        Return MaxDataListLength
    End Function

#End Region

#Region "Miscelleanous"
    Public Overrides Function [ToString]() As String
        Dim sb As New StringBuilder()

        sb.AppendFormat("Type: {0:G}, ", Type)
        sb.AppendFormat("Report Id: {0}, ", ReportId)
        ' Reading DataIndexAndValue and ReportData here triggers the lazy parse and build.
        ' ToString can therefore throw HIDException and can fill the not-set list.
        sb.AppendFormat("ParsedData: ({0} item(s), ", DataIndexAndValue.Count)
        For Each kvp As KeyValuePair(Of UInt16, UInt32) In DataIndexAndValue
            sb.AppendFormat("[{0},{1}] ", kvp.Key, kvp.Value)
        Next
        If (DataIndexAndValueNotSetInReport.Count > 0) Then
            sb.AppendFormat("Error: ({0} item(s), ", DataIndexAndValueNotSetInReport.Count)
            For Each kvp As KeyValuePair(Of UInt16, HIDClass.HID_ERROR_CODE) In DataIndexAndValueNotSetInReport
                sb.AppendFormat("[{0},{1}] ", kvp.Key, kvp.Value.ToString("g"))
            Next
        End If
        sb.AppendFormat(" RawData: ({0} item(s), ", ReportData.Length)
        For Each item As Byte In ReportData
            sb.AppendFormat("[0x{0:X2}] ", item)
        Next

        Return sb.ToString()
    End Function
#End Region
End Class
