' Defines the EventArgs payloads for controller and controller-collection notifications: error and
' plain messages, a batch of detected controllers, the four connect and disconnect steps,
' connection failures, plug-state changes and a newly selected preset. Each class takes its data
' only through its constructor and exposes it through read-only properties, so a handler can read
' what was raised but cannot replace it. No class here raises events or keeps shared state. Each
' instance only carries the references it was built with.
Namespace Controllers

    ''' <summary>
    ''' Pairs a readable text with the exception behind it. Both are stored as given, so either may
    ''' be Nothing if the raiser passes Nothing.
    ''' </summary>
    Public Class ControllerCollectionErrorMessageEventArgs
        Inherits EventArgs

        Private _Message As String
        Public ReadOnly Property Message As String
            Get
                Return Me._Message
            End Get
        End Property

        Private _ex As Exception
        Public ReadOnly Property Exception As Exception
            Get
                Return Me._ex
            End Get
        End Property

        Public Sub New(ByVal message As String, ByVal newException As Exception)
            Me._Message = message
            Me._ex = newException
        End Sub
    End Class


    Public Class ControllerCollectionMessageEventArgs
        Inherits EventArgs

        Private _Message As String
        Public ReadOnly Property Message As String
            Get
                Return Me._Message
            End Get
        End Property

        Public Sub New(ByVal message As String)
            Me._Message = message
        End Sub
    End Class

    Public Class ControllerItemsDetectedEventArgs
        Inherits EventArgs

        ''' <summary>
        ''' Keeps the collection reference that was passed in. A handler that changes its items is
        ''' therefore changing that same collection object.
        ''' </summary>
        Private _items As DetectedControllerCollection
        Public ReadOnly Property Items As DetectedControllerCollection
            Get
                Return Me._items
            End Get
        End Property

        Public Sub New(ByVal items As DetectedControllerCollection)
            Me._items = items
        End Sub
    End Class

    ''' <summary>
    ''' The Connected, Connecting, Disconnected and Disconnecting classes share one shape: a single
    ''' Controller fixed at construction. Only the type and property name tell a handler which step
    ''' is being reported.
    ''' </summary>
    Public Class ControllerConnectedEventArgs
        Inherits EventArgs

        Private _Controller As Controller
        Public ReadOnly Property ControllerConnected As Controller
            Get
                Return Me._Controller
            End Get
        End Property

        Public Sub New(ByVal ContConnected As Controller)
            Me._Controller = ContConnected
        End Sub
    End Class


    Public Class ControllerConnectingEventArgs
        Inherits EventArgs

        Private _Controller As Controller
        Public ReadOnly Property ControllerConnecting As Controller
            Get
                Return Me._Controller
            End Get
        End Property

        Public Sub New(ByVal ContConnecting As Controller)
            Me._Controller = ContConnecting
        End Sub
    End Class

    Public Class ControllerDisconnectedEventArgs
        Inherits EventArgs

        Private _Controller As Controller
        Public ReadOnly Property ControllerDisconnected As Controller
            Get
                Return Me._Controller
            End Get
        End Property

        Public Sub New(ByVal ContDisconnected As Controller)
            Me._Controller = ContDisconnected
        End Sub
    End Class

    Public Class ControllerDisconnectingEventArgs
        Inherits EventArgs

        Private _Controller As Controller
        Public ReadOnly Property ControllerDisconnecting As Controller
            Get
                Return Me._Controller
            End Get
        End Property

        Public Sub New(ByVal ContDisconnecting As Controller)
            Me._Controller = ContDisconnecting
        End Sub
    End Class

    Public Class ControllerConnectionErrorEventArgs
        Inherits EventArgs
        Private _ex As Exception
        Public ReadOnly Property Exception As Exception
            Get
                Return Me._ex
            End Get
        End Property

        Public Sub New(ByVal newException As Exception)
            Me._ex = newException
        End Sub
    End Class

    ''' <summary>
    ''' Pairs the controller with the plug state it moved to. Only the new state is carried, so a
    ''' handler that needs the previous state must have recorded it earlier.
    ''' </summary>
    Public Class ControllerPlugStateChangedEventArgs
        Inherits EventArgs

        Private _newPlugState As PlugStateType
        Private _Cont As Controller

        Public Sub New(ByVal Cont As Controller, ByVal newPlugState As PlugStateType)
            Me._newPlugState = newPlugState
            Me._Cont = Cont
        End Sub

        Public ReadOnly Property NewPlugState As PlugStateType
            Get
                Return Me._newPlugState
            End Get
        End Property
        Public ReadOnly Property Controller As Controller
            Get
                Return Me._Cont
            End Get
        End Property
    End Class

    Public Class ControllerMessageEventArgs
        Inherits EventArgs

        Private _Message As String
        Public ReadOnly Property Message As String
            Get
                Return Me._Message
            End Get
        End Property

        Public Sub New(ByVal message As String)
            Me._Message = message
        End Sub
    End Class

    ''' <summary>
    ''' Serves as an event payload like the classes above. It carries only the preset now selected,
    ''' which is Nothing if the raiser passes Nothing.
    ''' </summary>
    Public Class ControllerPresetCollectionPresetSelectedChanged
        Inherits EventArgs

        Private _newPresetSelected As Presets.ControllerPreset

        Public Sub New(ByVal newPresetSelected As Presets.ControllerPreset)
            Me._newPresetSelected = newPresetSelected
        End Sub

        Public ReadOnly Property NewPresetSelected As Presets.ControllerPreset
            Get
                Return Me._newPresetSelected
            End Get
        End Property
    End Class

End Namespace
