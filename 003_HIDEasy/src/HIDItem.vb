Imports HIDEasy.HIDClass

''' <summary>
''' One button or value of a report, built from an entry of HidP_GetButtonCaps or
''' HidP_GetValueCaps. A range entry gives one item per data index; ArrayIndex says which.
''' Buttons have the logical range 0 (off) to 1 (on). Values set by the program mark the item
''' HasChanged until a written report carries them; values set from a read report do not.
''' </summary>
<CLSCompliant(False)> _
Public Class HIDItem
    Implements IDisposable

    ''' <summary>
    ''' A global item of the report descriptor that the HID parser did not know.
    ''' </summary>
    Public Structure Unknown_Token
        Public Token As Byte
        Public BitField As UInt32
    End Structure

    ''' <summary>
    ''' Raised after the logical value changed, unless the setter was asked for no events.
    ''' </summary>
    Public Event Changed As EventHandler(Of HIDItemChangedEventArgs)

    Private _IsButton As Boolean
    Private _ReportID As Byte
    Private _DataIndex As UInt16
    Private _UsagePage As UInt16
    Private _Usage As UInt16
    Private _LinkCollection As UInt16
    Private _LinkUsagePage As UInt16
    Private _LinkUsage As UInt16
    Private _StringIndex As UInt16
    Private _BitSize As UInt16
    Private _LogicalMin As Integer
    Private _LogicalMax As Integer
    Private _LogicalValue As Integer
    ''' <summary>
    ''' Stays False until SetValue first runs, so the first value always counts as a change, even
    ''' when it equals the default 0.
    ''' </summary>
    Private _ValueExists As Boolean = False
    ''' <summary>
    ''' Set only by SetValue for values given by the program; nothing in this class clears it except
    ''' the Friend setter.
    ''' </summary>
    Private _HasChanged As Boolean = False
    Private _RadioButtonGroup As UInt32 = 0
    Private _FriendlyName As String = ""
    Private _String As String = ""
    Private _ExtendedAttributes As New List(Of Unknown_Token)
    ''' <summary>
    ''' Items built from one range entry share the same first item and are linked in order through
    ''' the next item.
    ''' </summary>
    Private _FirstArrayItem As HIDItem = Nothing
    Private _NextArrayItem As HIDItem = Nothing
    Private _Parent As HIDItemCollection = Nothing
    ''' <summary>
    ''' Guards the value, ValueExists and HasChanged together in SetValue; SyncRoot hands it out so
    ''' callers can lock the same object.
    ''' </summary>
    Private _LockObject As New Object

#Region "Constructors"
    ''' <summary>
    ''' ArrayIndex is the item's offset inside a range entry and is ignored for a single-usage
    ''' entry.
    ''' </summary>
    Friend Sub New(ByVal ButtonCaps As HIDP_BUTTON_CAPS, ByVal ArrayIndex As Integer)
        _IsButton = True
        With ButtonCaps
            _ReportID = .ReportID
            _UsagePage = .UsagePage
            _LinkCollection = .LinkCollection
            _LinkUsagePage = .LinkUsagePage
            _LinkUsage = .LinkUsage
            ' The usage is clamped to UsageMax while the data index keeps counting: with UsageMin
            ' 4, UsageMax 6 and ArrayIndex 5, Usage is 6 and DataIndex is DataIndexMin + 5.
            If .IsRange Then
                ' Usage N of a range has data index DataIndexMin + N.
                _Usage = CUShort(Math.Min(.Range.UsageMin + ArrayIndex, .Range.UsageMax))
                _DataIndex = CUShort(.Range.DataIndexMin + ArrayIndex)
                ' The string index advances with ArrayIndex only when strings form a range;
                ' otherwise every item of the range shares StringMin.
                _StringIndex = CUShort(.Range.StringMin + IIf(.IsStringRange, ArrayIndex, 0))
            Else
                _Usage = .NotRange.Usage
                _DataIndex = .NotRange.DataIndex
                _StringIndex = .NotRange.StringIndex
            End If
        End With
        ' A button is a single bit whose logical range is 0 to 1, so the LogicalValue setter
        ' accepts only 0 and 1 for it.
        _BitSize = 1
        _LogicalMin = 0
        _LogicalMax = 1
    End Sub

    ''' <summary>
    ''' Maps usage, data index and string index the same way as the button constructor, and also
    ''' takes the bit size and logical range from the caps.
    ''' </summary>
    Friend Sub New(ByVal ValueCaps As HIDP_VALUE_CAPS, ByVal ArrayIndex As Integer)
        _IsButton = False
        With ValueCaps
            _ReportID = .ReportID
            _UsagePage = .UsagePage
            _LinkCollection = .LinkCollection
            _LinkUsagePage = .LinkUsagePage
            _LinkUsage = .LinkUsage
            If .IsRange Then
                _Usage = CUShort(Math.Min(.Range.UsageMin + ArrayIndex, .Range.UsageMax))
                _DataIndex = CUShort(.Range.DataIndexMin + ArrayIndex)
                _StringIndex = CUShort(.Range.StringMin + IIf(.IsStringRange, ArrayIndex, 0))
            Else
                _Usage = .NotRange.Usage
                _DataIndex = .NotRange.DataIndex
                _StringIndex = .NotRange.StringIndex
            End If
            ' BitSize drives both the sign extension in SetLogicalRawValue and the mask in
            ' GetHIDP_DATA.
            _BitSize = .BitSize
            _LogicalMin = .LogicalMin
            _LogicalMax = .LogicalMax
        End With
    End Sub
#End Region

#Region "Properties"
    Public ReadOnly Property IsButton() As Boolean
        Get
            Return _IsButton
        End Get
    End Property
    Public ReadOnly Property ReportID() As Byte
        Get
            Return _ReportID
        End Get
    End Property
    Public ReadOnly Property DataIndex() As UInt16
        Get
            Return _DataIndex
        End Get
    End Property
    Public ReadOnly Property UsagePage() As UInt16
        Get
            Return _UsagePage
        End Get
    End Property
    Public ReadOnly Property Usage() As UInt16
        Get
            Return _Usage
        End Get
    End Property
    Public ReadOnly Property LinkCollection() As UInt16
        Get
            Return _LinkCollection
        End Get
    End Property
    Public ReadOnly Property LinkUsagePage() As UInt16
        Get
            Return _LinkUsagePage
        End Get
    End Property
    Public ReadOnly Property LinkUsage() As UInt16
        Get
            Return _LinkUsage
        End Get
    End Property
    Public ReadOnly Property StringIndex() As UInt16
        Get
            Return _StringIndex
        End Get
    End Property
    Public Property [String]() As String
        Get
            Return _String
        End Get
        Friend Set(ByVal value As String)
            _String = value
        End Set
    End Property
    ''' <summary>
    ''' Empty until SetFriendlyName or SetDefaultFriendlyName runs.
    ''' </summary>
    Public ReadOnly Property FriendlyName() As String
        Get
            Return _FriendlyName
        End Get
    End Property
    Public Property ExtendedAttributes() As List(Of Unknown_Token)
        Get
            Return _ExtendedAttributes
        End Get
        Friend Set(ByVal value As List(Of Unknown_Token))
            _ExtendedAttributes = value
        End Set
    End Property
    ''' <summary>
    ''' The items of one range are chained: all point to the first, each to the next.
    ''' </summary>
    Public Property FirstArrayItem() As HIDItem
        Get
            Return _FirstArrayItem
        End Get
        Friend Set(ByVal value As HIDItem)
            _FirstArrayItem = value
        End Set
    End Property
    Public Property NextArrayItem() As HIDItem
        Get
            Return _NextArrayItem
        End Get
        Friend Set(ByVal value As HIDItem)
            _NextArrayItem = value
        End Set
    End Property
    ''' <summary>
    ''' 0 when the button belongs to no radio group.
    ''' </summary>
    Public Property RadioButtonGroup() As UInt32
        Get
            Return _RadioButtonGroup
        End Get
        Friend Set(ByVal value As UInt32)
            _RadioButtonGroup = value
        End Set
    End Property
    Public ReadOnly Property IsRadioButton() As Boolean
        Get
            Return _RadioButtonGroup <> 0
        End Get
    End Property
    ''' <summary>
    ''' False until a report or the program gave the item a value.
    ''' </summary>
    Public ReadOnly Property ValueExists() As Boolean
        Get
            Return _ValueExists
        End Get
    End Property
    ''' <summary>
    ''' Setting it (output and feature items) marks the item HasChanged when the value differs.
    ''' </summary>
    Public Property LogicalValue() As Integer
        Get
            Return _LogicalValue
        End Get
        Set(ByVal value As Integer)
            ' An out-of-range value throws before any state changes, so the item keeps its old
            ' value and HasChanged.
            If value < _LogicalMin OrElse value > _LogicalMax Then
                Throw New ArgumentOutOfRangeException("LogicalValue", value, "The value must lie between " & _LogicalMin & " and " & _LogicalMax & ".")
            End If
            ' ByProgram True lets a differing value mark the item HasChanged, and the Changed
            ' event is raised.
            SetValue(value, False, True)
        End Set
    End Property
    Public ReadOnly Property ButtonIsOn() As Boolean
        Get
            ' False for value items and for a button that has no value yet.
            Return _IsButton AndAlso _ValueExists AndAlso _LogicalValue <> 0
        End Get
    End Property
    Public Property HasChanged() As Boolean
        Get
            Return _HasChanged
        End Get
        Friend Set(ByVal value As Boolean)
            _HasChanged = value
        End Set
    End Property
    Friend Property Parent() As HIDItemCollection
        Get
            Return _Parent
        End Get
        Set(ByVal value As HIDItemCollection)
            _Parent = value
        End Set
    End Property
    Public ReadOnly Property SyncRoot() As Object
        Get
            Return _LockObject
        End Get
    End Property
#End Region

#Region "Value setters"
    ''' <summary>
    ''' Sets the limits without marking HasChanged, because ByProgram is False; for a button, the
    ''' minimum is off and the maximum is on.
    ''' </summary>
    Friend Sub SetLogicalValueMin(ByVal NoEvents As Boolean)
        SetValue(_LogicalMin, NoEvents, False)
    End Sub
    Friend Sub SetLogicalValueMax(ByVal NoEvents As Boolean)
        SetValue(_LogicalMax, NoEvents, False)
    End Sub
    ''' <summary>
    ''' Takes the raw bits of a report. With a negative logical minimum the top bit of the
    ''' field is the sign: 8 bits of 0xFF give -1.
    ''' </summary>
    Friend Sub SetLogicalRawValue(ByVal RawValue As UInt32, ByVal NoEvents As Boolean)
        ' Working in Long keeps the subtraction of 2^BitSize from overflowing: BitSize 32 with raw
        ' 0xFFFFFFFF gives 4294967295 - 4294967296 = -1.
        Dim Value As Long = RawValue
        ' The sign is applied only when the minimum is negative and BitSize lies in 1..32; BitSize
        ' 4 with raw 0xC has its top bit set, so 12 - 16 = -4.
        If _LogicalMin < 0 AndAlso _BitSize >= 1 AndAlso _BitSize <= 32 AndAlso ((Value >> (_BitSize - 1)) And 1L) = 1L Then
            Value -= (1L << _BitSize)
        End If
        ' With a non-negative minimum, a raw value above Int32.MaxValue makes CInt throw an
        ' OverflowException.
        SetValue(CInt(Value), NoEvents, False)
    End Sub
    ''' <summary>
    ''' Every value change goes through here; ByProgram separates values set by the program from
    ''' values read from reports.
    ''' </summary>
    Private Sub SetValue(ByVal Value As Integer, ByVal NoEvents As Boolean, ByVal ByProgram As Boolean)
        Dim IsChanged As Boolean
        SyncLock _LockObject
            ' A change is either the first value ever or a value that differs from the current
            ' one.
            IsChanged = (_ValueExists = False) OrElse (_LogicalValue <> Value)
            _LogicalValue = Value
            _ValueExists = True
            ' Only program-set changes flag the item for writing; values read from a report leave
            ' HasChanged as it was.
            If ByProgram AndAlso IsChanged Then _HasChanged = True
        End SyncLock
        ' The event is raised after the lock is released, so handlers run without holding it.
        If IsChanged AndAlso NoEvents = False Then
            RaiseEvent Changed(Me, New HIDItemChangedEventArgs(Me))
        End If
    End Sub

    ''' <summary>
    ''' The item as a HidP_SetData entry: 1 or 0 for a button, the value's low BitSize bits
    ''' otherwise.
    ''' </summary>
    Public Function GetHIDP_DATA() As HIDP_DATA
        Dim Data As HIDP_DATA
        ' Reserved stays 0 because the structure is left at its default.
        Data.DataIndex = _DataIndex
        If _IsButton Then
            Data.Values.RawValue = CUInt(IIf(ButtonIsOn, 1UI, 0UI))
        ElseIf _BitSize >= 32 Then
            ' The 32-bit mask keeps the two's complement bits, so -1 becomes 0xFFFFFFFF.
            Data.Values.RawValue = CUInt(CLng(_LogicalValue) And &HFFFFFFFFL)
        Else
            ' This is the inverse of SetLogicalRawValue: BitSize 4 and value -4 give -4 And 0xF =
            ' 12 (0xC).
            Data.Values.RawValue = CUInt(CLng(_LogicalValue) And ((1L << _BitSize) - 1L))
        End If
        Return Data
    End Function
#End Region

#Region "Friendly name"
    Friend Sub SetFriendlyName(ByVal FriendlyName As String)
        _FriendlyName = FriendlyName
    End Sub
    Friend Sub SetDefaultFriendlyName()
        ' Joins the HIDUsage names of the usage page and usage with " / ".
        _FriendlyName = HIDUsage.GetUsagePageString(_UsagePage) & " / " & HIDUsage.GetUsageIDString(_UsagePage, _Usage)
    End Sub
#End Region

    Public Overrides Function ToString() As String
        Dim s As String = FriendlyName & " (ReportID: " & ReportID.ToString & ", DataIndex: " & DataIndex.ToString & _
            ", UsagePage: 0x" & UsagePage.ToString("X") & ", Usage: 0x" & Usage.ToString("X") & ", LinkCollection: " & LinkCollection.ToString
        If IsButton Then
            s &= ", Button"
            If IsRadioButton Then s &= ", RadioButtonGroup: " & RadioButtonGroup.ToString
        Else
            s &= ", Value " & _LogicalMin.ToString & ".." & _LogicalMax.ToString
        End If
        ' Shows "(none)" until a report or the program has given the item a value.
        If ValueExists Then s &= ", LogicalValue: " & LogicalValue.ToString Else s &= ", LogicalValue: (none)"
        Return s & ")"
    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean = False

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Runs its clean-up only once; with disposing True it drops the range chain, the parent
        ' collection and the extended attributes.
        If Not Me.disposedValue Then
            If disposing Then
                _FirstArrayItem = Nothing
                _NextArrayItem = Nothing
                _Parent = Nothing
                _ExtendedAttributes = Nothing
            End If
        End If
        ' The flag is set even when disposing is False, so a later Dispose(True) does nothing.
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
