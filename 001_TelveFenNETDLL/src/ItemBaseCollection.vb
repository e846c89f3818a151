Option Strict On
Option Explicit On
Option Infer Off

Imports System.ComponentModel
Imports System.Collections.ObjectModel
''' <summary>
''' ItemBase type restricted Collection to inherit from.
''' </summary>
''' <typeparam name="T">ItemBase base type</typeparam>
<System.SerializableAttribute()> _
Public MustInherit Class ItemBaseCollection(Of T As ItemBase)
    Inherits ItemBase
    Implements IList, IList(Of T), IEnumerable(Of T)

    ''' <summary>
    ''' Occures before an item is added to the collection
    ''' </summary>
    Public Event ItemBaseAdding As EventHandler(Of ItemBaseAddedEventArgs)
    ''' <summary>
    ''' Occures when a new item is added to the collection
    ''' </summary>
    Public Event ItemBaseAdded As EventHandler(Of ItemBaseAddedEventArgs)
    ''' <summary>
    ''' Occures before an item is removes from the collection
    ''' </summary>
    Public Event ItemBaseRemoving As EventHandler(Of ItemBaseRemovedEventArgs)
    ''' <summary>
    ''' Occures when an item is removed from the collection
    ''' </summary>
    Public Event ItemBaseRemoved As EventHandler(Of ItemBaseRemovedEventArgs)

    Private _List As New List(Of T)
    Private _AutoName As Boolean = False
    Private _DisableAutoName As Boolean = False
    Private disposedValue As Boolean = False

    ''' <summary>
    ''' Create a copy of the collection.
    ''' </summary>
    ''' <returns>The copy.</returns>
    Public MustOverride Overrides Function Clone() As Object

#Region "Properties"
    ''' <summary>
    ''' Constructor.
    ''' </summary>
    ''' <see cref="Clone"></see>
    Protected Sub New()
        ' A fixed placeholder name, for subclasses that build an empty instance, for example
        ' in Clone.
        MyBase.New("(ItemBaseCollection)")
    End Sub

    ''' <summary>
    ''' Constructor
    ''' </summary>
    Protected Sub New(ByVal name As String)
        MyBase.New(name)
    End Sub

    ''' <summary>
    ''' Indicate if items will autonamed.
    ''' </summary>
    Protected Property AutoName() As Boolean
        Get
            Return _AutoName
        End Get
        Set(ByVal value As Boolean)
            SyncLock SyncRoot
                ' Changing the flag does not rename existing items; only later adds and
                ' removes assign numeric names.
                If _AutoName <> value Then
                    If value Then
                        For Each Item As T In Me
                            RemoveHandler Item.NameChanging, AddressOf OnItemBaseNameChanging
                            AddHandler Item.NameChanging, AddressOf OnItemBaseNameChanging
                        Next
                    Else
                        For Each Item As T In Me
                            RemoveHandler Item.NameChanging, AddressOf OnItemBaseNameChanging
                            AddHandler Item.NameChanging, AddressOf OnItemBaseNameChanging
                        Next
                    End If
                    _AutoName = value
                End If
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Get or set the Item at specific index.
    ''' </summary>
    ''' <param name="index">item index.</param>
    ''' <returns>Item</returns>
    ''' <exception cref="ArgumentOutOfRangeException">Index is outside of the range of the collection.</exception>
    ''' <see cref="Insert"/>
    Default Public Property Item(ByVal index As Integer) As T Implements System.Collections.Generic.IList(Of T).Item
        Get
            SyncLock SyncRoot
                If index >= 0 And index < _List.Count Then
                    Return _List(index)
                Else
                    Throw New ArgumentOutOfRangeException("index")
                End If
            End SyncLock
        End Get
        Set(ByVal value As T)
            SyncLock SyncRoot
                If index >= 0 And index < _List.Count Then
                    ' The old item is removed first so that a replacement carrying the same
                    ' name does not fail the duplicate-name check in Insert.
                    If Remove(index) Then
                        Insert(index, value)
                    Else
                        Throw New Exception("Unable to set new item value at index=" & index.ToString & " (unable to delete old item).")
                    End If
                Else
                    Throw New ArgumentOutOfRangeException("index")
                End If
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Get or set the Item named as specified.
    ''' </summary>
    ''' <param name="name">Item name.</param>
    ''' <returns>Item</returns>
    ''' <exception cref="KeyNotFoundException">the name does not exist in the collection.</exception>
    ''' <see cref="Insert"/>
    Default Public Property Item(ByVal name As String) As T
        Get
            SyncLock SyncRoot
                For Each element As T In Me
                    ' Returns the first item with that name; names are unique only while
                    ' AutoName is off.
                    If element.Name = name Then
                        Return element
                    End If
                Next
                Throw New KeyNotFoundException("ItemBase '" & name & "' not found.")
            End SyncLock
        End Get
        Set(ByVal value As T)
            SyncLock SyncRoot
                Dim index As Integer = IndexOf(name)
                If index >= 0 Then
                    ' Same order as the index setter: removing first frees the name, and the
                    ' replacement goes back into the same slot.
                    If Remove(index) Then
                        Insert(index, value)
                    Else
                        Throw New Exception("Unable to replace an item by a new value.")
                    End If
                Else
                    Throw New KeyNotFoundException("ItemBase '" & name & "' not found.")
                End If
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Insert an item at specific index.
    ''' </summary>
    ''' <param name="index">Location.</param>
    ''' <param name="Item">inserted item</param>
    ''' <exception cref="ArgumentOutOfRangeException">Index is outside of the range of the collection.</exception>
    ''' <exception cref="ItemBaseNameAlreadyExistException">Item.Name already exist.</exception>
    ''' <see cref="Remove" />
    Public Overridable Sub Insert(ByVal index As Integer, ByVal Item As T) Implements System.Collections.Generic.IList(Of T).Insert
        SyncLock SyncRoot
            Try
                AddT(Item, index)
            Catch ex As Exception
                Throw New Exception("Unable to insert item(" & If(Item Is Nothing, "Nothing", Item.ToString.Replace(vbNewLine, ", ")) & ") at index=" & index.ToString, ex)
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Remove an item at specific index.
    ''' </summary>
    ''' <param name="index">Location.</param>
    ''' <exception cref="ArgumentOutOfRangeException">Index is outside of the range of the collection.</exception>
    ''' <see cref="Insert"/>
    Public Overridable Sub RemoveAt(ByVal index As Integer) Implements System.Collections.Generic.IList(Of T).RemoveAt
        SyncLock SyncRoot
            If Not Remove(index) Then
                Throw New Exception(String.Format("Unable to remove item at index={0}", index))
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Get index of a specific item. If Item does not exist, return -1.
    ''' </summary>
    ''' <param name="item">Item.</param>
    ''' <returns>Item index.</returns>
    ''' <see cref="Add"/>
    ''' <see cref="Remove"/>
    Public Overridable Function IndexOf(ByVal item As T) As Integer Implements System.Collections.Generic.IList(Of T).IndexOf
        SyncLock SyncRoot
            Return _List.IndexOf(item)
        End SyncLock
    End Function

    ''' <summary>
    ''' Get index of a specific item.  If Item does not exist, return -1.
    ''' </summary>
    ''' <param name="name">Item name.</param>
    ''' <returns>Item index.</returns>
    Public Overridable Function IndexOf(ByVal name As String) As Integer
        SyncLock SyncRoot
            ' The first match wins, with the same rule on uniqueness as the name indexer.
            For Each item As T In _List
                If item.Name = name Then
                    Return _List.IndexOf(item)
                End If
            Next
            Return -1
        End SyncLock
    End Function

    ''' <summary>
    ''' Add an item specifying a name.
    ''' </summary>
    ''' <param name="item">New item.</param>
    ''' <exception cref="ItemBaseNameAlreadyExistException">Item.Name already exist.</exception>
    ''' <see cref="RemoveAt" />
    Public Overridable Sub Add(ByVal item As T) Implements System.Collections.Generic.ICollection(Of T).Add
        SyncLock SyncRoot
            AddT(item, Me.Count)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Add a range of a Collection at the end.
    ''' </summary>
    ''' <param name="collection">Collection to add</param>
    Public Overridable Sub AddRange(ByVal collection As IEnumerable(Of T))
        Dim tmp As ItemBaseCollection(Of T) = Nothing
        SyncLock SyncRoot
            Try
                ' CType returns Nothing for a Nothing argument, so passing Nothing adds
                ' nothing. Any other type that is not an ItemBaseCollection falls back to
                ' adding items one at a time.
                tmp = CType(collection, ItemBaseCollection(Of T))
            Catch ex As InvalidCastException
                For Each Item As T In collection
                    Me.Add(Item)
                Next Item
                Exit Sub
            End Try
            If tmp IsNot Nothing Then
                SyncLock tmp.SyncRoot
                    ' Items of another ItemBaseCollection are moved, not shared: each is
                    ' removed from the source first because AddT rejects items that still have
                    ' a Parent.
                    If tmp.Parent Is Nothing Then
                        Dim Item As T
                        Dim Ok As Boolean = False
                        For i As Integer = 0 To tmp.Count - 1
                            ' The first item is always taken, since each removal shifts the
                            ' rest of the source down to index 0.
                            Item = tmp(0)
                            Ok = False
                            Ok = tmp.Remove(Item)
                            If Ok Then
                                Me.Add(Item)
                            Else
                                Throw New Exception("Unable to delete an item from his collection.")
                            End If
                        Next
                        ' After the move the source must be empty; anything left would be an
                        ' item that stayed attached there.
                        If tmp.Count <> 0 Then Throw New Exception("Internal Error, Unable to delete an item from a collection.")
                    Else
                        Throw New NotSupportedException("this collection exists in another collection.")
                    End If
                End SyncLock
            End If
        End SyncLock
    End Sub

    Private Sub AddT(ByVal Item As T, ByVal index As Integer)
        If Item Is Nothing Then
            Throw New NotSupportedException("Item can't be nothing.")
        End If
        ' The item lock is taken before the collection lock. Clear takes them in the opposite
        ' order, so both orders occur in this class.
        SyncLock Item.SyncRoot
            ' An item may belong to one collection at a time, and Parent records which one.
            ' Detach it with Remove before adding it anywhere else.
            If Item.Parent IsNot Nothing AndAlso Item.Parent.Equals(Me) Then
                Throw New NotSupportedException("this item already exists in this collection.")
            ElseIf Not Item.Parent Is Nothing Then
                Throw New NotSupportedException("this item exists in another collection.")
            Else
                SyncLock SyncRoot
                    ' Duplicate names are rejected only when AutoName is off, because with
                    ' AutoName every name is replaced by its position anyway.
                    If Me.Contains(Item.Name) = True And _AutoName = False Then
                        Throw New ItemBaseNameAlreadyExistException(Item.Name)
                    End If
                    If index <= _List.Count Then
                        Dim argsRemove As New ItemBaseAddingEventArgs(Item)
                        ' Handlers may set Cancel; the add then fails with their
                        ' CancelException as the inner exception, and nothing has been renamed
                        ' or inserted.
                        RaiseEvent ItemBaseAdding(Me, argsRemove)
                        If argsRemove.Cancel Then
                            Throw New Exception(String.Format("Unable to add item {0} (Cancelled)", Item.Name), argsRemove.CancelException)
                        Else
                            If _AutoName = True Then
                                ' With AutoName the new item takes the 1-based number of its
                                ' slot before it is inserted, and its NameChanging handler is
                                ' not attached yet, so the rename cannot be cancelled here.
                                Item.Name = (index + 1).ToString
                                ' This flag makes OnItemBaseNameChanging let the collection's
                                ' own renames through; otherwise AutoName would cancel them.
                                ' The Finally block always clears it again.
                                _DisableAutoName = True
                                Try
                                    ' Items at index and after are renamed one step ahead (i +
                                    ' 2) because the insert below shifts each of them down one
                                    ' slot. Inserting at index 1 into "1","2","3" names the
                                    ' new item "2" and renames the old items to "3" and "4".
                                    For i As Integer = index To _List.Count - 1
                                        Me.Item(i).Name = (i + 2).ToString
                                    Next
                                Catch ex As Exception
                                    Throw ex
                                Finally
                                    _DisableAutoName = False
                                End Try
                            End If
                            _List.Insert(index, Item)
                        End If
                    Else
                        Throw New ArgumentOutOfRangeException("index")
                    End If
                    ' The handler, the Parent link and the Added event come only after the
                    ' item is in the list. Handlers of ItemBaseAdded can therefore already see
                    ' it through the indexers.
                    AddHandler Item.NameChanging, AddressOf OnItemBaseNameChanging
                    Item.Parent = Me
                    RaiseEvent ItemBaseAdded(Me, New ItemBaseAddedEventArgs(Item))
                End SyncLock
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Remove an item.
    ''' </summary>
    ''' <param name="item">Item to remove.</param>
    ''' <returns>True if removed.</returns>
    ''' <see cref="Insert" />
    Public Overridable Function Remove(ByVal item As T) As Boolean Implements System.Collections.Generic.ICollection(Of T).Remove
        SyncLock SyncRoot
            Dim index As Integer = IndexOf(item)
            If index < 0 Then Return False
            Return Remove(index)
        End SyncLock
    End Function

    ''' <summary>
    ''' Remove an item.
    ''' </summary>
    ''' <param name="name">Item name to remove.</param>
    ''' <returns>True if removed.</returns>
    Public Overridable Function Remove(ByVal name As String) As Boolean
        SyncLock SyncRoot
            Return Remove(IndexOf(name))
        End SyncLock
    End Function

    ''' <summary>
    ''' Remove an item.
    ''' </summary>
    ''' <param name="index">Index Item to remove.</param>
    ''' <returns>True if removed.</returns>
    Public Overridable Function Remove(ByVal index As Integer) As Boolean
        SyncLock SyncRoot
            ' An index outside the list throws. Remove(name) passes -1 for an unknown name,
            ' so it throws ArgumentOutOfRangeException as well.
            If index >= 0 And index < Me.Count Then
                Dim Item As T
                Item = _List(index)
                Dim args As New ItemBaseRemovingEventArgs(Item)
                'Execute Removing Event.
                RaiseEvent ItemBaseRemoving(Me, args)
                If args.Cancel Then
                    Throw New Exception(String.Format("Unable to remove item {0} (Cancelled)", Item.Name), args.CancelException)
                ElseIf _List.Remove(Item) Then
                    RemoveHandler Item.NameChanging, AddressOf OnItemBaseNameChanging
                    ' Clearing Parent is what lets the item be added to this or another
                    ' collection again.
                    Item.Parent = Nothing
                    RaiseEvent ItemBaseRemoved(Me, New ItemBaseRemovedEventArgs(Item))
                    If _AutoName = True Then
                        _DisableAutoName = True
                        Try
                            ' After the list closes the gap, items from the removed index
                            ' onward are renumbered to their new 1-based positions. Removing
                            ' index 0 from "1","2","3" renames the rest to "1" and "2".
                            For i As Integer = index To Me.Count - 1
                                Me.Item(i).Name = (i + 1).ToString
                            Next
                        Catch ex As Exception
                            Throw ex
                        Finally
                            _DisableAutoName = False
                        End Try
                    End If
                    Return True
                Else
                    Return False
                End If
            Else
                Throw New ArgumentOutOfRangeException("index")
            End If
        End SyncLock
    End Function

    ''' <summary>
    ''' Remove all items form the collection.
    ''' </summary>
    Public Overridable Sub Clear() Implements System.Collections.Generic.ICollection(Of T).Clear
        Dim Item As T
        SyncLock SyncRoot
            Dim LastAutoName As Boolean
            LastAutoName = _AutoName
            ' Items are removed from the end so that, with AutoName, no remaining item needs
            ' renumbering. Each removal raises the usual events, and a cancelled one stops
            ' Clear with the earlier items already removed.
            While Count > 0
                Item = _List(_List.Count - 1)
                SyncLock Item.SyncRoot
                    Remove(Item)
                End SyncLock
            End While
            _List.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Indicate if an item exists into the collection.
    ''' </summary>
    ''' <param name="Item">Searched item.</param>
    ''' <returns>True if exists.</returns>
    Public Overridable Function Contains(ByVal item As T) As Boolean Implements System.Collections.Generic.ICollection(Of T).Contains
        ' Nothing is never in the list, so it is answered without taking a lock.
        If item Is Nothing Then Return False
        SyncLock SyncRoot
            Return _List.Contains(item)
        End SyncLock
    End Function

    ''' <summary>
    ''' Indicate if an item exists into the collection.
    ''' </summary>
    ''' <param name="name">Searched item name.</param>
    ''' <returns>True if exists.</returns>
    Public Overridable Function Contains(ByVal name As String) As Boolean
        SyncLock SyncRoot
            For Each Item As T In Me
                SyncLock Item.SyncRoot
                    If Item.Name = name Then
                        Return True
                    End If
                End SyncLock
            Next
            Return False
        End SyncLock
    End Function

    ''' <summary>
    ''' Copy elements of the collection to an array, starting at a particular Array index.
    ''' </summary>
    ''' <param name="array">The array to fill.</param>
    ''' <param name="arrayIndex">Starting index.</param>
    Public Overridable Sub CopyTo(ByVal array() As T, ByVal arrayIndex As Integer) Implements System.Collections.Generic.ICollection(Of T).CopyTo
        If array Is Nothing Then
            Throw New System.ArgumentNullException("array()")
        ElseIf array.Rank > 1 Then
            Throw New System.ArgumentException("arrayIndex is multidimensionnal.", "arrayIndex")
        ElseIf arrayIndex > array.Length Then
            Throw New System.ArgumentOutOfRangeException("arrayIndex")
        End If
        SyncLock SyncRoot
            ' The items must fit after arrayIndex: with Count 3 and arrayIndex 2, the array
            ' needs a length of at least 5.
            If arrayIndex + Count > array.Length Then
                Throw New System.ArgumentException("array() is too small.", "array()")
            End If
            For i As Integer = 0 To Count - 1
                array(i + arrayIndex) = Item(i)
            Next i
        End SyncLock
    End Sub

    ''' <summary>
    ''' Get the number of items into the collection.
    ''' </summary>
    ''' <returns>Number of items.</returns>
    Public Overridable ReadOnly Property Count() As Integer Implements System.Collections.Generic.ICollection(Of T).Count
        Get
            Return _List.Count
        End Get
    End Property

    ''' <summary>
    ''' Get if the collection is read-only.
    ''' </summary>
    ''' <returns>Always return False.</returns>
    Public Overridable ReadOnly Property IsReadOnly() As Boolean Implements System.Collections.Generic.ICollection(Of T).IsReadOnly
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Get an enumerator offering the ability to browse the collection.
    ''' </summary>
    ''' <returns>The enumerator.</returns>
    Public Function GetEnumerator() As IEnumerator(Of T) Implements System.Collections.Generic.IEnumerable(Of T).GetEnumerator
        ' The wrapper does not lock, and List(Of T) enumerators throw
        ' InvalidOperationException on MoveNext if the list changed during enumeration.
        ' Enumerate inside SyncLock SyncRoot if other threads may modify the collection.
        Return New ItemBaseEnumerator(Of T)(_List.GetEnumerator)
    End Function

    ''' <summary>
    ''' Get an enumerator offering the ability to browse the collection.
    ''' </summary>
    ''' <returns>The enumerator.</returns>
    Public Function GetEnumerator1() As IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return New ItemBaseEnumerator(Of T)(_List.GetEnumerator)
    End Function

    Protected Sub OnInsert(ByVal index As Integer, ByVal value As Object)
        Insert(index, CType(value, T))
    End Sub

    Protected Sub OnInsertComplete(ByVal index As Integer, ByVal value As Object)
    End Sub

    Protected Sub OnSet(ByVal index As Integer, ByVal oldValue As Object, ByVal newValue As Object)
        Me.Item(index) = CType(newValue, T)
    End Sub

    Protected Sub OnSetComplete(ByVal index As Integer, ByVal oldValue As Object, ByVal newValue As Object)
    End Sub

    Protected Sub OnRemove(ByVal index As Integer, ByVal value As Object)
        RemoveAt(index)
    End Sub

    Protected Sub OnRemoveComplete(ByVal index As Integer, ByVal value As Object)
    End Sub

    Protected Sub OnClear()
        Clear()
    End Sub

    Protected Sub OnClearComplete()
    End Sub

    Protected Sub OnValidate(ByVal value As Object)
        ' Instances of subclasses of T are accepted as well, since the check uses
        ' assignability rather than exact type equality.
        If Not GetType(T).IsAssignableFrom(value.GetType) Then
            Throw New System.ArgumentException("value must be of type '" & GetType(T).Name & "'.", "value")
        End If
    End Sub

    ''' <summary>
    ''' Save to stream in XML element all object value, properties and fields.
    ''' </summary>
    ''' <param name="writer">The stream.</param>
    Public Overrides Sub WriteXml(ByVal writer As System.Xml.XmlWriter)
        SyncLock SyncRoot
            XMLHelper.Serializer.CollectionsWriteXml(Me, GetType(T).Name, writer)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Get a collection of properties and indexed properties.
    ''' </summary>
    ''' <returns>Properties collection.</returns>
    Public Overloads Function GetProperties() As PropertyDescriptorCollection
        SyncLock SyncRoot
            Dim r As PropertyDescriptorCollection
            Dim pd As PropertyDescriptor
            r = New PropertyDescriptorCollection(Nothing)

            For Each pd In MyBase.GetProperties()
                r.Add(pd)
            Next pd

            ' One descriptor per current index follows the base properties, so property
            ' browsers show the items as indexed entries. The set reflects the count at the
            ' time of the call.
            For i As Integer = 0 To Count - 1
                Dim pi As New ItemBasePropertyDescriptor(Of T)(Me, i)
                r.Add(pi)
            Next

            Return r
        End SyncLock
    End Function

#End Region

#Region "IList Implementation"
    Private ReadOnly Property ICollection_Count() As Integer Implements ICollection.Count
        Get
            Return Count
        End Get
    End Property

    Private Sub ICollection_CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements ICollection.CopyTo
        ' Only arrays of T or of a type derived from T convert; other array types throw
        ' InvalidCastException.
        CopyTo(CType(array, T()), index)
    End Sub

    Private ReadOnly Property ICollection_IsSynchronized() As Boolean Implements ICollection.IsSynchronized
        Get
            Return MyBase.IsSynchronized
        End Get
    End Property

    Private ReadOnly Property ICollection_SyncRoot() As Object Implements ICollection.SyncRoot
        Get
            Return MyBase.SyncRoot
        End Get
    End Property

    Private Function IList_Add(ByVal value As Object) As Integer Implements IList.Add
        SyncLock SyncRoot
            AddT(CType(value, T), _List.Count)
            ' AddT always appends at the end here, so the new item's index is the last one.
            Return _List.Count - 1
        End SyncLock
    End Function

    Private Sub IList_Clear() Implements IList.Clear
        Clear()
    End Sub

    Private Function IList_Contains(ByVal value As Object) As Boolean Implements IList.Contains
        Return Contains(CType(value, T))
    End Function

    Private Function IList_IndexOf(ByVal value As Object) As Integer Implements IList.IndexOf
        Return IndexOf(CType(value, T))
    End Function

    Private Sub IList_Insert(ByVal index As Integer, ByVal value As Object) Implements IList.Insert
        Insert(index, CType(value, T))
    End Sub

    Private ReadOnly Property IList_IsFixedSize() As Boolean Implements IList.IsFixedSize
        Get
            Return False
        End Get
    End Property

    Private ReadOnly Property IList_IsReadOnly() As Boolean Implements IList.IsReadOnly
        Get
            Return IsReadOnly
        End Get
    End Property

    Private Property IList_Item(ByVal index As Integer) As Object Implements IList.Item
        Get
            Return Item(index)
        End Get
        Set(ByVal Value As Object)
            Item(index) = CType(Value, T)
        End Set
    End Property

    Private Sub IList_Remove(ByVal value As Object) Implements IList.Remove
        Remove(CType(value, T))
    End Sub

    Private Sub IList_RemoveAt(ByVal index As Integer) Implements IList.RemoveAt
        RemoveAt(index)
    End Sub
#End Region

    ''' <summary>
    ''' Occures when an item change its name.
    ''' </summary>
    ''' <param name="sender">Renamed item.</param>
    ''' <param name="e">Name change event arguments.</param>
    ''' <remarks>
    ''' Cancel the change when AutoName property is True
    ''' or when the new Name already exists.
    ''' </remarks>
    Protected Sub OnItemBaseNameChanging(ByVal sender As Object, ByVal e As ItemBaseNameChangingEventArgs)
        SyncLock SyncRoot
            ' The collection's own renumbering sets _DisableAutoName so that none of these
            ' checks apply to it.
            If Not _DisableAutoName Then
                If _AutoName Then
                    e.Cancel = True
                    e.CancelException = New Exception("Name is readonly in this collection (AutoName=true)")
                Else
                    ' The check runs against the current names, so renaming an item to the
                    ' name it already has is also rejected.
                    If Me.Contains(e.NewName) Then
                        e.Cancel = True
                        e.CancelException = New ItemBaseNameAlreadyExistException(e.NewName)
                    End If
                End If
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Get a string that represents the current number of items into the collection.
    ''' </summary>
    ''' <returns>A string that represents the current number of items into the object.</returns>
    Public Overrides Function ToString() As String
        ' Produces "No Item", "1 Item" or, for example, "3 Items".
        Dim str As String = ""
        SyncLock SyncRoot
            Select Case Count
                Case 0
                    str = "No Item"
                Case 1
                    str = "1 Item"
                Case Else
                    str = Count.ToString & " Items"
            End Select
        End SyncLock
        Return str
    End Function

    ''' <summary>
    ''' Clear detaches every item (Parent set to Nothing) so that the items survive disposal of
    ''' the collection and can be added elsewhere.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                Clear()
            End If
            MyBase.Dispose(disposing)
        End If
        Me.disposedValue = True
    End Sub

    Public Overrides Sub Dispose()
        Dispose(True)
        ' Dispose(True) has already done the cleanup, so finalization is not needed.
        GC.SuppressFinalize(Me)
    End Sub

    Private Class ItemBaseEnumerator(Of Ty As ItemBase)
        Implements System.Collections.Generic.IEnumerator(Of Ty)

        Private _Enumerator As System.Collections.IEnumerator


        Public Sub New(ByVal enumerator As System.Collections.IEnumerator)
            _Enumerator = enumerator
        End Sub

        Public ReadOnly Property Current() As Ty Implements System.Collections.Generic.IEnumerator(Of Ty).Current
            Get
                ' Every element comes from a List(Of T), so the cast to Ty holds whenever Ty
                ' matches T, as it does in GetEnumerator.
                Return CType(_Enumerator.Current, Ty)
            End Get
        End Property

        Private ReadOnly Property System_Collections_IEnumerator_Current() As Object Implements System.Collections.IEnumerator.Current
            Get
                Return _Enumerator.Current
            End Get
        End Property

        Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
            Return _Enumerator.MoveNext()
        End Function

        Public Sub Reset() Implements System.Collections.IEnumerator.Reset
            _Enumerator.Reset()
        End Sub

        Private disposedValue As Boolean = False        ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
            End If
            Me.disposedValue = True
        End Sub

#Region " IDisposable Support "
        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class
End Class

''' <summary>
''' ItemBase Collection to inherit from.
''' </summary>
Public MustInherit Class ItemBaseCollection
    Inherits ItemBaseCollection(Of ItemBase)

    ''' <summary>
    ''' A non-generic base that fixes T to ItemBase, so subclasses can hold any ItemBase.
    ''' </summary>
    Public MustOverride Overrides Function Clone() As Object

    Protected Sub New()
    End Sub

    Protected Sub New(ByVal name As String)
        MyBase.New(name)
    End Sub
End Class
