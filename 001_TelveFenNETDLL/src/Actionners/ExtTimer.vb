' Runs a list of timed events on a background thread and applies each one to the composant in
' turn. The private TimerThread polls shared flags every 5 ms. It waits for Start, then copies the
' shared event collection, fires the callback for each event and sleeps for that event's Time.
' After a pass it either loops again (Repeat) or waits for Rearm (One). Requests reach the thread
' only through the Start, Rearm and Stop flags, all guarded by one lock. Results come back through
' OnTimerChange, which runs on the timer thread and raises Event there.
Imports System.Threading

Namespace Actionners
<Serializable()> _
Public Class ExtTimer
    Inherits Composant

#Region " Timer class "

    Private Class TimerThread

        ''' <summary>
        ''' This is the same collection instance the owning timer exposes through TimerEvents, so
        ''' events added there are picked up on the next pass.
        ''' </summary>
        Private _EventsList As ExtTimerEventCollection
        Private _TimerMode As TimerType = TimerType.Repeat

        Private _Start As Boolean = False
        Private _Rearm As Boolean = False
        Private _Stop As Boolean = False


        ''' <summary>
        ''' Waits and flag checks happen in 5 ms slices, so Rearm or Stop takes effect within about
        ''' one slice.
        ''' </summary>
        Private Const _Step As Integer = 5  'ms

        ''' <summary>
        ''' Guards the three request flags. The public methods only set a flag to True; the thread
        ''' reads the flags and clears them where it acts on them.
        ''' </summary>
        Private _StartRearmPauseStopLock As New Object
        Private _BlinkCallBack As TimerCallback

        Public Sub New(ByRef EventsList As ExtTimerEventCollection, _
                       ByVal TimerMode As TimerType, _
                       ByVal BlinkCallDelegate As TimerCallback)
            _EventsList = EventsList
            _BlinkCallBack = BlinkCallDelegate
            _TimerMode = TimerMode
        End Sub

        Public Property Mode() As TimerType
            Get
                Return _TimerMode
            End Get
            Set(ByVal value As TimerType)
                _TimerMode = value
            End Set
        End Property

        Public Sub Start()
            SyncLock _StartRearmPauseStopLock
                _Start = True
            End SyncLock
        End Sub

        Public Sub Rearm()
            SyncLock _StartRearmPauseStopLock
                _Rearm = True
            End SyncLock
        End Sub

        Public Sub [Stop]()
            SyncLock _StartRearmPauseStopLock
                _Stop = True
            End SyncLock
        End Sub

        ''' <summary>
        ''' The timer thread
        ''' </summary>
        Public Sub ThreadProc()

            Try
                'boucle en attendant le démarrage
                Do While True
                    ' _Start is only read here and is never cleared, so this wait is left once.
                    If _Start = True Then
                        Exit Do
                    End If
                    Thread.Sleep(_Step)
                Loop

                Do While True

                    'capture list of events
                    Dim cl As New List(Of ExtTimerEvent)
                    Dim e As ExtTimerEvent

                    ' The events are copied under the collection's SyncRoot, so the collection can
                    ' change while this pass works over the copy.
                    SyncLock _EventsList.SyncRoot
                        For Each e In _EventsList
                            cl.Add(e)
                        Next
                    End SyncLock

                    'if events has some, scan and blink
                    If cl.Count <> 0 Then

                        For Each e In cl
                            _BlinkCallBack(e)
                            ' Worked example: Time 1000 gives i = 0, 5, ... 1000, which is 201
                            ' sleeps of 5 ms, about 1005 ms. Time 0 still sleeps once. The flags
                            ' are checked after every slice.
                            For i As Integer = 0 To e.Time Step _Step
                                System.Threading.Thread.Sleep(_Step)

                                SyncLock _StartRearmPauseStopLock
                                    If _Rearm Then  'Rearm
                                        'exit all
                                        _Rearm = False
                                        ' Leaving the SyncLock with GoTo still releases the lock,
                                        ' because SyncLock expands to Try/Finally. Rearm restarts
                                        ' the outer loop with a fresh copy, starting again at the
                                        ' first event.
                                        GoTo Rearm
                                    ElseIf _Stop Then   '_Stop event
                                        'exit all
                                        GoTo [Stop]
                                    End If
                                End SyncLock
                            Next
                        Next
                    End If

                    ' In One mode the thread idles here after a single pass, until Rearm, a switch
                    ' to Repeat, or Stop.
                    If _TimerMode = TimerType.One Then
                        Do While True

                            SyncLock _StartRearmPauseStopLock
                                If _Rearm Or _TimerMode <> TimerType.One Then 'Rearm
                                    'exit all
                                    _Rearm = False
                                    GoTo Rearm
                                ElseIf _Stop Then   '_Stop event
                                    'exit all
                                    _Stop = False
                                    GoTo [Stop]
                                End If
                            End SyncLock

                            Thread.Sleep(_Step)
                        Loop
                    End If

                    ' A Repeat timer with no events sleeps one slice, so the outer loop always
                    ' pauses between passes.
                    If cl.Count = 0 And _TimerMode = TimerType.Repeat Then
                        Thread.Sleep(_Step)
                    End If

                Rearm:
                Loop

' Stop jumps end the procedure here. The abort issued by Dispose raises ThreadAbortException
' inside the loop, which this handler catches and ignores.
[Stop]:
            Catch ex As ThreadAbortException

            End Try

        End Sub

    End Class
#End Region

    Public Enum TimerType As Byte
        Repeat
        One
    End Enum

#Region " Declarations "
    Private Delegate Sub TimerCallback(ByVal [Event] As ExtTimerEvent)

    Private _TimerThread As TimerThread
    Private _thread As Thread
    Private _threadLock As Object
    Private _TimerEvents As ExtTimerEventCollection
    ''' <summary>
    ''' Defaults to One. The same value is passed to TimerThread at construction and kept in step by
    ''' the Mode setter.
    ''' </summary>
    Private _TimerMode As TimerType = TimerType.One

#End Region

#Region " Events "
    Public Event [Event](ByVal sender As Object, ByVal e As ExtTimerEventEventArgs)

#End Region

#Region " Constructors "
    Public Sub New()
        Me.New("ExtTimer", Nothing)
    End Sub

    ''' <summary>
    ''' The thread is created but not started; SetTimerStart starts it on first use. IsBackground
    ''' keeps it from holding the process open.
    ''' </summary>
    Public Sub New(ByVal name As String, Optional ByVal parent As ItemBase = Nothing)
        MyBase.New(Composant.ComposantType.ExtTimer, name, parent)

        _TimerEvents = New ExtTimerEventCollection()

        _threadLock = New Object
        SyncLock _threadLock
            _TimerThread = New TimerThread(_TimerEvents, _TimerMode, AddressOf Me.OnTimerChange)
            _thread = New Thread(AddressOf _TimerThread.ThreadProc)
            _thread.IsBackground = True
        End SyncLock
    End Sub

#End Region

#Region " Properties "
    <Xml.Serialization.XmlAttribute(), System.ComponentModel.DefaultValue(GetType(TimerType), "One")> _
   Public Property Mode() As TimerType
        Get
            Return _TimerMode
        End Get
        Set(ByVal value As TimerType)
            ' Updating the thread's copy lets a One timer that is idling after its pass resume at
            ' once when switched to Repeat.
            _TimerMode = value
            _TimerThread.Mode = _TimerMode
        End Set
    End Property

    <Xml.Serialization.XmlIgnore()> _
    Public ReadOnly Property TimerEvents() As ExtTimerEventCollection
        Get
            Return _TimerEvents
        End Get
    End Property
#End Region

#Region " Methods "
    ''' <summary>
    ''' An unstarted thread is started instead. SyncLock is reentrant for the thread that holds it,
    ''' so calling SetTimerStart inside this lock does not block.
    ''' </summary>
    Public Sub SetTimerRearm()
        SyncLock _threadLock
            If _thread.ThreadState = System.Threading.ThreadState.Unstarted Then
                SetTimerStart()
            Else
                _TimerThread.Rearm()
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Sets both Start and Rearm, so on a thread that is already running, the current pass is
    ''' abandoned and restarts from the first event.
    ''' </summary>
    Public Sub SetTimerStart()
        SyncLock _threadLock
            If _thread.ThreadState = System.Threading.ThreadState.Unstarted Then
                _thread.Start()
            End If
            _TimerThread.Start()
            _TimerThread.Rearm()
        End SyncLock
    End Sub

    Public Sub SetTimerStop()

    End Sub

#End Region

#Region " IDisposable Support "
    Private disposedValue As Boolean = False        ' Pour détecter des appels redondants

    ' IDisposable
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Stop is flagged before Abort, and both references are set to Nothing, so a second call
        ' finds no thread.
        If Not Me.disposedValue Then
            If disposing Then
                If Not _thread Is Nothing Then
                    SetTimerStop()
                    _TimerThread.Stop()
                    _thread.Abort()
                    _thread = Nothing
                End If

                _TimerThread = Nothing
            End If

            MyBase.Dispose(disposing)
        End If
        Me.disposedValue = True
    End Sub

    ' Ce code a été ajouté par Visual Basic pour bien implémenter le modèle Disposable.
    Public Overrides Sub Dispose()
        ' Ne modifiez pas ce code. Mettez le code de nettoyage dans Dispose(ByVal disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
        MyBase.Dispose()
    End Sub
#End Region

#Region " Private Methods "

    ''' <summary>
    ''' Runs on the timer thread. Each event type except NoEvent maps to the matching base setter,
    ''' using Value where the setter takes one, and then raises Event with the same ExtTimerEvent.
    ''' NoEvent does nothing.
    ''' </summary>
    Private Sub OnTimerChange(ByVal ExtTimerEvent As ExtTimerEvent)

        Select Case ExtTimerEvent.EventMode
            Case TelveFenNET_DLL.Actionners.ExtTimerEvent.EventType.Change
                MyBase.SetValue(ExtTimerEvent.Value, Composant.SendStateType.Change, Composant.SendStateType.None)
                RaiseEvent [Event](Me, New ExtTimerEventEventArgs(ExtTimerEvent))
            Case TelveFenNET_DLL.Actionners.ExtTimerEvent.EventType.Down
                MyBase.SetDown(ExtTimerEvent.Value, Composant.SendStateType.Down)
                RaiseEvent [Event](Me, New ExtTimerEventEventArgs(ExtTimerEvent))
            Case TelveFenNET_DLL.Actionners.ExtTimerEvent.EventType.MaxValueEvent
                MyBase.SetMax(Composant.SendStateType.Max)
                RaiseEvent [Event](Me, New ExtTimerEventEventArgs(ExtTimerEvent))
            Case TelveFenNET_DLL.Actionners.ExtTimerEvent.EventType.MinValueEvent
                MyBase.SetMin(Composant.SendStateType.Min)
                RaiseEvent [Event](Me, New ExtTimerEventEventArgs(ExtTimerEvent))
            Case TelveFenNET_DLL.Actionners.ExtTimerEvent.EventType.Start
                MyBase.SetStart()
                RaiseEvent [Event](Me, New ExtTimerEventEventArgs(ExtTimerEvent))
            Case TelveFenNET_DLL.Actionners.ExtTimerEvent.EventType.Stop
                MyBase.SetStop()
                RaiseEvent [Event](Me, New ExtTimerEventEventArgs(ExtTimerEvent))
            Case TelveFenNET_DLL.Actionners.ExtTimerEvent.EventType.Up
                MyBase.SetUp(ExtTimerEvent.Value, Composant.SendStateType.Up)
                RaiseEvent [Event](Me, New ExtTimerEventEventArgs(ExtTimerEvent))
            Case TelveFenNET_DLL.Actionners.ExtTimerEvent.EventType.NoEvent
                Exit Select
        End Select

    End Sub

#End Region

End Class
End Namespace
