''' <summary>
''' Raised by a HIDDevice when an item is added to one of its collections.
''' </summary>
<CLSCompliant(False)> _
Public Class HIDDeviceItemAddedEventArgs
    Inherits EventArgs

    Private _ReportType As HIDReport.ReportType
    Private _NewItem As HIDItem

    Public Sub New(ByVal ReportType As HIDReport.ReportType, ByVal NewItem As HIDItem)
        _ReportType = ReportType
        _NewItem = NewItem
    End Sub

    Public ReadOnly Property ReportType() As HIDReport.ReportType
        Get
            Return _ReportType
        End Get
    End Property

    Public ReadOnly Property NewItem() As HIDItem
        Get
            Return _NewItem
        End Get
    End Property
End Class

''' <summary>
''' Raised by a HIDDevice when an item leaves one of its collections.
''' </summary>
<CLSCompliant(False)> _
Public Class HIDDeviceItemRemovedEventArgs
    Inherits EventArgs

    Private _ReportType As HIDReport.ReportType
    Private _RemovedItem As HIDItem

    Public Sub New(ByVal ReportType As HIDReport.ReportType, ByVal RemovedItem As HIDItem)
        _ReportType = ReportType
        _RemovedItem = RemovedItem
    End Sub

    Public ReadOnly Property ReportType() As HIDReport.ReportType
        Get
            Return _ReportType
        End Get
    End Property

    Public ReadOnly Property RemovedItem() As HIDItem
        Get
            Return _RemovedItem
        End Get
    End Property
End Class

''' <summary>
''' Raised by a HIDDevice when the value of one of its items changed.
''' </summary>
<CLSCompliant(False)> _
Public Class HIDDeviceItemChangedEventArgs
    Inherits EventArgs

    Private _ReportType As HIDReport.ReportType
    Private _ItemChanged As HIDItem

    Public Sub New(ByVal ReportType As HIDReport.ReportType, ByVal ItemChanged As HIDItem)
        _ReportType = ReportType
        _ItemChanged = ItemChanged
    End Sub

    Public ReadOnly Property ReportType() As HIDReport.ReportType
        Get
            Return _ReportType
        End Get
    End Property

    Public ReadOnly Property ItemChanged() As HIDItem
        Get
            Return _ItemChanged
        End Get
    End Property
End Class

''' <summary>
''' Raised by a HIDDevice for every input report read and every report written.
''' </summary>
<CLSCompliant(False)> _
Public Class HIDDeviceReportReceivedEventArgs
    Inherits EventArgs

    Private _Report As HIDReport

    Public Sub New(ByVal Report As HIDReport)
        _Report = Report
    End Sub

    Public ReadOnly Property Report() As HIDReport
        Get
            Return _Report
        End Get
    End Property
End Class

''' <summary>
''' Raised by a HIDDevice closed because the device went away; Exception tells why.
''' </summary>
Public Class HIDDeviceRemovedEventArgs
    Inherits EventArgs

    Private _Exception As Exception

    Public Sub New(ByVal Exception As Exception)
        _Exception = Exception
    End Sub

    Public ReadOnly Property Exception() As Exception
        Get
            Return _Exception
        End Get
    End Property
End Class

''' <summary>
''' Raised by a HIDDevice once it is closed; Exception is Nothing after a plain Close.
''' </summary>
Public Class HIDDeviceClosedEventArgs
    Inherits EventArgs

    Private _Exception As Exception

    Public Sub New(ByVal Exception As Exception)
        _Exception = Exception
    End Sub

    Public ReadOnly Property Exception() As Exception
        Get
            Return _Exception
        End Get
    End Property
End Class
