' Event payloads for option collections: an option added, an option removed, a change about to
' happen and a change completed. Only the changing payload is writable; a handler sets Cancel to
' True to veto the change. ControllerOptionCollection's Item setter reads Cancel after raising
' ItemChanging and skips both the replacement and ItemChanged when it is set. The other payloads
' only hold the option passed in.
Namespace Controllers.Options

    Public Class ControllerOptionsAddedEventArgs
        Inherits EventArgs
        Private _option As ControllerOption

        Public Sub New(ByVal newOption As ControllerOption)
            Me._option = newOption
        End Sub

        Public ReadOnly Property NewOption As ControllerOption
            Get
                Return Me._option
            End Get
        End Property
    End Class
    Public Class ControllerOptionsChangingEventArgs
        Inherits EventArgs
        Private _Cancel As Boolean = False
        Private _OldOption As ControllerOption
        Private _NewOption As ControllerOption

        ''' <summary>
        ''' OldOption is the entry currently in the collection and NewOption is the one proposed to
        ''' replace it. Cancel starts as False, so the change proceeds unless a handler sets it.
        ''' </summary>
        Public Sub New(ByVal oldOption As ControllerOption, ByVal newOption As ControllerOption)
            Me._OldOption = oldOption
            Me._NewOption = newOption
        End Sub

        Public ReadOnly Property OldOption As ControllerOption
            Get
                Return Me._OldOption
            End Get
        End Property
        Public ReadOnly Property NewOption As ControllerOption
            Get
                Return Me._NewOption
            End Get
        End Property

        Public Property Cancel As Boolean
            Get
                Return Me._Cancel
            End Get
            Set(value As Boolean)
                Me._Cancel = value
            End Set
        End Property
    End Class

    Public Class ControllerOptionsRemovedEventArgs
        Inherits EventArgs
        Private _option As ControllerOption

        Public Sub New(ByVal removedOption As ControllerOption)
            Me._option = removedOption
        End Sub

        Public ReadOnly Property RemovedOption As ControllerOption
            Get
                Return Me._option
            End Get
        End Property
    End Class

    Public Class ControllerOptionsChangedEventArgs
        Inherits EventArgs
        Private _modifiedOption As ControllerOption

        ''' <summary>
        ''' ControllerOptionCollection fills this with the option found by name after the
        ''' replacement, that is, the entry as it now stands.
        ''' </summary>
        Public Sub New(ByVal modifiedOption As ControllerOption)
            Me._modifiedOption = modifiedOption
        End Sub

        Public ReadOnly Property ModifiedOption As ControllerOption
            Get
                Return Me._modifiedOption
            End Get
        End Property
    End Class

End Namespace
