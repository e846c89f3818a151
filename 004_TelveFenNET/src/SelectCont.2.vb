' Runs the main window where the user picks one detected controller, connects or disconnects it,
' chooses its preset, and routes MIDI notes between it and one MIDI in and one MIDI out port.
' Controller and MIDI events never write to the log lists directly. They push timestamped messages
' into four queues, and a thread-pool timer marshals RefreshToolBar onto the UI thread to drain
' them and blink the status bars. RefreshList, RefreshState and the MIDI refresh methods rebuild
' combo boxes, buttons and menus from current state. Settings saved on closing are reapplied on
' load and on the first controller detection.
Imports TelveFenNET_DLL.Controllers
Imports TelveFenNET_DLL
Imports Microsoft.Win32
Imports TelveFenNET_DLL.Midi
''' <summary>
''' All controller actions go through the name held in _CurrentContNameAndSerial, which the
''' controller combo box sets and AddCurrentControllerToCollection resolves into a controller.
''' Because of that, anything that changes the selection also changes which controller's messages
''' are logged.
''' </summary>
Public Class SelectCont

#Region "Controllers"
    ''' <summary>
    ''' Declared WithEvents, so every Handles _Conts clause below is attached when Load assigns the
    ''' collection and detached when FormClosing sets the field to Nothing.
    ''' </summary>
    Private WithEvents _Conts As ControllerCollection
    ''' <summary>
    ''' Holds the NameAndSerialNumber of the selected controller, or an empty string when none is
    ''' selected. RefreshState, the log filters and AddCurrentControllerToCollection all treat the
    ''' empty string as "no controller".
    ''' </summary>
    Private _CurrentContNameAndSerial As String = ""
    ''' <summary>
    ''' Set while the controller drop-down is open, so RefreshList does not rebind the list under
    ''' the user's cursor.
    ''' </summary>
    Private _NoRefreshList As Boolean = False
#End Region

#Region "MidiIO"
    ''' <summary>
    ''' Both ports are created with the form. They are opened and closed by MidiOut_Connect and
    ''' MidiIn_Connect, and their Connected, ConnectionError and Disconnected events refresh the
    ''' combo boxes and buttons.
    ''' </summary>
    Private WithEvents _MidiOut As New MidiOut
    Private WithEvents _MidiIn As New MidiIn
    ''' <summary>
    ''' Name of the port last selected in the combo box, kept so FormClosing can save a port name
    ''' even when no port is connected. It is an empty string when no port exists.
    ''' </summary>
    Private _CurrentMidiOutName As String = ""
    Private _CurrentMidiInName As String = ""
#End Region

#Region "Timer"
    ''' <summary>
    ''' Thread-pool timer. Its callbacks arrive off the UI thread, so RefreshToolBar marshals each
    ''' one before touching controls.
    ''' </summary>
    Dim _timer As System.Threading.Timer
    ''' <summary>
    ''' Each queue feeds one list box: controller messages, general infos, MIDI in and MIDI out.
    ''' Event handlers enqueue, and only RefreshToolBar dequeues, on the UI thread.
    ''' </summary>
    Dim _msgQueueContMsg As New Queue(Of DateAndMessage)
    Dim _msgQueueInfos As New Queue(Of DateAndMessage)
    Dim _msgQueueMidiIn As New Queue(Of DateAndMessage)
    Dim _msgQueueMidiOut As New Queue(Of DateAndMessage)
    ''' <summary>
    ''' Used both as the timer period in milliseconds and as the item cap of each log list box. At
    ''' 100 items, the oldest line is removed before each new one is added.
    ''' </summary>
    Const _RefreshPeriod As Integer = 100
    Const _RefreshWaitOnStart As Integer = 500
#End Region

#Region "Init and Closing"

    ''' <summary>
    ''' Startup order matters. The timer starts first so queued messages get shown, the MIDI port
    ''' lists are filled before saved ports are selected, and _Conts is created last so its
    ''' detection events find the combo boxes ready.
    ''' </summary>
    Private Sub SelectCont_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = My.Application.Info.ProductName & " V" & _
                    My.Application.Info.Version.Major.ToString & "." & _
                    My.Application.Info.Version.Minor.ToString

        'démarrage de l'appli
        AddInfos(Nothing, "Application TelveFen.NET Start!")
        AddInfos(Nothing, "Version " & My.Application.Info.Version.ToString)
        AddInfos(Nothing, "")
        AddInfos(Nothing, "Init...")
        ' In safe mode _SafeMode is set, which skips restoring the saved MIDI ports below and the
        ' saved controller in Conts_ItemsDetected.
        If My.Application.SafeMode = True Then
            _SafeMode = True
            AddInfos(Nothing, "SafeMode: On!")
        End If

        'Lancement des timers
        AddInfos(Nothing, "* Timers")

        ' First tick after 500 ms, then every 100 ms. The True state object is passed through but
        ' not read by RefreshToolBar.
        _timer = New System.Threading.Timer(AddressOf RefreshToolBar, True, _RefreshWaitOnStart, _RefreshPeriod)

        'Initialisation de valriables
        AddInfos(Nothing, "* Variables")

        'Liste midi out
        AddInfos(Nothing, "* Midi Out Ports")
        ' Each list is filled before its state, because RefreshMidiOutState enables the button
        ' only when the combo box has a selected index.
        RefreshMidiOutList()
        RefreshMidiOutState()

        'Liste midi in
        AddInfos(Nothing, "* Midi In Ports")
        RefreshMidiInList()
        RefreshMidiInState()

        'Start Conts
        If _SafeMode = False Then
            AddInfos(Nothing, "Apply Midi settings")
            Try
                ' The saved port is restored only when a port of that name is still listed. The
                ' combo box must be set before MidiOut_Connect, which opens whatever item is
                ' selected.
                If MidiOut.ListPorts().Contains(My.Settings.MidiOut_Name) = True Then
                    CBxMidiOut.SelectedItem = My.Settings.MidiOut_Name
                    ' Reopens the port only if it was connected at the last close. Otherwise the
                    ' port is just preselected.
                    If My.Settings.MidiOut_IsConnected = True Then
                        MidiOut_Connect()
                    End If
                    ' Set explicitly so the remembered name matches the restored selection, even
                    ' if the port connects later through its Connected event.
                    _CurrentMidiOutName = CBxMidiOut.SelectedItem.ToString
                End If
            Catch ex As Exception
                AddErrorInfos(Nothing, "Uanble to apply 'Midi Out' setting.", ex)
            End Try

            Try
                If MidiIn.ListPorts.Contains(My.Settings.MidiIn_Name) = True Then
                    CBxMidiIn.SelectedItem = My.Settings.MidiIn_Name
                    If My.Settings.MidiIn_IsConnected = True Then
                        MidiIn_Connect()
                    End If
                    _CurrentMidiInName = CBxMidiIn.SelectedItem.ToString
                End If
            Catch ex As Exception
                AddErrorInfos(Nothing, "Uanble to apply 'Midi In' setting.", ex)
            End Try
        End If

        AddInfos(Nothing, "* Start Controllers")
        ' Creating the collection hooks its WithEvents handlers. From then on, ItemsDetected
        ' drives RefreshList and the one-time restore of the saved controller.
        _Conts = New ControllerCollection

        'Listen System Event
        AddInfos(Nothing, "* Listen System Events")
        ' SystemEvents is static and outlives the form, so this handler is removed again in
        ' FormClosing.
        AddHandler SystemEvents.PowerModeChanged, AddressOf OnPowerModeChanged


        AddInfos(Nothing, "Init completed")
        AddInfos(Nothing, "Application Started!")

    End Sub

    ''' <summary>
    ''' Settings are written before anything is disconnected, so the saved connection flags reflect
    ''' the state the user left, not the state after shutdown.
    ''' </summary>
    Private Sub SelectCont_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        AddInfos(Nothing, "TelveFen.NET closing...")

        'save settings
        AddInfos(Nothing, "Save settings...")

        'appli settings
        If _MidiOut.IsConnected = True Then
            ' A connected port saves its own name with IsConnected True. Otherwise the last
            ' selected combo box name is saved with IsConnected False, so the port is preselected
            ' but not reopened on next start.
            My.Settings.MidiOut_Name = _MidiOut.Name
            My.Settings.MidiOut_IsConnected = True
        Else
            My.Settings.MidiOut_Name = _CurrentMidiOutName
            My.Settings.MidiOut_IsConnected = False
        End If
        If _MidiIn.IsConnected = True Then
            My.Settings.MidiIn_Name = _MidiIn.Name
            My.Settings.MidiIn_IsConnected = True
        Else
            My.Settings.MidiIn_Name = _CurrentMidiInName
            My.Settings.MidiIn_IsConnected = False
        End If

        'controllers settings
        Dim ctrl1 As IController = Nothing
        ' The controller is saved as connected only when it is in the collection, has a selected
        ' preset and is in the Connected state. Every other path saves the selected name with no
        ' preset and IsConnected False. Conts_ItemsDetected reconnects only when a saved preset is
        ' found, which matches this pairing.
        If _Conts.Contains(_CurrentContNameAndSerial) Then
            ctrl1 = AddCurrentControllerToCollection()
            If ctrl1 IsNot Nothing Then
                My.Settings.CurrentController_NameAndSerialNumber = ctrl1.NameAndSerialNumber
                ' Without a selected preset the connection flag is stored as False even if the
                ' controller is connected.
                If ctrl1.Presets.PresetSelected Is Nothing Then
                    My.Settings.CurrentController_Presets_PresetSelected_Name = ""
                    My.Settings.CurrentController_IsConnected = False
                Else
                    My.Settings.CurrentController_Presets_PresetSelected_Name = ctrl1.Presets.PresetSelected.Name
                    My.Settings.CurrentController_IsConnected = (ctrl1.State = Types.StateType.Connected)
                End If
            Else
                My.Settings.CurrentController_NameAndSerialNumber = _CurrentContNameAndSerial
                My.Settings.CurrentController_IsConnected = False
                My.Settings.CurrentController_Presets_PresetSelected_Name = ""
            End If
        Else
            My.Settings.CurrentController_NameAndSerialNumber = _CurrentContNameAndSerial
            My.Settings.CurrentController_IsConnected = False
            My.Settings.CurrentController_Presets_PresetSelected_Name = ""
        End If

        ' Persists all the values above in one call.
        My.Settings.Save()


        'disconnecting controllers 
        If _Conts.Count >= 0 Then
            ' Disconnects every controller in the collection, not only the selected one, before
            ' the MIDI ports are closed.
            AddInfos(Nothing, "Disconnecting all device...")
            _Conts.DisconnectAllDevice()
            AddInfos(Nothing, "All devices disconnected")
        End If
        If _MidiOut.IsConnected = True Then
            AddInfos(Nothing, "Disconnecting Midi Out Ports")
            _MidiOut.Close()
            AddInfos(Nothing, "Midi Out Disconnected")
        End If
        If _MidiIn.IsConnected = True Then
            AddInfos(Nothing, "Disconnecting Midi In Ports")
            _MidiIn.Close()
            AddInfos(Nothing, "Midi In Disconnected")
        End If

        'Stop Listen System Event
        AddInfos(Nothing, "* Stop Listen System Events")
        ' Unhooks the static power event so it no longer calls into a closing form.
        RemoveHandler SystemEvents.PowerModeChanged, AddressOf OnPowerModeChanged
        AddInfos(Nothing, "System Events stopped")

        'dispose
        AddInfos(Nothing, "Finalise....")
        ' The fields are set to Nothing after disposal. Handlers that check _Conts Is Nothing,
        ' such as MidiInNote and OnPowerModeChanged, then skip their work.
        _Conts.Dispose()
        _MidiOut.Dispose()
        _MidiIn.Dispose()
        _MidiOut = Nothing
        _MidiIn = Nothing
        _Conts = Nothing

        'Stop timer
        AddInfos(Nothing, "Stop Timers")

        ' Change(0, Infinite) stops periodic ticks before the timer is disposed. Any callback
        ' still in flight is dropped by RefreshToolBar's IsDisposed and ObjectDisposedException
        ' checks.
        _timer.Change(0, System.Threading.Timeout.Infinite)
        _timer.Dispose()
        _timer = Nothing

        Console.WriteLine("Closed !!!!")
        ' The Disposed handler below runs from this call and finds _timer already set to Nothing.
        Me.Dispose()
    End Sub

    Private Sub SelectCont_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.SizeChanged
        ' Gives the controller status label all the strip width left after the three blink bars,
        ' minus a 20 pixel margin. For example, a 600 pixel strip with three 100 pixel bars leaves
        ' 280 pixels.
        ToolStripStatusLblConts.Size = New System.Drawing.Size(SStrip.Size.Width - TStrpPBarEvents.Size.Width - TStrpPBarMidiIn.Size.Width - TStrpPBarMidiOut.Size.Width - 20, ToolStripStatusLblConts.Size.Height)
    End Sub

    Private Sub SelectCont_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        ' The timer may already be released by FormClosing, in which case the null reference is
        ' swallowed. Finally leaves the field as Nothing either way.
        Try
            _timer.Change(0, Integer.MaxValue)
            _timer.Dispose()
        Catch ex As System.NullReferenceException
            'c'est déjà null!

        Finally
            _timer = Nothing

        End Try

    End Sub
#End Region

#Region "ToolBar"

    Private Sub QuitToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles QuitToolStripMenuItem.Click
        Close()
    End Sub
    Private Sub ConnectToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Controller_ConnectToolStripMenuItem.Click
        Controller_Connect()
    End Sub
    Private Sub AutConnectToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AutConnectToolStripMenuItem.Click
        Controller_ChangeAutoConnect()
    End Sub
    Private Sub MidiIn_ConnectToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MidiIn_ConnectToolStripMenuItem.Click
        MidiIn_Connect()
    End Sub
    Private Sub MidiOut_ConnectToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MidiOut_ConnectToolStripMenuItem.Click
        MidiOut_Connect()
    End Sub
    Private Sub AdvancedOptionsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AdvancedOptionsToolStripMenuItem.Click
        Controller_AdvancedOptions()
    End Sub
    
    Private Sub OptionsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OptionsToolStripMenuItem.Click
        Controller_Options()
    End Sub
    Private Sub AboutTelveFenNETToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AboutTelveFenNETToolStripMenuItem.Click
        Dim about As New AboutBox

        AddInfos(Nothing, "Show 'AboutBox'")

        'showdialog
        Dim result As DialogResult = about.ShowDialog
        about.Dispose()
    End Sub
  
    Private Sub Menu_PresetsToolStripMenuItem_DropDownOpening(ByVal sender As Object, ByVal e As System.EventArgs) Handles Menu_PresetsToolStripMenuItem.DropDownOpening
        ' The presets menu is rebuilt from scratch on every opening, so it always reflects the
        ' current controller's presets, selection and state.
        Dim tsItems As ToolStripItemCollection = Menu_PresetsToolStripMenuItem.DropDownItems
        Dim ctrlPreset As ControllerPreset
        Dim mnu, mnu1, mnu2 As System.Windows.Forms.ToolStripMenuItem

        tsItems.Clear()
        Dim ctrl As IController = AddCurrentControllerToCollection()

        ' With no selected or resolvable controller, one disabled "(No Preset)" placeholder is the
        ' only entry.
        If ctrl Is Nothing Then
            'il faut crder 'No Preset' et le disable
            mnu = New Windows.Forms.ToolStripMenuItem("(No Preset)")
            mnu.Enabled = False
            tsItems.Add(mnu)
            Exit Sub
        End If

        'on connait l'tat du controlleur: on ajoute les presets
        If ctrl.Presets.Count = 0 Then
            'il faut crder 'No Preset' et le disable
            mnu = New Windows.Forms.ToolStripMenuItem("(No Preset)")
            mnu.Enabled = False
            mnu.Checked = True
            tsItems.Add(mnu)

        Else
            'il faut crer la liste des presets
            For Each ctrlPreset In ctrl.Presets

                mnu1 = New Windows.Forms.ToolStripMenuItem(ctrlPreset.Name)
                AddHandler mnu1.Click, AddressOf OnSelectPreset
                mnu1.ToolTipText = ctrlPreset.Description

                ' Checks the preset whose name matches the selected preset. Names are the key here
                ' and in OnSelectPreset.
                If ctrl.Presets.PresetSelected Is Nothing = False Then
                    If ctrl.Presets.PresetSelected.Name = ctrlPreset.Name Then
                        mnu1.Checked = True
                    End If
                End If

                ' Presets can be changed only while the controller is Disconnected or Unknown. In
                ' Connected, Connecting or Disconnecting every entry is greyed out.
                Select Case ctrl.State
                    Case Types.StateType.Connected, Types.StateType.Connecting, Types.StateType.Disconnecting
                        mnu1.Enabled = False
                    Case Else
                        mnu1.Enabled = True
                End Select

                tsItems.Add(mnu1)
            Next

            'il faut ajouter le sparateur et ajouter no preset
            tsItems.Add(New ToolStripSeparator)
            ' After a separator, "No Preset" clears the selection. It is checked when no preset is
            ' selected and follows the same state rule as the preset entries.
            mnu2 = New Windows.Forms.ToolStripMenuItem("No Preset")
            AddHandler mnu2.Click, AddressOf OnSelectNoPreset

            If ctrl.Presets.PresetSelected Is Nothing Then
                mnu2.Checked = True
            End If

            Select Case ctrl.State
                Case Types.StateType.Connected, Types.StateType.Connecting, Types.StateType.Disconnecting
                    mnu2.Enabled = False
                Case Else
                    mnu2.Enabled = True
            End Select
            tsItems.Add(mnu2)
        End If

        tsItems = Nothing
    End Sub
    Private Sub OnSelectPreset(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Looks the preset up by the clicked menu item's text, which was set from the preset name
        ' when the menu was built.
        Dim ctrl As IController = AddCurrentControllerToCollection()
        If ctrl Is Nothing Then
            AddErrorInfos(Nothing, "Unable to select preset.", Nothing)
        Else
            ctrl.Presets.PresetSelected = ctrl.Presets.Item(CType(sender, System.Windows.Forms.ToolStripMenuItem).Text)
        End If
    End Sub
    Private Sub OnSelectNoPreset(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Sets PresetSelected to Nothing, which is the state the presets menu shows as "No Preset"
        ' checked.
        Dim ctr As IController = AddCurrentControllerToCollection()
        If ctr Is Nothing Then
            AddErrorInfos(Nothing, "Unable to unselect preset.", Nothing)
        Else
            ctr.Presets.PresetSelected = Nothing
        End If
    End Sub
    Private Sub ComboBox_DropDown(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBox.DropDown
        ' Pauses RefreshList while the list is open. DropDownClosed clears the flag, and the next
        ' detection event rebinds normally.
        _NoRefreshList = True
    End Sub
    Private Sub ComboBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBox.SelectedIndexChanged
        Dim oldCont As String = _CurrentContNameAndSerial

        ' RefreshList holds this same lock while rebinding. Monitor locks are re-entrant for the
        ' owning thread, so this handler can run during a rebind on the UI thread without
        ' blocking.
        Threading.Monitor.Enter(ComboBox)

        If ComboBox.SelectedValue Is Nothing = True Then
            'nothing
            _CurrentContNameAndSerial = ""
        Else
            _CurrentContNameAndSerial = ComboBox.SelectedValue.ToString
        End If
        Threading.Monitor.Exit(ComboBox)
        ' RefreshState runs only on a real change. Rebinding that reselects the same controller
        ' leaves the buttons untouched.
        If _CurrentContNameAndSerial <> oldCont Then RefreshState()
    End Sub
    Private Sub ComboBox_DropDownClosed(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBox.DropDownClosed
        _NoRefreshList = False
    End Sub
    Private Sub Btn_Connect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Btn_Connect.Click
        Controller_Connect()
    End Sub

    Private Sub SplitContainer1_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles SplitContainer1.MouseDoubleClick
        ' Double-click resets the splitter to half the height. CInt rounds halves to even, so a
        ' height of 401 gives 200.5 and then 200.
        SplitContainer1.SplitterDistance = CInt(SplitContainer1.Size.Height / 2)
    End Sub
    Private Sub BtnMidiInConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnMidiInConnect.Click
        MidiIn_Connect()
    End Sub
    Private Sub CBxMidiIn_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CBxMidiIn.SelectedIndexChanged
        RefreshMidiInState()
    End Sub
    Private Sub CBxMidiOut_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CBxMidiOut.SelectedIndexChanged
        RefreshMidiOutState()

    End Sub
    Private Sub BtnMidiOutConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnMidiOutConnect.Click
        MidiOut_Connect()
    End Sub
#End Region

#Region "Transfert Conts events"

    Private Sub Conts_ItemAdded(ByVal sender As Object, ByVal e As TelveFenNET_DLL.ItemBaseAddedEventArgs) Handles _Conts.ItemBaseAdded
        AddInfos(CType(e.NewItemBase, Controller), "Added")
        RefreshList(_Conts.GetAllDevices)
    End Sub
    Private Sub Conts_ItemRemoved(ByVal sender As Object, ByVal e As TelveFenNET_DLL.ItemBaseRemovedEventArgs) Handles _Conts.ItemBaseRemoved
        AddInfos(CType(e.RemovedItemBase, Controller), "Removed")
        RefreshList(_Conts.GetAllDevices)
    End Sub

#End Region

#Region "Thread Safe Calls"
#Region "RefreshToolBar"
    Private Delegate Sub RefreshToolBarCallBack(ByVal stateInfo As Object)
    ''' <summary>
    ''' Timer callback and UI pass in one method. Off the UI thread it only posts itself back with
    ''' BeginInvoke and returns. On the UI thread it blinks the three bars and moves every queued
    ''' message into its list box.
    ''' </summary>
    Private Sub RefreshToolBar(ByVal stateInfo As Object)

        ' BeginInvoke does not wait, so the timer thread never blocks on the UI thread. Calls made
        ' after the form is disposed are dropped.
        If Me.InvokeRequired Then
            Dim d As New RefreshToolBarCallBack(AddressOf RefreshToolBar)
            Try
                If Me.IsDisposed = False Then
                    Me.BeginInvoke(d, New Object() {stateInfo})
                Else
                    'Application is closing. No need to refresh.
                End If
            Catch e As ObjectDisposedException
                'Application is closing. No need to refresh.
            End Try
        Else

            ' Static flag shared by every pass. It is set at entry and cleared at the end, and a
            ' pass that starts while it is set returns at once.
            Static PreviousCallSkipped As Boolean = False
            If PreviousCallSkipped = True Then
                'on skip un appel czr l'user xcute controller connect
                'et donc il y a deadlock
                Exit Sub
            Else
                PreviousCallSkipped = True
            End If

            'clignoter
            Try
                ' While a queue has pending messages, each pass flips its bar between Minimum and
                ' Maximum, so steady traffic blinks it every 100 ms. An empty queue puts the bar
                ' back at Minimum.
                If _msgQueueContMsg.Count > 0 Then
                    If TStrpPBarEvents.Value = TStrpPBarEvents.Minimum Then
                        TStrpPBarEvents.Value = TStrpPBarEvents.Maximum
                    Else
                        TStrpPBarEvents.Value = TStrpPBarEvents.Minimum
                    End If
                Else
                    ' VB evaluates (Value = Minimum) = False, which means Value <> Minimum, so the
                    ' bar is reset only if it is not already at Minimum.
                    If TStrpPBarEvents.Value = TStrpPBarEvents.Minimum = False Then TStrpPBarEvents.Value = TStrpPBarEvents.Minimum
                End If
                If _msgQueueMidiIn.Count > 0 Then
                    If TStrpPBarMidiIn.Value = TStrpPBarMidiIn.Minimum Then
                        TStrpPBarMidiIn.Value = TStrpPBarMidiIn.Maximum
                    Else
                        TStrpPBarMidiIn.Value = TStrpPBarMidiIn.Minimum
                    End If
                Else
                    If TStrpPBarMidiIn.Value = TStrpPBarMidiIn.Minimum = False Then TStrpPBarMidiIn.Value = TStrpPBarMidiIn.Minimum
                End If
                If _msgQueueMidiOut.Count > 0 Then
                    If TStrpPBarMidiOut.Value = TStrpPBarMidiOut.Minimum Then
                        TStrpPBarMidiOut.Value = TStrpPBarMidiOut.Maximum
                    Else
                        TStrpPBarMidiOut.Value = TStrpPBarMidiOut.Minimum
                    End If
                Else
                    If TStrpPBarMidiOut.Value = TStrpPBarMidiOut.Minimum = False Then TStrpPBarMidiOut.Value = TStrpPBarMidiOut.Minimum
                End If
            Catch ex As System.NullReferenceException
                'ignore
            End Try

            'afficher les messages
            'onglet events
            Try

                ' The queue is drained completely in one pass, inside BeginUpdate/EndUpdate so the
                ' list repaints once.
                If _msgQueueContMsg.Count > 0 Then
                    With Me.ListBoxCurrentCont
                        .BeginUpdate()
                        Do
                            ' Caps the list at _RefreshPeriod, which is 100 items. With 100 lines
                            ' present and 3 queued, three old lines are dropped and three new ones
                            ' added.
                            If .Items.Count >= _RefreshPeriod Then .Items.RemoveAt(0)
                            .Items.Add(_msgQueueContMsg.Dequeue.ToString)
                            If _msgQueueContMsg.Count < 1 Then Exit Do
                        Loop
                        ' Selecting the last item scrolls the list to the newest message.
                        Dim index As Integer = .Items.Count - 1
                        .SelectedIndex = index
                        .EndUpdate()
                    End With

                End If
            Catch ex As NullReferenceException
                AddErrorInfos(Nothing, "Unable to display a message (Events)", ex)
            End Try

            'on affiche les messages en queue
            'onglet midi in
            Try
                If _msgQueueMidiIn.Count > 0 Then
                    With Me.ListBoxMidiIn
                        .BeginUpdate()
                        Do
                            If .Items.Count >= _RefreshPeriod Then .Items.RemoveAt(0)
                            .Items.Add(_msgQueueMidiIn.Dequeue.ToString)
                            If _msgQueueMidiIn.Count < 1 Then Exit Do
                        Loop
                        Dim index As Integer = .Items.Count - 1
                        .SelectedIndex = index
                        .EndUpdate()
                    End With

                End If
            Catch ex As NullReferenceException
                AddErrorInfos(Nothing, "Unable to display a message (MidiIn)", ex)
            End Try

            'onglet midi out
            Try
                If _msgQueueMidiOut.Count > 0 Then
                    With Me.ListBoxMidiOut
                        .BeginUpdate()
                        Do
                            If .Items.Count >= _RefreshPeriod Then .Items.RemoveAt(0)
                            .Items.Add(_msgQueueMidiOut.Dequeue.ToString)
                            If _msgQueueMidiOut.Count < 1 Then Exit Do
                        Loop
                        Dim index As Integer = .Items.Count - 1
                        .SelectedIndex = index
                        .EndUpdate()
                    End With
                End If
            Catch ex As NullReferenceException
                'ignore
            End Try

            'barre d'tat
            Try

                ' Same draining as the other lists. The last message dequeued is also copied to
                ' the status bar label, so the label always shows the newest info line.
                If _msgQueueInfos.Count > 0 Then
                    Dim dam As New DateAndMessage
                    With Me.ListBoxInfos
                        .BeginUpdate()
                        Do
                            If .Items.Count >= _RefreshPeriod Then .Items.RemoveAt(0)
                            dam = _msgQueueInfos.Dequeue
                            .Items.Add(dam.ToString)
                            If _msgQueueInfos.Count < 1 Then Exit Do
                        Loop
                        Dim index As Integer = .Items.Count - 1
                        .SelectedIndex = index
                        ' dam ends as the last dequeued entry. Its Message is shown without the
                        ' timestamp that ToString adds in the list.
                        ToolStripStatusLblConts.Text = dam.Message
                        .EndUpdate()
                    End With
                End If
            Catch ex As NullReferenceException
                ToolStripStatusLblConts.Text = "Unable to display a message (Controllers): '" & ex.Message & "'"
            End Try

            ' Clearing the flag lets the next timer pass run.
            PreviousCallSkipped = False
            Return
        End If

    End Sub

#End Region
#Region "RefreshList"

    Private Delegate Sub RefreshListCallBack(ByVal detectedControllerCollection As DetectedControllerCollection)
    ''' <summary>
    ''' Rebinds the controller combo box to a new detected list while keeping the user's selection
    ''' when it still exists. It then sets whether the combo box can be changed, based on the
    ''' selected controller's state. If the selection had to change, it calls RefreshState.
    ''' </summary>
    Private Sub RefreshList(ByVal detectedControllerCollection As DetectedControllerCollection)
        Dim item As Controllers.DetectedController
        Dim Refresh As Boolean = False

        ' Detection events come from the controller library, so the call is reposted to the UI
        ' thread with the same collection.
        If Me.InvokeRequired Then
            Dim d As New RefreshListCallBack(AddressOf RefreshList)
            Try
                If Me.IsDisposed = False Then
                    Me.BeginInvoke(d, New Object() {detectedControllerCollection})
                Else
                    'Application is closing. No need to refresh.
                End If
            Catch e As ObjectDisposedException
                'Application is closing. No need to refresh.
            End Try
        Else
            ' Skipped entirely while the drop-down is open. The next detection event brings the
            ' list up to date.
            If _NoRefreshList = True Then Exit Sub

            ' Remembers the selected DetectedController before rebinding. If the cast or selection
            ' fails, it counts as no previous selection.
            Try
                item = CType(ComboBox.SelectedItem, DetectedController)

            Catch ex As Exception
                item = Nothing
            End Try
            Threading.Monitor.Enter(ComboBox)
            With ComboBox
                .BeginUpdate()
                ' Setting DataSource raises SelectedIndexChanged, which overwrites
                ' _CurrentContNameAndSerial. The name is saved here and restored in Finally, so
                ' the rebind alone does not switch controllers.
                Dim currentCont As String = _CurrentContNameAndSerial
                Try
                    .DataSource = detectedControllerCollection
                    .ValueMember = "NameAndSerialNumber"
                    .DisplayMember = "NameAndSerialNumber"
                Catch e As ArgumentException
                    .Enabled = False
                Finally
                    ' Finally runs even when binding threw ArgumentException, so the name is
                    ' restored and the enable and selection logic still runs.
                    _CurrentContNameAndSerial = currentCont

                    ' The combo box is locked while the selected controller is Connected,
                    ' Connecting, or Disconnected but waiting for auto-connect, so the user cannot
                    ' switch away from an active device. With an empty list it is always disabled.
                    If .Items.Count > 0 Then

                        'Ctrl In queue
                        Dim ctrl As IController = Nothing
                        Try
                            ctrl = _Conts.Item(_CurrentContNameAndSerial)
                        Catch e As ArgumentException
                            ctrl = Nothing
                        End Try

                        Try
                            If ctrl Is Nothing Then
                                .Enabled = True
                            Else
                                ' A controller that is in the list but not yet added to the
                                ' collection throws ArgumentException above and leaves the combo
                                ' box enabled.
                                Select Case _Conts.Item(_CurrentContNameAndSerial).State
                                    Case Types.StateType.Connected, Types.StateType.Connecting
                                        .Enabled = False
                                    Case Types.StateType.Disconnected
                                        If _Conts.ControllersWaitingForAutoConnect.ContainsKey(ctrl.NameAndSerialNumber) Then
                                            .Enabled = False

                                        Else
                                            .Enabled = True
                                        End If
                                    Case Else
                                        .Enabled = True
                                End Select
                            End If
                        Catch ex As System.NullReferenceException
                            .Enabled = True
                        End Try
                    Else
                        .Enabled = False
                    End If


                    ' Selection rule. With no previous item the first entry is chosen. If the
                    ' previous item object is still listed it is reselected. Otherwise the entry
                    ' whose name equals the saved name is searched for, and an exception during
                    ' that search falls back to the first entry.
                    If item Is Nothing Then
                        If .Items.Count >= 1 Then
                            .SelectedIndex = 0
                            _CurrentContNameAndSerial = .SelectedValue.ToString
                            Refresh = True
                        End If
                    Else
                        If .Items.Contains(item) Then
                            .SelectedItem = item

                        Else
                            If .Items.Count >= 1 Then

                                Try
                                    ' Exit Try ends both the loop and the Try block once the
                                    ' matching name is selected. If no name matches, no explicit
                                    ' selection is made here.
                                    For Each det As Controllers.DetectedController In detectedControllerCollection
                                        If det.NameAndSerialNumber = _CurrentContNameAndSerial Then
                                            .SelectedItem = det
                                            Exit Try
                                        End If

                                    Next
                                Catch ex As Exception
                                    .SelectedIndex = 0
                                    _CurrentContNameAndSerial = .SelectedValue.ToString
                                End Try

                            Else
                                _CurrentContNameAndSerial = ""
                            End If

                            ' Any path where the previous item object was not reused forces a
                            ' RefreshState, because the selected controller may now differ.
                            Refresh = True
                        End If
                    End If
                End Try
                .EndUpdate()
                ' RefreshState runs after EndUpdate but still inside the lock, which is safe to
                ' re-enter from the same thread.
                If Refresh = True Then RefreshState()

            End With
            Threading.Monitor.Exit(ComboBox)

        End If
    End Sub

#End Region
#Region "RefreshState"

    Private Delegate Sub RefreshStateCallBack()
    Private Sub RefreshState()
        ' Uses the blocking Invoke, unlike the other refresh methods, so the caller waits until
        ' the buttons reflect the new state.
        If Me.InvokeRequired Then
            Dim d As New RefreshStateCallBack(AddressOf RefreshState)
            Try
                If Me.IsDisposed = False Then
                    Me.Invoke(d, New Object() {})
                Else
                    'Application is closing. No need to refresh.
                End If
            Catch e As ObjectDisposedException
                'Application is closing. No need to refresh.
            End Try
        Else

            ' With no controller selected, the connect button is hidden and the whole controller
            ' menu is disabled.
            If _CurrentContNameAndSerial = "" Then
                Btn_Connect.Text = "Connect"
                Btn_Connect.Enabled = False
                Btn_Connect.Visible = False
                LblCurrentState.Text = "no controller selected"
                Menu_ControllerToolStripMenuItem.Enabled = False
                Exit Sub
            End If
            ' Maps the controller state onto the button and menu texts. Connected offers
            ' Disconnect. Connecting and Disconnecting show the state name and disable the
            ' actions. Disconnected offers Connect, or "Cancel AutoConnect" while the collection
            ' waits for the device. Unknown offers "Try to Connect...". These texts match the
            ' branches taken by Controller_Connect.
            If _Conts.Contains(_CurrentContNameAndSerial) = True Then
                Dim ctrl As IController = _Conts.Item(_CurrentContNameAndSerial)
                Btn_Connect.Visible = True
                Menu_ControllerToolStripMenuItem.Enabled = True
                Select Case ctrl.State

                    Case Types.StateType.Connected

                        Btn_Connect.Text = "Disconnect"
                        Controller_ConnectToolStripMenuItem.Text = "Disconnect"
                        Btn_Connect.Enabled = True
                        Controller_ConnectToolStripMenuItem.Enabled = True
                        Menu_OptionsToolStripMenuItem.Enabled = True
                        LblCurrentState.Text = ctrl.State.ToString("g")

                    Case Types.StateType.Connecting

                        Btn_Connect.Text = Types.StateType.Connecting.ToString("g")
                        Controller_ConnectToolStripMenuItem.Text = Types.StateType.Connecting.ToString("g")
                        Btn_Connect.Enabled = False
                        Controller_ConnectToolStripMenuItem.Enabled = False
                        Menu_OptionsToolStripMenuItem.Enabled = False
                        LblCurrentState.Text = ctrl.State.ToString("g")
                    Case Types.StateType.Disconnected

                        ' A disconnected controller listed in ControllersWaitingForAutoConnect is
                        ' waiting to be plugged in. The same button then cancels that wait through
                        ' Controller_Connect.
                        If _Conts.ControllersWaitingForAutoConnect.ContainsKey(ctrl.NameAndSerialNumber) Then
                            Btn_Connect.Text = "Cancel AutoConnect"
                            Controller_ConnectToolStripMenuItem.Text = "Cancel AutoConnect"
                            Btn_Connect.Enabled = True
                            Controller_ConnectToolStripMenuItem.Enabled = True
                            Menu_OptionsToolStripMenuItem.Enabled = True
                            LblCurrentState.Text = ctrl.State.ToString("g") & ". Plug your controller!"
                        Else
                            Btn_Connect.Text = "Connect"
                            Controller_ConnectToolStripMenuItem.Text = "Connect"
                            Btn_Connect.Enabled = True
                            Controller_ConnectToolStripMenuItem.Enabled = True
                            Menu_OptionsToolStripMenuItem.Enabled = True
                            LblCurrentState.Text = ctrl.State.ToString("g")
                        End If

                    Case Types.StateType.Disconnecting

                        Btn_Connect.Text = Types.StateType.Disconnecting.ToString("g")
                        Controller_ConnectToolStripMenuItem.Text = Types.StateType.Disconnecting.ToString("g")
                        Btn_Connect.Enabled = False
                        Controller_ConnectToolStripMenuItem.Enabled = False
                        Menu_OptionsToolStripMenuItem.Enabled = False
                        LblCurrentState.Text = ctrl.State.ToString("g")

                    Case Types.StateType.Unknown

                        Btn_Connect.Text = "Try to Connect..."
                        Controller_ConnectToolStripMenuItem.Text = "Try to Connect..."

                        Btn_Connect.Enabled = True
                        Controller_ConnectToolStripMenuItem.Enabled = True
                        Menu_OptionsToolStripMenuItem.Enabled = True
                        LblCurrentState.Text = ctrl.State.ToString("g")

                End Select

                ' The auto-connect menu item mirrors the controller's AutoReconnect flag.
                AutConnectToolStripMenuItem.Enabled = True
                AutConnectToolStripMenuItem.Checked = ctrl.AutoReconnect

            Else

                'not connected
                Menu_ControllerToolStripMenuItem.Enabled = True
                ' The name is selected but the controller is not in the collection yet. The button
                ' offers Connect, and Controller_Connect adds it through
                ' AddCurrentControllerToCollection on first use.
                Btn_Connect.Text = "Connect"
                Btn_Connect.Enabled = True
                Btn_Connect.Visible = True
                LblCurrentState.Text = Types.StateType.Disconnected.ToString("g")
                Controller_ConnectToolStripMenuItem.Text = "Connect"
                Controller_ConnectToolStripMenuItem.Enabled = True
                Menu_OptionsToolStripMenuItem.Enabled = True
                AutConnectToolStripMenuItem.Checked = True

            End If
        End If
       
    End Sub
#End Region
#Region "RefreshMidiIn"
    ''' <summary>
    ''' Refills the MIDI in combo box from the port list. It keeps the previous index when it is
    ''' still in range, shows the open port while connected, and shows a disabled placeholder when
    ''' no port exists.
    ''' </summary>
    Private Sub RefreshMidiInList()

        'Liste midi in
        Dim index As Integer = CBxMidiIn.SelectedIndex
        ' Clearing resets SelectedIndex to -1, which is why the index is read first.
        CBxMidiIn.Items.Clear()
        For Each mpi As Midi.MidiPortInformation In MidiIn.ListPorts
            CBxMidiIn.Items.Add(mpi.Name)
        Next
        If CBxMidiIn.Items.Count > 0 Then
            If _MidiIn.IsConnected = True Then
                CBxMidiIn.Enabled = False
                CBxMidiIn.SelectedItem = _MidiIn.Name
                MidiInToolStripMenuItem.Enabled = True
            Else
                CBxMidiIn.Enabled = True
                MidiInToolStripMenuItem.Enabled = True
                ' An index out of range after the refill, for example 3 when only 2 ports remain,
                ' falls back to the first port.
                If index = -1 OrElse index >= CBxMidiIn.Items.Count Then
                    'c'est un rafraichissement
                    'on choisit le premier port par default
                    CBxMidiIn.SelectedIndex = 0
                Else
                    'c'est un changement de port par l'utilisateur
                    CBxMidiIn.SelectedIndex = index
                End If
            End If
            ' The remembered name follows the shown selection, so FormClosing saves it even when
            ' the port is not open.
            _CurrentMidiInName = CBxMidiIn.SelectedItem.ToString
        Else
            ' The placeholder is added without being selected, so SelectedIndex stays -1 and
            ' RefreshMidiInState disables the connect button and menu item.
            CBxMidiIn.Enabled = False
            MidiInToolStripMenuItem.Enabled = False
            CBxMidiIn.Items.Add("No Midi In Port")
            _CurrentMidiInName = ""
        End If


    End Sub
    ''' <summary>
    ''' Sets the connect button and menu item from the port state. While a connect or close is
    ''' pending they stay as MidiIn_Connect left them until a port event calls this again.
    ''' </summary>
    Private Sub RefreshMidiInState()
        If _MidiIn.IsConnected = True Then
            BtnMidiInConnect.Text = "Disconnect"
            BtnMidiInConnect.Enabled = True
            MidiIn_ConnectToolStripMenuItem.Text = "Disconnect"
            MidiIn_ConnectToolStripMenuItem.Enabled = True

        Else
            ' With nothing selected there is no port to open, so both controls are disabled with a
            ' neutral label.
            If CBxMidiIn.SelectedIndex = -1 Then
                BtnMidiInConnect.Text = "Connect/Disconnect"
                BtnMidiInConnect.Enabled = False
                MidiIn_ConnectToolStripMenuItem.Text = "Connect/Disconnect"
                MidiIn_ConnectToolStripMenuItem.Enabled = False
            Else
                BtnMidiInConnect.Text = "Connect"
                BtnMidiInConnect.Enabled = True
                MidiIn_ConnectToolStripMenuItem.Text = "Connect"
                MidiIn_ConnectToolStripMenuItem.Enabled = True

            End If
        End If
    End Sub
#End Region
#Region "RefreshMidiOut"
    ''' <summary>
    ''' Same rules as RefreshMidiInList, applied to the MIDI out combo box and its menu.
    ''' </summary>
    Private Sub RefreshMidiOutList()

        'Liste midi out
        Dim index As Integer = CBxMidiOut.SelectedIndex
        CBxMidiOut.Items.Clear()
        For Each mpi As TelveFenNET_DLL.Midi.MidiPortInformation In TelveFenNET_DLL.Midi.MidiOut.ListPorts
            CBxMidiOut.Items.Add(mpi.Name)
        Next
        If CBxMidiOut.Items.Count > 0 Then
            If _MidiOut.IsConnected = True Then
                CBxMidiOut.Enabled = False
                CBxMidiOut.SelectedItem = _MidiOut.Name
                MidiOutToolStripMenuItem.Enabled = True
            Else
                CBxMidiOut.Enabled = True
                MidiOutToolStripMenuItem.Enabled = True
                If index = -1 OrElse index >= CBxMidiOut.Items.Count Then
                    'c'est un rafraichissement
                    'on choisit le premier port par default
                    CBxMidiOut.SelectedIndex = 0
                Else
                    'c'est un changement de port par l'utilisateur
                    CBxMidiOut.SelectedIndex = index
                End If
            End If
            _CurrentMidiOutName = CBxMidiOut.SelectedItem.ToString
        Else
            CBxMidiOut.Enabled = False
            MidiOutToolStripMenuItem.Enabled = False
            CBxMidiOut.Items.Add("No Midi Out Port")
            _CurrentMidiOutName = ""
        End If

    End Sub
    ''' <summary>
    ''' Same rules as RefreshMidiInState, applied to the MIDI out button and menu item.
    ''' </summary>
    Private Sub RefreshMidiOutState()
        If _MidiOut.IsConnected = True Then
            BtnMidiOutConnect.Text = "Disconnect"
            BtnMidiOutConnect.Enabled = True
            MidiOut_ConnectToolStripMenuItem.Text = "Disconnect"
            MidiOut_ConnectToolStripMenuItem.Enabled = True
        Else
            If CBxMidiOut.SelectedIndex = -1 Then
                BtnMidiOutConnect.Text = "Connect/Disconnect"
                BtnMidiOutConnect.Enabled = False
                MidiOut_ConnectToolStripMenuItem.Text = "Connect/Disconnect"
                MidiOut_ConnectToolStripMenuItem.Enabled = False
            Else
                BtnMidiOutConnect.Text = "Connect"
                BtnMidiOutConnect.Enabled = True
                MidiOut_ConnectToolStripMenuItem.Text = "Connect"
                MidiOut_ConnectToolStripMenuItem.Enabled = True
            End If
        End If
    End Sub

#End Region
#End Region

#Region "User Wants Connect/Disconnect Devices"
    ''' <summary>
    ''' One entry point for the button and the menu item. It resolves or adds the selected
    ''' controller, then acts by state: Connected or Connecting disconnects, Disconnected connects
    ''' or cancels a pending auto-connect, and Disconnecting or Unknown connects. Results arrive
    ''' later through the collection's events, which call RefreshState.
    ''' </summary>
    Private Sub Controller_Connect()
        Dim ctrl1 As IController = AddCurrentControllerToCollection()

        If ctrl1 Is Nothing Then
            AddErrorInfos(Nothing, "'" & _CurrentContNameAndSerial & "' not found.", Nothing)
            RefreshState()
            Exit Sub
        End If


        ' RefreshState shows Connecting and Disconnecting as disabled buttons, so those branches
        ' are reached mainly from callers such as Conts_ItemsDetected.
        Select Case ctrl1.State
            Case Types.StateType.Connected
                AddInfos(ctrl1, "Disconnecting Cont[" & ctrl1.NameAndSerialNumber & "]")
                If ctrl1.Disconnect = False Then
                    AddErrorInfos(ctrl1, "Error on Disconnect Cont[" & ctrl1.NameAndSerialNumber & "]", Nothing)
                End If

            ' Disconnect is also used to abort a connection in progress.
            Case Types.StateType.Connecting
                AddInfos(ctrl1, "Disconnecting Cont[" & ctrl1.NameAndSerialNumber & "]")
                If ctrl1.Disconnect = False Then
                    AddErrorInfos(ctrl1, "Error on Disconnect Cont[" & ctrl1.NameAndSerialNumber & "]", Nothing)
                End If

            Case Types.StateType.Disconnected

                ' While the collection waits for the device to be plugged in, the button cancels
                ' that wait instead of starting a new connection.
                If _Conts.ControllersWaitingForAutoConnect.ContainsKey(ctrl1.NameAndSerialNumber) Then
                    'on cancel, ce qui revient ne rien faire
                    AddInfos(ctrl1, "Cancel AutoConnecting[" & ctrl1.NameAndSerialNumber & "]")
                    _Conts.CancelAutoConnect(ctrl1.NameAndSerialNumber)
                Else
                    'connect
                    AddInfos(ctrl1, "Connecting Cont[" & ctrl1.NameAndSerialNumber & "]")
                    Dim res As Boolean
                    ' An exception from Connect is logged and leaves res False, so a failed
                    ' attempt adds two log entries: the exception chain and the generic error
                    ' line.
                    Try
                        res = ctrl1.Connect
                    Catch ex As Exception
                        AddErrorInfos(ctrl1, "Unable to connect.", ex)
                    End Try

                    If res = False Then
                        AddErrorInfos(ctrl1, "Error on Connecting Cont[" & ctrl1.NameAndSerialNumber & "]", Nothing)
                    End If
                End If

            Case Types.StateType.Disconnecting
                AddInfos(ctrl1, "Connecting Cont[" & ctrl1.NameAndSerialNumber & "]")
                Dim res As Boolean
                Try
                    res = ctrl1.Connect
                Catch ex As Exception
                    AddErrorInfos(ctrl1, "Unable to connect.", ex)
                End Try

                If res = False Then
                    AddErrorInfos(ctrl1, "Error on Connecting Cont[" & ctrl1.NameAndSerialNumber & "]", Nothing)
                End If

            ' The Connect result is checked directly, and start and end lines bracket the attempt
            ' in the log.
            Case Types.StateType.Unknown
                'unable to connect
                AddInfos(ctrl1, "Try connecting Cont[" & ctrl1.NameAndSerialNumber & "]")
                If ctrl1.Connect = False Then AddErrorInfos(ctrl1, "Error On Connecting Cont[" & ctrl1.NameAndSerialNumber & "]", Nothing)
                AddInfos(ctrl1, "End Try connecting Cont[" & ctrl1.NameAndSerialNumber & "]")

        End Select

    End Sub
    ''' <summary>
    ''' Opens the options dialog in Normal mode for the selected controller. It is modal, so the
    ''' second log line is written only after the dialog closes.
    ''' </summary>
    Private Sub Controller_Options()
        Dim frm As New AdvancedOptions

        'etape 1: contrler l'tat du curront
        Dim ctrl As IController = AddCurrentControllerToCollection()
        If ctrl Is Nothing Then
            AddErrorInfos(Nothing, "Unable to show options, '" & _CurrentContNameAndSerial & "' not found.", Nothing)
            RefreshState()
            Exit Sub
        End If

        AddInfos(ctrl, "Show options")

        ' The dialog is configured entirely through ShowOptions and ItemBase before ShowDialog.
        ' Controller_AdvancedOptions uses the same form with the Advanced mode.
        frm.ShowOptions = advancedoptions.ShowOptionsType.Normal
        frm.Text = ctrl.NameAndSerialNumber & " Options"

        frm.ItemBase = ctrl
        frm.ShowDialog()

        AddInfos(ctrl, "options closed")
        frm = Nothing
    End Sub
    ''' <summary>
    ''' Toggles the controller's AutoReconnect flag. Turning it off also cancels any pending
    ''' auto-connect wait, so a waiting controller does not connect later.
    ''' </summary>
    Private Sub Controller_ChangeAutoConnect()

        Dim activated As Boolean
        Dim ctrl As IController = AddCurrentControllerToCollection()
        If ctrl Is Nothing Then
            AddErrorInfos(Nothing, "Unable to change AutoConnect, '" & _CurrentContNameAndSerial & "' not found.", Nothing)
            RefreshState()
            Exit Sub
        End If

        'on connait l'tat du controlleur

        activated = ctrl.AutoReconnect
        ' Cancellation is requested only when the controller is actually listed as waiting.
        If activated Then
            ctrl.AutoReconnect = False
            If _Conts.ControllersWaitingForAutoConnect.ContainsKey(ctrl.NameAndSerialNumber) Then _Conts.CancelAutoConnect(ctrl.NameAndSerialNumber)

        Else
            ctrl.AutoReconnect = True
        End If

        AddInfos(ctrl, "AutoConnect " & IIf(ctrl.AutoReconnect, "Enabled", "Disabled").ToString)

        RefreshState()
    End Sub
    ''' <summary>
    ''' Same flow as Controller_Options but shows the Advanced option set.
    ''' </summary>
    Private Sub Controller_AdvancedOptions()
        Dim frm As New AdvancedOptions

        'etape 1: contrler l'tat du curront
        Dim ctrl As IController = AddCurrentControllerToCollection()
        If ctrl Is Nothing Then
            AddErrorInfos(Nothing, "Unable to show advanced options, '" & _CurrentContNameAndSerial & "' not found.", Nothing)
            RefreshState()
            Exit Sub
        End If

        AddInfos(ctrl, "Show advanced options")

        frm.Text = "Advanced options"
        frm.ShowOptions = AdvancedOptions.ShowOptionsType.Advanced
        frm.ItemBase = ctrl
        frm.ShowDialog()
        AddInfos(ctrl, "Advanced options closed")
        frm = Nothing
    End Sub
    ''' <summary>
    ''' Toggles the MIDI out port. The controls are disabled with a progress label, and only the
    ''' port's Connected, ConnectionError or Disconnected handlers re-enable them.
    ''' </summary>
    Private Sub MidiOut_Connect()
        If _MidiOut.IsConnected = True Then
            BtnMidiOutConnect.Text = "Disconnecting"
            BtnMidiOutConnect.Enabled = False
            MidiOut_ConnectToolStripMenuItem.Text = "Disconnecting"
            MidiOut_ConnectToolStripMenuItem.Enabled = False
            _MidiOut.Close()

        Else
            BtnMidiOutConnect.Text = "Connecting"
            BtnMidiOutConnect.Enabled = False
            MidiOut_ConnectToolStripMenuItem.Text = "Connecting"
            MidiOut_ConnectToolStripMenuItem.Enabled = False
            ' Opens the port named by the combo box selection, so a selection is required here.
            ' RefreshMidiOutState disables the controls when there is none.
            _MidiOut.Connect(CBxMidiOut.SelectedItem.ToString)
        End If
    End Sub
    ''' <summary>
    ''' Same toggle as MidiOut_Connect, for the MIDI in port.
    ''' </summary>
    Private Sub MidiIn_Connect()
        If _MidiIn.IsConnected = True Then
            BtnMidiInConnect.Text = "Disconnecting"
            BtnMidiInConnect.Enabled = False
            MidiIn_ConnectToolStripMenuItem.Text = "Disconnecting"
            MidiIn_ConnectToolStripMenuItem.Enabled = False
            _MidiIn.Close()
        Else
            BtnMidiInConnect.Text = "Connecting"
            BtnMidiInConnect.Enabled = False
            MidiIn_ConnectToolStripMenuItem.Text = "Connecting"
            MidiIn_ConnectToolStripMenuItem.Enabled = False
            _MidiIn.Connect(CBxMidiIn.SelectedItem.ToString)
        End If
    End Sub

#End Region

#Region "Controllers Events"

#Region "_Conts Events"
    ''' <summary>
    ''' Collection-level messages carry no controller, so they always reach the info list.
    ''' </summary>
    Private Sub _Conts_Message(ByVal sender As Object, ByVal e As ControllerCollectionMessageEventArgs) Handles _Conts.Message
        AddInfos(Nothing, e.Message)
    End Sub
    Private Sub _Conts_ErrorMessage(ByVal sender As Object, ByVal e As ControllerCollectionErrorMessageEventArgs) Handles _Conts.ErrorMessage
        AddErrorInfos(Nothing, e.Message, e.Exception)
    End Sub
    Private Sub _Conts_PluginsLoading(ByVal sender As Object, ByVal e As EventArgs) Handles _Conts.PluginsLoading
        AddInfos(Nothing, "Search plugins")
    End Sub
    Private Sub _Conts_PluginsLoaded(ByVal sender As Object, ByVal e As EventArgs) Handles _Conts.PluginsLoaded
        AddInfos(Nothing, "All plugins loaded")
    End Sub

    ''' <summary>
    ''' Turns the selected name into a controller, adding it to the collection on first use. It
    ''' returns Nothing for an empty selection or a failed add. Every controller action calls it
    ''' first, so selecting a device is enough for the next action to create it.
    ''' </summary>
    Private Function AddCurrentControllerToCollection() As IController
        Dim givenName As String

        givenName = _CurrentContNameAndSerial
        ' An empty name means no selection. Callers then log an error and call RefreshState.
        If givenName = "" Then Return Nothing

        'cherche si le contrleur est dj dans la collection
        If _Conts.Contains(givenName) = True Then
            Return _Conts.Item(givenName)

        Else
            'c'est le premier appel, il faut ajouter une nouvelle interface
            Try
                ' If the controller is already in the collection when Add runs, the exception path
                ' returns the existing instance instead of failing.
                _Conts.Add(givenName)
            Catch eai As ControllerAlreadyInCollectionException
                'juste un avertissement(rien  signaler, il sera signal par les events)
                Return _Conts.Item(givenName)
            Catch enf As ControllerNotFoundException
                AddErrorInfos(Nothing, "Unable to add '" & givenName & "'", enf)
                Return Nothing

            Catch ex As Exception
                AddErrorInfos(Nothing, "Unable to add '" & givenName & "': Unknown error", ex)
                Return Nothing
            End Try
            ' After a successful Add the new instance is read back by name.
            Return _Conts.Item(givenName)

        End If

    End Function

    ''' <summary>
    ''' Rebinds the controller list on every detection. On the first call only, it reapplies the
    ''' saved controller, its preset and its connection state.
    ''' </summary>
    Private Sub Conts_ItemsDetected(ByVal sender As Object, ByVal e As Controllers.ControllerItemsDetectedEventArgs) Handles _Conts.ItemsDetected
        'il y a de manire certaine au moins un contrleur afficher
        Static called As Boolean = True
        ' The list is rebound before the saved settings are applied, so the saved name can be
        ' selected in the combo box.
        RefreshList(e.Items)
        ' Static flag initialised True and cleared after the first pass, so the restore below runs
        ' once per form instance.
        If called Then
            called = False
            ' Blocks the thread that raised ItemsDetected for 200 ms before the restore starts.
            System.Threading.Thread.Sleep(200)

            If _SafeMode = False Then
                'on emplment le paramtre 'controller'
                If My.Settings.CurrentController_NameAndSerialNumber.Length > 0 Then
                    If e.Items.Contains(My.Settings.CurrentController_NameAndSerialNumber) = True Then
                        AddInfos(Nothing, "Apply Controller settings")

                        Try
                            ' Selecting the saved name updates _CurrentContNameAndSerial through
                            ' SelectedIndexChanged, which AddCurrentControllerToCollection reads
                            ' next.
                            ComboBox.SelectedItem = My.Settings.CurrentController_NameAndSerialNumber
                            Dim ctrl As IController = AddCurrentControllerToCollection()
                            If ctrl IsNot Nothing Then
                                ' The connection is restored only inside the found-preset branch.
                                ' A saved name with an empty or missing preset is selected but
                                ' never reconnected, even if IsConnected was saved True.
                                If My.Settings.CurrentController_Presets_PresetSelected_Name.Length > 0 Then
                                    If ctrl.Presets.Contains(My.Settings.CurrentController_Presets_PresetSelected_Name) = True Then
                                        ' The saved preset replaces the current one when no
                                        ' preset is selected or its name differs.
                                        If ctrl.Presets.PresetSelected Is Nothing OrElse ctrl.Presets.PresetSelected.Name <> My.Settings.CurrentController_Presets_PresetSelected_Name Then
                                            ctrl.Presets.PresetSelected = ctrl.Presets.Item(My.Settings.CurrentController_Presets_PresetSelected_Name)
                                        End If

                                        ' Controller_Connect acts by the controller's current
                                        ' state. A freshly added, disconnected controller is
                                        ' connected.
                                        If My.Settings.CurrentController_IsConnected = True Then
                                            Controller_Connect()
                                        End If
                                    Else
                                        AddInfos(Nothing, "Preset '" & My.Settings.CurrentController_Presets_PresetSelected_Name & "' not found. Unable to apply setting")
                                    End If
                                End If
                            Else
                                AddInfos(Nothing, "Unable to add controller '" & My.Settings.CurrentController_NameAndSerialNumber & "'. Unable to apply setting")
                            End If
                        Catch ex As Exception
                            AddErrorInfos(Nothing, "Unable to apply controller settings", ex)
                        End Try
                    Else
                        ' Saved controller not among the detected items: only a note is logged,
                        ' and the combo box keeps the selection RefreshList made.
                        AddInfos(Nothing, "Controller '" & My.Settings.CurrentController_NameAndSerialNumber & "' not found. Unable to apply setting")
                    End If

                End If

            End If

        End If

    End Sub

#End Region

#Region "ctrl Events"

    ''' <summary>
    ''' AddContMsg drops messages from controllers other than the selected one.
    ''' </summary>
    Private Sub ContOnMessage(ByVal sender As Object, ByVal e As ControllerMessageEventArgs) Handles _Conts.ContMessage
        AddContMsg(CType(sender, Controller), e.Message)
    End Sub
    ''' <summary>
    ''' Any state change of any controller refreshes the buttons, and RefreshState reads the
    ''' selected controller's state again.
    ''' </summary>
    Private Sub ContOnStateChanged(ByVal sender As Object, ByVal e As TelveFenNET_DLL.ItemBaseStateChangedEventArgs) Handles _Conts.ContStateChanged
        RefreshState()
    End Sub
    Private Sub ContOnConnected(ByVal sender As Object, ByVal e As EventArgs) Handles _Conts.ContConnected
        AddInfos(CType(sender, Controller), "Connected")
    End Sub
    Private Sub ContOnConnecting(ByVal sender As Object, ByVal e As EventArgs) Handles _Conts.ContConnecting
        AddInfos(CType(sender, Controller), "Connecting in progress")
        ' Rebinding on Connecting lets RefreshList lock the combo box while the connection is
        ' under way.
        RefreshList(_Conts.GetAllDevices)
    End Sub
    Private Sub ContOnConnectError(ByVal sender As Object, ByVal e As ControllerConnectionErrorEventArgs) Handles _Conts.ContConnectionError
        AddErrorInfos(CType(sender, Controller), "Connection Error: State-> " & CType(sender, Controller).State.ToString("g"), e.Exception)
    End Sub
    Private Sub ContOnDisconnected(ByVal sender As Object, ByVal e As EventArgs) Handles _Conts.ContDisconnected

        ' The log line shows whether the controller is now waiting for the device to be plugged in
        ' again.
        Dim ctrl As IController = CType(sender, IController)
        If _Conts.ControllersWaitingForAutoConnect.ContainsKey(CType(sender, Controller).NameAndSerialNumber) = True Then
            AddInfos(ctrl, "Disconnected - Waiting for Plug!!!")
        Else
            AddInfos(ctrl, "Disconnected")
        End If
    End Sub
    Private Sub ContOnDisconnecting(ByVal sender As Object, ByVal e As EventArgs) Handles _Conts.ContDisconnecting
        AddInfos(CType(sender, Controller), "Disconnecting")
    End Sub
    ''' <summary>
    ''' Notes produced by a controller go to the MIDI out port only while it is open, but they are
    ''' logged in the MIDI out list either way.
    ''' </summary>
    Private Sub ContMidiNoteToOut(ByVal sender As Object, ByVal e As MidiNoteReceivedEventArgs) Handles _Conts.ContMidiNoteToOut
        If _MidiOut.IsConnected = True Then
            _MidiOut.SendNote(e.NewNote)
        End If

        AddMidiOutMsg(e.NewNote.ToString)
    End Sub
    ''' <summary>
    ''' Only unplugging is logged. Every plug change refreshes the buttons, since it can move a
    ''' controller into or out of the auto-connect wait.
    ''' </summary>
    Private Sub ContOnPlugStateChanged(ByVal sender As Object, ByVal e As ControllerPlugStateChangedEventArgs) Handles _Conts.ContPlugStateChanged
        Select Case e.NewPlugState
            Case ControllerPlugStateType.Plug
                'nothing to do

            Case ControllerPlugStateType.UnPlug
                AddInfos(CType(sender, Controller), "Unplug!")

            Case ControllerPlugStateType.Unknown
                'nothin to do
        End Select
        RefreshState()
    End Sub

#End Region
#End Region

#Region "Midi Events"
#Region "Midi In Events"
    ''' <summary>
    ''' Each port event logs a line, then rebuilds the list and the controls. That re-enables the
    ''' controls disabled by MidiIn_Connect and locks or unlocks the combo box.
    ''' </summary>
    Private Sub MidiInConnected(ByVal sender As Object, ByVal e As EventArgs) Handles _MidiIn.Connected
        AddMidiInMsg("Connected '" & _MidiIn.Name & "'")
        RefreshMidiInList()
        RefreshMidiInState()
    End Sub
    ''' <summary>
    ''' The error goes both to the info list, with its inner exception chain, and to the MIDI in
    ''' list.
    ''' </summary>
    Private Sub MidiInConnectionError(ByVal sender As Object, ByVal e As Midi.MidiConnectionErrorEventArgs) Handles _MidiIn.ConnectionError
        AddErrorInfos(Nothing, "MidiIn: " & e.Exception.Message, e.Exception)
        AddMidiInMsg("Error:" & e.Exception.Message)
        RefreshMidiInList()
        RefreshMidiInState()
    End Sub
    ''' <summary>
    ''' The port name comes from the event arguments, because the port may no longer report it once
    ''' closed.
    ''' </summary>
    Private Sub MidiInDisconnected(ByVal sender As Object, ByVal e As Midi.MidiDisconnectedErrorEventArgs) Handles _MidiIn.Disconnected
        AddMidiInMsg("Disconnected '" & e.PortName & "'")
        RefreshMidiInList()
        RefreshMidiInState()
    End Sub
    ''' <summary>
    ''' Passes every incoming note to each controller that is Connected or Connecting, and to
    ''' Disconnected or Disconnecting controllers waiting for auto-connect. Controllers in other
    ''' states get nothing.
    ''' </summary>
    Private Sub MidiInNote(ByVal sender As Object, ByVal e As MidiNoteReceivedEventArgs) Handles _MidiIn.NoteReceived
        If _Conts Is Nothing = False Then
            ' All controllers in the collection receive the note, not only the selected one.
            For Each ctrl As IController In _Conts
                Select Case ctrl.State
                    Case Types.StateType.Connected, Types.StateType.Connecting
                        ctrl.SendMidiNoteIn(e.NewNote)
                    Case Types.StateType.Disconnected, Types.StateType.Disconnecting
                        If _Conts.ControllersWaitingForAutoConnect.ContainsKey(ctrl.NameAndSerialNumber) Then
                            ctrl.SendMidiNoteIn(e.NewNote)
                        End If
                    Case Else
                        'do nothing
                End Select

            Next
        End If

        ' Logged whether or not any controller received the note.
        AddMidiInMsg(e.NewNote.ToString)
    End Sub
#End Region

#Region "Midi Out Events"
    ''' <summary>
    ''' Same refresh sequence as the MIDI in handlers, for the output port.
    ''' </summary>
    Private Sub MidiOutConnected(ByVal sender As Object, ByVal e As EventArgs) Handles _MidiOut.Connected
        AddMidiOutMsg("Connected '" & _MidiOut.Name & "'")
        RefreshMidiOutList()
        RefreshMidiOutState()
    End Sub
    Private Sub MidiOutConnectionError(ByVal sender As Object, ByVal e As Midi.MidiConnectionErrorEventArgs) Handles _MidiOut.ConnectionError
        AddErrorInfos(Nothing, "MidiOut: " & e.Exception.Message, e.Exception)
        AddMidiOutMsg("Error:" & e.Exception.Message)
        RefreshMidiOutList()
        RefreshMidiOutState()
    End Sub
    Private Sub MidiOutDisconnected(ByVal sender As Object, ByVal e As Midi.MidiDisconnectedErrorEventArgs) Handles _MidiOut.Disconnected
        AddMidiOutMsg("Disconnected '" & e.PortName & "'")
        RefreshMidiOutList()
        RefreshMidiOutState()
    End Sub
#End Region

#End Region

#Region "Logs"
    ''' <summary>
    ''' Queues a line for the info list. Messages with no controller are always kept. Messages from
    ''' a controller are kept only if it is the selected one and are prefixed with its serial
    ''' number, for example "[serial]: Connected".
    ''' </summary>
    Private Sub AddInfos(ByVal Cont As IController, ByVal msg As String)
        Dim dt As Date = Date.Now
        Dim val As String = dt.ToLongTimeString
        val &= "." & Strings.Right("000" & dt.Millisecond, 3)
        ' Nothing means a general application message.
        If Cont Is Nothing Then
            _msgQueueInfos.Enqueue(New DateAndMessage(msg))
            Exit Sub
        End If

        ' Messages from other controllers are discarded, not queued.
        If Cont.NameAndSerialNumber = _CurrentContNameAndSerial Then _msgQueueInfos.Enqueue(New DateAndMessage("[" & Cont.SerialNumber & "]: " & msg))

    End Sub

    ''' <summary>
    ''' Logs the message, then one line per exception in the InnerException chain. An exception with
    ''' one inner exception produces three lines in all.
    ''' </summary>
    Private Sub AddErrorInfos(ByVal Cont As IController, ByVal msg As String, Optional ByVal ex As System.Exception = Nothing)
        Dim e As System.Exception = ex

        AddInfos(Cont, msg)

        If ex Is Nothing Then Exit Sub

        ' Exception lines are always logged without a controller, so they appear even when the
        ' message line was filtered out for a non-selected controller.
        Do Until e Is Nothing
            AddInfos(Nothing, " Exeption from " & e.Source & ": " & e.Message)
            e = e.InnerException
        Loop

    End Sub

    ''' <summary>
    ''' Only the selected controller's messages reach the events list, prefixed "Cont [serial]: ".
    ''' </summary>
    Private Sub AddContMsg(ByVal Cont As Controller, ByVal msg As String)
        If Cont.NameAndSerialNumber = _CurrentContNameAndSerial Then _msgQueueContMsg.Enqueue(New DateAndMessage("Cont [" & Cont.SerialNumber & "]: " & msg))
    End Sub

    ''' <summary>
    ''' MIDI lines are never filtered. Every port event and note ends up in its list.
    ''' </summary>
    Private Sub AddMidiInMsg(ByVal msg As String)
        _msgQueueMidiIn.Enqueue(New DateAndMessage(msg))
    End Sub
    Private Sub AddMidiOutMsg(ByVal msg As String)
        _msgQueueMidiOut.Enqueue(New DateAndMessage(msg))
    End Sub

#End Region

#Region "util"
    'disque ne s'applique pas en  win 95,98mais ne pose pas de pb
    Private Sub OnPowerModeChanged(ByVal Sender As Object, ByVal e As PowerModeChangedEventArgs)
        ' Suspend and resume are forwarded to the collection while it exists. Other power modes
        ' are ignored.
        Select Case e.Mode
            Case PowerModes.Suspend
                AddInfos(Nothing, "Prepare Suspend Mode")
                If _Conts Is Nothing = False Then _Conts.SetPowerModeSuspend()

            Case PowerModes.Resume
                AddInfos(Nothing, "Prepare Resume Mode")
                If _Conts Is Nothing = False Then _Conts.SetPowerModeResume()

        End Select
    End Sub


#End Region

    ''' <summary>
    ''' Set only during Load from My.Application.SafeMode, and read in Load and Conts_ItemsDetected
    ''' to skip restoring saved settings.
    ''' </summary>
    Private _SafeMode As Boolean = False
End Class
