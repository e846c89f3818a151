Imports System.ComponentModel
Imports System.Xml.Serialization
Imports TelveFenNET_DLL.Actionners
Imports TelveFenNET_DLL.Actionners.Midi
Imports TelveFenNET_DLL.Actionners.Composants
Imports TelveFenNET_DLL.Controllers.Options
Imports TelveFenNET_DLL.Controllers.Presets

Namespace Controllers

    ''' <summary>
    ''' Base of every controller a plugin creates: its state and plug state, its options and presets,
    ''' its real composants (the device) and virtual composants (the selected preset), and the MIDI
    ''' notes that go in and out.
    ''' </summary>
    <Serializable()> _
    Public MustInherit Class Controller
        Inherits ItemBase

        ''' <summary>
        ''' SetState compares these values for equality only; no code here relies on their order.
        ''' </summary>
        Public Enum StateType As Integer
            Disconnected = 0
            Disconnecting = 1
            Connecting = 2
            Connected = 3
        End Enum

#Region " Events "
        Public Event Message As EventHandler(Of ControllerMessageEventArgs)
        Public Event Connecting As EventHandler(Of EventArgs)
        Public Event Connected As EventHandler(Of EventArgs)
        Public Event ConnectionError As EventHandler(Of ControllerConnectionErrorEventArgs)
        Public Event Disconnecting As EventHandler(Of EventArgs)
        Public Event Disconnected As EventHandler(Of EventArgs)
        Public Event PlugStateChanged As EventHandler(Of ControllerPlugStateChangedEventArgs)
        Public Event MidiNoteToOut As EventHandler(Of MidiNoteReceivedEventArgs)
#End Region

#Region " Fields "
        Private _PluginName As String
        Private _UniqueIdentifier As String
        Private _State As StateType = StateType.Disconnected
        Private _PlugState As PlugStateType = PlugStateType.IsUnplug
        Private _AutoReconnect As Boolean = False
        ''' <summary>
        ''' Set only by SetPowerModeSuspend, so a resume reconnects only a controller that was
        ''' Connected when suspended.
        ''' </summary>
        Private _ConnectedBeforeSuspend As Boolean = False
        Private _Options As ControllerOptionCollection
        ''' <summary>
        ''' WithEvents so OnPresetSelectedChanged is bound to the preset collection's
        ''' PresetSelectedChanged event.
        ''' </summary>
        Private WithEvents _Presets As ControllerPresetCollection
        Private _RealComposants As ComposantCollection
        Private _VirtualComposants As ComposantCollection
        ''' <summary>
        ''' The NoteEvents of the virtual composants that take notes in, by their path.
        ''' </summary>
        Private _NotesIn As New Dictionary(Of String, KeyValuePair(Of Composant, NoteEvent))
#End Region

        ''' <summary>
        ''' Clone creates derived types with a single unique-identifier argument, so each derived
        ''' type needs such a constructor besides passing these three on.
        ''' </summary>
        Public Sub New(ByVal pluginName As String, ByVal name As String, ByVal uniqueIdentifier As String)
            MyBase.New(name)
            _PluginName = pluginName
            _UniqueIdentifier = uniqueIdentifier

            ' All four exist before any gets its parent: setting a parent looks at VirtualComposants.
            _Options = New ControllerOptionCollection("Options")
            _Presets = New ControllerPresetCollection("Presets")
            _RealComposants = New ComposantCollection("RealComposants")
            _VirtualComposants = New ComposantCollection("VirtualComposants")
            _Options.Parent = Me
            _Presets.Parent = Me
            _RealComposants.Parent = Me
            _VirtualComposants.Parent = Me
        End Sub

#Region " Properties "
        <Category("Controller")> _
        Public ReadOnly Property PluginName() As String
            Get
                Return _PluginName
            End Get
        End Property

        <Category("Controller")> _
        Public ReadOnly Property UniqueIdentifier() As String
            Get
                Return _UniqueIdentifier
            End Get
        End Property

        <Category("Behavior")> _
        Public Overrides ReadOnly Property State() As StateType
            Get
                Return _State
            End Get
        End Property

        <Category("Behavior")> _
        Public ReadOnly Property PlugState() As PlugStateType
            Get
                Return _PlugState
            End Get
        End Property

        ''' <summary>
        ''' When set, a connected controller that is unplugged waits in its collection and is
        ''' connected again when the device is back.
        ''' </summary>
        <Category("Behavior"), XmlAttribute()> _
        Public Property AutoReconnect() As Boolean
            Get
                Return _AutoReconnect
            End Get
            Set(ByVal value As Boolean)
                _AutoReconnect = value
            End Set
        End Property

        <XmlArray(), Browsable(False)> _
        Public ReadOnly Property Options() As ControllerOptionCollection
            Get
                Return _Options
            End Get
        End Property

        <XmlArray(), Browsable(False)> _
        Public ReadOnly Property Presets() As ControllerPresetCollection
            Get
                Return _Presets
            End Get
        End Property

        <XmlArray(), Browsable(False)> _
        Public ReadOnly Property RealComposants() As ComposantCollection
            Get
                Return _RealComposants
            End Get
        End Property

        <XmlArray(), Browsable(False)> _
        Public ReadOnly Property VirtualComposants() As ComposantCollection
            Get
                Return _VirtualComposants
            End Get
        End Property
#End Region

#Region " State "
        ''' <summary>
        ''' Raises StateChanged on a change, and Connecting or Disconnecting on entering those states.
        ''' </summary>
        Public Sub SetState(ByVal newState As StateType)
            SyncLock SyncRoot
                ' Setting the current state again returns before SendState or any event, so
                ' repeated calls are silent.
                If _State = newState Then Exit Sub
                _State = newState
                ' Connecting and Disconnecting are raised after the lock is released; Connected
                ' and Disconnected are not raised here but by Connect and Disconnect.
                SendState(Me, newState)
            End SyncLock
            Select Case newState
                Case StateType.Connecting : RaiseEvent Connecting(Me, New EventArgs)
                Case StateType.Disconnecting : RaiseEvent Disconnecting(Me, New EventArgs)
            End Select
        End Sub

        Protected Sub SetPlugState(ByVal sender As Object, ByVal newPlugState As PlugStateType)
            SyncLock SyncRoot
                ' A repeated plug state raises nothing, as with SetState.
                If _PlugState = newPlugState Then Exit Sub
                _PlugState = newPlugState
            End SyncLock
            RaiseEvent PlugStateChanged(Me, New ControllerPlugStateChangedEventArgs(Me, newPlugState))
        End Sub

        ''' <summary>
        ''' Plugins call this once their device is ready: the controller becomes Connected and plugged.
        ''' </summary>
        Public Overridable Function Connect() As Boolean
            ' Order matters to handlers: PlugStateChanged(IsPlug) fires while State still holds
            ' the old value, then the state becomes Connected, then Connected is raised. From
            ' Disconnected: PlugStateChanged, state change, Connected.
            SetPlugState(Me, PlugStateType.IsPlug)
            SetState(StateType.Connected)
            RaiseEvent Connected(Me, New EventArgs)
            Return True
        End Function

        ''' <summary>
        ''' Plugins call this once their device is closed.
        ''' </summary>
        Public Overridable Function Disconnect() As Boolean
            ' From Connected this passes through Disconnecting then Disconnected. From
            ' Disconnected both SetState calls return early, yet the Disconnected event below is
            ' still raised.
            If _State <> StateType.Disconnected Then SetState(StateType.Disconnecting)
            SetState(StateType.Disconnected)
            RaiseEvent Disconnected(Me, New EventArgs)
            Return True
        End Function

        Public Overridable Sub SetPowerModeSuspend()
            ' Whether the controller was connected is recorded before Disconnect changes the
            ' state, since afterward it reads Disconnected.
            _ConnectedBeforeSuspend = (_State = StateType.Connected)
            If _ConnectedBeforeSuspend Then Disconnect()
        End Sub

        Public Overridable Sub SetPowerModeResume()
            ' Clearing the flag after use makes a second resume without a suspend do nothing.
            If _ConnectedBeforeSuspend Then Connect()
            _ConnectedBeforeSuspend = False
        End Sub
#End Region

#Region " Messages "
        Public Sub SendMessage(ByVal message As String)
            RaiseEvent Message(Me, New ControllerMessageEventArgs(message))
        End Sub

        Public Sub SendConnectionError(ByVal ex As Exception)
            RaiseEvent ConnectionError(Me, New ControllerConnectionErrorEventArgs(ex))
        End Sub

        ''' <summary>
        ''' Texts that describe the controller, by topic. Plugins add their own topic.
        ''' </summary>
        Public Overridable Function GetInformations() As Dictionary(Of String, String)
            ' Keyed by topic; overrides add their own entries.
            Dim infos As New Dictionary(Of String, String)
            SyncLock SyncRoot
                Dim txt As String = "Controller" & Environment.NewLine
                txt &= "    Name=" & Name & Environment.NewLine
                txt &= "    Plugin Name=" & _PluginName & Environment.NewLine
                txt &= "    Unique Identifier=" & _UniqueIdentifier & Environment.NewLine
                txt &= "    Description=" & Description & Environment.NewLine
                ' The "g" format gives the enum's name, for example "Connected" for 3.
                txt &= "    State=" & _State.ToString("g") & Environment.NewLine
                txt &= "    Plug State=" & _PlugState.ToString("g") & Environment.NewLine
                txt &= "    Auto Reconnect=" & _AutoReconnect.ToString & Environment.NewLine
                If _Presets.PresetSelected Is Nothing Then
                    txt &= "    Preset=[None]" & Environment.NewLine
                Else
                    txt &= "    Preset=" & _Presets.PresetSelected.Name & Environment.NewLine
                End If
                ' Dictionary.Add throws on a duplicate key, so an override must not add another
                ' "Controller" entry.
                infos.Add("Controller", txt)
            End SyncLock
            Return infos
        End Function
#End Region

#Region " Midi notes "
        Public Sub AddNotesIn(ByVal comp As Composant, ByVal noteEvent As NoteEvent)
            ' The lock is on the dictionary, not SyncRoot, so note routing does not wait on the
            ' controller's state changes.
            SyncLock _NotesIn
                ' The indexer replaces any entry with the same NoteEvent path, so each path holds
                ' one entry and a repeated add does not throw.
                _NotesIn(noteEvent.Path) = New KeyValuePair(Of Composant, NoteEvent)(comp, noteEvent)
            End SyncLock
        End Sub

        Public Sub RemoveNotesIn(ByVal path As String)
            SyncLock _NotesIn
                ' An unknown path is ignored.
                _NotesIn.Remove(path)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Hands the note once to every virtual composant that has a NoteEvent in for it.
        ''' </summary>
        Public Overridable Sub SendMidiNoteIn(ByVal note As MidiNote)
            ' Deduplicates composants: if one composant has two NoteEvents that both match a note,
            ' it still receives the note once.
            Dim comps As New List(Of Composant)
            SyncLock _NotesIn
                For Each kvp As KeyValuePair(Of Composant, NoteEvent) In _NotesIn.Values
                    ' Any Compare result other than MidiNoteIsDifferent counts as a match.
                    If Not comps.Contains(kvp.Key) AndAlso kvp.Value.Compare(kvp.Key, note) <> NoteEvent.TestNoteType.MidiNoteIsDifferent Then comps.Add(kvp.Key)
                Next
            End SyncLock
            ' Composants are called after the loop and lock end, so a handler that adds or removes
            ' note entries does not change the dictionary while it is being enumerated.
            For Each comp As Composant In comps
                comp.SendMidiNoteIn(note)
            Next
        End Sub

        ''' <summary>
        ''' A real composant's notes go out only while no preset maps the device.
        ''' </summary>
        Protected Friend Overridable Sub SendRealComposantChange(ByVal sender As Composant, ByVal e As ComposantChangeEventArgs)
            ' While a preset is selected, real composant changes send nothing out; only virtual
            ' ones do. Changes without a note are dropped in both methods.
            If _Presets.PresetSelected Is Nothing AndAlso e.NewNote IsNot Nothing Then
                RaiseEvent MidiNoteToOut(Me, New MidiNoteReceivedEventArgs(e.NewNote, sender, e.Event))
            End If
        End Sub

        Protected Friend Overridable Sub SendVirtualComposantChange(ByVal sender As Composant, ByVal e As ComposantChangeEventArgs)
            If e.NewNote IsNot Nothing Then
                RaiseEvent MidiNoteToOut(Me, New MidiNoteReceivedEventArgs(e.NewNote, sender, e.Event))
            End If
        End Sub
#End Region

        ''' <summary>
        ''' The selected preset builds the virtual composants; with no preset there are none.
        ''' </summary>
        Private Sub OnPresetSelectedChanged(ByVal sender As Object, ByVal e As ControllerPresetCollectionPresetSelectedChanged) Handles _Presets.PresetSelectedChanged
            SyncLock SyncRoot
                ' Deselecting the preset empties the virtual composants; selecting one lets that
                ' preset build them.
                If e.NewPresetSelected Is Nothing Then
                    _VirtualComposants.Clear()
                Else
                    e.NewPresetSelected.InitVirtualComposants()
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' A new controller of the same type for the same device, with this one's name and settings.
        ''' </summary>
        Public Overrides Function Clone() As Object
            ' A derived type without a public constructor taking the unique identifier makes
            ' Activator.CreateInstance throw. State and PlugState are not copied here; only
            ' _AutoReconnect is copied beyond CloneDataTo.
            Dim cloned As Controller = CType(Activator.CreateInstance(Me.GetType(), _UniqueIdentifier), Controller)
            SyncLock SyncRoot
                CloneDataTo(cloned)
                cloned._AutoReconnect = _AutoReconnect
            End SyncLock
            Return cloned
        End Function

        Private disposedValue As Boolean = False

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            ' Disposal of owned objects happens once and only on the disposing path; the flag is
            ' set either way.
            If Not disposedValue AndAlso disposing Then
                ' Disconnecting first lets Disconnecting and Disconnected handlers run while the
                ' collections still exist.
                If _State <> StateType.Disconnected Then Disconnect()
                _Presets.Dispose()
                _VirtualComposants.Dispose()
                _RealComposants.Dispose()
                _Options.Dispose()
            End If
            disposedValue = True
            ' The base dispose runs on every call, including repeated ones.
            MyBase.Dispose(disposing)
        End Sub

    End Class

End Namespace
