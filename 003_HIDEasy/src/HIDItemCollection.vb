''' <summary>
''' Holds the HIDItem objects of one report type, kept ordered by DataIndex and reachable either by
''' position or by the pair ReportID plus DataIndex, which Add treats as a unique key. Add,
''' AddRange, Remove and RemoveAt take an item in or out and also set its Parent and hook or unhook
''' its Changed event, while the positional Insert and the indexer setters only place items in the
''' list. Mutations and key lookups lock the private object returned by SyncRoot; removed and
''' changed events are raised after that lock is released, the added event from Add while it is
''' held. When a radio button item turns on, OnHIDItemChanged calls SetLogicalValueMin(False) on the
''' other buttons of its group before announcing the change.
''' </summary>
<CLSCompliant(False)> _
Public Class HIDItemCollection
    Implements IList
    Implements IList(Of HIDItem)
    Implements IDisposable
    Public Event HIDItemAdded As EventHandler(Of HIDItemCollectionAddedEventArgs)
    Public Event HIDItemRemoved As EventHandler(Of HIDItemCollectionRemovedEventArgs)
    Public Event HIDItemChanged As EventHandler(Of HIDItemCollectionChangedEventArgs)

    ''' <summary>
    ''' The report type is fixed here; the field's Input initialiser is always overwritten because
    ''' this is the only constructor.
    ''' </summary>
    Public Sub New(ByVal ReportType As HIDReport.ReportType)
        _ReportType = ReportType
    End Sub

    Private _ReportType As HIDReport.ReportType = HIDReport.ReportType.Input
    Public ReadOnly Property ReportType() As HIDReport.ReportType
        Get
            Return _ReportType
        End Get
    End Property


    ''' <summary>
    ''' Places the item at the given position without the DataIndex ordering, duplicate checks,
    ''' Parent assignment or Changed subscription that Add performs, then raises HIDItemAdded
    ''' outside the lock.
    ''' </summary>
    Friend Overridable Sub Insert(ByVal index As Int32, ByVal item As HIDItem) Implements IList(Of HIDItem).Insert
        SyncLock Me.SyncRoot
            _List.Insert(index, item)
        End SyncLock
        RaiseEvent HIDItemAdded(Me, New HIDItemCollectionAddedEventArgs(item))
    End Sub

    ''' <summary>
    ''' Positional access; reads take no lock, and the setter swaps the slot under the lock but
    ''' raises no event and touches neither item's Parent nor its Changed handler.
    ''' </summary>
    Default Public Property Item(ByVal index As Int32) As HIDItem Implements IList(Of HIDItem).Item
        Get
            Return _List(index)
        End Get
        Set(ByVal value As HIDItem)
            SyncLock Me.SyncRoot
                _List(index) = value
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Key lookup by linear scan, first match in list order; the getter returns Nothing when no
    ''' item has both the ReportID and the DataIndex, while the setter throws HIDException in that
    ''' case.
    ''' </summary>
    Default Public Property Item(ByVal ReportID As Byte, ByVal DataIndex As UInt32) As HIDItem
        Get
            SyncLock Me.SyncRoot
                For Each MyItem As HIDItem In Me
                    If MyItem.ReportID = ReportID And MyItem.DataIndex = DataIndex Then Return MyItem
                Next
            End SyncLock
            Return Nothing
        End Get
        Set(ByVal value As HIDItem)
            SyncLock Me.SyncRoot
                Dim index As Int32 = Me.IndexOf(ReportID, DataIndex)
                If index >= 0 Then
                    _List(index) = value
                    ' Exit Property leaves the SyncLock block, which releases the lock before
                    ' returning.
                    Exit Property
                End If
            End SyncLock
            Throw New HIDException("HIDItem with ReportID=" + ReportID.ToString + " and DataIndex=" + DataIndex.ToString + " not found.")
        End Set
    End Property

    Friend Sub RemoveAt(ByVal index As Int32) Implements IList(Of HIDItem).RemoveAt
        ' The item is fetched first so its handler and Parent can be cleared after removal; an
        ' out-of-range index throws here before anything changes.
        Dim Item As HIDItem = Me(index)
        SyncLock Me.SyncRoot
            _List.RemoveAt(index)
            RemoveHandler Item.Changed, AddressOf OnHIDItemChanged
            Item.Parent = Nothing
        End SyncLock
        ' Raised outside the lock so handlers can call back into the collection without the lock
        ' being held.
        RaiseEvent HIDItemRemoved(Me, New HIDItemCollectionRemovedEventArgs(Item))
    End Sub

    ''' <summary>
    ''' Unlocked search of the backing list; returns -1 when the item is absent.
    ''' </summary>
    Public Function IndexOf(ByVal item As HIDItem) As Int32 Implements IList(Of HIDItem).IndexOf
        Return _List.IndexOf(item)
    End Function

    ''' <summary>
    ''' Returns the position of the first item matching both keys, or -1; the position comes from a
    ''' second IndexOf call on the matched item.
    ''' </summary>
    Public Function IndexOf(ByVal ReportID As Byte, ByVal DataIndex As UInt32) As Int32
        SyncLock Me.SyncRoot
            For Each Item As HIDItem In _List
                If Item.ReportID = ReportID And Item.DataIndex = DataIndex Then Return _List.IndexOf(Item)
            Next
        End SyncLock
        Return -1
    End Function

    ''' <summary>
    ''' Rejects the item if the same object, or another item with its ReportID and DataIndex, is
    ''' already here, or if it already has a Parent. It is then placed before the first item with a
    ''' larger DataIndex, so the list stays sorted and ties keep arrival order: with DataIndex
    ''' values 1, 3, 5, adding 4 stops at i = 2 and gives 1, 3, 4, 5, while a new 5 with another
    ''' ReportID finds nothing larger and is appended.
    ''' </summary>
    Friend Sub Add(ByVal item As HIDItem) Implements ICollection(Of HIDItem).Add
        SyncLock Me.SyncRoot
            If Me.Contains(item) Or Me.Contains(item.ReportID, item.DataIndex) Then
                Throw New NotSupportedException("Unable to add HIDItem (ReportID=" + item.ReportID.ToString + ", DataIndex=" + item.DataIndex.ToString + ") item already exits is this collection.")
            End If
            If item.Parent IsNot Nothing Then
                Throw New NotSupportedException("Unable to add HIDItem (ReportID=" + item.ReportID.ToString + ", DataIndex=" + item.DataIndex.ToString + ") item already exits in an another collection.")
            End If
            Dim Ok As Boolean = False
            Dim i As Integer
            For i = 0 To _List.Count - 1
                If _List(i).DataIndex > item.DataIndex Then
                    _List.Insert(i, item)
                    Ok = True
                    Exit For
                End If
            Next
            If Ok = False Then
                _List.Insert(_List.Count, item)
            End If
            ' Parent marks ownership, which the check above and the Remove methods rely on; the
            ' Changed subscription feeds OnHIDItemChanged.
            item.Parent = Me
            AddHandler item.Changed, AddressOf OnHIDItemChanged
            RaiseEvent HIDItemAdded(Me, New HIDItemCollectionAddedEventArgs(item))
        End SyncLock
    End Sub

    ''' <summary>
    ''' The first pass checks each item against the current contents, so a clash with an existing
    ''' item throws before anything is added; the second pass calls Add, which re-enters the same
    ''' lock (Monitor locks are reentrant) and sorts each item in. The sequence is enumerated twice.
    ''' </summary>
    Friend Sub AddRange(ByVal list As IEnumerable(Of HIDItem))
        SyncLock Me.SyncRoot
            For Each Item As HIDItem In list
                If Me.Contains(Item) Or Me.Contains(Item.ReportID, Item.DataIndex) Then
                    Throw New NotSupportedException("Unable to HIDItem Range, HIDItem (ReportID=" + Item.ReportID.ToString + ", DataIndex=" + Item.DataIndex.ToString + ") item already exits is this collection.")
                End If
                If Item.Parent IsNot Nothing Then
                    Throw New NotSupportedException("Unable to add HIDItem Range, HIDItem (ReportID=" + Item.ReportID.ToString + ", DataIndex=" + Item.DataIndex.ToString + ") item already exits in an another collection.")
                End If
            Next
            For Each MyItem As HIDItem In list
                Me.Add(MyItem)
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns False without raising anything when the item is not present; otherwise it unhooks
    ''' the item, clears its Parent and raises HIDItemRemoved after leaving the lock.
    ''' </summary>
    Friend Function Remove(ByVal item As HIDItem) As Boolean Implements ICollection(Of HIDItem).Remove
        SyncLock Me.SyncRoot
            If Me.Contains(item) Then
                _List.Remove(item)
                RemoveHandler item.Changed, AddressOf OnHIDItemChanged
                item.Parent = Nothing
            Else
                Return False
            End If
        End SyncLock
        If item IsNot Nothing Then
            RaiseEvent HIDItemRemoved(Me, New HIDItemCollectionRemovedEventArgs(item))
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Works like removal by object but finds the item by ReportID and DataIndex; when nothing
    ''' matches, Ok stays False and no event is raised.
    ''' </summary>
    Friend Function Remove(ByVal ReportID As Byte, ByVal DataIndex As UInt16) As Boolean
        Dim Ok As Boolean = False
        Dim Item As HIDItem = Nothing
        SyncLock Me.SyncRoot
            If Me.Contains(ReportID, DataIndex) Then
                Item = Me(ReportID, DataIndex)
                Ok = _List.Remove(Item)
                If Not Ok Then Return False
                RemoveHandler Item.Changed, AddressOf OnHIDItemChanged
                Item.Parent = Nothing
            End If
        End SyncLock
        If Ok Then
            If Item IsNot Nothing Then
                RaiseEvent HIDItemRemoved(Me, New HIDItemCollectionRemovedEventArgs(Item))
            End If
        End If
        Return Ok
    End Function

    ''' <summary>
    ''' Removes from the front through RemoveAt, so each item is unhooked, loses its Parent and
    ''' raises HIDItemRemoved, and is then disposed. The loop as a whole holds no lock; each
    ''' RemoveAt locks only its own step.
    ''' </summary>
    Friend Sub Clear() Implements ICollection(Of HIDItem).Clear
        Do While Me.Count > 0
            Dim Item As HIDItem = Me(0)
            Me.RemoveAt(0)
            Item.Dispose()
        Loop
        _List.Clear()
    End Sub

    Public Function Contains(ByVal item As HIDItem) As Boolean Implements ICollection(Of HIDItem).Contains
        Return _List.Contains(item)
    End Function

    ''' <summary>
    ''' DataIndex is UInt16 here and widens when compared with the item's DataIndex; the scan goes
    ''' through the collection's own enumerator.
    ''' </summary>
    Public Function Contains(ByVal ReportID As Byte, ByVal DataIndex As UInt16) As Boolean
        SyncLock Me.SyncRoot
            For Each Item As HIDItem In Me
                If Item.ReportID = ReportID And Item.DataIndex = DataIndex Then Return True
            Next
        End SyncLock
        Return False
    End Function

    Public Overridable Sub CopyTo(ByVal array() As HIDItem, ByVal arrayIndex As Int32) Implements ICollection(Of HIDItem).CopyTo
        SyncLock Me.SyncRoot
            _List.CopyTo(array, arrayIndex)
        End SyncLock
    End Sub

    Public ReadOnly Property Count() As Int32 Implements ICollection(Of HIDItem).Count
        Get
            Return _List.Count
        End Get
    End Property

    ''' <summary>
    ''' Reports read-only even though the Friend members of this class change the contents.
    ''' </summary>
    Public ReadOnly Property IsReadOnly() As Boolean Implements ICollection(Of HIDItem).IsReadOnly
        Get
            Return True
        End Get
    End Property

    Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of HIDItem) Implements IEnumerable(Of HIDItem).GetEnumerator
        Return New HIDItemEnumerator(_List.GetEnumerator())
    End Function

    ''' <summary>
    ''' Wraps the list's non-generic enumerator so both GetEnumerator methods hand out the same
    ''' typed enumerator; it keeps the list's behaviour of throwing if the list changes during
    ''' enumeration, and enumeration itself takes no lock.
    ''' </summary>
    Private Class HIDItemEnumerator
        Implements IEnumerator(Of HIDItem)
        Public Sub New(ByVal enumerator As IEnumerator)
            _Enumerator = enumerator
        End Sub
        Private _Enumerator As IEnumerator

        Public ReadOnly Property Current() As HIDItem Implements IEnumerator(Of HIDItem).Current
            Get
                Return CType(_Enumerator.Current, HIDItem)
            End Get
        End Property

        Private ReadOnly Property System_Collections_IEnumerator_Current() As Object Implements IEnumerator.Current
            Get
                Return Current
            End Get
        End Property

        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            Return _Enumerator.MoveNext
        End Function

        Public Sub Reset() Implements IEnumerator.Reset
            _Enumerator.Reset()
        End Sub

#Region " IDisposable Support "

        ''' <summary>
        ''' Dispose only sets this flag and releases nothing.
        ''' </summary>
        Private disposedValue As Boolean = False        ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
            End If
            Me.disposedValue = True
        End Sub

        ' Do not change or add Overridable to these methods.
        ' Put cleanup code in Dispose(ByVal disposing As Boolean).
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Backing store; Dispose sets it to Nothing, after which any member that touches it fails with
    ''' NullReferenceException.
    ''' </summary>
    Private _List As New System.Collections.Generic.List(Of HIDItem)
    Private _Parent As HIDDevice = Nothing
    ''' <summary>
    ''' Private lock object exposed through SyncRoot; the class's locking all uses it, so outside
    ''' code that locks SyncRoot also excludes the collection's own mutators.
    ''' </summary>
    Private _LockObject As New Object


    Private ReadOnly Property System_Collections_ICollection_Count() As Integer Implements System.Collections.ICollection.Count
        Get
            Return _List.Count
        End Get
    End Property

    Private Sub System_Collections_ICollection_CopyTo(ByVal array As Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
        ' The array must be an HIDItem array; DirectCast throws InvalidCastException for any other
        ' array type.
        Me.CopyTo(DirectCast(array, HIDItem()), index)
    End Sub

    Public ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
        Get
            Return _LockObject
        End Get
    End Property

    Private Function System_Collections_IList_Add(ByVal value As Object) As Integer Implements System.Collections.IList.Add
        ' Add and the following IndexOf run under one lock, so the returned index is where the
        ' DataIndex ordering placed the item.
        SyncLock Me.SyncRoot
            Me.Add(CType(value, HIDItem))
            Return Me.IndexOf(CType(value, HIDItem))
        End SyncLock
    End Function

    Private Sub System_Collections_IList_Clear() Implements System.Collections.IList.Clear
        Me.Clear()
    End Sub

    Private Function System_Collections_IList_Contains(ByVal value As Object) As Boolean Implements System.Collections.IList.Contains
        Return Me.Contains(DirectCast(value, HIDItem))
    End Function

    Private Function System_Collections_IList_IndexOf(ByVal value As Object) As Integer Implements System.Collections.IList.IndexOf
        Return Me.IndexOf(DirectCast(value, HIDItem))
    End Function

    Private Sub System_Collections_IList_Insert(ByVal index As Integer, ByVal value As Object) Implements System.Collections.IList.Insert
        Me.Insert(index, DirectCast(value, HIDItem))
    End Sub

    Public ReadOnly Property IsFixedSize() As Boolean Implements System.Collections.IList.IsFixedSize
        Get
            Return False
        End Get
    End Property

    Private ReadOnly Property System_Collections_IList_IsReadOnly() As Boolean Implements System.Collections.IList.IsReadOnly
        Get
            Return Me.IsReadOnly
        End Get
    End Property

    Private Property System_Collections_IList_Item(ByVal index As Integer) As Object Implements System.Collections.IList.Item
        Get
            Return Me.Item(index)
        End Get
        Set(ByVal value As Object)
            SyncLock Me.SyncRoot
                Me.Item(index) = DirectCast(value, HIDItem)
            End SyncLock
        End Set
    End Property

    Private Sub System_Collections_IList_Remove(ByVal value As Object) Implements System.Collections.IList.Remove
        Me.Remove(DirectCast(value, HIDItem))
    End Sub

    Private Sub System_Collections_IList_RemoveAt(ByVal index As Integer) Implements System.Collections.IList.RemoveAt
        Me.RemoveAt(index)
    End Sub

    ''' <summary>
    ''' When the changed item is a radio button whose LogicalValue is now true and ValueExists
    ''' holds, each other button with the same ReportID and RadioButtonGroup, told apart by
    ''' DataIndex, is collected under the lock. Outside it, each collected button gets
    ''' SetLogicalValueMin(False) and its own HIDItemChanged, and the changed item's event comes
    ''' last. Example: buttons with DataIndex 10, 11, 12 in one group; turning on 11 collects 10 and
    ''' 12, so events fire for 10, 12, then 11.
    ''' </summary>
    Protected Sub OnHIDItemChanged(ByVal sender As Object, ByVal e As HIDItemChangedEventArgs)
        Dim Buttons As New System.Collections.Generic.List(Of HIDItem)
        SyncLock Me.SyncRoot
            If e.ItemChanged.IsButton AndAlso e.ItemChanged.IsRadioButton Then
                If e.ItemChanged.LogicalValue Then
                    For Each Item As HIDItem In GetButtons(Me, e.ItemChanged.ReportID, e.ItemChanged.RadioButtonGroup)
                        If e.ItemChanged.DataIndex <> Item.DataIndex Then
                            If e.ItemChanged.ValueExists Then
                                If e.ItemChanged.LogicalValue Then Buttons.Add(Item)
                            End If
                        End If
                    Next
                End If
            End If
        End SyncLock
        ' Done outside the lock so code reached from here does not run while the collection lock
        ' is held.
        For Each Item As HIDItem In Buttons
            Item.SetLogicalValueMin(False)
            RaiseEvent HIDItemChanged(Me, New HIDItemCollectionChangedEventArgs(Item))
        Next
        ' For any change other than a radio button turning on, this forwarded event is the only
        ' one raised.
        RaiseEvent HIDItemChanged(Me, New HIDItemCollectionChangedEventArgs(e.ItemChanged))
    End Sub

    Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return New HIDItemEnumerator(_List.GetEnumerator())
    End Function

    ''' <summary>
    ''' Count 0 gives "No Item", 1 gives "1 Item", 3 gives "3 Items".
    ''' </summary>
    Public Overrides Function ToString() As String
        Select Case Count
            Case 0
                Return "No Item"
            Case 1
                Return "1 Item"
            Case Else
                Return Count.ToString + " Items"
        End Select
    End Function

    ''' <summary>
    ''' The shared filters accept any item list, scan it without locking and return a new list in
    ''' source order, empty when nothing matches.
    ''' </summary>
    Public Shared Function GetItems(ByVal collection As IList(Of HIDItem), ByVal ReportId As Byte) As List(Of HIDItem)
        Dim List As New System.Collections.Generic.List(Of HIDItem)
        For Each Item As HIDItem In collection
            If Item.ReportID = ReportId Then
                List.Add(Item)
            End If
        Next
        Return List
    End Function

    Public Shared Function GetItems(ByVal collection As IList(Of HIDItem), ByVal LinkUsagePage As UInt16, ByVal UsagePage As UInt16) As List(Of HIDItem)
        Dim List As New System.Collections.Generic.List(Of HIDItem)
        For Each Item As HIDItem In collection
            If Item.LinkUsagePage = LinkUsagePage AndAlso Item.UsagePage = UsagePage Then
                List.Add(Item)
            End If
        Next
        Return List
    End Function

    Public Shared Function GetItems(ByVal collection As IList(Of HIDItem), ByVal ReportId As Byte, ByVal LinkUsagePage As UInt16, ByVal UsagePage As UInt16) As List(Of HIDItem)
        Dim List As New System.Collections.Generic.List(Of HIDItem)
        For Each Item As HIDItem In collection
            If Item.ReportID = ReportId AndAlso Item.LinkUsagePage = LinkUsagePage AndAlso Item.UsagePage = UsagePage Then
                List.Add(Item)
            End If
        Next
        Return List
    End Function

    ''' <summary>
    ''' Distinct report IDs in first-seen order; items with IDs 2, 1, 2 yield 2, 1.
    ''' </summary>
    Public Shared Function GetReportIDs(ByVal collection As IList(Of HIDItem)) As List(Of Byte)
        Dim List As New System.Collections.Generic.List(Of Byte)
        For Each Item As HIDItem In collection
            If List.Contains(Item.ReportID) = False Then
                List.Add(Item.ReportID)
            End If
        Next
        Return List
    End Function

    Public Shared Function GetButtons(ByVal collection As IList(Of HIDItem), ByVal ReportId As Byte) As List(Of HIDItem)
        Dim List As New System.Collections.Generic.List(Of HIDItem)
        For Each Item As HIDItem In collection
            If Item.IsButton AndAlso Item.ReportID = ReportId Then
                List.Add(Item)
            End If
        Next
        Return List
    End Function

    Public Shared Function GetButtons(ByVal collection As IList(Of HIDItem), ByVal LinkUsagePage As UInt16, ByVal UsagePage As UInt16) As List(Of HIDItem)
        Dim List As New System.Collections.Generic.List(Of HIDItem)
        For Each Item As HIDItem In collection
            If Item.IsButton AndAlso Item.LinkUsagePage = LinkUsagePage AndAlso Item.UsagePage = UsagePage Then
                List.Add(Item)
            End If
        Next
        Return List
    End Function

    Public Shared Function GetButtons(ByVal collection As IList(Of HIDItem), ByVal ReportId As Byte, ByVal LinkCollection As UInt16, ByVal LinkUsagePage As UInt16, ByVal UsagePage As UInt16) As List(Of HIDItem)
        Dim List As New System.Collections.Generic.List(Of HIDItem)
        For Each Item As HIDItem In collection
            If Item.IsButton AndAlso Item.ReportID = ReportId AndAlso Item.LinkCollection = LinkCollection AndAlso Item.LinkUsagePage = LinkUsagePage AndAlso Item.UsagePage = UsagePage Then
                List.Add(Item)
            End If
        Next
        Return List
    End Function

    ''' <summary>
    ''' OnHIDItemChanged uses this overload to find the members of one radio group within a report.
    ''' </summary>
    Public Shared Function GetButtons(ByVal collection As IList(Of HIDItem), ByVal ReportId As Byte, ByVal RadioButtonGroup As UInt32) As List(Of HIDItem)
        Dim List As New System.Collections.Generic.List(Of HIDItem)
        For Each Item As HIDItem In collection
            If Item.IsButton AndAlso Item.ReportID = ReportId AndAlso Item.IsRadioButton AndAlso Item.RadioButtonGroup = RadioButtonGroup Then
                List.Add(Item)
            End If
        Next
        Return List
    End Function

#Region " IDisposable Support "

    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Disposal empties and drops the list but, unlike Clear, neither disposes the items nor
        ' unhooks their Changed handlers; the flag makes repeat calls do nothing.
        If Not Me.disposedValue Then
            If disposing Then
                _List.Clear()
                _List = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean).
    Friend Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
