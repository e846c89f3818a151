''' <summary>
''' Raised by a HIDItem when its logical value changes.
''' </summary>
<CLSCompliant(False)> _
Public Class HIDItemChangedEventArgs
    Inherits EventArgs

    Private _ItemChanged As HIDItem

    Public Sub New(ByVal ItemChanged As HIDItem)
        _ItemChanged = ItemChanged
    End Sub

    Public ReadOnly Property ItemChanged() As HIDItem
        Get
            Return _ItemChanged
        End Get
    End Property
End Class

''' <summary>
''' Raised by a HIDItemCollection when an item is added.
''' </summary>
<CLSCompliant(False)> _
Public Class HIDItemCollectionAddedEventArgs
    Inherits EventArgs

    Private _NewItem As HIDItem

    Public Sub New(ByVal NewItem As HIDItem)
        _NewItem = NewItem
    End Sub

    Public ReadOnly Property NewItem() As HIDItem
        Get
            Return _NewItem
        End Get
    End Property
End Class

''' <summary>
''' Raised by a HIDItemCollection when an item is removed.
''' </summary>
<CLSCompliant(False)> _
Public Class HIDItemCollectionRemovedEventArgs
    Inherits EventArgs

    Private _RemovedItem As HIDItem

    Public Sub New(ByVal RemovedItem As HIDItem)
        _RemovedItem = RemovedItem
    End Sub

    Public ReadOnly Property RemovedItem() As HIDItem
        Get
            Return _RemovedItem
        End Get
    End Property
End Class

''' <summary>
''' Raised by a HIDItemCollection when one of its items changed.
''' </summary>
<CLSCompliant(False)> _
Public Class HIDItemCollectionChangedEventArgs
    Inherits EventArgs

    Private _ItemChanged As HIDItem

    Public Sub New(ByVal ItemChanged As HIDItem)
        _ItemChanged = ItemChanged
    End Sub

    Public ReadOnly Property ItemChanged() As HIDItem
        Get
            Return _ItemChanged
        End Get
    End Property
End Class
