' Defines an abstract control element that holds a byte value between MinValue and MaxValue and
' moves it in steps of ValueResolution, either clamping at a bound or wrapping around. Each move
' turns into Change, Up, Down, Min, Max, Start and Stop notifications. Requests made through
' Value, SetValue, SetUp, SetDown, SetMax, SetMin and the linked element all go through
' ChangeValue. ChangeValue measures a speed from the time since the previous change, hands the
' step to UpValue or DownValue, then emits Change, Max or Min notes. Every note leaves through
' SendChangeEvent, which forwards it to the controller, raises Change and mirrors it onto a linked
' element. Enabling, disabling and controller connection replay configured value and state
' changes; the element is also a container of child collections, enabling the one named for Max or
' Min when the value reaches that bound.
Namespace Actionners.Composants


''' <summary>
''' Abstract base. The XmlInclude list lets XmlSerializer handle the listed derived types when one
''' is reached through a Composant reference. The element is itself an item collection whose
''' children are ComposantCollection instances.
''' </summary>
<Serializable(), Xml.Serialization.XmlInclude(GetType(Potentiometer)), Xml.Serialization.XmlInclude(GetType(Encoder)), Xml.Serialization.XmlInclude(GetType(Led)), Xml.Serialization.XmlInclude(GetType(Button)), Xml.Serialization.XmlInclude(GetType(ExtTimer)), Xml.Serialization.XmlInclude(GetType(Group)), Xml.Serialization.XmlInclude(GetType(Folder))> Public MustInherit Class Composant
    Inherits ItemBaseCollection(Of ComposantCollection)

#Region "Attribut"
    ''' <summary>
    ''' With the default Unknown, IsInput and IsOutput are both False. Linked mirroring, linked
    ''' input and connection replays then do nothing. Within this class only CloneDataTo writes this
    ''' field.
    ''' </summary>
    Friend _IOMode As IOType = IOType.Unknown
    ''' <summary>
    ''' The enabled child collection, or Nothing. The property setter keeps the children's Enabled
    ''' flags consistent with it; CloneDataTo and Dispose write the field directly.
    ''' </summary>
    Private WithEvents _ActiveComposants As ComposantCollection = Nothing
    Friend Const _StrDefaultComposantsOnMax As String = "Max"
    ''' <summary>
    ''' Name of the child collection that ChangeValue activates when the value reaches MaxValue. If
    ''' no child has this name, ActiveComposants becomes Nothing and all children are disabled.
    ''' </summary>
    Friend _StrComposantsOnMax As String = _StrDefaultComposantsOnMax
    Friend Const _StrDefaultComposantsOnMin As String = "Min"
    ''' <summary>
    ''' Name of the child collection activated on reaching MinValue, handled the same way as the Max
    ''' label.
    ''' </summary>
    Friend _StrComposantsOnMin As String = _StrDefaultComposantsOnMin
    ''' <summary>
    ''' Current value. SetValue checks it against MinValue and MaxValue, and the bound setters clamp
    ''' it without sending notes.
    ''' </summary>
    Friend _Value As Byte
    Friend _MinValue As Byte = 0
    Friend _MaxValue As Byte = 127
    ''' <summary>
    ''' Step size. UpValue and DownValue require every move to be a multiple of it, and a zero step
    ''' makes their Mod check throw DivideByZeroException.
    ''' </summary>
    Friend _ValueResolution As Byte = 1
    ''' <summary>
    ''' When True, moving past a bound wraps to the other end instead of clamping. Linked outputs
    ''' then skip mirroring Up and Down moves as an absolute value.
    ''' </summary>
    Friend _IsEndless As Boolean = False
    ''' <summary>
    ''' Link to another element. Its change events reach OnLinkedComposant_Change, and
    ''' SendChangeEvent mirrors output events onto it.
    ''' </summary>
    Friend WithEvents _LinkedComposant As LinkedComposant
    ''' <summary>
    ''' Start/stop state. SetStart sets it and SetStop clears it. ChangeValue also sets it before
    ''' any move, silently when Start notes are not requested.
    ''' </summary>
    Friend _IsStart As Boolean = False
    ''' <summary>
    ''' Direction of the last move made with events, shared with _LastMoveIsDown. UpValue and
    ''' DownValue use the pair to detect reversals, ChangeValue uses it to decide whether to measure
    ''' speed, and SetStop clears both.
    ''' </summary>
    Friend _LastMoveIsUp As Boolean = False
    Friend _LastMoveIsDown As Boolean = False
    ''' <summary>
    ''' Note collections owned by this element; the constructor sets their Parent. NotesOut entries
    ''' decide which events produce outgoing notes, and adding or removing a Stop entry creates or
    ''' disposes _TimerOnStop.
    ''' </summary>
    Friend WithEvents _NotesIn As NoteEventCollection = New NoteEventCollection("Notes In")
    Friend WithEvents _NotesOut As NoteEventCollection = New NoteEventCollection("Notes Out")
    ''' <summary>
    ''' Flag sets naming which notifications SetEnabledChanged, SetEnabledChanging and
    ''' SetControllerStateChanged replay. _SendStateOnReverse instead chooses what a change of
    ''' direction emits.
    ''' </summary>
    Friend _SendStateOnEnabled As SendStateType = SendStateType.None
    Friend _SendStateOnDisabled As SendStateType = SendStateType.None
    Friend _SendStateOnReverse As SendStateOnReverseType = SendStateOnReverseType.None
    Friend _SendStateOnControllerConnection As SendStateType = SendStateType.None
    ''' <summary>
    ''' Single silent value change (Min, Max, one step Up or one step Down) applied on enable,
    ''' disable or controller connection, before any state is replayed.
    ''' </summary>
    Friend _ChangeValueOnEnabled As ChangeValueType = ChangeValueType.None
    Friend _ChangeValueOnDisabled As ChangeValueType = ChangeValueType.None
    Friend _ChangeValueOnControllerConnection As ChangeValueType = ChangeValueType.None
    ''' <summary>
    ''' Start or Stop transition applied without notes when the element is enabled or disabled.
    ''' </summary>
    Friend _ChangeStartStopValueOnEnabled As ChangeStartStopValueType = ChangeStartStopValueType.None
    Friend _ChangeStartStopValueOnDisabled As ChangeStartStopValueType = ChangeStartStopValueType.None
    Friend _ChangeStartStopValueOnControllerConnection As ChangeStartStopValueType = ChangeStartStopValueType.None
    ''' <summary>
    ''' One-shot timer created when a Stop note is added to NotesOut. Value changes and SetStart
    ''' rearm it, and a Stop event from it makes OnTimerOnStop_OnChange call SetStop.
    ''' </summary>
    Friend WithEvents _TimerOnStop As ExtTimer = Nothing
    ''' <summary>
    ''' Separate lock for creating, rearming, stopping and disposing _TimerOnStop.
    ''' </summary>
    Private _TimerOnStopLock As New Object
    ''' <summary>
    ''' Changes per second that count as full speed. With the default, 64 or more changes per second
    ''' yields MaxSpeed.
    ''' </summary>
    Private _NumberOfChangeForMaxSpeed As Double = 64
    ''' <summary>
    ''' Starts one minute in the past, so the first change falls outside the default one-second
    ''' speed window and gets speed 0.
    ''' </summary>
    Private _DateOfLastChange As Date = DateAdd(DateInterval.Minute, -1, Date.Now)
    ''' <summary>
    ''' Upper bound of the computed speed. It is also returned directly when two changes carry the
    ''' same tick count.
    ''' </summary>
    Private _MaxSpeed As Byte = 63
    ''' <summary>
    ''' Seconds within which a follow-up change still counts toward speed; a longer gap gives speed
    ''' 0.
    ''' </summary>
    Private _MaxTimeCalculateSpeed As Double = 1
    ''' <summary>
    ''' Cached from ParentAndPathChanged so that the parent's EnabledChanging, EnabledChanged and
    ''' StateChanged events are handled here.
    ''' </summary>
    Friend WithEvents _Parent As ItemBase = Nothing
    ''' <summary>
    ''' Controller of the parent, refreshed on every parent change. SendChangeEvent forwards notes
    ''' to it when it is not Nothing.
    ''' </summary>
    Friend WithEvents _Controller As Controllers.Controller = Nothing
    ''' <summary>
    ''' Makes the managed cleanup in Dispose run at most once.
    ''' </summary>
    Private disposedValue As Boolean = False
#End Region

    ''' <summary>
    ''' Raised by SendChangeEvent on every call made while the element is enabled.
    ''' </summary>
    Public Event Change As EventHandler(Of ComposantChangeEventArgs)
    Public Delegate Sub ReceivedMidiNoteInEventHandler(ByVal sender As Object, ByVal e As ComposantReceivedMidiNoteEventArgs)
    ''' <summary>
    ''' Raised by SendMidiNoteIn for each incoming note; nothing in this class filters the note
    ''' first.
    ''' </summary>
    Public Event ReceivedMidiNoteIn As ReceivedMidiNoteInEventHandler

    ''' <summary>
    ''' Values equal the Start and Stop bits of EventType and SendStateType.
    ''' </summary>
    Public Enum ChangeStartStopValueType As Integer
        None = 0
        Start = 8
        [Stop] = 16
    End Enum

    ''' <summary>
    ''' Used as a single choice. The Select Case blocks match exact values, so a combined value
    ''' triggers nothing.
    ''' </summary>
    Public Enum ChangeValueType As Integer
        None = 0
        Min = 2
        Max = 4
        Up = 32
        Down = 64
    End Enum

    ''' <summary>
    ''' Bit values equal those of the same names in SendStateType.
    ''' </summary>
    Public Enum EventType As Integer
        None = 0
        Change = 1
        Min = 2
        Max = 4
        Start = 8
        [Stop] = 16
        Up = 32
        Down = 64
    End Enum

    ''' <summary>
    ''' Both is 3, that is Input (1) plus Output (2). IsInput and IsOutput each accept Both.
    ''' </summary>
    Public Enum IOType As Integer
        Unknown = 0
        Input = 1
        Output = 2
        Both = 3
    End Enum

    ''' <summary>
    ''' StopBeforeReverseAndStart (3) combines the other two: Stop when the direction reverses, then
    ''' Start as the new direction begins.
    ''' </summary>
    Public Enum SendStateOnReverseType As Byte
        None = 0
        StopBeforeReverse = 1
        StartOnReverse = 2
        StopBeforeReverseAndStart = 3
    End Enum

    ''' <summary>
    ''' Flag set selecting which notifications are emitted. ChangeAndMinAndMaxAndStartAndStop is
    ''' 1+2+4+8+16 = 31. All is Int32.MaxValue, every bit except the sign bit, so it includes Up and
    ''' Down.
    ''' </summary>
    <Flags()> Public Enum SendStateType As Integer
        None = 0
        Change = 1
        Min = 2
        Max = 4
        Start = 8
        [Stop] = 16
        Up = 32
        Down = 64
        ChangeAndMinAndMaxAndStartAndStop = 31
        All = 2147483647
    End Enum

    ''' <summary>
    ''' Default name used when no name is given.
    ''' </summary>
    Public Sub New()
        Me.New("(Composant)")
    End Sub

    ''' <summary>
    ''' Claims ownership of both note collections and passes Nothing through the ActiveComposants
    ''' setter, which disables any children. It then creates the linked element with this instance
    ''' as its parent.
    ''' </summary>
    Public Sub New(ByVal name As String)
        MyBase.New(name)

        _NotesIn.Parent = Me
        _NotesOut.Parent = Me

        ' Goes through the setter, not the field, so the disable loop runs as well.
        ActiveComposants = Nothing

        _LinkedComposant = New LinkedComposant("LinkedComposant")
        _LinkedComposant.Parent = Me
    End Sub

    'Gère l'état enabled
    <ComponentModel.Category("Behavior"), ComponentModel.DefaultValue(GetType(Boolean), "True"), Xml.Serialization.XmlAttribute()> Public Overrides Property Enabled() As Boolean
        Get
            Return MyBase.Enabled
        End Get
        Set(ByVal value As Boolean)
            SyncLock SyncRoot
                ' Assigning the current value does nothing, so no changes are replayed.
                If (MyBase.Enabled <> value) Then
                    ' Order matters because SendChangeEvent only emits while Enabled is True.
                    ' Disable-time notes are therefore sent by SetEnabledChanging before the base
                    ' flag drops, and enable-time notes by SetEnabledChanged after it rises.
                    SetEnabledChanging(value)
                    MyBase.Enabled = value
                    SetEnabledChanged()
                End If
            End SyncLock
        End Set
    End Property

    'Est ce que c'est un composant d'Entrée ou de sortie
    <ComponentModel.Category("Composant")> Public ReadOnly Property IOMode() As IOType
        Get
            Return _IOMode
        End Get
    End Property

    'Est ce que la valeur est "illimité"
    <ComponentModel.Category("Behavior"), ComponentModel.DefaultValue(GetType(Boolean), "False"), Xml.Serialization.XmlAttribute()> Public Overridable Property IsEndless() As Boolean
        Get
            Return _IsEndless
        End Get
        Set(ByVal value As Boolean)
            SyncLock SyncRoot
                _IsEndless = value
            End SyncLock
        End Set
    End Property

    'Gére MaxValue, ainsi Value ne pourra aller plus haut que cette valeur
    <ComponentModel.Category("Behavior"), Xml.Serialization.XmlAttribute(), ComponentModel.DefaultValue(GetType(Byte), "127")> Public Overridable Property MaxValue() As Byte
        Get
            Return _MaxValue
        End Get
        Set(ByVal value As Byte)
            SyncLock SyncRoot
                ' Lowering the maximum below the current value clamps _Value directly, without
                ' notes; for example Value 100 with MaxValue set to 90 leaves Value 90. A maximum
                ' below MinValue throws and leaves everything as it was.
                If (value >= _MinValue) Then
                    _MaxValue = value
                    If (_Value > _MaxValue) Then
                        _Value = _MaxValue
                    End If
                Else
                    Throw New ArgumentOutOfRangeException("MaxValue", value, "Unable to set MaxValue, MaxValue is inferior to MinValue.")
                End If
            End SyncLock
        End Set
    End Property

    'Gére MinValue, ainsi Value ne pourra aller plus bas que cette valeur
    <ComponentModel.Category("Behavior"), Xml.Serialization.XmlAttribute(), ComponentModel.DefaultValue(GetType(Byte), "0")> Public Overridable Property MinValue() As Byte
        Get
            Return _MinValue
        End Get
        Set(ByVal value As Byte)
            SyncLock SyncRoot
                ' Mirror of MaxValue. Equal bounds are allowed, and a Value below the new minimum
                ' is raised to it silently.
                If (value <= _MaxValue) Then
                    _MinValue = value
                    If (_Value < _MinValue) Then
                        _Value = _MinValue
                    End If
                Else
                    Throw New ArgumentOutOfRangeException("MinValue", value, "Unable to set MinValue, MinValue is superior to MaxValue.")
                End If
            End SyncLock
        End Set
    End Property

    'La valeur courante du composant
    <ComponentModel.Category("Behavior"), Xml.Serialization.XmlAttribute()> Public Property Value() As Byte
        Get
            Return _Value
        End Get
        Set(ByVal value As Byte)
            ' Assigning Value allows every notification. SetValue throws when the value is outside
            ' MinValue..MaxValue.
            SetValue(value, SendStateType.All, SendStateType.None)
        End Set
    End Property

    'Définie qu'elle doit être le pas de changement de la valeur deu composant
    <ComponentModel.Category("Behavior"), Xml.Serialization.XmlAttribute(), ComponentModel.DefaultValue(GetType(Byte), "1")> Public Overridable Property ValueResolution() As Byte
        Get
            Return _ValueResolution
        End Get
        Set(ByVal value As Byte)
            SyncLock SyncRoot
                _ValueResolution = value
            End SyncLock
        End Set
    End Property

    'Le composant actif
    <Xml.Serialization.XmlIgnore(), ComponentModel.Browsable(False)> Public Overridable Property ActiveComposants() As ComposantCollection
        Get
            Return _ActiveComposants
        End Get
        Friend Set(ByVal value As ComposantCollection)
            SyncLock SyncRoot
                ' Nothing disables every child. Otherwise the collection must belong to this
                ' element; it is enabled and its siblings are disabled. A collection that does not
                ' belong here throws and changes nothing.
                If (value Is Nothing) Then
                    _ActiveComposants = Nothing
                    For Each Comp In Me
                        Comp.Enabled = False
                    Next
                Else
                    ' Membership is decided by Contains and Equals on the object, not by the name.
                    If (Contains(value)) Then
                        For Each Comp In Me
                            If Comp.Equals(value) Then
                                Comp.Enabled = True
                            Else
                                Comp.Enabled = False
                            End If
                        Next
                        _ActiveComposants = value
                        _ActiveComposants.Enabled = True
                    Else
                        Throw New Exception("ActiveComposants '" & value.Name & "' not found.")
                    End If
                End If
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Speed cap used by ChangeValue; 0 makes every computed speed 0.
    ''' </summary>
    <Xml.Serialization.XmlAttribute(), ComponentModel.Category("Behavior"), ComponentModel.DefaultValue(GetType(Byte), "63")> Public Overridable Property MaxSpeed() As Byte
        Get
            Return _MaxSpeed
        End Get
        Set(ByVal value As Byte)
            SyncLock SyncRoot
                _MaxSpeed = value
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' The speed factor is changes per second divided by this value. A value of 0 makes the factor
    ''' infinite, so every measured change gets MaxSpeed.
    ''' </summary>
    <Xml.Serialization.XmlAttribute(), ComponentModel.Category("Behavior"), ComponentModel.DefaultValue(GetType(Double), "64")> Public Overridable Property NumberOfChangeForMaxSpeed() As Double
        Get
            Return _NumberOfChangeForMaxSpeed
        End Get
        Set(ByVal value As Double)
            SyncLock SyncRoot
                _NumberOfChangeForMaxSpeed = value
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Length of the speed window in seconds. It is multiplied by TimeSpan.TicksPerSecond before
    ''' being compared with the tick gap.
    ''' </summary>
    <Xml.Serialization.XmlAttribute(), ComponentModel.Category("Behavior"), ComponentModel.DefaultValue(GetType(Double), "1")> Public Overridable Property MaxTimeCalculateSpeed() As Double
        Get
            Return _MaxTimeCalculateSpeed
        End Get
        Set(ByVal value As Double)
            SyncLock SyncRoot
                _MaxTimeCalculateSpeed = value
            End SyncLock
        End Set
    End Property

    'Définie quel messages doivent etre envoyés à l'activation du composant
    <Xml.Serialization.XmlAttribute(), ComponentModel.Category("Behavior"), ComponentModel.DefaultValue(GetType(SendStateType), "None")> Public Overridable Property SendStateOnEnabled() As SendStateType
        Get
            Return _SendStateOnEnabled
        End Get
        Set(ByVal value As SendStateType)
            SyncLock SyncRoot
                _SendStateOnEnabled = value
            End SyncLock
        End Set
    End Property

    'Définie quel messages doivent être envoyés à la désactivation du composant
    <Xml.Serialization.XmlAttribute(), ComponentModel.Category("Behavior"), ComponentModel.DefaultValue(GetType(SendStateType), "None")> Public Overridable Property SendStateOnDisabled() As SendStateType
        Get
            Return _SendStateOnDisabled
        End Get
        Set(ByVal value As SendStateType)
            SyncLock SyncRoot
                _SendStateOnDisabled = value
            End SyncLock
        End Set
    End Property

    'Définie quel message doit être envoyés au retour de course (pour les encodeurs)
    <Xml.Serialization.XmlAttribute(), ComponentModel.Category("Behavior"), ComponentModel.DefaultValue(GetType(SendStateOnReverseType), "None")> Public Overridable Property SendStateOnReverse() As SendStateOnReverseType
        Get
            ' Read by UpValue and DownValue only for moves that carry events.
            Return _SendStateOnReverse
        End Get
        Set(ByVal value As SendStateOnReverseType)
            SyncLock SyncRoot
                _SendStateOnReverse = value
            End SyncLock
        End Set
    End Property

    'Define quel message doit être envoyés lors de la connexion du controlleur MIDI
    <Xml.Serialization.XmlAttribute(), ComponentModel.Category("Behavior"), ComponentModel.DefaultValue(GetType(SendStateType), "None")> Public Overridable Property SendStateOnControllerConnection() As SendStateType
        Get
            Return _SendStateOnControllerConnection
        End Get
        Set(ByVal value As SendStateType)
            SyncLock SyncRoot
                _SendStateOnControllerConnection = value
            End SyncLock
        End Set
    End Property

    'Définie s'il doit y avoir un changement à l'activation du composant
    <Xml.Serialization.XmlAttribute(), ComponentModel.Category("Behavior"), ComponentModel.DefaultValue(GetType(ChangeValueType), "None")> Public Overridable Property ChangeValueOnEnabled() As ChangeValueType
        Get
            Return _ChangeValueOnEnabled
        End Get
        Set(ByVal value As ChangeValueType)
            SyncLock SyncRoot
                _ChangeValueOnEnabled = value
            End SyncLock
        End Set
    End Property

    'Définie s'il doit y avoir un changement à la désactivation du composant
    <Xml.Serialization.XmlAttribute(), ComponentModel.Category("Behavior"), ComponentModel.DefaultValue(GetType(ChangeValueType), "None")> Public Overridable Property ChangeValueOnDisabled() As ChangeValueType
        Get
            Return _ChangeValueOnDisabled
        End Get
        Set(ByVal value As ChangeValueType)
            SyncLock SyncRoot
                _ChangeValueOnDisabled = value
            End SyncLock
        End Set
    End Property

    'Définie s'il doit y avoir un changement lors de la connexion du controlleur MIDI
    <Xml.Serialization.XmlAttribute(), ComponentModel.Category("Behavior"), ComponentModel.DefaultValue(GetType(ChangeValueType), "None")> Public Overridable Property ChangeValueOnControllerConnection() As ChangeValueType
        Get
            Return _ChangeValueOnControllerConnection
        End Get
        Set(ByVal value As ChangeValueType)
            SyncLock SyncRoot
                _ChangeValueOnControllerConnection = value
            End SyncLock
        End Set
    End Property


    'Définie s'il doit y avoir un changement de l'état start/stop du composant à son activation
    <Xml.Serialization.XmlAttribute(), ComponentModel.Category("Behavior"), ComponentModel.DefaultValue(GetType(ChangeStartStopValueType), "None")> Public Overridable Property ChangeStartStopValueOnEnabled() As ChangeStartStopValueType
        Get
            Return _ChangeStartStopValueOnEnabled
        End Get
        Set(ByVal value As ChangeStartStopValueType)
            SyncLock SyncRoot
                _ChangeStartStopValueOnEnabled = value
            End SyncLock
        End Set
    End Property

    'Définie s'il doit y avoir un changement de l'état start/stop du composant à sa désactivation
    <Xml.Serialization.XmlAttribute(), ComponentModel.Category("Behavior"), ComponentModel.DefaultValue(GetType(ChangeStartStopValueType), "None")> Public Overridable Property ChangeStartStopValueOnDisabled() As ChangeStartStopValueType
        Get
            Return _ChangeStartStopValueOnDisabled
        End Get
        Set(ByVal value As ChangeStartStopValueType)
            SyncLock SyncRoot
                _ChangeStartStopValueOnDisabled = value
            End SyncLock
        End Set
    End Property

    'Définie s'il doit y avoir un changement de l'état start/stop du composant à la connexion du controlleur MIDI
    <Xml.Serialization.XmlAttribute(), ComponentModel.Category("Behavior"), ComponentModel.DefaultValue(GetType(ChangeStartStopValueType), "None")> Public Overridable Property ChangeStartStopValueOnControllerConnection() As ChangeStartStopValueType
        Get
            Return _ChangeStartStopValueOnControllerConnection
        End Get
        Set(ByVal value As ChangeStartStopValueType)
            SyncLock SyncRoot
                _ChangeStartStopValueOnControllerConnection = value
            End SyncLock
        End Set
    End Property

    'Les Notes envoyés par le composant (automatiquement par le composant)
    <ComponentModel.Category("MIDI"), Xml.Serialization.XmlArray(), ComponentModel.Browsable(False)> Public ReadOnly Property NotesOut() As NoteEventCollection
        Get
            Return _NotesOut
        End Get
    End Property

    'Les Notes acceptés en entrée du composant
    <ComponentModel.Category("MIDI"), Xml.Serialization.XmlArray(), ComponentModel.Browsable(False)> Public ReadOnly Property NotesIn() As NoteEventCollection
        Get
            Return _NotesIn
        End Get
    End Property

    ''' <summary>
    ''' When a Stop note is added, creates the one-shot stop timer unless this instance's exact type
    ''' is ExtTimer, so a timer never builds a timer of its own. Only the first Stop note creates
    ''' it; later ones find it already present.
    ''' </summary>
    Private Sub OnNotesOut_ItemBaseAdded(ByVal sender As Object, ByVal e As ItemBaseAddedEventArgs) Handles _NotesOut.ItemBaseAdded
        If (Not GetType(ExtTimer).Equals(Me.GetType)) Then
            SyncLock SyncRoot
                SyncLock _NotesOut.SyncRoot
                    ' CType throws InvalidCastException if the added item is not a NoteEvent.
                    Dim NoteEv As NoteEvent = CType(e.NewItemBase, NoteEvent)

                    Select Case NoteEv.EventMode
                        Case EventType.Stop
                            SyncLock _TimerOnStopLock
                                If (_TimerOnStop Is Nothing) Then
                                    _TimerOnStop = New ExtTimer(Me.Name & "->TimerOnStop")
                                    With _TimerOnStop
                                        ' The timer stays disabled while it is configured and
                                        ' parented, and is enabled only as the last step.
                                        .Enabled = False
                                        .Mode = ExtTimer.TimerType.One
                                        ' OnTimerOnStop_OnChange reacts only to Change events of
                                        ' kind Stop coming from this timer.
                                        .TimerEvents.Add(New ExtTimerEvent(EventType.Start, 64)) 'avant de passer en mode start
                                        .TimerEvents.Add(New ExtTimerEvent(EventType.Stop, 0)) 'puis stop
                                        .Parent = Me
                                        .Enabled = True
                                    End With
                                End If
                            End SyncLock
                    End Select
                End SyncLock
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Disposes the stop timer only when the last Stop note is removed; duplicate Stop notes keep
    ''' it alive. The timer is stopped, disabled and detached before Dispose, and the field is then
    ''' cleared so later rearm checks see Nothing.
    ''' </summary>
    Private Sub OnNotesOut_ItemBaseRemoved(ByVal sender As Object, ByVal e As ItemBaseRemovedEventArgs) Handles _NotesOut.ItemBaseRemoved
        If (Not GetType(ExtTimer).Equals(Me.GetType)) Then
            SyncLock SyncRoot
                SyncLock _NotesOut.SyncRoot
                    Dim NoteEv As NoteEvent = CType(e.RemovedItemBase, NoteEvent)

                    Select Case NoteEv.EventMode
                        Case EventType.Stop
                            If Not _NotesOut.ContainsEventType(EventType.Stop) Then
                                SyncLock _TimerOnStopLock
                                    If (_TimerOnStop IsNot Nothing) Then
                                        With _TimerOnStop
                                            .Mode = ExtTimer.TimerType.One
                                            .SetTimerStop()
                                            .Enabled = False
                                            .Parent = Nothing
                                            .Dispose()
                                        End With
                                        _TimerOnStop = Nothing
                                    End If
                                End SyncLock
                            End If
                    End Select
                End SyncLock
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Raises ReceivedMidiNoteIn on the caller's thread. A Nothing note throws
    ''' ArgumentNullException.
    ''' </summary>
    Public Overridable Sub SendMidiNoteIn(ByVal newNote As Midi.MidiNote)
        If (newNote Is Nothing) Then Throw New ArgumentNullException("newNote")

        RaiseEvent ReceivedMidiNoteIn(Me, New ComposantReceivedMidiNoteEventArgs(newNote))
    End Sub

    Public Overrides Sub Add(ByVal comp As ComposantCollection)
        SyncLock SyncRoot
            ' Reads as Enabled = (Count = 0). Only the first child added starts enabled; each
            ' later one stays disabled until ActiveComposants selects it.
            comp.Enabled = Count = 0
            MyBase.Add(comp)
        End SyncLock
    End Sub

    'Definie si un composant de l'itemhas changer
    Protected Overridable Sub ChangeValue(ByVal newValue As Integer, Optional ByVal newValueIsRelative As Boolean = False, Optional ByVal eventsToSend As SendStateType = SendStateType.All, Optional ByVal forcedEvents As SendStateType = SendStateType.None)
        ' newValue is an absolute target, or a signed delta when newValueIsRelative is set.
        ' eventsToSend filters which notes may go out. forcedEvents sends Change, Min or Max notes
        ' even when the value does not move, which the replay code relies on to resend state.
        SyncLock SyncRoot
            ' Up and Down cannot be forced; asking for them throws before anything changes.
            If (forcedEvents And SendStateType.Up) <> 0 Then Throw New NotSupportedEventException(SendStateType.Up)
            If (forcedEvents And SendStateType.Down) <> 0 Then Throw New NotSupportedEventException(SendStateType.Down)

            Dim OldValue As Byte = _Value
            Dim deltaChange As Integer = 0
            Dim isChange As Boolean = False

            ' Relative: Value 10 with newValue -3 gives delta -3 and target 7. Any nonzero delta
            ' counts as a change, even if a bound later clamps it.
            If (newValueIsRelative) Then
                If (newValue <> 0) Then isChange = True
                deltaChange = newValue
                newValue = _Value + newValue
            Else
                ' Absolute: Value 10 with newValue 10 is no change, and with forcedEvents None the
                ' method then does nothing at all.
                If (newValue <> OldValue) Then
                    isChange = True
                    deltaChange = newValue - OldValue
                End If
            End If

            ' Speed is measured only when the move continues in the direction of the previous move
            ' made with events. A first move or a reversal gets 0.
            Dim speed As Byte = 0
            If (isChange) Then
                If (_MaxSpeed > 0) AndAlso _
                    (deltaChange > 0) And _LastMoveIsUp OrElse _
                    (deltaChange < 0) And _LastMoveIsDown Then

                    ' The gap is measured in ticks of 100 nanoseconds.
                    Dim msSinceLastChange As Double = Date.Now.Ticks - _DateOfLastChange.Ticks
                    ' Worked example: changes 0.05 s apart give 500,000 ticks, so 10,000,000 /
                    ' 500,000 = 20 changes per second. The factor is 20 / 64 = 0.3125 and the
                    ' speed CByte(0.3125 * 63) = 20. Changes 0.01 s apart give 100 per second, a
                    ' factor above 1, and therefore MaxSpeed.
                    If (msSinceLastChange <= _MaxTimeCalculateSpeed * TimeSpan.TicksPerSecond) Then
                        If (msSinceLastChange > 0) Then
                            Dim ticksPerChange As Double = TimeSpan.TicksPerSecond / msSinceLastChange
                            Dim nbChangeFactor As Double = ticksPerChange / _NumberOfChangeForMaxSpeed
                            If (nbChangeFactor > 1) Then
                                speed = _MaxSpeed
                            Else
                                speed = CByte(nbChangeFactor * _MaxSpeed)
                            End If
                        ElseIf (msSinceLastChange = 0) Then
                            speed = _MaxSpeed
                        Else
                            ' A negative gap, as when the system clock is set back, gives speed 0.
                            speed = 0
                        End If
                    Else
                        speed = 0
                    End If

                Else
                    speed = 0
                End If

                ' Recorded only for real changes, so forced-only calls leave the next speed
                ' measurement undisturbed.
                _DateOfLastChange = Date.Now
            End If

            ' Runs for a real move or for any forced event. If the element is stopped it is marked
            ' started here first, without Start notes unless eventsToSend includes Start.
            If isChange = True OrElse forcedEvents <> SendStateType.None Then
                'Veritable changement de valeur

                'si aucun appel n'a été fais a "Start" avant (lors du changement de valeur
                If (Not _IsStart) Then
                    'On prend l'eventuel autorisation de départ
                    SetStart((eventsToSend And SendStateType.Start) <> 0)
                End If

                'Modifie la valeur value
                If (deltaChange > 0) Then
                    ' A zero delta, as in a forced-only call, takes the DownValue branch with 0
                    ' and moves nothing. Up or Down notes go out only if eventsToSend includes
                    ' them.
                    UpValue(CByte(deltaChange), speed, (eventsToSend And SendStateType.Up) <> 0)
                Else
                    DownValue(CByte(-deltaChange), speed, (eventsToSend And SendStateType.Down) <> 0)
                End If

                ' Change notes carry the requested difference newValue - OldValue and the measured
                ' speed, then rearm the stop timer.
                If ((eventsToSend And SendStateType.Change) <> 0) Or ((forcedEvents And SendStateType.Change) <> 0) Then
                    'On eventuel Change de value (processus le plus probable)
                    For Each NoteEv In _NotesOut.FindAll(EventType.Change)
                        SendChangeEvent(EventType.Change, NoteEv.ToMidiNote(Me), newValue - OldValue, speed)
                    Next
                    SyncLock _TimerOnStopLock
                        If (_TimerOnStop IsNot Nothing) Then
                            _TimerOnStop.SetTimerRearm()
                        End If
                    End SyncLock
                End If

                ' Reaching a bound selects the child named by the Max or Min label, or clears
                ' ActiveComposants when no child matches. Between the bounds the active child is
                ' left as it is. With MinValue equal to MaxValue, the Max branch wins.
                If (Value = MaxValue) Then
                    'on est sur le valeur Max on selectionne le composant ActiveComposants en conséquence
                    Dim actComp As ComposantCollection = Nothing
                    For Each comp In Me
                        If (comp.Name = _StrComposantsOnMax) Then
                            actComp = comp
                            Exit For
                        End If
                    Next
                    If (actComp IsNot Nothing) Then
                        ActiveComposants = actComp
                    Else
                        ActiveComposants = Nothing
                    End If

                    ' Max notes go out only on the bound, and only when Max is allowed or forced.
                    ' Their delta is the distance actually moved.
                    If ((eventsToSend And SendStateType.Max) <> 0) Or ((forcedEvents And SendStateType.Max) <> 0) Then
                        'si l'envoie de Note Max est autorisé
                        For Each NoteEv In _NotesOut.FindAll(EventType.Max)
                            SendChangeEvent(EventType.Max, NoteEv.ToMidiNote(Me), _Value - OldValue, speed)
                        Next
                        SyncLock _TimerOnStopLock
                            If (_TimerOnStop IsNot Nothing) Then
                                _TimerOnStop.SetTimerRearm()
                            End If
                        End SyncLock
                    End If
                ElseIf (Value = MinValue) Then
                    'on est sur le valeur Min on selectionne le composant ActiveComposants en conséquence
                    Dim actComp As ComposantCollection = Nothing
                    For Each comp In Me
                        If (comp.Name = _StrComposantsOnMin) Then
                            actComp = comp
                            Exit For
                        End If
                    Next
                    If (actComp IsNot Nothing) Then
                        ActiveComposants = actComp
                    Else
                        ActiveComposants = Nothing
                    End If

                    ' Same handling as the Max case, for the lower bound.
                    If ((eventsToSend And SendStateType.Min) <> 0) Or ((forcedEvents And SendStateType.Min) <> 0) Then
                        'si l'envoie de Note Min est autorisé
                        For Each NoteEv In _NotesOut.FindAll(EventType.Min)
                            SendChangeEvent(EventType.Min, NoteEv.ToMidiNote(Me), CInt(_Value) - OldValue, speed)
                        Next
                        SyncLock _TimerOnStopLock
                            If (_TimerOnStop IsNot Nothing) Then
                                _TimerOnStop.SetTimerRearm()
                            End If
                        End SyncLock
                    End If
                End If

            Else
                'la valeur n'a pas réellement changé
            End If
        End SyncLock
    End Sub

    'Up value
    Private Sub UpValue(ByVal Nb As Byte, ByVal speed As Byte, Optional ByVal [withEvents] As Boolean = True)
        ' Raises _Value by Nb. Without events it jumps straight to the precomputed target. With
        ' events it also handles reversal and Start; if Up notes exist, it walks there one
        ' ValueResolution step at a time and sends every Up note at each step.
        SyncLock SyncRoot
            Dim newCalculVal As Integer
            Dim actVal As Byte = _Value
            ' Nb must be a multiple of ValueResolution; for example 3 with resolution 2 throws
            ' ValueIsNotAMultipleOfResolutionException before anything changes.
            If (Nb Mod _ValueResolution <> 0) Then
                Throw New ValueIsNotAMultipleOfResolutionException(Nb, _ValueResolution)
            Else
                ' Overshoot example with Min 0, Max 127 and Value 120, Nb 10: when not endless the
                ' target clamps to 127 and Nb becomes 7. When endless the target is 120 - 127 + 10
                ' - 1 = 2, counting the wrap from 127 to 0 as one step.
                If (CInt(_Value) + Nb > MaxValue) Then
                    If (_IsEndless) Then
                        newCalculVal = CInt(_Value) - (MaxValue - MinValue) + Nb - 1
                    Else
                        newCalculVal = MaxValue
                        Nb = MaxValue - _Value
                    End If
                Else
                    newCalculVal = _Value + Nb
                End If

                ' With events, reversal handling runs before the direction flags are updated.
                If ([withEvents]) Then
                    'Gestion du SendState
                    'le composant etait en Down, et il devient en Up
                    If (_LastMoveIsDown) Then
                        'l'utilisateur avait bougé vers le bas et vient de faire un un mouvement vers le haut
                        _LastMoveIsDown = False
                        ' Coming from a downward move: both StopBeforeReverse variants send Stop,
                        ' and StartOnReverse does nothing here.
                        Select Case _SendStateOnReverse
                            Case SendStateOnReverseType.None : 'rien
                            Case SendStateOnReverseType.StopBeforeReverse : SetStop([withEvents])
                            Case SendStateOnReverseType.StopBeforeReverseAndStart : SetStop([withEvents])
                            Case SendStateOnReverseType.StartOnReverse : 'rien
                        End Select
                    End If

                    'le composant n'etait pas en Up, et il devient en Up
                    If (Not _LastMoveIsUp) Then
                        'l'utilisateur bouge vers le haut
                        Select Case _SendStateOnReverse
                            ' Beginning an upward run: StartOnReverse and
                            ' StopBeforeReverseAndStart send Start. SetStart returns early when
                            ' the element is already started, so Start is only emitted from a
                            ' stopped state.
                            Case SendStateOnReverseType.None : 'rien
                            Case SendStateOnReverseType.StopBeforeReverse : 'rien
                            Case SendStateOnReverseType.StopBeforeReverseAndStart : SetStart([withEvents])
                            Case SendStateOnReverseType.StartOnReverse : SetStart([withEvents])
                        End Select
                    End If

                    ' Set before the per-step notes, so the next upward change in ChangeValue is
                    ' measured for speed.
                    _LastMoveIsUp = True

                    ' Makes sure the element is started before any Up note is sent.
                    If (Not _IsStart) Then
                        SetStart([withEvents])
                    End If

                    Dim listN As IList(Of NoteEvent) = _NotesOut.FindAll(EventType.Up)
                    If (listN.Count > 0) Then
                        ' The loop runs ceiling(Nb / ValueResolution) times. For example Nb 4 with
                        ' resolution 2 gives two steps of +2, each sending every Up note with
                        ' delta 2 and the move's speed.
                        For i As Byte = 1 To Nb Step _ValueResolution
                            'faire par pas de valueresolution
                            Dim newVal As Integer = CInt(_Value) + _ValueResolution
                            ' Per-step wrap uses the same rule as the endless formula: with Min 0,
                            ' Max 127 and resolution 1, 127 becomes 127 - 127 + 1 - 1 = 0.
                            If (newVal > MaxValue) Then
                                _Value = _Value - (MaxValue - MinValue) + _ValueResolution - 1
                            Else
                                _Value = _Value + _ValueResolution
                            End If


                            For Each NoteEv In listN
                                ' Each note is rebuilt per step from the resolution and speed, and
                                ' SendChangeEvent may mirror every step onto the linked element.
                                SendChangeEvent(EventType.Up, NoteEv.ToMidiNote(Me, _ValueResolution, speed), _ValueResolution, speed)
                            Next
                            'Par defaut la note sur IsUp
                            If (_TimerOnStop IsNot Nothing) Then
                                SyncLock _TimerOnStopLock
                                    _TimerOnStop.SetTimerRearm()
                                End SyncLock
                            End If
                        Next
                    Else
                        'pas de note à envoyer (par erreur ou pas)
                        If (_TimerOnStop IsNot Nothing) Then
                            SyncLock _TimerOnStopLock
                                _TimerOnStop.SetTimerRearm()
                            End SyncLock
                        End If
                        ' No Up notes configured, so the value jumps straight to the target
                        ' computed above.
                        _Value = newCalculVal
                    End If
                Else
                    'sans évènements
                    If (_TimerOnStop IsNot Nothing) Then
                        SyncLock _TimerOnStopLock
                            _TimerOnStop.SetTimerRearm()
                        End SyncLock
                    End If
                    ' Without events, UpValue leaves the direction flags and the start state
                    ' untouched.
                    _Value = newCalculVal
                End If
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Mirror of UpValue for downward moves. For example, endless with Min 0, Max 127, Value 5 and
    ''' Nb 10 gives 5 + 127 - 10 + 1 = 123, counting the wrap from 0 to 127 as one step.
    ''' </summary>
    Private Sub DownValue(ByVal Nb As Byte, ByVal speed As Byte, Optional ByVal [withEvents] As Boolean = True)
        SyncLock SyncRoot
            Dim newCalculVal As Integer
            Dim actVal As Byte = _Value
            If (Nb Mod _ValueResolution <> 0) Then
                Throw New ValueIsNotAMultipleOfResolutionException(Nb, _ValueResolution)
            Else
                ' When not endless, the target clamps to MinValue and Nb shrinks to the distance
                ' actually available.
                If (CInt(_Value) - Nb < MinValue) Then
                    If (_IsEndless) Then
                        newCalculVal = CInt(_Value) + (MaxValue - MinValue) - Nb + 1
                    Else
                        newCalculVal = MinValue
                        Nb = _Value - MinValue
                    End If
                Else
                    newCalculVal = _Value - Nb
                End If

                If ([withEvents]) Then
                    'Gestion du SendState
                    'le composant etait en Up, et il devient en Down
                    If (_LastMoveIsUp) Then
                        'l'utilisateur avait bougé vers le haut et vient de faire un mouvement vers le bas
                        _LastMoveIsUp = False
                        ' Coming from an upward move: both StopBeforeReverse variants send Stop.
                        Select Case _SendStateOnReverse
                            Case SendStateOnReverseType.None : 'rien
                            Case SendStateOnReverseType.StopBeforeReverse : SetStop([withEvents])
                            Case SendStateOnReverseType.StopBeforeReverseAndStart : SetStop([withEvents])
                            Case SendStateOnReverseType.StartOnReverse : 'rien
                        End Select
                    End If

                    'le composant n'etait pas en Down, et il devient en Down
                    If (Not _LastMoveIsDown) Then
                        'l'utilisateur bouge vers le bas
                        Select Case _SendStateOnReverse
                            ' Beginning a downward run: StartOnReverse and
                            ' StopBeforeReverseAndStart send Start, but only from a stopped state.
                            Case SendStateOnReverseType.None : 'rien
                            Case SendStateOnReverseType.StopBeforeReverse : 'rien
                            Case SendStateOnReverseType.StopBeforeReverseAndStart : SetStart([withEvents])
                            Case SendStateOnReverseType.StartOnReverse : SetStart([withEvents])
                        End Select
                    End If

                    ' Recorded so that the next downward change in ChangeValue is measured for
                    ' speed.
                    _LastMoveIsDown = True

                    If (Not _IsStart) Then
                        SetStart([withEvents])
                    End If


                    ' Down notes carry a negative delta of one resolution step.
                    Dim listN As IList(Of NoteEvent) = _NotesOut.FindAll(EventType.Down)
                    If (listN.Count > 0) Then
                        For i As Byte = 1 To Nb Step _ValueResolution
                            'faire par pas de valueresolution
                            Dim newVal As Integer = CInt(_Value) - _ValueResolution
                            ' Per-step wrap: with Min 0, Max 127 and resolution 1, 0 becomes 0 +
                            ' 127 - 1 + 1 = 127.
                            If (newVal < MinValue) Then
                                _Value = _Value + (MaxValue - MinValue) - _ValueResolution + 1
                            Else
                                _Value = _Value - _ValueResolution
                            End If


                            For Each NoteEv In listN
                                SendChangeEvent(EventType.Down, NoteEv.ToMidiNote(Me, _ValueResolution, speed), -_ValueResolution, speed)
                            Next

                            If (_TimerOnStop IsNot Nothing) Then
                                SyncLock _TimerOnStopLock
                                    _TimerOnStop.SetTimerRearm()
                                End SyncLock
                            End If
                        Next
                    Else
                        'pas de note à envoyer (par erreur ou pas)
                        If (_TimerOnStop IsNot Nothing) Then
                            SyncLock _TimerOnStopLock
                                _TimerOnStop.SetTimerRearm()
                            End SyncLock
                        End If
                        ' No Down notes configured, so the value jumps straight to the precomputed
                        ' target.
                        _Value = newCalculVal
                    End If
                Else
                    'sans évènements
                    If (_TimerOnStop IsNot Nothing) Then
                        SyncLock _TimerOnStopLock
                            _TimerOnStop.SetTimerRearm()
                        End SyncLock
                    End If
                    _Value = newCalculVal
                End If
            End If
        End SyncLock
    End Sub

#Region "Setters"
    'Change la valeur _Value
    Public Overridable Sub SetValue(ByVal NewValue As Byte, Optional ByVal EventsToSend As SendStateType = SendStateType.All, Optional ByVal forcedEvents As SendStateType = SendStateType.None)
        ' Rejects targets outside MinValue..MaxValue with a plain Exception. A target equal to the
        ' current value emits only the forced events.
        SyncLock SyncRoot
            If (NewValue < MinValue) Or (NewValue > MaxValue) Then
                Throw New Exception("Value out of bounds.")
            Else
                ChangeValue(NewValue, False, EventsToSend, forcedEvents)
            End If
        End SyncLock
    End Sub

    'Increment la valeur _Value de _ValueResolution
    Public Overridable Sub SetUp(ByVal Nb As Byte, Optional ByVal EventsToSend As SendStateType = SendStateType.All)
        SyncLock SyncRoot
            ' Relative upward request. An overshoot is clamped or wrapped in UpValue rather than
            ' rejected.
            ChangeValue(Nb, True, EventsToSend)
        End SyncLock
    End Sub

    Public Overridable Sub SetUp(Optional ByVal EventsToSend As SendStateType = SendStateType.All)
        SyncLock SyncRoot
            ' The form without a count moves by exactly one step.
            SetUp(_ValueResolution, EventsToSend)
        End SyncLock
    End Sub

    'Décremente la valeur _Value de _ValueResolution
    Public Overridable Sub SetDown(ByVal Nb As Byte, Optional ByVal EventsToSend As SendStateType = SendStateType.All)
        SyncLock SyncRoot
            ' Passes the negated count to ChangeValue as a relative delta.
            ChangeValue(-Nb, True, EventsToSend)
        End SyncLock
    End Sub

    Public Overridable Sub SetDown(Optional ByVal EventsToSend As SendStateType = SendStateType.All)
        SyncLock SyncRoot
            SetDown(_ValueResolution, EventsToSend)
        End SyncLock
    End Sub

    'Place la valeur _Value a Max
    Public Overridable Sub SetMax(Optional ByVal EventsToSend As SendStateType = SendStateType.All)
        SyncLock SyncRoot
            ' Already on the bound: nothing happens, not even forced notes.
            If (_Value <> MaxValue) Then
                ChangeValue(MaxValue, , EventsToSend)
            End If
        End SyncLock
    End Sub

    'Place la valeur _Value à Min
    Public Overridable Sub SetMin(Optional ByVal EventsToSend As SendStateType = SendStateType.All)
        SyncLock SyncRoot
            If (_Value <> MinValue) Then
                ChangeValue(MinValue, , EventsToSend)
            End If
        End SyncLock
    End Sub

    'Autorise l'envoie d'autre messages (Activat le composant)
    Public Overridable Sub SetStart(Optional ByVal [withEvents] As Boolean = True)
        ' The public form never forces, so a second SetStart while started only rearms the stop
        ' timer.
        SetStart([withEvents], False)
    End Sub

    ''' <summary>
    ''' ForceEvent resends Start notes even when the element is already started, which the replay
    ''' code uses. withEvents False only marks the state.
    ''' </summary>
    Protected Sub SetStart(ByVal [withEvents] As Boolean, ByVal ForceEvent As Boolean)
        SyncLock SyncRoot
            ' The stop timer is rearmed on every call, before the early exit.
            SyncLock _TimerOnStopLock
                If (_TimerOnStop IsNot Nothing) Then
                    _TimerOnStop.SetTimerRearm()
                End If
            End SyncLock
            If _IsStart = True And ForceEvent = False Then
                Exit Sub
            Else
                _IsStart = True
            End If
            If [withEvents] OrElse ForceEvent Then
                'envoie des notes si condition OK
                For Each NoteEv In _NotesOut.FindAll(EventType.Start)
                    SendChangeEvent(EventType.Start, NoteEv.ToMidiNote(Me), 0)
                Next
            End If
        End SyncLock
    End Sub

    'Ferme l'envoie de nouvaux messages (Désactivate le composant)
    Public Overridable Sub SetStop(Optional ByVal [withEvents] As Boolean = True)
        SetStop([withEvents], False)
    End Sub

    Protected Sub SetStop(ByVal [withEvents] As Boolean, ByVal ForceEvent As Boolean)
        ' Clears both direction flags first, so the next move in either direction starts a new run
        ' with speed 0 and fresh reversal handling. This method does not touch the stop timer.
        SyncLock SyncRoot
            _LastMoveIsUp = False
            _LastMoveIsDown = False

            ' Without force, stopping an element that is already stopped sends nothing.
            If _IsStart = False AndAlso ForceEvent = False Then
                Exit Sub
            Else
                _IsStart = False
            End If
            If [withEvents] OrElse ForceEvent Then
                'envoie des notes si condition OK
                For Each NoteEv In _NotesOut.FindAll(EventType.Stop)
                    SendChangeEvent(EventType.Stop, NoteEv.ToMidiNote(Me), 0)
                Next
            End If
        End SyncLock
    End Sub

    Protected Sub SendChangeEvent(ByVal newEvent As EventType, ByVal Note As Midi.MidiNote, ByVal DeltaValue As Integer, Optional ByVal speed As Byte = 0)
        ' Single exit point for notes. While the element is enabled, it builds the event args,
        ' hands them to the controller under the controller's lock (virtual and real elements use
        ' separate calls) and raises Change.
        SyncLock SyncRoot
            If Enabled Then
                Dim changeArgs As New ComposantChangeEventArgs(newEvent, Note, DeltaValue)
                If (_Controller IsNot Nothing) Then
                    SyncLock _Controller.SyncRoot
                        If (IsVirtual) Then
                            _Controller.SendVirtualComposantChange(Me, changeArgs)
                        Else
                            _Controller.SendRealComposantChange(Me, changeArgs)
                        End If
                    End SyncLock
                End If
                RaiseEvent Change(Me, changeArgs)
            End If
            ' Mirroring happens only for enabled outputs, and only for event kinds that also have
            ' a note in NotesOut. Up and Down copy the absolute value only when not endless and
            ' the values differ; Start and Stop apply only when the linked element is in the
            ' opposite state.
            If (_LinkedComposant.Composant IsNot Nothing) AndAlso IsOutput AndAlso Enabled Then
                Select Case newEvent
                    Case EventType.Change : If _NotesOut.ContainsEventType(EventType.Change) Then _LinkedComposant.Composant.SetValue(_Value)
                    Case EventType.Up : If _NotesOut.ContainsEventType(EventType.Up) Then If (_LinkedComposant.Composant.Value <> _Value) Then If Not _IsEndless Then _LinkedComposant.Composant.SetValue(_Value)
                    Case EventType.Down : If _NotesOut.ContainsEventType(EventType.Down) Then If (_LinkedComposant.Composant.Value <> _Value) Then If Not _IsEndless Then _LinkedComposant.Composant.SetValue(_Value)
                    Case EventType.Max : If _NotesOut.ContainsEventType(EventType.Max) Then _LinkedComposant.Composant.SetMax()
                    Case EventType.Min : If _NotesOut.ContainsEventType(EventType.Min) Then _LinkedComposant.Composant.SetMin()
                    Case EventType.Start : If _NotesOut.ContainsEventType(EventType.Start) Then If (_LinkedComposant.Composant.IsStopped) Then _LinkedComposant.Composant.SetStart()
                    Case EventType.Stop : If _NotesOut.ContainsEventType(EventType.Stop) Then If (_LinkedComposant.Composant.IsStarted) Then _LinkedComposant.Composant.SetStop()
                End Select
            End If
        End SyncLock
    End Sub

#End Region 'Setters

#Region "LinkedComposants"

    <ComponentModel.Category("Linked Composant"), Xml.Serialization.XmlAttribute()> Public Property LinkedComposant() As LinkedComposant
        Get
            Return _LinkedComposant
        End Get
        Set(ByVal value As LinkedComposant)
            ' The new linked element is parented to this instance before it replaces the current
            ' one.
            SyncLock SyncRoot
                value.Parent = Me
                _LinkedComposant = value
            End SyncLock
        End Set
    End Property

    'l'evenement change d'un LinkedComposant
    Private Sub OnLinkedComposant_Change(ByVal sender As Object, ByVal e As ComposantChangeEventArgs) Handles _LinkedComposant.LinkedComposantChange
        ' Inputs follow a linked element's Change events. If either side is endless, the delta is
        ' applied relatively, so +2 moves this value by 2 whatever it is. Otherwise the linked
        ' absolute value is copied, for example 80, with all notes allowed.
        SyncLock SyncRoot
            If (e.Event = EventType.Change) AndAlso (Enabled) AndAlso (IsInput) Then
                If (_IsEndless) Then
                    ChangeValue(e.DeltaValue, True)
                Else
                    If (CType(sender, LinkedComposant).Composant.IsEndless) Then
                        ChangeValue(e.DeltaValue, True)
                    Else
                        ChangeValue(CType(sender, LinkedComposant).Composant.Value)
                    End If
                End If
            End If
        End SyncLock
    End Sub

#End Region 'LinkedComposants

#Region "Events"
    'Call when TimerOnStop triggers a Change
    Private Sub OnTimerOnStop_OnChange(ByVal sender As Object, ByVal e As ComposantChangeEventArgs) Handles _TimerOnStop.Change
        ' Timer-driven stop: only an element that is still started is stopped, and Stop notes are
        ' sent.
        SyncLock SyncRoot
            If e.Event = EventType.Stop AndAlso _IsStart Then
                'on utilise le TimerOnStop comme parachute...
                SetStop()
            End If
        End SyncLock
    End Sub

    'Raise Lors du changement de parent(controller ou item) ou de path
    Private Sub OnParentAndPathChanged(ByVal sender As Object, ByVal e As ItemBaseParentAndPathChangedEventArgs) Handles MyBase.ParentAndPathChanged
        ' Refreshes the cached parent and controller. _Parent is declared WithEvents, so
        ' reassigning it moves the enabled and state handlers to the new parent.
        SyncLock SyncRoot
            _Parent = e.NewParent

            If _Parent Is Nothing Then
                _Controller = Nothing
            Else
                _Controller = _Parent.Controller
            End If

            ' Once detached from any parent, SetTimerStop is called on the stop timer, but the
            ' timer is kept.
            If (e.NewParent Is Nothing) Then
                SyncLock _TimerOnStopLock
                    If (_TimerOnStop IsNot Nothing) Then
                        _TimerOnStop.SetTimerStop()
                    End If
                End SyncLock
            End If
        End SyncLock
    End Sub

    'Raise Lors du changement d'etat enabled/disabled du parent
    Private Sub OnParent_Enabled_Changing(ByVal sender As Object, ByVal e As ItemBaseEnabledChangingEventArgs) Handles _Parent.EnabledChanging
        ' A parent's enable transition replays this element's disable or enable actions, split
        ' into before and after steps as in the Enabled setter.
        SyncLock SyncRoot
            SetEnabledChanging(e.NewState)
        End SyncLock
    End Sub

    'Raise Lors du changement d'etat enabled/disabled du parent   
    Private Sub OnParent_Enabled_Changed(ByVal sender As Object, ByVal e As EventArgs) Handles _Parent.EnabledChanged
        SyncLock SyncRoot
            SetEnabledChanged()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Passes the controller state carried by the parent's StateChanged event to
    ''' SetControllerStateChanged.
    ''' </summary>
    Private Sub OnParent_ControllerStateChanged(ByVal sender As Object, ByVal e As ItemBaseStateChangedEventArgs) Handles _Parent.StateChanged
        SyncLock SyncRoot
            SetControllerStateChanged(e.NewState)
        End SyncLock
    End Sub

    'Execut lors d'une modif de l'etat d'actiation d'un Composant(Enabled)
    Private Sub SetEnabledChanging(ByVal NewValue As Boolean)
        ' Acts only when the element is being disabled. Steps run in a fixed order: optional
        ' silent Start, silent value change, optional silent Stop, then replay of the
        ' SendStateOnDisabled flags. When called from the Enabled setter, all of this runs before
        ' the flag drops.
        SyncLock SyncRoot
            'l'etat du composant passe en "desactivé"
            If (Not NewValue) Then

                '[START/STOP]
                Select Case _ChangeStartStopValueOnDisabled
                    Case ChangeStartStopValueType.Start
                        If (Not _IsStart) Then
                            'n'est pas start, envoi un state start
                            SetStart(False)
                        Else
                            'est déjà start
                        End If
                End Select

                '--- CHANGE ---
                'calculate the new value from down/up constants
                Select Case _ChangeValueOnDisabled
                    ' These value changes pass SendStateType.None, so no Change, Min, Max, Up or
                    ' Down notes go out. ChangeValue still marks the element started, without
                    ' Start notes.
                    Case ChangeValueType.Min
                        If (Value <> MinValue) Then
                            SetMin(SendStateType.None)
                        End If
                    Case ChangeValueType.Max
                        If (Value <> MaxValue) Then
                            SetMax(SendStateType.None)
                        End If
                    Case ChangeValueType.Up
                        SetUp(ValueResolution, SendStateType.None)
                    Case ChangeValueType.Down
                        SetDown(ValueResolution, SendStateType.None)
                End Select

                ' Stop is applied after the value change, so the silent start that a value change
                ' causes is undone as well.
                Select Case _ChangeStartStopValueOnDisabled
                    Case ChangeStartStopValueType.Stop
                        If (_IsStart) Then
                            SetStop(False)
                        End If
                End Select

                '[CHANGE]
                If (_SendStateOnDisabled And SendStateType.Change) <> 0 Then
                    ' A forced Change with an unchanged value resends the current value as a
                    ' Change note without moving it.
                    SetValue(Value, SendStateType.Change, SendStateType.Change)
                End If
                '[MAX]
                If (_SendStateOnDisabled And SendStateType.Max) <> 0 AndAlso Value = MaxValue Then
                    ' Forced Max is resent only while sitting on MaxValue, and it also reselects
                    ' the Max child collection.
                    ChangeValue(Value, False, SendStateType.Max, SendStateType.Max)
                End If
                '[MIN]
                If (_SendStateOnDisabled And SendStateType.Min) <> 0 AndAlso Value = MinValue Then
                    ChangeValue(Value, False, SendStateType.Min, SendStateType.Min)
                End If
                '[START]
                If (_SendStateOnDisabled And SendStateType.Start) <> 0 AndAlso _IsStart Then
                    ' The forced SetStart resends Start notes even though the element is already
                    ' started.
                    SetStart(True, True)
                End If
                '[STOP]
                If (_SendStateOnDisabled And SendStateType.Stop) <> 0 AndAlso Not _IsStart Then
                    ' If ChangeStartStopValueOnDisabled is Stop, the silent SetStop above has
                    ' already cleared the state, so force is needed for the Stop notes to go out.
                    ' Otherwise a plain SetStop on a stopped element sends nothing.
                    SetStop(True, _ChangeStartStopValueOnDisabled = ChangeStartStopValueType.Stop)
                End If

            End If
        End SyncLock
    End Sub

    'Execut lors d'une modif de l'etat d'actiation -effectif- d'un Composant(Enabled)
    Private Sub SetEnabledChanged()
        ' Runs after the element has become enabled: silent start/stop change, silent value
        ' change, then replay of the SendStateOnEnabled flags, with Start first so the later notes
        ' follow it.
        SyncLock SyncRoot
            'l'etat du composant passe en "activé"
            If (Enabled) Then
                Select Case _ChangeStartStopValueOnEnabled
                    Case ChangeStartStopValueType.Start
                        If (Not _IsStart) Then
                            SetStart(False)
                        End If
                    Case ChangeStartStopValueType.Stop
                        If (_IsStart) Then
                            SetStop(False)
                        End If
                End Select

                ' Same silent value changes as on disable. A real move here also marks the element
                ' started, which affects the Start check below.
                Select Case _ChangeValueOnEnabled
                    Case ChangeValueType.Min
                        If (Value <> MinValue) Then
                            SetMin(SendStateType.None)
                        End If
                    Case ChangeValueType.Max
                        If (Value <> MaxValue) Then
                            SetMax(SendStateType.None)
                        End If
                    Case ChangeValueType.Up
                        SetUp(ValueResolution, SendStateType.None)
                    Case ChangeValueType.Down
                        SetDown(ValueResolution, SendStateType.None)
                End Select

                '[START]
                If (_SendStateOnEnabled And SendStateType.Start) <> 0 AndAlso Not _IsStart Then
                    ' Start notes are sent only when the element is not already started.
                    SetStart(True)
                End If
                '[CHANGE]
                If (_SendStateOnEnabled And SendStateType.Change) <> 0 Then
                    SetValue(Value, SendStateType.Change, SendStateType.Change)
                End If
                '[MAX]
                If (_SendStateOnEnabled And SendStateType.Max) <> 0 AndAlso Value = MaxValue Then
                    ChangeValue(Value, False, SendStateType.Max, SendStateType.Max)
                End If
                '[MIN]
                If (_SendStateOnEnabled And SendStateType.Min) <> 0 AndAlso Value = MinValue Then
                    ChangeValue(Value, False, SendStateType.Min, SendStateType.Min)
                End If
                '[STOP]
                If (_SendStateOnEnabled And SendStateType.Stop) <> 0 AndAlso _IsStart Then
                    ' Stop is resent only while started; a plain SetStop then both sends the Stop
                    ' notes and clears the state.
                    SetStop(True, _ChangeStartStopValueOnEnabled = ChangeStartStopValueType.Stop)
                End If
            End If
        End SyncLock
    End Sub

    'Appelé quand une lot de changement de stade Actif/connecté
    Private Sub SetControllerStateChanged(ByVal NewState As Controllers.Controller.StateType)
        ' Acts only on the Connected state. Every element gets the silent value change, then
        ' enabled outputs alone replay the SendStateOnControllerConnection flags to the
        ' controller.
        SyncLock SyncRoot
            If NewState = Controllers.Controller.StateType.Connected Then

                Select Case _ChangeValueOnControllerConnection

                    Case ChangeValueType.Min
                        If (Value <> MinValue) Then
                            SetMin(SendStateType.None)
                        End If
                    Case ChangeValueType.Max
                        If (Value <> MaxValue) Then
                            SetMax(SendStateType.None)
                        End If
                    Case ChangeValueType.Up
                        SetUp(ValueResolution, SendStateType.None)
                    Case ChangeValueType.Down
                        SetDown(ValueResolution, SendStateType.None)
                End Select

                If IsOutput AndAlso Enabled Then

                    '[CHANGE]
                    If (_SendStateOnControllerConnection And SendStateType.Change) <> 0 Then
                        SetValue(Value, SendStateType.Change, SendStateType.Change)
                    End If

                    '[MAX]

                    If (_SendStateOnControllerConnection And SendStateType.Max) <> 0 AndAlso Value = MaxValue Then
                        ' Max is sent twice on connection: once directly with no note and speed
                        ' argument 1, then through ChangeValue with forced Max notes, which also
                        ' reselects the Max child.
                        SendChangeEvent(EventType.Max, Nothing, 0, 1)
                        ChangeValue(Value, False, SendStateType.Max, SendStateType.Max)
                    End If


                    '[MIN]
                    If (_SendStateOnControllerConnection And SendStateType.Min) <> 0 AndAlso Value = MinValue Then
                        ' Same double send as Max, for the lower bound.
                        SendChangeEvent(EventType.Min, Nothing, 0, 1)
                        ChangeValue(Value, False, SendStateType.Min, SendStateType.Min)
                    End If

                    '[START]
                    If (_SendStateOnControllerConnection And SendStateType.Start) <> 0 AndAlso _IsStart Then
                        ' Start is forced because the condition already requires the element to be
                        ' started.
                        SetStart(True, True)
                    End If
                    '[STOP]
                    If (_SendStateOnControllerConnection And SendStateType.Stop) <> 0 AndAlso _IsStart Then
                        ' Not forced. The element is started at this point, so Stop notes go out
                        ' and the element ends stopped.
                        SetStop(True)
                    End If
                End If
            End If
        End SyncLock
    End Sub

#End Region 'Events
#Region "IsSomething"

    <ComponentModel.Category("Behavior")> Public ReadOnly Property IsLastMoveIsDown() As Boolean
        Get
            Return _LastMoveIsDown
        End Get
    End Property

    <ComponentModel.Category("Behavior")> Public ReadOnly Property IsLastMoveIsUp() As Boolean
        Get
            Return _LastMoveIsUp
        End Get
    End Property

    <ComponentModel.Category("Behavior")> Public ReadOnly Property IsStarted() As Boolean
        Get
            Return _IsStart
        End Get
    End Property

    <ComponentModel.Category("Behavior")> Public ReadOnly Property IsStopped() As Boolean
        Get
            Return Not _IsStart
        End Get
    End Property

    ''' <summary>
    ''' Output and Both count as output.
    ''' </summary>
    <ComponentModel.Category("Behavior")> Public ReadOnly Property IsOutput() As Boolean
        Get
            SyncLock SyncRoot
                Select Case _IOMode
                    Case IOType.Output, IOType.Both : Return True
                    Case Else : Return False
                End Select
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Input and Both count as input.
    ''' </summary>
    <ComponentModel.Category("Behavior")> Public ReadOnly Property IsInput() As Boolean
        Get
            SyncLock SyncRoot
                Select Case _IOMode
                    Case IOType.Input, IOType.Both : Return True
                    Case Else : Return False
                End Select
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Examples: "0 (Min)", "64", "127 (Max)". With MinValue equal to MaxValue the label is
    ''' "(Min)".
    ''' </summary>
    Public Overrides Function ToString() As String
        SyncLock SyncRoot
            Dim RetStr As String = Value.ToString
            If (Value = MinValue) Then
                RetStr = RetStr & " (Min)"
            ElseIf (Value = MaxValue) Then
                RetStr = RetStr & " (Max)"
            End If
            Return RetStr
        End SyncLock
    End Function
#End Region

#Region "XmlWriter"

    ''' <summary>
    ''' Writes this element through XMLHelper.Serializer with an Enabled attribute taken from
    ''' InternalEnabled, then NotesIn and NotesOut as named sections.
    ''' </summary>
    Public Overrides Sub WriteXml(ByVal writer As System.Xml.XmlWriter)
        SyncLock SyncRoot
            Dim attributes As New Dictionary(Of String, Object)
            attributes.Add("Enabled", InternalEnabled)
            XMLHelper.Serializer.CollectionsWriteXml(Me, "", writer, New String() {}, attributes)

            XMLHelper.Serializer.CollectionsWriteXml(Me.NotesIn, "NotesIn", writer)
            XMLHelper.Serializer.CollectionsWriteXml(Me.NotesOut, "NotesOut", writer)

        End SyncLock
    End Sub

#End Region


#Region "Code Misc"
    ''' <summary>
    ''' Copies configuration and runtime state into Comp by writing fields directly. Bound checks,
    ''' value clamping and notifications therefore do not run during the copy, whatever order the
    ''' bounds arrive in.
    ''' </summary>
    Friend Sub CloneDataTo(ByVal Comp As Composant)
        SyncLock SyncRoot
            MyBase.CloneDataTo(Comp)

            With Comp
                ._IOMode = _IOMode
                ._StrComposantsOnMax = _StrComposantsOnMax
                ._StrComposantsOnMin = _StrComposantsOnMin

                ._Value = _Value
                ._MinValue = _MinValue
                ._MaxValue = _MaxValue
                ._ValueResolution = _ValueResolution
                ._IsEndless = _IsEndless

                ' The clone gets the same link path, with its own LinkedComposant parented to the
                ' clone.
                .LinkedComposant.CompPath = _LinkedComposant.CompPath
                ._LinkedComposant.Parent = Comp

                ._IsStart = _IsStart
                ._LastMoveIsUp = _LastMoveIsUp
                ._LastMoveIsDown = _LastMoveIsDown

                ' The clone's note lists are emptied and refilled from clones of this element's
                ' lists.
                .NotesIn.Clear()
                .NotesOut.Clear()

                .NotesIn.AddRange(CType(_NotesIn.Clone, NoteEventCollection))
                .NotesOut.AddRange(CType(_NotesOut.Clone, NoteEventCollection))

                ._SendStateOnEnabled = _SendStateOnEnabled
                ._SendStateOnDisabled = _SendStateOnDisabled
                ._SendStateOnReverse = _SendStateOnReverse
                ._SendStateOnControllerConnection = _SendStateOnControllerConnection

                ._ChangeValueOnEnabled = _ChangeValueOnEnabled
                ._ChangeValueOnDisabled = _ChangeValueOnDisabled
                ._ChangeValueOnControllerConnection = _ChangeValueOnControllerConnection

                ._ChangeStartStopValueOnEnabled = _ChangeStartStopValueOnEnabled
                ._ChangeStartStopValueOnDisabled = _ChangeStartStopValueOnDisabled
                ._ChangeStartStopValueOnControllerConnection = _ChangeStartStopValueOnControllerConnection

                ' Speed settings and the last change time are copied, so the clone continues the
                ' same speed measurement.
                ._NumberOfChangeForMaxSpeed = _NumberOfChangeForMaxSpeed
                ._DateOfLastChange = _DateOfLastChange
                ._MaxSpeed = _MaxSpeed
                ._MaxTimeCalculateSpeed = _MaxTimeCalculateSpeed

                Dim CompCol As ComposantCollection
                ' Children are cloned and added through Add, so only the first cloned child starts
                ' enabled.
                .Clear()
                For Each CompCol In Me
                    .Add(CType(CompCol.Clone, ComposantCollection))
                Next

                ' The clone's ActiveComposants, if set, is resolved by name to one of its new
                ' children, or cleared when no child has that name.
                If (Not (._ActiveComposants Is Nothing) AndAlso .Contains(._ActiveComposants.Name)) Then
                    ._ActiveComposants = .Item(._ActiveComposants.Name)
                Else
                    ._ActiveComposants = Nothing
                End If
            End With
        End SyncLock
    End Sub

    ''' <summary>
    ''' Each concrete type supplies its own Clone.
    ''' </summary>
    Public MustOverride Overrides Function Clone() As Object

    ''' <summary>
    ''' Children are removed and disposed one at a time from index 0. The linked element is
    ''' disposed, both note lists are emptied under their own locks, and the stop timer is stopped,
    ''' detached and disposed; all references are then released before the base class disposes.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                With Me

                    While .Count <> 0
                        Dim CompCol As ComposantCollection = .Item(0)
                        .Remove(CompCol)
                        CompCol.Dispose()
                        CompCol = Nothing
                    End While
                    .Clear()

                    ._LinkedComposant.Dispose()

                    SyncLock ._NotesIn.SyncRoot
                        ._NotesIn.Clear()
                    End SyncLock

                    SyncLock ._NotesOut.SyncRoot
                        ._NotesOut.Clear()
                    End SyncLock

                    SyncLock ._TimerOnStopLock
                        If ._TimerOnStop IsNot Nothing Then

                            With ._TimerOnStop
                                .Parent = Nothing
                                .Enabled = False
                                .Mode = ExtTimer.TimerType.One
                                .SetTimerStop()
                                .Dispose()
                            End With

                        End If
                    End SyncLock

                    ._NotesIn.Dispose()
                    ._NotesOut.Dispose()

                    ._ActiveComposants = Nothing
                    ._LinkedComposant = Nothing

                    ._NotesOut = Nothing
                    ._NotesIn = Nothing

                    ._TimerOnStop = Nothing

                    ._Parent = Nothing
                End With
            End If
            MyBase.Dispose(disposing)
        End If
        ' Set even when disposing is False, so a later Dispose(True) skips the managed cleanup.
        Me.disposedValue = True
    End Sub

#End Region

End Class

End Namespace
