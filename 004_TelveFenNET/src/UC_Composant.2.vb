' Shows one selected library object in a property grid and logs its events, with timestamps, into
' a list box. Setting ItemBase tries the selection against several concrete types and stores each
' match in a WithEvents field, so only the handlers for that type are hooked. Every handler, on
' whatever thread raises it, only enqueues text into a locked queue and asks for a grid refresh. A
' threading timer later drains that queue into the list box on the UI thread. Disposal clears the
' fields to unhook handlers and stops the timer.
Option Strict On
Option Explicit On


Imports TelveFenNET_DLL
Imports TelveFenNET_DLL.Midi
Imports TelveFenNET_DLL.Controllers
Imports TelveFenNET_DLL.Actionners
Imports System.Security.Permissions

Public Class UC_Composant

    ''' <summary>
    ''' The current selection, typed as the common base; because it is WithEvents, assigning it
    ''' hooks the enabled, state and MIDI note handlers below, and assigning Nothing unhooks them.
    ''' </summary>
    Friend WithEvents _ItemBase As ItemBase

    ''' <summary>
    ''' Typed views of the same selection: each holds it only when the cast to that type succeeds,
    ''' otherwise Nothing, so events of the other types are not handled.
    ''' </summary>
    Friend WithEvents _Composant As Composant
    Friend WithEvents _Composants As ComposantCollection
    Friend WithEvents _Controller As Controller
    Friend WithEvents _options As ControllerOptionCollection
    Friend WithEvents _option As ControllerOption
    ''' <summary>
    ''' Shared by event-raising threads (producers) and the timer drain on the UI thread (consumer);
    ''' every access is inside SyncLock on the queue itself.
    ''' </summary>
    Private _msgQueueContMsg As New Queue(Of DateAndMessage)

    Private _timer As Threading.Timer
    Private _readonly As Boolean = True

    <EnvironmentPermissionAttribute(SecurityAction.LinkDemand, Unrestricted:=True)> _
    Public Sub New()
        InitializeComponent()
        ' _ItemBase is still Nothing here, so the grid starts empty.
        PGrid.SelectedObject = _ItemBase
        ' First tick after 500 ms, then every 200 ms on a thread-pool thread, which is why
        ' RefreshEventsList marshals itself to the UI thread; the True state argument is not read
        ' by the callback.
        _timer = New System.Threading.Timer(New Threading.TimerCallback(AddressOf Me.RefreshEventsList), True, 500, 200)
    End Sub

    Public Property ItemBase() As ItemBase
        Get
            Return _ItemBase
        End Get
        <EnvironmentPermissionAttribute(SecurityAction.LinkDemand, Unrestricted:=True)> _
        Set(ByVal value As ItemBase)
            _ItemBase = value
            ' A Nothing selection clears every typed field, which unhooks their handlers, blanks
            ' the grid and stops the property there.
            If _ItemBase Is Nothing Then AddMessage("No selection") : _Composant = Nothing : _Composants = Nothing : _Controller = Nothing : _options = Nothing : _option = Nothing : PGrid.SelectedObject = Nothing : Exit Property

            Dim _comp As Composant = Nothing
            Try
                ' CType between reference types throws InvalidCastException when the object is not
                ' of that type; the Catch turns that into a Nothing field instead of an error.
                _comp = CType(_ItemBase, Composant) : AddMessage("Composant selected:" & _comp.Name)
            Catch ex As InvalidCastException
                _comp = Nothing
            Finally
                ' Each Finally rewrites the fields gathered so far, so after the last block every
                ' typed field equals the outcome of its own cast, whichever casts failed.
                _Composant = _comp
                _Composants = Nothing
                _Controller = Nothing
            End Try

            Dim _comps As ComposantCollection = Nothing
            Try : _comps = CType(_ItemBase, ComposantCollection) : AddMessage("Composant Collection selected: " & _comps.Name)
            Catch ex As InvalidCastException
                _comps = Nothing
            Finally
                _Composant = _comp
                _Composants = _comps
                _Controller = Nothing
            End Try

            Dim _cont As Controller = Nothing
            Try : _cont = CType(_ItemBase, Controller) : AddMessage("Controller selected: " & _cont.Name)
            Catch ex As InvalidCastException
                _cont = Nothing
            Finally
                _Composant = _comp
                _Composants = _comps
                _Controller = _cont
            End Try


            Dim _opts As ControllerOptionCollection = Nothing
            Try : _opts = CType(_ItemBase, ControllerOptionCollection) : AddMessage("Options selected: " & _opts.Name)
            Catch ex As InvalidCastException
                _opts = Nothing
            Finally
                _Composant = _comp
                _Composants = _comps
                _Controller = _cont
                _options = _opts
            End Try

            Dim _opt As ControllerOption = Nothing
            Try : _opt = CType(_ItemBase, ControllerOption) : AddMessage("Option selected: " & _opt.Name)
            Catch ex As InvalidCastException
                _opt = Nothing
            Finally
                _Composant = _comp
                _Composants = _comps
                _Controller = _cont
                _options = _opts
                _option = _opt
            End Try

            ' When no cast matched, the selection is still shown in the grid, only the log line
            ' differs.
            If _Composant Is Nothing And _Composants Is Nothing And _Controller Is Nothing And _options Is Nothing And _option Is Nothing Then
                AddMessage("Unknown selection")
                PGrid.SelectedObject = _ItemBase
            Else 'It's a known object : all have common property
                PGrid.SelectedObject = _ItemBase
            End If

        End Set
    End Property

    'at each change, we refresh the events list and the property grid
    Private Sub _Composant_Change(ByVal sender As Object, ByVal e As ComposantChangeEventArgs) Handles _Composant.Change
        ' Each Composant handler passes its own SendStateType, which becomes the first word of the
        ' logged line.
        AddComposantEvent(CType(sender, Composant), Composant.SendStateType.Normal, e)
        RefreshPGRid()
    End Sub
    Private Sub _Composant_Down(ByVal sender As Object, ByVal e As ComposantChangeEventArgs) Handles _Composant.Down
        AddComposantEvent(CType(sender, Composant), Composant.SendStateType.Down, e)
        RefreshPGRid()
    End Sub
    Private Sub _Composant_MaxValueEvent(ByVal sender As Object, ByVal e As ComposantChangeEventArgs) Handles _Composant.MaxValueEvent
        AddComposantEvent(CType(sender, Composant), Composant.SendStateType.MaxValue, e)
        RefreshPGRid()
    End Sub
    Private Sub _Composant_MinValueEvent(ByVal sender As Object, ByVal e As ComposantChangeEventArgs) Handles _Composant.MinValueEvent
        AddComposantEvent(CType(sender, Composant), Composant.SendStateType.MinValue, e)
        RefreshPGRid()
    End Sub
    Private Sub _Composant_Start(ByVal sender As Object, ByVal e As ComposantChangeEventArgs) Handles _Composant.Start
        AddComposantEvent(CType(sender, Composant), Composant.SendStateType.Start, e)
        RefreshPGRid()
    End Sub
    Private Sub _Composant_Stop(ByVal sender As Object, ByVal e As ComposantChangeEventArgs) Handles _Composant.Stop
        AddComposantEvent(CType(sender, Composant), Composant.SendStateType.Stop, e)
        RefreshPGRid()
    End Sub
    Private Sub _Composant_Up(ByVal sender As Object, ByVal e As ComposantChangeEventArgs) Handles _Composant.Up
        AddComposantEvent(CType(sender, Composant), Composant.SendStateType.Up, e)
        RefreshPGRid()
    End Sub

    ''' <summary>
    ''' Collection handlers log the name of the item carried by the event arguments.
    ''' </summary>
    Private Sub ComposantAdded(ByVal sender As Object, ByVal e As ItemBaseAddedEventArgs) Handles _Composants.ItemBaseAdded
        AddMessage("Composant added: " & e.NewItemBase.Name)
        RefreshPGRid()
    End Sub
    Private Sub ComposantRemoved(ByVal sender As Object, ByVal e As ItemBaseRemovedEventArgs) Handles _Composants.ItemBaseRemoved
        AddMessage("Composant removed: " & e.RemovedItemBase.Name)
        RefreshPGRid()
    End Sub

    Private Sub Message(ByVal sender As Object, ByVal e As ControllerMessageEventArgs) Handles _Controller.Message
        AddMessage("Message: " & e.Message)
        RefreshPGRid()
    End Sub
    Private Sub StateChanged(ByVal sender As Object, ByVal e As ItemBaseStateChangedEventArgs) Handles _Controller.StateChanged
        ' Casting the raw state to the enum and formatting with "g" logs the member name rather
        ' than a number.
        AddMessage("State Changed: " & CType(e.NewState, ItemBase.States).ToString("g"))
        RefreshPGRid()
    End Sub
    Private Sub Connecting(ByVal sender As Object, ByVal e As EventArgs) Handles _Controller.Connecting
        AddMessage("Connecting")
        RefreshPGRid()
    End Sub
    Private Sub ConnectionError(ByVal sender As Object, ByVal e As ControllerConnectionErrorEventArgs) Handles _Controller.ConnectionError
        AddMessage("Connection Error: " & e.Exception.Message)
        RefreshPGRid()
    End Sub
    Private Sub Connected(ByVal sender As Object, ByVal e As EventArgs) Handles _Controller.Connected
        AddMessage("Connected")
        RefreshPGRid()
    End Sub
    Private Sub Disconnecting(ByVal sender As Object, ByVal e As EventArgs) Handles _Controller.Disconnecting
        AddMessage("Disconnecting")
        RefreshPGRid()
    End Sub
    Private Sub Disconnected(ByVal sender As Object, ByVal e As EventArgs) Handles _Controller.Disconnected
        AddMessage("Disconnected")
        RefreshPGRid()
    End Sub
    Private Sub PlugStateChanged(ByVal sender As Object, ByVal e As ControllerPlugStateChangedEventArgs) Handles _Controller.PlugStateChanged
        ' Same enum-name formatting as StateChanged, for the connector plug state.
        AddMessage("Plug State Changed: " & CType(e.NewPlugState, Connector.ConnectionStates).ToString("g"))
        RefreshPGRid()
    End Sub
    Private Sub MidiNoteToOut(ByVal sender As Object, ByVal e As MidiNoteReceivedEventArgs) Handles _Controller.MidiNoteToOut
        ' The note is passed separately so AddMessage appends it in parentheses.
        AddMessage("Midi Note To Out", e.NewNote)
        RefreshPGRid()
    End Sub

    Private Sub _ItemBase_Enabled_Changing(ByVal sender As Object, ByVal e As ItemBaseEnabledChangingEventArgs) Handles _ItemBase.EnabledChanging
        ' IIf returns Object, hence the ToString before concatenation.
        AddMessage("Enabled Changing: NewValue=" & IIf(e.NewState, "Enabled (True)", "Disabled (False)").ToString)
        RefreshPGRid()
    End Sub
    Private Sub _ItemBase_Enabled_Changed(ByVal sender As Object, ByVal e As EventArgs) Handles _ItemBase.EnabledChanged
        ' Reads the sender's Enabled after the change rather than a value from the event
        ' arguments.
        AddMessage("Enabled Changed: " & IIf(CType(sender, ItemBase).Enabled, "Enabled (True)", "Disabled (False)").ToString)
        RefreshPGRid()
    End Sub
    Private Sub _ItemBase_ReceivedMidiNoteIn(ByVal sender As Object, ByVal e As ItemBaseReceivedMidiNoteEventArgs) Handles _ItemBase.ReceivedMidiNoteIn
        AddMessage("ReceiveMidiNote", e.NewNote)
        RefreshPGRid()
    End Sub
    Private Sub _ItemBase_ControllerState_Changed(ByVal sender As Object, ByVal e As ItemBaseStateChangedEventArgs) Handles _ItemBase.StateChanged
        AddMessage("Controller State changed: " & CType(e.NewState, ItemBase.States).ToString("g"))
        RefreshPGRid()
    End Sub

#Region "Ajouts affichage"
    ''' <summary>
    ''' Only builds the text and enqueues it under the lock; nothing touches controls here, so any
    ''' thread may call it, and the text appears at the next timer drain.
    ''' </summary>
    Private Sub AddMessage(ByVal EventName As String, Optional ByVal Note As MidiNote = Nothing)
        Dim msg As String = EventName
        If Note IsNot Nothing Then msg &= " (" & Note.ToString & ")"
        SyncLock _msgQueueContMsg
            _msgQueueContMsg.Enqueue(New DateAndMessage(msg))
        End SyncLock
    End Sub
    Private Sub AddComposantEvent(ByVal sender As Composant, ByVal [Event] As Composant.SendStateType, ByVal e As ComposantChangeEventArgs)
        Dim MsgNote As String
        Dim MsgState As String = ""
        ' Builds the state part of the line according to the component kind; Functions and
        ' unlisted kinds leave it empty.
        Select Case sender.Type
            Case Composant.ComposantType.Button
                MsgState = (IIf(CType(sender, Button).IsPressed, "Pressed", "Released")).ToString
            Case Composant.ComposantType.RotaryEncoder, Composant.ComposantType.Slider
                Select Case [Event]
                    Case Composant.SendStateType.Up
                        ' Values and deltas are shown in hexadecimal: Value 64 with DeltaValue 3
                        ' on Up gives "40 (+3)".
                        MsgState = sender.Value.ToString("X") & " (+" & e.DeltaValue.ToString("X") & ")"
                    Case Composant.SendStateType.Down
                        ' The minus sign is written explicitly and the magnitude taken with Abs:
                        ' DeltaValue -5 gives "(-5)".
                        MsgState = sender.Value.ToString("X") & " (-" & Math.Abs(e.DeltaValue).ToString("X") & ")"
                    Case Composant.SendStateType.Normal
                        ' Normal picks the sign from DeltaValue itself; Start, Stop, MaxValue and
                        ' MinValue match no case here, so sliders and encoders log no state for
                        ' them.
                        If e.DeltaValue >= 0 Then
                            MsgState = sender.Value.ToString("X") & " (+" & e.DeltaValue.ToString("X") & ")"
                        Else
                            MsgState = sender.Value.ToString("X") & " (-" & Math.Abs(e.DeltaValue).ToString("X") & ")"
                        End If
                End Select
            Case Composant.ComposantType.Functions
            Case Composant.ComposantType.Led
                MsgState = (IIf(CType(sender, Led).IsOn, "On", "Off")).ToString
            Case Else
        End Select

        MsgNote = ""
        If e.NewNote Is Nothing Then MsgNote = "" Else MsgNote = " (Note: " & e.NewNote.ToString & ")"
        SyncLock _msgQueueContMsg
            ' Final text is the event name, then ": state" only when a state was built, then the
            ' note: Up with state "40 (+3)" and no note gives "Up: 40 (+3)".
            _msgQueueContMsg.Enqueue(New DateAndMessage([Event].ToString("g") & IIf(MsgState.Length = 0, "", ": " & MsgState).ToString & MsgNote))
        End SyncLock
    End Sub

    'Thread safe
    Private Delegate Sub RefreshEventsListCallBack(ByVal stateInfo As Object)
    Private Overloads Sub RefreshEventsList(ByVal stateInfo As Object)
        ' Called from the timer thread, InvokeRequired is True, so the same method is posted to
        ' the UI thread with BeginInvoke, which returns without waiting.
        If Me.InvokeRequired Then
            Dim cb As New RefreshEventsListCallBack(AddressOf Me.RefreshEventsList)
            Try
                ' The IsDisposed test skips posting to a disposed control; the Catch covers
                ' disposal between the test and BeginInvoke.
                If Not Me.IsDisposed Then _
                Me.BeginInvoke(cb, stateInfo)
            Catch ex As ObjectDisposedException
                'done;
            End Try
        Else
            ' Static local, kept between calls, guards against re-entering the drain while a
            ' previous one on the UI thread is still running.
            Static notauto As Boolean = False
            If notauto Then Exit Sub
            notauto = True
            Try
                SyncLock _msgQueueContMsg
                    ' The lock is held for the whole list update, so producers calling AddMessage
                    ' wait until the drain finishes.
                    If _msgQueueContMsg.Count > 0 Then
                        With LBx_Events
                            .BeginUpdate() 'saving 20 ms for a only few items added : is really fasten the interface !
                            Try
                                While _msgQueueContMsg.Count >= 1
                                    ' Keeps at most 100 lines by dropping the oldest before each
                                    ' add; with 100 lines shown and 3 queued, the 3 oldest are
                                    ' removed.
                                    If .Items.Count >= 100 Then .Items.RemoveAt(0)
                                    .Items.Add(_msgQueueContMsg.Dequeue.ToString)
                                End While
                                Dim lastIdx As Integer = .Items.Count - 1
                                ' Selecting the last index scrolls the list to the newest line.
                                .SelectedIndex = lastIdx
                            Finally
                                .EndUpdate()
                            End Try
                        End With
                    End If
                End SyncLock
            Catch ex As NullReferenceException
                'done;
            End Try
            notauto = False
        End If
    End Sub

    'Thread safe
    Private Delegate Sub RefreshPGRidCallBack()
    Private Overloads Sub RefreshPGRid()
        ' Same marshalling as RefreshEventsList: handlers raised off the UI thread post the
        ' refresh instead of touching the grid directly.
        If Me.InvokeRequired Then
            Dim cb As New RefreshPGRidCallBack(AddressOf Me.RefreshPGRid)
            Try
                If Not Me.IsDisposed Then _
                Me.BeginInvoke(cb)
            Catch ex As ObjectDisposedException
                'done;
            End Try
        Else
            PGrid.Refresh()
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Stopping the timer with Infinite due time and period before Dispose prevents further ticks;
    ''' any callback already posted still meets the IsDisposed test.
    ''' </summary>
    Private Sub UC_Composant_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        ' Clearing the WithEvents fields detaches their event handlers.
        _Composant = Nothing : _Composants = Nothing : _Controller = Nothing : _options = Nothing : _option = Nothing : _ItemBase = Nothing
        'stopping the timer
        _timer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
        _timer.Dispose()
        _timer = Nothing
    End Sub

End Class
