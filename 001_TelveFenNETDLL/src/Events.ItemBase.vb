''' <summary>
''' Defines the event-argument classes for item changes: adding, removing, renaming, enabling,
''' moving to a new parent and path, controller state and virtual state. Each Changed class stores
''' its payload once, in its constructor, and exposes it read-only. Each Changing class inherits the
''' payload of its matching Changed class and adds a writable Cancel flag, which starts False, and a
''' writable CancelException, which starts Nothing. The controller-state and virtual-state classes
''' have no Changing counterpart here.
''' </summary>
Public Class ItemBaseAddedEventArgs
    Inherits EventArgs

#Region " Local Variables & Classes "

    Private _newItemBase As ItemBase

#End Region


    Public Sub New(ByVal newItemBase As ItemBase)
        _newItemBase = newItemBase
    End Sub

#Region " Properties "

    Public ReadOnly Property NewItemBase() As ItemBase
        Get
            Return _newItemBase
        End Get
    End Property

#End Region

End Class

''' <summary>
''' Adds only the two cancel members to ItemBaseAddedEventArgs, so NewItemBase stays read-only for
''' handlers while Cancel and CancelException stay writable.
''' </summary>
Public Class ItemBaseAddingEventArgs
    Inherits ItemBaseAddedEventArgs

#Region " Local Variables & Classes "

    Private _Cancel As Boolean = False
    Private _CancelException As Exception = Nothing

#End Region

    Public Sub New(ByVal newItemBase As ItemBase)
        MyBase.New(newItemBase)
    End Sub

#Region " Properties "

    ''' <summary>
    ''' A plain flag with no checks. Any code holding this instance can set it back to False after
    ''' another handler set it to True.
    ''' </summary>
    Public Property Cancel() As Boolean
        Get
            Return _Cancel
        End Get
        Set(ByVal value As Boolean)
            _Cancel = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing here links this to Cancel, so setting one leaves the other unchanged.
    ''' </summary>
    Public Property CancelException() As Exception
        Get
            Return _CancelException
        End Get
        Set(ByVal value As Exception)
            _CancelException = value
        End Set
    End Property

#End Region

End Class

''' <summary>
''' NewState is the enabled value being applied, and it is fixed at construction.
''' </summary>
Public Class ItemBaseEnabledChangedEventArgs
    Inherits EventArgs

#Region " Local Variables & Classes "

    Private _newState As Boolean

#End Region

    Public Sub New(ByVal newState As Boolean)
        _newState = newState
    End Sub

#Region " Properties "

    Public ReadOnly Property NewState() As Boolean
        Get
            Return _newState
        End Get
    End Property

#End Region

End Class

''' <summary>
''' Same pattern as the adding class: the inherited NewState stays read-only, and only the cancel
''' members can be written.
''' </summary>
Public Class ItemBaseEnabledChangingEventArgs
    Inherits ItemBaseEnabledChangedEventArgs

#Region " Local Variables & Classes "

    Private _Cancel As Boolean = False
    Private _CancelException As Exception = Nothing

#End Region

    Public Sub New(ByVal newState As Boolean)
        MyBase.New(newState)
    End Sub

#Region " Properties "

    Public Property Cancel() As Boolean
        Get
            Return _Cancel
        End Get
        Set(ByVal value As Boolean)
            _Cancel = value
        End Set
    End Property

    Public Property CancelException() As Exception
        Get
            Return _CancelException
        End Get
        Set(ByVal value As Exception)
            _CancelException = value
        End Set
    End Property

#End Region

End Class

''' <summary>
''' The constructor takes the new name first and the old name second. Both are strings, so passing
''' them in the wrong order compiles and silently swaps NewName and OldName.
''' </summary>
Public Class ItemBaseNameChangedEventArgs
    Inherits EventArgs

#Region " Local Variables & Classes "

    Private _newName As String
    Private _oldName As String

#End Region

    Public Sub New(ByVal newName As String, ByVal oldName As String)
        _newName = newName
        _oldName = oldName
    End Sub

#Region " Properties "

    Public ReadOnly Property NewName() As String
        Get
            Return _newName
        End Get
    End Property

    Public ReadOnly Property OldName() As String
        Get
            Return _oldName
        End Get
    End Property

#End Region

End Class

''' <summary>
''' Passes both names to the base in the same order, new name first.
''' </summary>
Public Class ItemBaseNameChangingEventArgs
    Inherits ItemBaseNameChangedEventArgs

#Region " Local Variables & Classes "

    Private _Cancel As Boolean = False
    Private _CancelException As Exception = Nothing

#End Region

    Public Sub New(ByVal newName As String, ByVal oldName As String)
        MyBase.New(newName, oldName)
    End Sub

#Region " Properties "

    Public Property Cancel() As Boolean
        Get
            Return _Cancel
        End Get
        Set(ByVal value As Boolean)
            _Cancel = value
        End Set
    End Property

    Public Property CancelException() As Exception
        Get
            Return _CancelException
        End Get
        Set(ByVal value As Exception)
            _CancelException = value
        End Set
    End Property

#End Region

End Class

''' <summary>
''' Carries the new path and the new parent together. The constructor accepts any values, including
''' Nothing, and does not check that the two agree.
''' </summary>
Public Class ItemBaseParentAndPathChangedEventArgs
    Inherits EventArgs

#Region " Local Variables & Classes "

    Private _newPath As String
    Private _newParent As ItemBase

#End Region

    Public Sub New(ByVal newPath As String, ByVal newParent As ItemBase)
        _newPath = newPath
        _newParent = newParent
    End Sub

#Region " Properties "

    Public ReadOnly Property NewPath() As String
        Get
            Return _newPath
        End Get
    End Property

    Public ReadOnly Property NewParent() As ItemBase
        Get
            Return _newParent
        End Get
    End Property

#End Region

End Class

''' <summary>
''' Adds the cancel members on top of the inherited path and parent, and forwards both unchanged.
''' </summary>
Public Class ItemBaseParentAndPathChangingEventArgs
    Inherits ItemBaseParentAndPathChangedEventArgs

#Region " Local Variables & Classes "

    Private _Cancel As Boolean = False
    Private _CancelException As Exception = Nothing

#End Region

    Public Sub New(ByVal newPath As String, ByVal newParent As ItemBase)
        MyBase.New(newPath, newParent)
    End Sub

#Region " Properties "

    Public Property Cancel() As Boolean
        Get
            Return _Cancel
        End Get
        Set(ByVal value As Boolean)
            _Cancel = value
        End Set
    End Property

    Public Property CancelException() As Exception
        Get
            Return _CancelException
        End Get
        Set(ByVal value As Exception)
            _CancelException = value
        End Set
    End Property

#End Region

End Class

''' <summary>
''' RemovedItemBase is set once in the constructor and cannot be replaced afterwards.
''' </summary>
Public Class ItemBaseRemovedEventArgs
    Inherits EventArgs

#Region " Local Variables & Classes "

    Private _removedItemBase As ItemBase

#End Region

    Public Sub New(ByVal removedItemBase As ItemBase)
        _removedItemBase = removedItemBase
    End Sub

#Region " Properties "

    Public ReadOnly Property RemovedItemBase() As ItemBase
        Get
            Return _removedItemBase
        End Get
    End Property

#End Region

End Class

''' <summary>
''' Mirrors the adding pair: the removed item is inherited read-only, and only Cancel and
''' CancelException can be written.
''' </summary>
Public Class ItemBaseRemovingEventArgs
    Inherits ItemBaseRemovedEventArgs

#Region " Local Variables & Classes "

    Private _Cancel As Boolean = False
    Private _CancelException As Exception = Nothing

#End Region

    Public Sub New(ByVal removedItemBase As ItemBase)
        MyBase.New(removedItemBase)
    End Sub

#Region " Properties "

    Public Property Cancel() As Boolean
        Get
            Return _Cancel
        End Get
        Set(ByVal value As Boolean)
            _Cancel = value
        End Set
    End Property

    Public Property CancelException() As Exception
        Get
            Return _CancelException
        End Get
        Set(ByVal value As Exception)
            _CancelException = value
        End Set
    End Property

#End Region

End Class

''' <summary>
''' The payload is a Controllers.Controller.StateType value rather than a Boolean, and no
''' cancellable class extends this one.
''' </summary>
Public Class ItemBaseStateChangedEventArgs
    Inherits EventArgs

#Region " Local Variables & Classes "

    Private _newState As Controllers.Controller.StateType

#End Region

    Public Sub New(ByVal newState As Controllers.Controller.StateType)
        _newState = newState
    End Sub

#Region " Properties "

    Public ReadOnly Property NewState() As Controllers.Controller.StateType
        Get
            Return _newState
        End Get
    End Property

#End Region

End Class

Public Class ItemBaseVirtualStateChangedEventArgs
    Inherits EventArgs

#Region " Local Variables & Classes "

    Private _IsVirtual As Boolean

#End Region

    ''' <summary>
    ''' The constructor argument, spelled NewVirtualSate, is stored unchanged and read back through
    ''' IsVirtual.
    ''' </summary>
    Public Sub New(ByVal NewVirtualSate As Boolean)
        _IsVirtual = NewVirtualSate
    End Sub

#Region " Properties "

    Public ReadOnly Property IsVirtual() As Boolean
        Get
            Return _IsVirtual
        End Get
    End Property

#End Region

End Class
