' Describes one controller found by a plugin: which plugin found it, its name and unique
' identifier, its connection state and whether it is plugged in. Apart from IsPlugged, these
' values are fixed once constructed, either given one by one or taken as a snapshot of an existing
' Controller. Clone copies the private fields under the object's lock, so the copy reflects a
' single moment.
Namespace Controllers
    Public Class DetectedController
        Inherits ItemBase

        Private _PluginName As String = ""
        Private _UniqueIdentifier As String
        Private _state As Controller.StateType = Controller.StateType.Disconnected
        Private _IsPlugged As Boolean = False
        Private _FriendlyName As String


        ''' <summary>
        ''' Placeholder values: plugin '(Unknown)', an empty identifier, Disconnected and not
        ''' plugged. Clone starts from these before overwriting the fields.
        ''' </summary>
        Public Sub New()
            Me.New("(Unknown)", "(DetectedController)", "", Controller.StateType.Disconnected, False)
        End Sub
        Public Sub New(ByVal PluginName As String, ByVal Name As String, ByVal UniqueIdentifier As String, ByVal state As Controller.StateType, ByVal isPlugged As Boolean)
            MyBase.New(Name)
            Me._PluginName = PluginName
            Me._UniqueIdentifier = UniqueIdentifier
            Me._state = state
            Me._IsPlugged = isPlugged
        End Sub
        ''' <summary>
        ''' Takes the name, plugin, identifier and state from the controller as they are at this
        ''' moment. IsPlugged keeps its False initializer, so callers must set it afterwards when
        ''' needed.
        ''' </summary>
        Public Sub New(ByVal Cont As Controller)
            MyBase.New(Cont.Name)
            Me._PluginName = Cont.PluginName
            Me._UniqueIdentifier = Cont.UniqueIdentifier
            Me._state = Cont.State
        End Sub


        Public ReadOnly Property UniqueIdentifier As String
            Get
                Return Me._UniqueIdentifier
            End Get
        End Property
        Public ReadOnly Property PluginName As String
            Get
                Return Me._PluginName
            End Get
        End Property

        Public Overrides ReadOnly Property State() As Controller.StateType
            Get
                Return Me._state
            End Get
        End Property
        Public Property IsPlugged As Boolean
            Get
                Return Me._IsPlugged
            End Get
            Set(ByVal value As Boolean)
                Me._IsPlugged = value
            End Set
        End Property

        Public Overrides Function Clone() As Object
            Dim cloned As DetectedController = New DetectedController()
            SyncLock SyncRoot()
                MyBase.CloneDataTo(cloned)
                With cloned
                    ._PluginName = Me._PluginName
                    ._UniqueIdentifier = Me._UniqueIdentifier
                    ._state = Me._state
                    ._IsPlugged = Me._IsPlugged
                    ._FriendlyName = Me._FriendlyName
                End With
            End SyncLock
            Return cloned
        End Function
    End Class
End Namespace
