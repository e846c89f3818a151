Imports System.Xml.Serialization

Namespace Actionners.Composants
''' <summary>
''' Composant permettant d'effectuer un listing d'opérations à effectuer
''' </summary>
''' <remarks></remarks>
<Serializable()> _
Partial Public Class ExtTimer
    Inherits Composant

#Region "Variables"
    Private _TimerThread As TimerThread
    Private _thread As Threading.Thread
    Private _threadLock As New Object
    Private _TimerEvents As ExtTimerEventCollection = Nothing
    Private _TimerMode As TimerType = TimerType.One
    Private _StartOnMode As StartOnType = StartOnType.None
    Private _StopOnMode As StopOnType = StopOnType.None
#End Region

#Region "Propriétés"
    ''' <summary>
    ''' Récupère ou attribut le mode d'utilisation du timer
    ''' </summary>
    ''' <value>Le mode d'utilisation du timer</value>
    ''' <returns>La mode d'utilisation du timer</returns>
    ''' <remarks></remarks>
    <XmlAttribute(), ComponentModel.DefaultValue(GetType(TimerType), "One")> _
    Public Property Mode() As TimerType
        Get
            Return _TimerMode
        End Get
        Set(ByVal value As TimerType)
            ' The running loop reads Mode at the end of each pass and on every idle tick.
            ' Switching a finished One timer to Repeat restarts the list.
            SyncLock SyncRoot
                _TimerMode = value
                _TimerThread.Mode = _TimerMode
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Récupère ou attribut la propriété permettant de démarrer le timer
    ''' </summary>
    ''' <value>Les options de démarrage activées</value>
    ''' <returns>Les options de démarrage activées</returns>
    ''' <remarks></remarks>
    <XmlAttribute(), ComponentModel.DefaultValue(GetType(StartOnType), "None")> _
    Public Property StartOnMode() As StartOnType
        Get
            Return _StartOnMode
        End Get
        Set(ByVal value As StartOnType)
            _StartOnMode = value
        End Set
    End Property

    ''' <summary>
    ''' Récupère ou attribut la propriété permettant d'arrêter le timer
    ''' </summary>
    ''' <value>Les options d'arrêt activées</value>
    ''' <returns>Les options d'arrêt activées</returns>
    ''' <remarks></remarks>
    <XmlAttribute(), ComponentModel.DefaultValue(GetType(StopOnType), "None")> _
    Public Property StopOnMode() As StopOnType
        Get
            Return _StopOnMode
        End Get
        Set(ByVal value As StopOnType)
            _StopOnMode = value
        End Set
    End Property


    ''' <summary>
    ''' Récupère la liste de composant contenu dans l'objet
    ''' </summary>
    ''' <value>Liste des composant contenu dans l'objet</value>
    ''' <returns>Liste des composant contenu dans l'objet</returns>
    ''' <remarks></remarks>
    <ComponentModel.Browsable(False), XmlArray("TimerEvents", IsNullable:=False)> _
    Public ReadOnly Property TimerEvents() As ExtTimerEventCollection
        Get
            Return _TimerEvents
        End Get
    End Property
#End Region

#Region "Évènements"
    ''' <summary>
    ''' Reçoit une Note Midi
    ''' </summary>
    ''' <param name="NewNote">La nouvelle note midi</param>
    ''' <remarks>Cette méthode lance les évènements <see cref="SendMidiNoteOut">SendMidiNote Out</see>.</remarks>
    Public Overrides Sub SendMidiNoteIn(ByVal NewNote As TelveFenNET_DLL.Actionners.Midi.MidiNote)
        ' Base note handling runs before the start/stop matching. Locks are taken as SyncRoot,
        ' then _NotesIn.SyncRoot.
        SyncLock SyncRoot
            MyBase.SendMidiNoteIn(NewNote)
            'On teste toutes les NotesIn pour savoir laquelle déclenche un passage
            SyncLock _NotesIn.SyncRoot
                If IsOutput Then
                    For Each NoteEvt As NoteEvent In _NotesIn
                        Select Case NoteEvt.Compare(Me, NewNote, 0)
                            Case NoteEvent.TestNoteType.ConditionAreTrue
                                ' MidiNote flags are the LinkedComposant flags shifted left by 7,
                                ' so shifting the mode right by 7 lines them up with the event's
                                ' bits. Example: MidiNoteStart = 8 << 7 = 1024, and 1024 >> 7 = 8
                                ' matches an event value of 8. Stop is tested first, so when both
                                ' modes hold the bit, stop wins.
                                If ((_StopOnMode >> 7) And NoteEvt.EventMode) = NoteEvt.EventMode Then
                                    'Le timer est arrêté
                                    SetStop(True)
                                    SetTimerStop()
                                ElseIf ((_StartOnMode >> 7) And NoteEvt.EventMode) = NoteEvt.EventMode Then
                                    'Le timer est démarré
                                    SetStart(True)
                                    SetTimerStart()
                                End If
                            Case NoteEvent.TestNoteType.ConditionAreFalse
                                'On ne fait rien dans ce cas
                            Case NoteEvent.TestNoteType.MidiNoteIsDifferent
                                'On ne fait rien dans ce cas
                        End Select
                    Next
                End If
            End SyncLock
        End SyncLock
    End Sub

    Private Sub OnEnabledChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.EnabledChanged
        SyncLock SyncRoot
            If Enabled Then
                ' A non-zero flag test counts as True. Stop has priority when both Enabled flags
                ' are set, and unlike the note and linked paths, SetStop/SetStart are not raised
                ' here.
                If Me._StopOnMode And StopOnType.Enabled Then
                    SetTimerStop()
                ElseIf Me._StartOnMode And StartOnType.Enabled Then
                    SetTimerStart()
                End If
            Else
                If Me._StopOnMode And StopOnType.Disabled Then
                    SetTimerStop()
                ElseIf Me._StartOnMode And StartOnType.Disabled Then
                    SetTimerStart()
                End If
            End If

        End SyncLock
    End Sub

    Private Sub OnStateChanged(ByVal sender As Object, ByVal e As ItemBaseStateChangedEventArgs) Handles Me.StateChanged
        SyncLock SyncRoot
            Select Case e.NewState
                Case TelveFenNET_DLL.Controllers.Controller.StateType.Connecting
                    If Me._StartOnMode And StartOnType.ControllerConnecting Then SetTimerStart()
                Case TelveFenNET_DLL.Controllers.Controller.StateType.Connected
                    If Me._StartOnMode And StartOnType.ControllerConnected Then SetTimerStart()
                Case TelveFenNET_DLL.Controllers.Controller.StateType.Disconnected
                    ' Disconnection always stops the timer, whatever StopOnMode holds. Other
                    ' states are ignored.
                    SetTimerStop()
            End Select

        End SyncLock
    End Sub

    Private Sub OnParentAndPathChanged(ByVal sender As Object, ByVal e As ItemBaseParentAndPathChangedEventArgs) Handles Me.ParentAndPathChanged
        SyncLock SyncRoot
            ' A component taken out of its parent stops its timer.
            If e.NewParent Is Nothing Then SetTimerStop()
        End SyncLock
    End Sub

    Private Sub OnLinkedComposant_Change(ByVal sender As Object, ByVal e As ComposantChangeEventArgs) Handles _LinkedComposant.LinkedComposantChange
        SyncLock SyncRoot
            'Si Enable
            If Enabled Then
                'Stop ?
                If (_StopOnMode And e.Event) = e.Event Then
                    'Le timer est arrêté
                    SetStop(True)
                    SetTimerStop()
                ElseIf (_StartOnMode And e.Event) = e.Event Then 'Start ?
                    'Le timer est démarré
                    SetStart(True)
                    SetTimerStart()
                End If
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Rearm goes through the same path as a start.
    ''' </summary>
    Friend Sub SetTimerRearm()
        SyncLock SyncRoot
            SetTimerStart()
        End SyncLock
    End Sub
    ''' <summary>
    ''' Lock order is SyncRoot, then _threadLock, then the thread's own lock inside Stop. Any new
    ''' path taking several of these must keep that order.
    ''' </summary>
    Friend Sub SetTimerStop()
        SyncLock SyncRoot
            SyncLock _threadLock
                _TimerThread.Stop()
            End SyncLock
        End SyncLock

    End Sub
    ''' <summary>
    ''' Called on the timer thread outside the thread's flag lock, so taking SyncRoot here cannot
    ''' deadlock against Start/Stop callers holding SyncRoot.
    ''' </summary>
    Private Sub OnTimerChange(ByVal ExtTimerEvent As ExtTimerEvent)
        SyncLock SyncRoot
            'Selon l'Event, le traitement est différent
            Select Case ExtTimerEvent.EventMode
                Case EventType.Change
                    MyBase.SetValue(ExtTimerEvent.Value, SendStateType.Change, SendStateType.None)
                Case EventType.Down
                    MyBase.SetDown(ExtTimerEvent.Value, SendStateType.Down)
                Case EventType.Max
                    MyBase.SetMax(SendStateType.Max)
                Case EventType.Min
                    MyBase.SetMin(SendStateType.Min)
                Case EventType.Start
                    MyBase.SetStart(True)
                Case EventType.Stop
                    MyBase.SetStop(True)
                Case EventType.Up
                    MyBase.SetUp(ExtTimerEvent.Value, SendStateType.Up)
                Case EventType.None
                    'Nothing
            End Select
        End SyncLock
    End Sub
#End Region

#Region "Constructeurs"
    Public Sub New()
        Me.New("ExtTimer")
    End Sub
    Public Sub New(ByVal name As String)
        MyBase.New(name)

        'Valeurs par defaut
        'Events:
        'Valeurs classiques
        _IOMode = IOType.Input
        ' Value covers the 0..127 MIDI data range.
        _Value = 0
        _MinValue = 0
        _MaxValue = 127
        _ValueResolution = 127
        _IsEndless = False
        'Valeurs d'entrées (Listbox)
        With _NotesOut 'Composant doit etre en automation
            .Clear()
            ' One output NoteEvent per timer action. Each compares the component value with the
            ' note velocity, and all start at zero.
            .Add(New NoteEvent(EventType.Change, NoteEvent.NoteFuncType.NoMidiNote, Midi.Channel.Chan1, 0, NoteEvent.CompareSourceType.ComposantValue, NoteEvent.OperationType.AEqualB, NoteEvent.CompareSourceType.MidiNoteVelocity, 0))
            .Add(New NoteEvent(EventType.Start, NoteEvent.NoteFuncType.NoMidiNote, Midi.Channel.Chan1, 0, NoteEvent.CompareSourceType.ComposantValue, NoteEvent.OperationType.AEqualB, NoteEvent.CompareSourceType.MidiNoteVelocity, 0))
            .Add(New NoteEvent(EventType.Stop, NoteEvent.NoteFuncType.NoMidiNote, Midi.Channel.Chan1, 0, NoteEvent.CompareSourceType.ComposantValue, NoteEvent.OperationType.AEqualB, NoteEvent.CompareSourceType.MidiNoteVelocity, 0))
            .Add(New NoteEvent(EventType.Up, NoteEvent.NoteFuncType.NoMidiNote, Midi.Channel.Chan1, 0, NoteEvent.CompareSourceType.ComposantValue, NoteEvent.OperationType.AEqualB, NoteEvent.CompareSourceType.MidiNoteVelocity, 0))
            .Add(New NoteEvent(EventType.Down, NoteEvent.NoteFuncType.NoMidiNote, Midi.Channel.Chan1, 0, NoteEvent.CompareSourceType.ComposantValue, NoteEvent.OperationType.AEqualB, NoteEvent.CompareSourceType.MidiNoteVelocity, 0))
            .Add(New NoteEvent(EventType.Min, NoteEvent.NoteFuncType.NoMidiNote, Midi.Channel.Chan1, 0, NoteEvent.CompareSourceType.ComposantValue, NoteEvent.OperationType.AEqualB, NoteEvent.CompareSourceType.MidiNoteVelocity, 0))
            .Add(New NoteEvent(EventType.Max, NoteEvent.NoteFuncType.NoMidiNote, Midi.Channel.Chan1, 0, NoteEvent.CompareSourceType.ComposantValue, NoteEvent.OperationType.AEqualB, NoteEvent.CompareSourceType.MidiNoteVelocity, 0))
        End With
        'Pas de valeurs (IHM)
        With _NotesIn
            ' With no incoming notes by default, note-driven start/stop needs NotesIn entries
            ' added first.
            .Clear()
        End With
        ' Two sub-collections are created, and the one named by _StrComposantsOnMin starts active.
        Me.Add(New ComposantCollection(_StrComposantsOnMin))
        Me.Add(New ComposantCollection(_StrComposantsOnMax))
        ActiveComposants = Me(_StrComposantsOnMin)

        'Pour le InfoSender
        _SendStateOnEnabled = Composant.SendStateType.None
        _SendStateOnDisabled = SendStateType.None
        _SendStateOnReverse = Composant.SendStateOnReverseType.None
        _SendStateOnControllerConnection = Composant.SendStateType.None

        'Init
        _TimerMode = TimerType.One
        _TimerEvents = New ExtTimerEventCollection("TimerEvents")
        _TimerEvents.Parent = Me
        ' The thread holds this same collection instance, so later edits to TimerEvents are picked
        ' up on its next pass.
        _TimerThread = New TimerThread(_TimerEvents, _TimerMode, AddressOf OnTimerChange)

    End Sub
#End Region

#Region "Utilitaires"
    ''' <summary>
    ''' Invoked on the timer thread once per event, before that event's wait.
    ''' </summary>
    Private Delegate Sub TimerCallback(ByVal [Event] As ExtTimerEvent)


    Private Class TimerThread
        Private _EventsList As ExtTimerEventCollection
        Private _TimerMode As TimerType = TimerType.Repeat
        Private _Start As Boolean = False
        Private _Rearm As Boolean = False
        ''' <summary>
        ''' Idle limit in nominal milliseconds. Count grows by _Step per 5 ms sleep, so 10000 / 5 =
        ''' 2000 idle ticks, about 10 s, before ThreadProc returns.
        ''' </summary>
        Private _StopThreadTimer As Integer = 10000
        Private _Stop As Boolean = False
        ''' <summary>
        ''' Sleep slice and polling period. Stop and rearm requests are seen within about one slice.
        ''' </summary>
        Private Const _Step As Integer = 5


        Private _StartRearmPauseStopLock As New Object
        Private _TimerCallBack As TimerCallback
#Region "Constructeur"
        Public Sub New(ByRef EventsList As ExtTimerEventCollection, ByVal TimerMode As TimerType, ByVal TimerCallBackDelegate As TimerCallback)
            _EventsList = EventsList
            _TimerMode = TimerMode
            _TimerCallBack = TimerCallBackDelegate
        End Sub
#End Region

#Region "Propriétés"
        Public Property Mode() As TimerType
            Get
                Return _TimerMode
            End Get
            Set(ByVal value As TimerType)
                _TimerMode = value
            End Set
        End Property
#End Region

#Region "Start / Stop / Pause / ReStart"
        ''' <summary>
        ''' Only sets flags, and clears a pending stop. A ThreadProc that has already returned is
        ''' not restarted by this.
        ''' </summary>
        Public Sub Start()
            SyncLock _StartRearmPauseStopLock
                _Start = True
                _Stop = False
            End SyncLock
        End Sub
        Public Sub Rearm()
            SyncLock _StartRearmPauseStopLock
                _Rearm = True
                _Stop = False
            End SyncLock
        End Sub
        ''' <summary>
        ''' Clearing Rearm and Start makes a stop override any request still pending.
        ''' </summary>
        Public Sub [Stop]()
            SyncLock _StartRearmPauseStopLock
                _Stop = True
                _Rearm = False
                _Start = False
            End SyncLock
        End Sub
#End Region

        ''' <summary>
        ''' Flag-driven state machine: idle wait, main pass over the events, One-mode wait, exit.
        ''' </summary>
        Public Sub ThreadProc()
            Dim Count As Integer = 0
            Try
                Count = 0
MaJBoucleIdleD:
                SyncLock _StartRearmPauseStopLock
                    ' Stop is tested before rearm and start, so it always wins.
                    If _Stop Then GoTo MaJBoucle
                    If _Rearm Then 'Reaminer
                        _Rearm = False
                        GoTo MaJBoucleBoucle
                    End If
                    If Not _Start Then 'Pas demarré ?
                        If Count >= _StopThreadTimer Then 'Depassement du Temps ?
                            'Libérer de la memoire
                            _Stop = True
                            _Rearm = False
                            _Start = False
                            GoTo MaJBoucle
                        Else
                            Count += _Step
                            ' Jumping out of the SyncLock releases it, so the sleep below runs
                            ' unlocked and Start/Stop callers are not blocked.
                            GoTo MaJBoucleIdle
                        End If 'Idle
                    End If 'Demarre
                    ' _Start stays True here, so later idle checks do not time out a running
                    ' timer.
                    GoTo MaJBoucleBoucle
                End SyncLock
MaJBoucleIdle:
                System.Threading.Thread.Sleep(_Step)
                GoTo MaJBoucleIdleD
MaJBoucleBoucle:

                Dim Events As List(Of ExtTimerEvent)
                Dim [Event] As ExtTimerEvent
                Dim iC As Integer
                'La boucle Principale
MaJBoucleD:
                'On créer une liste avec les events dedans (pour éviter de bloquer l'autre thread)
                Events = New List(Of ExtTimerEvent)
                ' The snapshot is taken under the collection lock. Edits made during a pass take
                ' effect on the next pass.
                SyncLock _EventsList.SyncRoot
                    Events.AddRange(_EventsList)
                End SyncLock

                'On boucle sur tous les events
                For Each [Event] In Events
                    'On les appellent
                    _TimerCallBack([Event])
                    'On attends le temps demandé de l'event
                    For iC = 0 To [Event].Time Step _Step
                        ' The loop runs Time \ 5 + 1 times. Example: Time 1000 gives 201 sleeps,
                        ' at least 1005 ms; Time 0 still sleeps once.
                        Threading.Thread.Sleep(_Step)
                        SyncLock _StartRearmPauseStopLock
                            'On verifie les instructions
                            If _Stop Then GoTo MaJBoucle
                            If _Rearm Then 'Reaminer
                                _Rearm = False
                                ' Rearm restarts from the first event with a fresh snapshot.
                                GoTo MaJBoucleD
                            End If

                        End SyncLock
                    Next
                Next
                ' In One mode the thread waits after the last event. Only Rearm or a switch to
                ' Repeat replays the list, since Start alone is not checked here. After about 10 s
                ' it exits.
                If _TimerMode = TimerType.One Then 'Si jamais on désire rependre du dbut
                    Count = 0
MaJIdleD:
                    SyncLock _StartRearmPauseStopLock
                        If _Stop Then GoTo MaJBoucle
                        If _Rearm Or _TimerMode <> TimerType.One Then 'Reaminer
                            _Rearm = False
                            GoTo MaJBoucleD
                        End If
                        If Count >= _StopThreadTimer Then 'Depassement du Temps ?
                            'Libérer de la memoire
                            _Stop = True
                            _Rearm = False
                            _Start = False
                            GoTo MaJBoucle
                        Else
                            Count += _Step
                        End If 'Idle
                    End SyncLock
                    Threading.Thread.Sleep(_Step)
                    GoTo MaJIdleD
                Else
                    ' With events present, every event sleeps at least once per pass. Only an
                    ' empty list needs this pause to avoid a busy loop.
                    If Events.Count = 0 And _TimerMode = TimerType.Repeat Then Threading.Thread.Sleep(_Step) 'Pour eviter de surcharger le CPU (=100%)
                End If
                GoTo MaJBoucleD
MaJBoucle:
                ' Clearing _Stop means the next run of ThreadProc is not ended at its first check.
                _Stop = False
            Catch ex As Threading.ThreadAbortException
            End Try
        End Sub
    End Class
#End Region

#Region "Dispose"
    Private disposedValue As Boolean = False        ' Pour détecter les appels redondants
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If Not _thread Is Nothing Then
                    Do
                        ' Stop and Abort are repeated every 5 ms until the thread is no longer
                        ' alive. The runtime rethrows ThreadAbortException after ThreadProc's
                        ' Catch, so the thread still ends.
                        _TimerThread.Stop()
                        _thread.Abort()
                        If _thread.IsAlive = False Then Exit Do
                        Threading.Thread.Sleep(5)
                    Loop
                    _thread = Nothing
                End If
                ' Mode and SetTimerStop use _TimerThread and must not be called after disposal.
                _TimerThread = Nothing

            End If
            MyBase.Dispose(disposing)
        End If
        ' Set even when already disposed, so a second call skips all the work.
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Ceci a été rajouté par Visual Basic pour implémenter correctement le modèle Disposable.
    Public Overrides Sub Dispose()
        ' Ne changez pas ce code. Mettez le code nettoyage dans Dispose(ByVal disposing As Boolean).
        Dispose(True)
        MyBase.Dispose()
        GC.SuppressFinalize(Me)
    End Sub
#End Region
#End Region

#Region "Méthodes de ItemBase"
    Public Overrides Function Clone() As Object
        Dim New_ExtTimer As New ExtTimer()
        SyncLock SyncRoot
            CloneDataTo(New_ExtTimer)
            With New_ExtTimer
                .Mode = _TimerMode
                ' Clones are added to the copy's existing collection, which its TimerThread
                ' already references.
                .TimerEvents.AddRange(_TimerEvents.Clone)
                .StartOnMode = _StartOnMode
                .StopOnMode = _StopOnMode
                ' The copy is started only if the source's timer thread is alive.
                If _thread IsNot Nothing AndAlso _thread.IsAlive Then
                    .SetTimerStart()
                Else
                    .SetTimerStop()
                End If
            End With
        End SyncLock
        Return New_ExtTimer
    End Function
#End Region

#Region "Types"
    ''' <summary>
    ''' Permet de savoir le fonctionnement du timer
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum TimerType As Integer
        ''' <summary>
        ''' Message répétitif; une fois la dernière action effectuée, reprends à la première action
        ''' </summary>
        ''' <remarks>Valeur: 0</remarks>
        Repeat = 0
        ''' <summary>
        ''' Message une seule fois; une fois la dernière action effectuée, reste venir Idle
        ''' </summary>
        ''' <remarks>Valeur: 1</remarks>
        One = 1
    End Enum

    ''' <summary>
    ''' Permet de savoir les conditions de démarrage d'un timer
    ''' </summary>
    ''' <remarks></remarks>
    <Flags()> _
    Public Enum StartOnType As Integer
        ''' <summary>
        ''' Bits 0-6 match linked-component events, bits 7-13 the same events from MIDI notes, and
        ''' bits 14-15 enable and disable. Bits 16-17 exist only for starting.
        ''' </summary>
        None = 0

        LinkedComposantChange = 1
        LinkedComposantMin = 2
        LinkedComposantMax = 4
        LinkedComposantStart = 8
        LinkedComposantStop = 16
        LinkedComposantUp = 32
        LinkedComposantDown = 64

        MidiNoteChange = 1 << 7
        MidiNoteMin = 2 << 7
        MidiNoteMax = 4 << 7
        MidiNoteStart = 8 << 7
        MidiNoteStop = 16 << 7
        MidiNoteUp = 32 << 7
        MidiNoteDown = 64 << 7

        Enabled = 1 << 14
        Disabled = 1 << 15
        ControllerConnecting = 1 << 16
        ControllerConnected = 1 << 17
    End Enum

    ''' <summary>
    ''' Permet de savoir les conditions d'arrêt d'un timer
    ''' </summary>
    ''' <remarks></remarks>
    <Flags()> _
    Public Enum StopOnType As Integer
        ''' <summary>
        ''' Same layout as StartOnType without the controller bits. Disconnection stops the timer
        ''' regardless of this value.
        ''' </summary>
        None = 0

        LinkedComposantChange = 1
        LinkedComposantMin = 2
        LinkedComposantMax = 4
        LinkedComposantStart = 8
        LinkedComposantStop = 16
        LinkedComposantUp = 32
        LinkedComposantDown = 64

        MidiNoteChange = 1 << 7
        MidiNoteMin = 2 << 7
        MidiNoteMax = 4 << 7
        MidiNoteStart = 8 << 7
        MidiNoteStop = 16 << 7
        MidiNoteUp = 32 << 7
        MidiNoteDown = 64 << 7

        Enabled = 1 << 14
        Disabled = 1 << 15
    End Enum
#End Region

End Class
''' <summary>
''' Composant permettant d'effectuer un listing d'opérations à effectuer
''' </summary>
''' <remarks></remarks>
<Serializable()> _
Public Class ExtTimerEvent
    Inherits ItemBase

#Region "Variables"
    Private _EventMode As Composant.EventType = Composant.EventType.None
    Private _Value As Byte = 0
    Private _Time As Integer = 1000
#End Region

#Region "Propriétés"
    ''' <summary>
    ''' Récupère ou attribut le Name de l'objet
    ''' </summary>
    ''' <value>Nouveau Name</value>
    ''' <returns>Name actuel</returns>
    ''' <remarks></remarks>
    <XmlIgnore(), ComponentModel.Browsable(False)> _
    Public Overrides Property Name() As String
        Get
            ' Not serialized. Events are named by their collection, which uses AutoName.
            Return MyBase.Name
        End Get
        Set(ByVal value As String)
            MyBase.Name = value
        End Set
    End Property

    ''' <summary>
    ''' Récupère ou attribut le mode de l'event du timer
    ''' </summary>
    ''' <value>Nouveau EventMode</value>
    ''' <returns>EventMode actuel</returns>
    ''' <remarks></remarks>
    <XmlAttribute(), ComponentModel.DefaultValue(GetType(Composant.EventType), "NoEvent")> _
    Public Property EventMode() As Composant.EventType
        Get
            Return _EventMode

        End Get
        Set(ByVal value As Composant.EventType)
            SyncLock SyncRoot
                _EventMode = value
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Récupère ou attribut le temps Time de l'event du timer
    ''' </summary>
    ''' <value>Nouveau temps Time</value>
    ''' <returns>Temps Time actuel</returns>
    ''' <remarks></remarks>
    <XmlAttribute(), ComponentModel.DefaultValue(GetType(Integer), "1000")> _
    Public Property Time() As Integer
        Get
            Return _Time
        End Get
        Set(ByVal value As Integer)
            SyncLock SyncRoot
                ' The upper bound always holds, so the rule is Time >= 0. Negative values throw
                ' and leave Time unchanged.
                If value >= 0 And value <= Integer.MaxValue Then
                    _Time = value
                Else
                    Throw New Exception("Time must be greater or equal than zero")
                End If
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Récupère ou attribut la propriété Value
    ''' </summary>
    ''' <value>Nouveau Value</value>
    ''' <returns>Value actuelle</returns>
    ''' <remarks></remarks>
    <XmlAttribute(), ComponentModel.DefaultValue(GetType(Byte), "0")> _
    Public Property Value() As Byte
        Get
            Return _Value
        End Get
        Set(ByVal value As Byte)
            SyncLock SyncRoot
                _Value = value
            End SyncLock
        End Set
    End Property
#End Region

#Region "Constructeurs"
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Fields are set directly, so callers must pass a Time of zero or more, which the property
    ''' setter would otherwise enforce.
    ''' </summary>
    Public Sub New(ByVal EventMode As Composant.EventType, ByVal Time As Integer, Optional ByVal value As Byte = 0)
        _EventMode = EventMode
        _Time = Time
        _Value = value
    End Sub
#End Region

#Region "Méthodes de ItemBase"
    ''' <summary>
    ''' Copies the action, value and wait time.
    ''' </summary>
    Public Overrides Function Clone() As Object
        Dim New_TimerEvent As New ExtTimerEvent()
        SyncLock SyncRoot
            MyBase.CloneDataTo(New_TimerEvent)
            With New_TimerEvent
                ._EventMode = _EventMode
                ._Value = _Value
                ._Time = _Time
            End With
        End SyncLock
        Return New_TimerEvent
    End Function
#End Region
End Class
<Serializable()> _
Public Class ExtTimerEventCollection
    Inherits ItemBaseCollection(Of ExtTimerEvent)

#Region "Constructeurs"
    Public Sub New()
        MyClass.New("(ExTimerEventCollection)")
    End Sub
    Public Sub New(ByVal name As String)
        MyBase.New(name)
        ' Items added to the collection are named automatically.
        Me.AutoName = True
    End Sub
#End Region

#Region "Méthodes de ItemBase"
    ''' <summary>
    ''' Clone l'objet actuel (y compris les List(Of <see cref="ItemBase">propriétés identifiables par un nom</see>) et retourne une copie de cet objet
    ''' </summary>
    ''' <returns>L'objet cloné</returns>
    ''' <remarks>Cette fonction est <see cref="System.Threading.Synchronization">synchronisée</see>.</remarks>
    Public Overrides Function Clone() As Object
        Dim New_ExTimerEventCollection As New ExtTimerEventCollection()
        SyncLock SyncRoot
            CloneDataTo(New_ExTimerEventCollection) 'ItemBaseCollection.cloneData
            ' Each event is cloned, so the copy shares no ExtTimerEvent with the source.
            For Each item As ExtTimerEvent In Me
                New_ExTimerEventCollection.Add(CType(item.Clone(), ExtTimerEvent))
            Next
        End SyncLock
        Return New_ExTimerEventCollection
    End Function
#End Region
End Class
End Namespace
