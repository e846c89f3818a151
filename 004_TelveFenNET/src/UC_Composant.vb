' Shows a selected TelveFenNET_DLL ItemBase in a property grid and logs its events into a list
' box. Setting ItemBase casts the object to each of five known types and stores each successful
' cast in a WithEvents field, which wires up the matching Handles procedures below. Handlers turn
' events into text through AddMessage, which locks the queue so it can be fed from any thread, and
' ask RefreshPGRid for a throttled grid refresh. A thread-pool timer calls RefreshEventsList,
' which moves to the UI thread and drains the queue into the list box. Disposal clears every field
' to detach handlers and stops the timer.
Imports TelveFenNET_DLL.Actionners.Composants
Imports TelveFenNET_DLL.Actionners.Midi
Imports TelveFenNET_DLL
Imports TelveFenNET_DLL.Controllers
Imports TelveFenNET_DLL.Controllers.Options


Public Class UC_Composant
    ''' <summary>
    ''' Each WithEvents field attaches its Handles procedures when assigned an object and detaches
    ''' them when reassigned or set to Nothing, so these fields decide which events the control
    ''' logs.
    ''' </summary>
    Friend WithEvents _ItemBase As TelveFenNET_DLL.ItemBase
    Friend WithEvents _Composant As TelveFenNET_DLL.Actionners.Composants.Composant
    Friend WithEvents _Composants As TelveFenNET_DLL.Actionners.Composants.ComposantCollection
    Friend WithEvents _Controller As TelveFenNET_DLL.Controllers.Controller
    Friend WithEvents _options As ControllerOptionCollection
    Friend WithEvents _option As ControllerOption

    ''' <summary>
    ''' Holds pending log lines, written by AddMessage and drained by RefreshEventsList; every
    ''' access locks the queue itself because the timer callback and the event handlers may run on
    ''' different threads.
    ''' </summary>
    Dim _msgQueueContMsg As New Queue(Of DateAndMessage)
    Dim _timer As Threading.Timer
    Dim _readonly As Boolean = True

    Public Sub New()
        MyBase.New()


        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
        PGrid.SelectedObject = _ItemBase
        ' Starts after 500 ms and then fires every 200 ms on a thread-pool thread; the state value
        ' True is passed to RefreshEventsList, which only forwards it.
        _timer = New Threading.Timer(AddressOf RefreshEventsList, True, 500, 200)

    End Sub

    Public Property ItemBase() As TelveFenNET_DLL.ItemBase
        Get
            Return _ItemBase
        End Get
        Set(ByVal value As TelveFenNET_DLL.ItemBase)
            ' Assigning this WithEvents field first moves the EnabledChanging, EnabledChanged and
            ' StateChanged handlers to the new object.
            _ItemBase = value
            ' Nothing clears all typed fields, which detaches their handlers, and empties the
            ' grid.
            If _ItemBase Is Nothing Then
                Me._Composant = Nothing
                Me._Composants = Nothing
                Me._Controller = Nothing
                Me._options = Nothing
                Me._option = Nothing
                AddMessage("No selection")
                PGrid.SelectedObject = Nothing
            Else


                Dim Composant As TelveFenNET_DLL.Actionners.Composants.Composant
                Dim Composants As TelveFenNET_DLL.Actionners.Composants.ComposantCollection
                Dim Controller As TelveFenNET_DLL.Controllers.Controller
                Dim options As ControllerOptionCollection
                Dim option1 As ControllerOption             'OPtion is already a keyword

                ' Each block below tries one cast. CType on an object of an unrelated type throws
                ' InvalidCastException, which leaves that local as Nothing. Each Finally reassigns
                ' the fields from the locals gathered so far, so after the last block every typed
                ' field holds either its cast result or Nothing.
                Composant = Nothing
                Try
                    ' On success the runtime type and name are logged; an object that matches more
                    ' than one of the five types fills each matching field and logs once per
                    ' match.
                    Composant = CType(_ItemBase, TelveFenNET_DLL.Actionners.Composants.Composant)
                    AddMessage("Composant (Type:" & Composant.GetType.Name.ToString & ") selected:" & Composant.Name)
                Catch eX As InvalidCastException
                    Composant = Nothing
                Finally
                    Me._Composant = Composant
                    Me._Composants = Nothing
                    Me._Controller = Nothing
                End Try

                Composants = Nothing
                Try
                    Composants = CType(_ItemBase, TelveFenNET_DLL.Actionners.Composants.ComposantCollection)
                    AddMessage("Composant Collection selected: " & Composants.Name)
                Catch eX As InvalidCastException
                    Composants = Nothing
                Finally
                    Me._Composant = Composant
                    Me._Composants = Composants
                    Me._Controller = Nothing
                End Try

                Controller = Nothing
                Try
                    Controller = CType(_ItemBase, TelveFenNET_DLL.Controllers.Controller)
                    AddMessage("Controller selected: " & Controller.Name)
                Catch eX As InvalidCastException
                    Controller = Nothing
                Finally
                    Me._Composant = Composant
                    Me._Composants = Composants
                    Me._Controller = Controller
                End Try

                options = Nothing
                Try
                    options = CType(_ItemBase, ControllerOptionCollection)
                    AddMessage("Options selected: " & options.Name)
                Catch eX As InvalidCastException
                    options = Nothing
                Finally
                    Me._Composant = Composant
                    Me._Composants = Composants
                    Me._Controller = Controller
                    Me._options = options
                End Try

                option1 = Nothing
                Try
                    option1 = CType(_ItemBase, ControllerOption)
                    AddMessage("Option selected: " & option1.Name)
                Catch eX As InvalidCastException
                    option1 = Nothing
                Finally
                    Me._Composant = Composant
                    Me._Composants = Composants
                    Me._Controller = Controller
                    Me._options = options
                    Me._option = option1
                End Try

                ' When no cast matched, the runtime type and name are logged generically. Both
                ' branches then show the item in the grid.
                If (Me._Composant Is Nothing And Me._Composants Is Nothing And Me._Controller Is Nothing And Me._options Is Nothing And Me._option Is Nothing) Then
                    AddMessage("[" & value.GetType.Name.ToString & "] selected: Name='" & value.Name & "'")
                    PGrid.SelectedObject = Me._ItemBase
                Else
                    PGrid.SelectedObject = Me._ItemBase

                End If

            End If

        End Set
    End Property

#Region " Handlers "

    ''' <summary>
    ''' Logs a formatted description of the change and requests a throttled grid refresh; every
    ''' handler in this region ends with the same pair of steps.
    ''' </summary>
    Private Sub OnComposant_Change(ByVal sender As Object, ByVal e As TelveFenNET_DLL.Actionners.Composants.ComposantChangeEventArgs) Handles _Composant.Change
        Me.AddComposantEvent(CType(sender, Composant), e)
        Me.RefreshPGRid()
    End Sub

    Private Sub OnComposant_ReceivedMidiNoteIn(ByVal sender As Object, ByVal e As TelveFenNET_DLL.Actionners.Composants.ComposantReceivedMidiNoteEventArgs) Handles _Composant.ReceivedMidiNoteIn
        Me.AddComposantMidiInEvent(CType(sender, Composant), e)
        Me.RefreshPGRid()
    End Sub

    Private Sub OnComposantAdded(ByVal sender As Object, ByVal e As TelveFenNET_DLL.ItemBaseAddedEventArgs) Handles _Composants.ItemBaseAdded
        AddMessage("Composant added: " & e.NewItemBase.Name)
        Me.RefreshPGRid()
    End Sub

    Private Sub OnComposantRemoved(ByVal sender As Object, ByVal e As TelveFenNET_DLL.ItemBaseRemovedEventArgs) Handles _Composants.ItemBaseRemoved
        AddMessage("Composant removed: " & e.RemovedItemBase.Name)
        Me.RefreshPGRid()
    End Sub

    Private Sub OnControllerMessage(ByVal sender As Object, ByVal e As TelveFenNET_DLL.Controllers.ControllerMessageEventArgs) Handles _Controller.Message
        AddMessage("Message: " & e.Message)
        Me.RefreshPGRid()
    End Sub

    Private Sub OnControllerStateChanged(ByVal sender As Object, ByVal e As TelveFenNET_DLL.ItemBaseStateChangedEventArgs) Handles _Controller.StateChanged
        AddMessage("State Changed: " & e.NewState.ToString("g"))
        Me.RefreshPGRid()
    End Sub

    Private Sub OnControllerConnecting(ByVal sender As Object, ByVal e As System.EventArgs) Handles _Controller.Connecting
        AddMessage("Connecting")
        Me.RefreshPGRid()
    End Sub

    Private Sub OnControllerConnectionError(ByVal sender As Object, ByVal e As TelveFenNET_DLL.Controllers.ControllerConnectionErrorEventArgs) Handles _Controller.ConnectionError
        AddMessage("Connection Error: " & e.Exception.Message)
        Me.RefreshPGRid()
    End Sub

    Private Sub OnControllerConnected(ByVal sender As Object, ByVal e As System.EventArgs) Handles _Controller.Connected
        AddMessage("Connected")
        Me.RefreshPGRid()
    End Sub

    Private Sub OnControllerDisconnecting(ByVal sender As Object, ByVal e As System.EventArgs) Handles _Controller.Disconnecting
        AddMessage("Disconnecting")
        Me.RefreshPGRid()
    End Sub

    Private Sub OnControllerDisconnected(ByVal sender As Object, ByVal e As System.EventArgs) Handles _Controller.Disconnected
        AddMessage("Disconnected")
        Me.RefreshPGRid()
    End Sub

    Private Sub OnControllerPlugStateChanged(ByVal sender As Object, ByVal e As TelveFenNET_DLL.Controllers.ControllerPlugStateChangedEventArgs) Handles _Controller.PlugStateChanged
        AddMessage("Plug State Changed: " & e.NewPlugState.ToString("g"))
        Me.RefreshPGRid()
    End Sub

    Private Sub OnControllerMidiNoteToOut(ByVal sender As Object, ByVal e As TelveFenNET_DLL.Actionners.Midi.MidiNoteReceivedEventArgs) Handles _Controller.MidiNoteToOut
        ' A note with no sender is logged without a name; otherwise the sender's name is read
        ' while holding the SyncRoot lock of the selected item.
        If e.Sender Is Nothing Then
            AddMessage("Midi Note To Out", e.newNote)
        Else
            SyncLock _ItemBase.SyncRoot
                AddMessage(e.Sender.Name & " send a Midi Note To Out", e.newNote)
            End SyncLock
        End If
        Me.RefreshPGRid()
    End Sub

    Private Sub OnItemBase_Enabled_Changing(ByVal sender As Object, ByVal e As TelveFenNET_DLL.ItemBaseEnabledChangingEventArgs) Handles _ItemBase.EnabledChanging
        ' NewState picks between the two labels; IIf returns Object, hence the ToString.
        AddMessage("Enabled Changing: NewValue=" & IIf(CType(e, TelveFenNET_DLL.ItemBaseEnabledChangedEventArgs).NewState, "Enabled (True)", "Disabled (False)").ToString)
        Me.RefreshPGRid()
    End Sub

    Private Sub OnItemBase_Enabled_Changed(ByVal sender As Object, ByVal e As System.EventArgs) Handles _ItemBase.EnabledChanged
        ' The label comes from the sender's current Enabled value, read after the change.
        AddMessage("Enabled Changed: " & IIf(CType(sender, TelveFenNET_DLL.ItemBase).Enabled, "Enabled (True)", "Disabled (False)").ToString)
        Me.RefreshPGRid()
    End Sub
    Private Sub OnItemBase_ControllerState_Changed(ByVal sender As Object, ByVal e As TelveFenNET_DLL.ItemBaseStateChangedEventArgs) Handles _ItemBase.StateChanged
        AddMessage("Controller State changed: " & e.NewState.ToString("g"))
        Me.RefreshPGRid()
    End Sub

#End Region

#Region " Lst of actions management "
    ''' <summary>
    ''' Appends the note's text in parentheses when a note is given. The DateAndMessage wrapper is
    ''' created at enqueue time, and its ToString is what the list box later shows.
    ''' </summary>
    Private Sub AddMessage(ByVal EventName As String, Optional ByVal Note As MidiNote = Nothing)
        Dim _EventName As String = EventName
        If Note IsNot Nothing Then _EventName += " (" & Note.ToString & ")"
        SyncLock _msgQueueContMsg
            _msgQueueContMsg.Enqueue(New DateAndMessage(_EventName))
        End SyncLock
    End Sub

    Private Sub AddComposantEvent(ByVal sender As Composant, ByVal e As ComposantChangeEventArgs)
        Dim _value As String = ""
        ' Types are compared exactly with GetType.Equals, so a subclass of Button, Encoder,
        ' Potentiometer, Group, Led or ExtTimer matches none of these branches and is logged with
        ' an empty value.
        If sender.GetType.Equals(GetType(Button)) Then
            _value = IIf(DirectCast(sender, Button).IsPressed, "Pressed", "Released").ToString
        ElseIf sender.GetType.Equals(GetType(Encoder)) Or sender.GetType.Equals(GetType(Potentiometer)) Then
            ' Values are written in hexadecimal. Down always shows '-' with the absolute delta, so
            ' Value 61 with delta -3 gives '3D (-3)'. Change picks the sign from DeltaValue, so
            ' Value 64 with delta 2 gives '40 (+2)'.
            Select Case e.Event
                Case Composant.EventType.Up
                    _value = sender.Value.ToString("X") & " (+" & e.DeltaValue.ToString("X") & ")"
                Case Composant.EventType.Down
                    _value = sender.Value.ToString("X") & " (-" & Math.Abs(e.DeltaValue).ToString("X") & ")"
                Case Composant.EventType.Change

                    If e.DeltaValue >= 0 Then
                        _value = sender.Value.ToString("X") & " (+" & e.DeltaValue.ToString("X") & ")"
                    Else
                        _value = sender.Value.ToString("X") & " (-" & Math.Abs(e.DeltaValue).ToString("X") & ")"
                    End If
            End Select

        ElseIf sender.GetType.Equals(GetType(Group)) Then

        ElseIf sender.GetType.Equals(GetType(Led)) Then
            _value = IIf(DirectCast(sender, Led).IsOn, "On", "Off").ToString
        ElseIf sender.GetType.Equals(GetType(ExtTimer)) Then
        End If
        Dim NoteValue As String = ""
        ' A missing note adds nothing; otherwise ' (Note: …)' follows the value.
        If e.NewNote Is Nothing Then
            NoteValue = ""
        Else
            NoteValue = " (Note: " & e.NewNote.ToString & ")"

        End If
        ' An empty value drops the colon, e.g. "Up: 40 (+2)" versus a bare
        ' event name, followed by the note text when there is one.
        AddMessage(e.Event.ToString("g") & IIf(_value.Length = 0, "", ": " & _value).ToString & NoteValue)
    End Sub

    ''' <summary>
    ''' Logs only the incoming note's text; unlike AddComposantEvent, it adds no component value.
    ''' </summary>
    Private Sub AddComposantMidiInEvent(ByVal sender As Composant, ByVal e As TelveFenNET_DLL.Actionners.Composants.ComposantReceivedMidiNoteEventArgs)
        AddMessage("ReceiveMidiIn: " & e.NewNote.ToString)
    End Sub

    Private Sub RefreshEventsList(ByVal stateInfo As Object)
        ' The timer calls in on a thread-pool thread, so the call is queued onto the UI thread
        ' with BeginInvoke. A control disposed between the check and the call raises
        ' ObjectDisposedException, which is ignored.
        If Me.InvokeRequired Then
            Dim d As New RefreshEventsListCallBack(AddressOf RefreshEventsList)
            Try
                If Not Me.IsDisposed Then Me.BeginInvoke(d, stateInfo)
            Catch ex As ObjectDisposedException
                'do nothing
            End Try

        Else
            ' Static locals keep their value between calls for this instance; the flag makes a
            ' nested call return at once instead of draining the queue a second time.
            Static _RFELinProcess As Boolean = False

            If _RFELinProcess = True Then
                Exit Sub
            Else
                _RFELinProcess = True
                Try
                    SyncLock _msgQueueContMsg
                        ' The queue stays locked for the whole drain, so handlers calling
                        ' AddMessage wait until the list box is filled.
                        If _msgQueueContMsg.Count > 0 Then
                            With LBx_Events
                                .BeginUpdate()
                                Try
                                    While _msgQueueContMsg.Count >= 1
                                        ' Keeps at most 100 lines: once the list is full, each new
                                        ' line drops the oldest one. For example, 100 lines plus 3
                                        ' queued messages end as 100 lines with the 3 oldest gone.
                                        If .Items.Count >= 100 Then
                                            .Items.RemoveAt(0)
                                        End If
                                        .Items.Add(_msgQueueContMsg.Dequeue.ToString)
                                    End While
                                    ' Selecting the last entry scrolls the list to the newest
                                    ' message.
                                    Dim LastItem As Integer = .Items.Count - 1
                                    .SelectedIndex = LastItem
                                Finally
                                    .EndUpdate()
                                End Try
                            End With
                        End If
                    End SyncLock
                Catch eX As NullReferenceException
                    'do nothing
                End Try
                ' This reset sits outside the Try, so an ignored NullReferenceException does not
                ' leave the flag set and block later drains.
                _RFELinProcess = False
            End If

        End If
    End Sub

    Private Sub RefreshPGRid()
        ' Uses the same UI-thread hand-off as RefreshEventsList, but without a state argument.
        If Me.InvokeRequired Then
            Dim d As New RefreshPGRidCallBack(AddressOf RefreshPGRid)
            Try
                If Not Me.IsDisposed Then Me.BeginInvoke(d)
            Catch ex As System.ObjectDisposedException
                'do nothing
            End Try

        Else
            Static _RFPGRinProcess As Boolean = False
            ' Initialised on the first call that reaches the UI thread, so that call sees about
            ' zero elapsed time and does not refresh.
            Static _lastRFpg As DateTime = DateTime.Now


            If _RFPGRinProcess = True Then
                Exit Sub
            Else
                _RFPGRinProcess = True
                Dim t As TimeSpan = DateTime.Now.Subtract(_lastRFpg)

                ' Refreshes at most once every 2 seconds. A request arriving 1.5 s after the last
                ' refresh is dropped, not deferred, so the grid catches up only on the next
                ' request at or after the 2 s mark.
                If t >= New TimeSpan(0, 0, 2) Then
                    PGrid.Refresh()
                    _lastRFpg = DateTime.Now

                End If

                _RFPGRinProcess = False

            End If
        End If
    End Sub

#End Region

#Region " declaration "
    ''' <summary>
    ''' These signatures match RefreshEventsList and RefreshPGRid, so BeginInvoke can call them back
    ''' on the UI thread.
    ''' </summary>
    Private Delegate Sub RefreshEventsListCallBack(ByVal stateInfo As Object)
    Private Delegate Sub RefreshPGRidCallBack()

#End Region


    Private Sub UC_Composant_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Disposed
        ' Setting the WithEvents fields to Nothing detaches all handlers from the selected
        ' objects.
        Me._Composant = Nothing
        Me._Composants = Nothing
        Me._Controller = Nothing
        Me._options = Nothing
        Me._option = Nothing
        Me._ItemBase = Nothing
        ' An infinite due time and period stop further callbacks before the timer is disposed.
        _timer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
        _timer.Dispose()
        ' Clearing the reference drops the disposed timer along with the rest of the control's
        ' state.
        _timer = Nothing

    End Sub

End Class
