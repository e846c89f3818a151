''' <summary>
''' Holds the child link-collection nodes of a HID node and keeps each node's Parent in step with
''' its membership. Every way of adding a node (Add, AddRange, Insert, the Item setter and the IList
''' entry points) sets Parent to this collection. Every way of removing one sets Parent back to
''' Nothing. Add, Insert, Remove, RemoveAt and the Item setter change the list under the SyncRoot
''' lock, while Count, IndexOf and Contains read the inner List without it. Clear disposes each node
''' it removes; Remove, RemoveAt and Dispose only detach them.
''' </summary>
<CLSCompliant(False)> _
Public Class HIDLinkCollectionNodeCollection
    Implements IList(Of HIDLinkCollectionNode)
    Implements IList
    Implements IDisposable


    ''' <summary>
    ''' Friend, so only code in this assembly creates a collection, and it starts empty.
    ''' </summary>
    Friend Sub New()
    End Sub

#Region "List Implementation"
    'Internal List Variable
    Dim _List As New List(Of HIDLinkCollectionNode)

    Private _Parent As HIDLinkCollectionNode = Nothing

    ''' <summary>
    ''' Wraps the inner List's non-generic enumerator as a typed one without taking SyncRoot.
    ''' Changing the collection during a For Each makes the List enumerator throw
    ''' InvalidOperationException.
    ''' </summary>
    Private Class HIDLinkCollectionNodeEnumerator
        Implements IEnumerator(Of HIDLinkCollectionNode)
        'sets the enumerator object
        Public Sub New(ByVal enumerator As IEnumerator)
            _Enumerator = enumerator
        End Sub

        'Returns a device node
        Public ReadOnly Property Current() As HIDLinkCollectionNode Implements IEnumerator(Of HIDLinkCollectionNode).Current
            Get
                ' The wrapped enumerator yields Object, so each node has to be cast back.
                Return DirectCast(_Enumerator.Current, HIDLinkCollectionNode)
            End Get
        End Property

        Private ReadOnly Property IEnumerator_Current() As Object Implements IEnumerator.Current
            Get
                Return Current
            End Get
        End Property

        'Moves to the next item in the enumerator
        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            Return _Enumerator.MoveNext()
        End Function

        'Resets the enumerator
        Public Sub Reset() Implements IEnumerator.Reset
            _Enumerator.Reset()
        End Sub

        'The inner object
        Private _Enumerator As IEnumerator


#Region "IDisposable Support"
        ' To detect redundant calls
        Private disposedValue As Boolean = False

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    _Enumerator = Nothing
                End If
            End If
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
    ''' <summary>
    ''' List.Insert moves later nodes up by one, and an index equal to Count appends. An index
    ''' outside 0..Count throws ArgumentOutOfRangeException before Parent is touched.
    ''' </summary>
    Friend Overridable Sub Insert(ByVal index As Integer, ByVal item As HIDLinkCollectionNode) Implements IList(Of HIDLinkCollectionNode).Insert
        SyncLock Me.SyncRoot
            _List.Insert(index, item)
            item.Parent = Me
        End SyncLock
    End Sub


    ''' <summary>
    ''' Anyone can read an item, but only this assembly can set one.
    ''' </summary>
    Default Public Property Item(ByVal index As Integer) As HIDLinkCollectionNode Implements IList(Of HIDLinkCollectionNode).Item

        Get
            Return _List.Item(index)
        End Get
        Friend Set(ByVal value As HIDLinkCollectionNode)
            SyncLock Me.SyncRoot
                ' The outgoing node is detached first. An index outside 0..Count-1 throws here,
                ' before anything changes.
                _List.Item(index).Parent = Nothing
                _List.Item(index) = value
                value.Parent = Me
            End SyncLock
        End Set
    End Property

    Friend Sub RemoveAt(ByVal index As Integer) Implements IList(Of HIDLinkCollectionNode).RemoveAt

        ' The node is fetched before it is removed, because its Parent has to be cleared
        ' afterwards; this read happens outside the lock.
        Dim node As HIDLinkCollectionNode = Me.Item(index)
        SyncLock Me.SyncRoot
            _List.RemoveAt(index)
            node.Parent = Nothing
        End SyncLock
    End Sub

    Public Function IndexOf(ByVal item As HIDLinkCollectionNode) As Integer Implements IList(Of HIDLinkCollectionNode).IndexOf
        Return _List.IndexOf(item)
    End Function

    ''' <summary>
    ''' Appends at index Count. The List does not reject duplicates, so one node can appear twice.
    ''' </summary>
    Friend Sub Add(ByVal item As HIDLinkCollectionNode) Implements ICollection(Of HIDLinkCollectionNode).Add
        SyncLock Me.SyncRoot
            _List.Add(item)
            item.Parent = Me
        End SyncLock
    End Sub

    ''' <summary>
    ''' The lock is held across the whole loop so another thread cannot slip changes in between
    ''' items. The nested SyncLock in Add re-enters the same monitor on this thread and does not
    ''' block.
    ''' </summary>
    Friend Sub AddRange(ByVal list As IEnumerable(Of HIDLinkCollectionNode))
        SyncLock Me.SyncRoot
            Dim listitem As HIDLinkCollectionNode
            For Each listitem In list
                Add(listitem)
            Next listitem
        End SyncLock
    End Sub

    ''' <summary>
    ''' Contains is checked first so Parent is cleared only for an actual member. List.Remove drops
    ''' only the first occurrence of a duplicated node.
    ''' </summary>
    Friend Function Remove(ByVal item As HIDLinkCollectionNode) As Boolean Implements ICollection(Of HIDLinkCollectionNode).Remove
        SyncLock Me.SyncRoot
            If Me.Contains(item) Then
                _List.Remove(item)
                item.Parent = Nothing
                Return True
            Else
                Return False
            End If
        End SyncLock
    End Function

    ''' <summary>
    ''' Unlike Remove and RemoveAt, this disposes each node. Nodes go through RemoveAt from the
    ''' front one at a time, so each is detached before Dispose runs; with three nodes Count goes 3,
    ''' 2, 1, 0.
    ''' </summary>
    Friend Sub Clear() Implements ICollection(Of HIDLinkCollectionNode).Clear
        While Me.Count > 0
            Dim node As HIDLinkCollectionNode = Me.Item(0)
            RemoveAt(0)
            node.Dispose()
        End While

        ' By this point the loop has already emptied the list.
        _List.Clear()
    End Sub

    Public Function Contains(ByVal item As HIDLinkCollectionNode) As Boolean Implements ICollection(Of HIDLinkCollectionNode).Contains
        Return _List.Contains(item)
    End Function

    Public Overridable Sub CopyTo(ByVal array() As HIDLinkCollectionNode, ByVal arrayIndex As Integer) Implements ICollection(Of HIDLinkCollectionNode).CopyTo
        SyncLock Me.SyncRoot
            _List.CopyTo(array, arrayIndex)
        End SyncLock
    End Sub

    Public ReadOnly Property Count() As Integer Implements ICollection(Of HIDLinkCollectionNode).Count
        Get
            Return _List.Count
        End Get
    End Property

    Public ReadOnly Property IsReadOnly() As Boolean Implements ICollection(Of HIDLinkCollectionNode).IsReadOnly
        Get
            Return True
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator(Of HIDLinkCollectionNode) Implements IEnumerable(Of HIDLinkCollectionNode).GetEnumerator
        ' Each call returns a new enumerator positioned before the first node.
        Return New HIDLinkCollectionNodeEnumerator(_List.GetEnumerator())
    End Function

    Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return New HIDLinkCollectionNodeEnumerator(_List.GetEnumerator())
    End Function

    ''' <summary>
    ''' Builds a count label: 0 gives "No Item", 1 gives "1 Item", 5 gives "5 Items".
    ''' </summary>
    Overrides Function ToString() As String
        Dim itemCount As Integer = Me.Count()

        If itemCount = 0 Then
            Return "No Item"
        ElseIf itemCount = 1 Then
            Return "1 Item"
        Else
            Return itemCount.ToString() + " Items"
        End If
    End Function


    Private ReadOnly Property IList_Count() As Integer Implements ICollection.Count
        Get
            Return _List.Count
        End Get
    End Property

    Private Sub _ICollection_CopyTo(ByVal array As Array, ByVal index As Integer) Implements ICollection.CopyTo
        ' The cast needs a HIDLinkCollectionNode() array; an Object() array throws
        ' InvalidCastException.
        Me.CopyTo(DirectCast(array, HIDLinkCollectionNode()), index)
    End Sub

    Public ReadOnly Property IsSynchronized() As Boolean Implements ICollection.IsSynchronized
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' A private object, rather than Me, serves as the lock, so only code that asks for SyncRoot
    ''' can contend for it.
    ''' </summary>
    Private _LockObject As Object = New Object()
    Public ReadOnly Property SyncRoot() As Object Implements ICollection.SyncRoot
        Get
            Return _LockObject
        End Get
    End Property

    Private Function _IList_Add(ByVal value As Object) As Integer Implements IList.Add

        SyncLock SyncRoot
            Add(DirectCast(value, HIDLinkCollectionNode))

            ' IndexOf returns the first match. If the node already sat at index 0 of a two-item
            ' list, the result is 0, not the new position 2.
            Return IndexOf(DirectCast(value, HIDLinkCollectionNode))
        End SyncLock
    End Function

    Private Sub _IList_Clear() Implements IList.Clear
        Clear()
    End Sub

    Private Function _IList_Contains(ByVal value As Object) As Boolean Implements IList.Contains
        Return Contains(DirectCast(value, HIDLinkCollectionNode))
    End Function

    Private Function _IList_IndexOf(ByVal value As Object) As Integer Implements IList.IndexOf

        Return IndexOf(DirectCast(value, HIDLinkCollectionNode))
    End Function

    Private Sub _IList_Insert(ByVal index As Integer, ByVal value As Object) Implements IList.Insert
        Insert(index, DirectCast(value, HIDLinkCollectionNode))
    End Sub

    Public ReadOnly Property IsFixedSize() As Boolean Implements IList.IsFixedSize
        Get
            Return False
        End Get
    End Property

    Private ReadOnly Property IList_IsReadOnly() As Boolean Implements IList.IsReadOnly
        Get
            Return IsReadOnly
        End Get
    End Property

    Private Property _IList_Item(ByVal index As Integer) As Object Implements IList.Item
        Get
            Return Me(index)
        End Get
        Set(ByVal value As Object)
            SyncLock SyncRoot
                ' The Item setter locks again; SyncLock is re-entrant on one thread, so this
                ' nesting does not deadlock.
                Me(index) = DirectCast(value, HIDLinkCollectionNode)
            End SyncLock
        End Set
    End Property

    Private Sub _IList_Remove(ByVal value As Object) Implements IList.Remove
        ' IList.Remove has no result, so the Boolean is dropped; an absent node changes nothing.
        Remove(DirectCast(value, HIDLinkCollectionNode))
    End Sub

    Private Sub _IList_RemoveAt(ByVal index As Integer) Implements IList.RemoveAt
        RemoveAt(index)
    End Sub
#End Region

#Region "IDisposable Support"
    ' To detect redundant calls
    Private disposedValue As Boolean = False

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Nodes are only detached here, not disposed, unlike in Clear.
                For Each node As HIDLinkCollectionNode In _List
                    node.Parent = Nothing
                Next
                _List.Clear()
                _List = Nothing
            End If
        End If
        ' The flag is set even when disposing is False, so any later call does nothing.
        Me.disposedValue = True
    End Sub

    Friend Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
