' Runs the main window that links a collection of hardware controllers to one MIDI input port and
' one MIDI output port. Notes arriving on the input port are handed to the controllers through the
' collection. Notes a controller emits go to the output port while it is open. Handlers may run on
' any thread, so they only enqueue text into four locked queues. A thread-pool timer then marshals
' to the UI thread and drains those queues into list boxes. Saved port, controller and preset
' choices are restored at load and on the first detection, and written back on closing.
Imports TelveFenNET_DLL
Imports TelveFenNET_DLL.Controllers
Imports TelveFenNET_DLL.Actionners
Imports System.ComponentModel

''' <summary>
''' _CurrentContName is the one selection shared by the combo box, the menus and every controller
''' action. Actions turn it into a Controller through AddCurrentControllerToCollection, and
''' RefreshState rebuilds the visible state from it.
''' </summary>
<CLSCompliant(True)> _
Public Class SelectCont

#Region "Variables"

    ''' <summary>
    ''' Declared WithEvents, so assigning it in the constructor or in Load is what connects the
    ''' Handles _Conts handlers below.
    ''' </summary>
    Private WithEvents _Conts As ControllerCollection
    ''' <summary>
    ''' Name of the selected controller, used as the key into both _Conts and the detected device
    ''' list. An empty string means no selection: AddCurrentControllerToCollection then returns
    ''' Nothing and RefreshState hides the Connect button.
    ''' </summary>
    Private _CurrentContName As String = ""
    ''' <summary>
    ''' True while the combo box drop-down is open, so RefreshList leaves the items alone instead of
    ''' replacing the list the user is browsing.
    ''' </summary>
    Private _NoRefreshList As Boolean = False
    ''' <summary>
    ''' WithEvents covers both ports in this declaration, which is how the Handles _MidiIn and
    ''' Handles _MidiOut clauses attach. Each port is locked on its SyncRoot while connecting or
    ''' reading its name.
    ''' </summary>
    Private WithEvents _MidiOut As New Midi.MidiOut, _MidiIn As New Midi.MidiIn
    ''' <summary>
    ''' Last port names picked in the combo boxes. They are saved on closing when the port is not
    ''' connected, and reset to an empty string when no port list can be read.
    ''' </summary>
    Private _CurrentMidiOutName As String = "", _CurrentMidiInName As String = ""
    ''' <summary>
    ''' Thread-pool timer driving RefreshToolBar; FormClosing stops it, disposes it and sets it to
    ''' Nothing as its last step.
    ''' </summary>
    Private _timer As System.Threading.Timer
    ''' <summary>
    ''' One lock object per queue, so a producer on a device thread only contends with writers to,
    ''' and the UI drain of, that same queue.
    ''' </summary>
    Private _msgQueueContMsgLock As New Object, _msgQueueInfosLock As New Object, _msgQueueMidiInLock As New Object, _msgQueueMidiOutLock As New Object
    ''' <summary>
    ''' Producer side of the logging: AddInfos, AddContMsg, AddMidiInMsg and AddMidiOutMsg enqueue
    ''' from any thread, and only RefreshToolBar dequeues, on the UI thread.
    ''' </summary>
    Private _msgQueueContMsg As New Queue(Of DateAndMessage), _msgQueueInfos As New Queue(Of DateAndMessage), _msgQueueMidiIn As New Queue(Of DateAndMessage), _msgQueueMidiOut As New Queue(Of DateAndMessage)
    ' for Timer Callback
    Private Const _RefreshPeriod As Integer = 100
    ''' <summary>
    ''' The first tick comes after 500 ms, then every 100 ms. RefreshToolBar also reuses the 100 as
    ''' the maximum number of lines kept in each list box.
    ''' </summary>
    Private Const _RefreshWaitOnStart As Integer = 500
    ' for SafeMode
    Private _SafeMode As Boolean = False
    ' for Combobox
    Private _ComboboxLock As New Object
#End Region

#Region "Constructor"
    ''' <summary>
    ''' Designer constructor; with no collection passed in, _Conts stays Nothing until Load creates
    ''' a root collection.
    ''' </summary>
    Public Sub New()

        ' Cet appel est requis par le concepteur.
        Me.InitializeComponent()

        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().

    End Sub

    ''' <summary>
    ''' Takes a collection built elsewhere, which Load then keeps instead of creating its own.
    ''' Because the field is WithEvents, the collection's events reach this form from this
    ''' assignment on.
    ''' </summary>
    Public Sub New(ByVal ControllerCol As ControllerCollection)
        Me.New()
        '\ Add Control Collection
        Me._Conts = ControllerCol
    End Sub

#End Region

#Region "Load/FormClosing/FormClosed"

    Private Sub SelectCont_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Text = My.Application.Info.ProductName & " V" & My.Application.Info.Version.Major.ToString & "." & My.Application.Info.Version.Minor.ToString

        AddInfos(Nothing, "Application TelveFen.NET Start!")
        AddInfos(Nothing, "Version " & My.Application.Info.Version.ToString)
        AddInfos(Nothing, "")
        AddInfos(Nothing, "Init...")

        '\ SafeMode Check
        If My.Application.SafeMode Then
            ' SafeMode suppresses both the MIDI restore below and the controller restore in
            ' Conts_ItemsDetected. Ports and controllers can still be connected by hand.
            _SafeMode = True
            AddInfos(Nothing, "SafeMode: On!")
        End If

        '\ Init Timer
        AddInfos(Nothing, "* Timers")
        ' The True state argument is passed through but not used by RefreshToolBar. The callback
        ' runs on a thread-pool thread, which is why RefreshToolBar marshals itself to the UI
        ' thread.
        _timer = New System.Threading.Timer(New System.Threading.TimerCallback(AddressOf RefreshToolBar), True, _RefreshWaitOnStart, _RefreshPeriod)

        '\ Init Variables and Start Controllers
        AddInfos(Nothing, "* Variables")

        '\ MidiOut
        AddInfos(Nothing, "* Midi Out Ports")
        ' The port lists are filled before the settings are applied, because the restore below
        ' selects the saved name in the combo box and connects using the combo box's selected
        ' item.
        RefreshMidiOutList()
        RefreshMidiOutState()

        '\ MidiIn
        AddInfos(Nothing, "* Midi In Ports")
        RefreshMidiInList()
        RefreshMidiInState()

        '\ Apply Midi settings > Connect
        If Not _SafeMode Then
            AddInfos(Nothing, "Apply Midi settings")
            '\ Apply midiOut settings
            Try
                ' The saved port is applied only when its name is among the listed ports. It is
                ' connected only if it was connected at the last close, and the current name is
                ' recorded either way so a later save keeps it.
                SyncLock _MidiOut.SyncRoot
                    If Midi.MidiOut.ListPorts.Contains(My.Settings.MidiOut_Name) Then
                        CBxMidiOut.SelectedItem = My.Settings.MidiOut_Name
                        If My.Settings.MidiOut_IsConnected Then MidiOut_Connect()
                        _CurrentMidiOutName = CBxMidiOut.SelectedItem.ToString
                    End If
                End SyncLock
            Catch ex As Exception
                ' A failure here is only logged; startup goes on with the MIDI input and the
                ' controllers.
                AddErrorInfos(Nothing, "Unable to apply 'Midi Out' setting.", ex)
            End Try

            '\ Apply MidiIn settings
            Try
                SyncLock _MidiIn.SyncRoot
                    If Midi.MidiIn.ListPorts.Contains(My.Settings.MidiIn_Name) Then
                        CBxMidiIn.SelectedItem = My.Settings.MidiIn_Name
                        If My.Settings.MidiIn_IsConnected Then MidiIn_Connect()
                        _CurrentMidiInName = CBxMidiIn.SelectedItem.ToString
                    End If
                End SyncLock
            Catch ex As Exception
                AddErrorInfos(Nothing, "Unable to apply 'Midi In' setting.", ex)
            End Try
        End If

        '\ Controllers (Init, start, and Auto-reconnect apply)
        AddInfos(Nothing, "* Start Controllers")
        ' Creates the default collection when none was given, and the WithEvents field wires its
        ' events. Restoring the last controller waits for the collection's first ItemsDetected
        ' event.
        If _Conts Is Nothing Then _Conts = New ControllerCollection("Root")

        '\ Listen System Power Event
        AddInfos(Nothing, "* Listen System Events")
        ' SystemEvents is a static class that keeps this delegate, so FormClosing removes the
        ' handler again with the same AddressOf target.
        AddHandler Microsoft.Win32.SystemEvents.PowerModeChanged, AddressOf OnPowerModeChanged

        AddInfos(Nothing, "Init completed")
        AddInfos(Nothing, "Application Started!")

    End Sub

    ''' <summary>
    ''' Shutdown runs in a fixed order: settings are saved first, while the ports and controllers
    ''' still report their state. Then the ports are closed, the controllers are disconnected and
    ''' disposed, and finally the timer stops and the form is disposed.
    ''' </summary>
    Private Sub SelectCont_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        AddInfos(Nothing, "TelveFen.NET closing...")

        '\ Apply settings on FormClosing
        AddInfos(Nothing, "Save settings...")

        '\ storing current config (Out/Midi's ports name)
        If _MidiOut.IsConnected Then
            SyncLock _MidiOut.SyncRoot
                My.Settings.MidiOut_Name = _MidiOut.Name
            End SyncLock
            My.Settings.MidiOut_IsConnected = True
        Else
            My.Settings.MidiOut_Name = _CurrentMidiOutName
            My.Settings.MidiOut_IsConnected = False
        End If
        If _MidiIn.IsConnected Then
            SyncLock _MidiIn.SyncRoot
                My.Settings.MidiIn_Name = _MidiIn.Name
            End SyncLock
            My.Settings.MidiIn_IsConnected = True
        Else
            My.Settings.MidiIn_Name = _CurrentMidiInName
            My.Settings.MidiIn_IsConnected = False
        End If

        '\ storing current controller settings
        Dim ControllerTemp As Controller = Nothing
        If _Conts Is Nothing Then
            My.Settings.CurrentController_Name = ""
            My.Settings.CurrentController_PluginName = ""
            My.Settings.CurrentController_UniqueIdentifier = ""
            My.Settings.CurrentController_IsConnected = False
            My.Settings.CurrentController_Presets_PresetSelected_Name = ""
        Else
            '\ storing current settings
            SyncLock _Conts.SyncRoot
                ' AddCurrentControllerToCollection is called only when the name is already in
                ' _Conts, so here it returns the existing controller and never adds one during
                ' shutdown.
                If _Conts.Contains(_CurrentContName) Then
                    ControllerTemp = AddCurrentControllerToCollection()

                    If ControllerTemp IsNot Nothing Then
                        My.Settings.CurrentController_Name = ControllerTemp.Name
                        My.Settings.CurrentController_PluginName = ControllerTemp.PluginName
                        My.Settings.CurrentController_UniqueIdentifier = ControllerTemp.UniqueIdentifier
                        ' IsConnected is saved as True only when a preset is selected and the
                        ' state is Connected. Conts_ItemsDetected reconnects at startup only after
                        ' restoring that preset, so both sides follow the same rule.
                        If ControllerTemp.Presets.PresetSelected Is Nothing Then
                            My.Settings.CurrentController_Presets_PresetSelected_Name = ""
                            My.Settings.CurrentController_IsConnected = False
                        Else
                            My.Settings.CurrentController_Presets_PresetSelected_Name = ControllerTemp.Presets.PresetSelected.Name
                            My.Settings.CurrentController_IsConnected = (ControllerTemp.State = Controller.StateType.Connected)
                        End If
                    Else
                        ' A selected name that could not be resolved to a controller is still
                        ' saved; every other controller setting is cleared.
                        My.Settings.CurrentController_Name = _CurrentContName
                        My.Settings.CurrentController_PluginName = ""
                        My.Settings.CurrentController_UniqueIdentifier = ""
                        My.Settings.CurrentController_IsConnected = False
                        My.Settings.CurrentController_Presets_PresetSelected_Name = ""
                    End If
                Else
                    ' The name was detected but never added to _Conts, so only the name is kept
                    ' for the next start.
                    My.Settings.CurrentController_Name = _CurrentContName
                    My.Settings.CurrentController_PluginName = ""
                    My.Settings.CurrentController_UniqueIdentifier = ""
                    My.Settings.CurrentController_IsConnected = False
                    My.Settings.CurrentController_Presets_PresetSelected_Name = ""
                End If

            End SyncLock
        End If

        '\ save on disk settings
        My.Settings.Save()

        '\ shutdown devices (Midi in and out disconnection)
        If _MidiIn.IsConnected Then
            AddInfos(Nothing, "Disconnecting Midi In Ports")
            _MidiIn.Close()
            AddInfos(Nothing, "Midi In Disconnected")
        End If
        If _MidiOut.IsConnected Then
            AddInfos(Nothing, "Disconnecting Midi Out Ports")
            _MidiOut.Close()
            AddInfos(Nothing, "Midi Out Disconnected")
        End If

        '\ shutdown and dispose all others devices and object
        Try
            If _Conts Is Nothing Then
                AddInfos(Nothing, "No Controllers in memory...")
            ElseIf _Conts.Count >= 0 Then
                AddInfos(Nothing, "Disconnecting all device...")
                ' Disconnects and disposes the devices held by the collection before the
                ' collection itself is disposed further down.
                _Conts.DisconnectDisposeAllDevice()
                AddInfos(Nothing, "All devices disconnected")
            Else
                AddInfos(Nothing, "No device to disconnect...")
            End If

            '\ stop power mode changed listener
            AddInfos(Nothing, "* Stop Listen System Events")
            RemoveHandler Microsoft.Win32.SystemEvents.PowerModeChanged, AddressOf OnPowerModeChanged
            AddInfos(Nothing, "System Events stopped")

            '\ Release midi object
            AddInfos(Nothing, "Finalise....")
            If _Conts IsNot Nothing Then
                AddInfos(Nothing, "Disposing Controllers")
                _Conts.Dispose()
                AddInfos(Nothing, "Ok")
            End If
            AddInfos(Nothing, "Disposing MidiOut")
            _MidiOut.Dispose()
            AddInfos(Nothing, "Ok")
            AddInfos(Nothing, "Disposing MidiIn")
            _MidiIn.Dispose()
            AddInfos(Nothing, "Ok")
            AddInfos(Nothing, "Set MidiOut=Nothing")
            _MidiOut = Nothing
            AddInfos(Nothing, "Ok")
            AddInfos(Nothing, "Set MidiIn=Nothing")
            _MidiIn = Nothing
            AddInfos(Nothing, "Ok")
            AddInfos(Nothing, "Set Controllers=Nothing")
            _Conts = Nothing
            AddInfos(Nothing, "Ok")

        Catch ex As Exception
            AddErrorInfos(Nothing, "Error on Close.", ex)
            ' Any failure during shutdown cancels the close and leaves the timer running, so the
            ' error lines keep reaching the Infos list and the user can try closing again.
            e.Cancel = True
            Exit Sub
        End Try

        '\ Stop all threaded actions
        AddInfos(Nothing, "Stop Timers")
        ' A due time of 0 with an infinite period allows at most one more immediate callback and
        ' ends the periodic ticks. RefreshToolBar checks IsDisposed and catches
        ' ObjectDisposedException for such late calls.
        _timer.Change(0, System.Threading.Timeout.Infinite)
        _timer.Dispose()
        _timer = Nothing
        Console.WriteLine("Closed !!!!")
        ' Disposing raises Disposed. Its handler then finds _timer already Nothing and absorbs the
        ' resulting NullReferenceException.
        Me.Dispose()
    End Sub
#End Region

#Region "Form Events"

    ''' <summary>
    ''' Gives the status label the strip width left after the three activity bars, minus 20 pixels.
    ''' For example, a 600-pixel strip with three 50-pixel bars leaves the label 430 pixels.
    ''' </summary>
    Private Sub SelectCont_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.SizeChanged
        '\ Resize Container's Name Label
        ToolStripStatusLblConts.Size = New Size(SStrip.Size.Width - TStrpPBarEvents.Size.Width - TStrpPBarMidiIn.Size.Width - TStrpPBarMidiOut.Size.Width - 20, ToolStripStatusLblConts.Size.Height)
    End Sub
    Private Sub SelectCont_ResizeEnd(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ResizeEnd
    End Sub
    ''' <summary>
    ''' Also runs after FormClosing has released the timer; in that case the NullReferenceException
    ''' is caught and ignored, and the field ends as Nothing either way.
    ''' </summary>
    Private Sub SelectCont_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        Try
            _timer.Change(0, Int32.MaxValue)
            _timer.Dispose()
        Catch ex As NullReferenceException

        Finally
            _timer = Nothing
        End Try
    End Sub
    Private Sub TbCtrl_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TbCtrl.SelectedIndexChanged
    End Sub


    Private Sub OptionsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OptionsToolStripMenuItem.Click
        Application_Options()
    End Sub

    Private Sub QuitToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles QuitToolStripMenuItem.Click
        Me.Close()
    End Sub

    Private Sub ControllerConnectToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ControllerConnectToolStripMenuItem.Click
        Controller_Connect()
    End Sub

    Private Sub ControllerPresetsToolStripMenuItem_MouseEnter(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ControllerPresetsToolStripMenuItem.MouseEnter
        RefreshControllerPresets()
    End Sub

    ''' <summary>
    ''' The menu item's text is the preset name, as built in RefreshControllerPresets, so it is used
    ''' directly as the key into Presets. Resolving through AddCurrentControllerToCollection adds
    ''' the selected controller to _Conts if it was only detected.
    ''' </summary>
    Private Sub OnSelectPreset(ByVal sender As Object, ByVal e As EventArgs)
        Dim Cont As Controllers.Controller = AddCurrentControllerToCollection()
        If Cont Is Nothing Then
            AddErrorInfos(Nothing, "Unable to select preset.")
        Else
            SyncLock Cont.SyncRoot
                Cont.Presets.PresetSelected = Cont.Presets.Item(DirectCast(sender, ToolStripMenuItem).Text)
            End SyncLock
        End If
    End Sub
    ''' <summary>
    ''' With PresetSelected cleared, RefreshControllerPresets checks the 'No Preset' item, and
    ''' FormClosing saves IsConnected as False.
    ''' </summary>
    Private Sub OnSelectNoPreset(ByVal sender As Object, ByVal e As EventArgs)
        Dim Cont As Controllers.Controller = AddCurrentControllerToCollection()
        If Cont Is Nothing Then
            AddErrorInfos(Nothing, "Unable to unselect preset.")
        Else
            SyncLock Cont.SyncRoot
                Cont.Presets.PresetSelected = Nothing
            End SyncLock
        End If
    End Sub
    Private Sub ControllerAutoConnectToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ControllerAutoConnectToolStripMenuItem.Click
        Controller_ChangeAutoConnect()
    End Sub

    Private Sub ControllerOptionsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ControllerNormalOptionsToolStripMenuItem.Click
        Controller_Options()
    End Sub

    Private Sub ControllerAdvancedOptionsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ControllerAdvancedOptionsToolStripMenuItem.Click
        Controller_AdvancedOptions()
    End Sub

    Private Sub InformationsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ControllerInformationsToolStripMenuItem.Click
        Controller_Informations()
    End Sub

    Private Sub MidiIn_ConnectToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MidiIn_ConnectToolStripMenuItem.Click
        MidiIn_Connect()
    End Sub

    Private Sub MidiOut_ConnectToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MidiOut_ConnectToolStripMenuItem.Click
        MidiOut_Connect()
    End Sub

    ''' <summary>
    ''' The about box receives the controller collection and is disposed as soon as the modal dialog
    ''' returns.
    ''' </summary>
    Private Sub AboutTelveFenNETToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AboutTelveFenNETToolStripMenuItem.Click
        Dim About As New AboutBox(_Conts)
        AddInfos(Nothing, "Show 'AboutBox'")
        Dim result As DialogResult = About.ShowDialog()
        About.Dispose()
        About = Nothing
    End Sub
#End Region

#Region "Toolbar Strip"

    ''' <summary>
    ''' Delegate matching RefreshToolBar, so a timer callback can re-post itself to the UI thread
    ''' with the same state argument.
    ''' </summary>
    Private Delegate Sub RefreshToolBarCallBack(ByVal stateInfo As Object)
    ''' <summary>
    ''' Runs on every timer tick in two phases. First it toggles the three activity bars for queues
    ''' that still hold messages. Then it drains the four queues into their list boxes. Off the UI
    ''' thread it only posts itself through BeginInvoke; on the UI thread the static flag guards
    ''' against re-entry while a drain is in progress.
    ''' </summary>
    Private Sub RefreshToolBar(ByVal stateInfo As Object)
        If Me.InvokeRequired Then

            Dim d As New RefreshToolBarCallBack(AddressOf RefreshToolBar)
            Try
                ' IsDisposed is checked and ObjectDisposedException caught because ticks can still
                ' arrive after the form has been closed and disposed.
                If Not IsDisposed Then Me.BeginInvoke(d, New Object() {stateInfo})
            Catch ex As ObjectDisposedException

            End Try
        Else
            Static RefreshInProgress As Boolean = False
            If RefreshInProgress Then Exit Sub
            RefreshInProgress = True


            Dim count As Integer = 0
            Try
                SyncLock _msgQueueContMsgLock
                    count = _msgQueueContMsg.Count
                End SyncLock
                ' Each tick with pending messages flips the bar between Minimum and Maximum, which
                ' gives a blink every 100 ms, and an empty queue parks the bar at Minimum. The
                ' count is read before the drain below, so a blink means messages arrived since
                ' the last tick.
                If count > 0 Then
                    If TStrpPBarEvents.Value = TStrpPBarEvents.Minimum Then
                        TStrpPBarEvents.Value = TStrpPBarEvents.Maximum
                    Else
                        TStrpPBarEvents.Value = TStrpPBarEvents.Minimum
                    End If
                ElseIf TStrpPBarEvents.Value <> TStrpPBarEvents.Minimum Then ' no count > 0
                    TStrpPBarEvents.Value = TStrpPBarEvents.Minimum
                End If

                SyncLock _msgQueueMidiInLock
                    count = _msgQueueMidiIn.Count
                End SyncLock
                If count > 0 Then
                    If TStrpPBarMidiIn.Value = TStrpPBarMidiIn.Minimum Then
                        TStrpPBarMidiIn.Value = TStrpPBarMidiIn.Maximum
                    Else
                        TStrpPBarMidiIn.Value = TStrpPBarMidiIn.Minimum
                    End If
                ElseIf TStrpPBarMidiIn.Value <> TStrpPBarMidiIn.Minimum Then ' no count > 0
                    TStrpPBarMidiIn.Value = TStrpPBarMidiIn.Minimum
                End If

                SyncLock _msgQueueMidiOutLock
                    count = _msgQueueMidiOut.Count
                End SyncLock
                If count > 0 Then
                    If TStrpPBarMidiOut.Value = TStrpPBarMidiOut.Minimum Then
                        TStrpPBarMidiOut.Value = TStrpPBarMidiOut.Maximum
                    Else
                        TStrpPBarMidiOut.Value = TStrpPBarMidiOut.Minimum
                    End If
                ElseIf TStrpPBarMidiOut.Value <> TStrpPBarMidiOut.Minimum Then ' no count > 0
                    TStrpPBarMidiOut.Value = TStrpPBarMidiOut.Minimum
                End If
            Catch ex As NullReferenceException

            End Try


            Try
                SyncLock _msgQueueContMsgLock
                    If _msgQueueContMsg.Count > 0 Then
                        With ListBoxCurrentCont
                            .BeginUpdate()
                            While _msgQueueContMsg.Count >= 1
                                If .Items.Count >= _RefreshPeriod Then .Items.RemoveAt(0)
                                .Items.Add(_msgQueueContMsg.Dequeue.ToString)
                            End While
                            Dim LastIndex As Integer = .Items.Count - 1
                            ' Selecting the last index scrolls the list to the newest message.
                            .SelectedIndex = LastIndex
                            .EndUpdate()
                        End With
                    End If
                End SyncLock
            Catch ex As NullReferenceException
                AddErrorInfos(Nothing, "Unable to display a message (Events)", ex)
            End Try


            Try
                SyncLock _msgQueueMidiInLock
                    If _msgQueueMidiIn.Count > 0 Then
                        With ListBoxMidiIn
                            .BeginUpdate()
                            While _msgQueueMidiIn.Count >= 1
                                If .Items.Count >= _RefreshPeriod Then .Items.RemoveAt(0)
                                .Items.Add(_msgQueueMidiIn.Dequeue.ToString)
                            End While
                            Dim LastIndex As Integer = .Items.Count - 1
                            .SelectedIndex = LastIndex
                            .EndUpdate()
                        End With
                    End If
                End SyncLock
            Catch ex As NullReferenceException
                AddErrorInfos(Nothing, "Unable to display a message (MidiIn)", ex)
            End Try


            Try
                SyncLock _msgQueueMidiOutLock
                    If _msgQueueMidiOut.Count > 0 Then
                        With ListBoxMidiOut
                            .BeginUpdate()
                            While _msgQueueMidiOut.Count >= 1
                                If .Items.Count >= _RefreshPeriod Then .Items.RemoveAt(0)
                                .Items.Add(_msgQueueMidiOut.Dequeue.ToString)
                            End While
                            Dim LastIndex As Integer = .Items.Count - 1
                            .SelectedIndex = LastIndex
                            .EndUpdate()
                        End With
                    End If
                End SyncLock
            Catch ex As NullReferenceException

            End Try


            Try
                SyncLock _msgQueueInfosLock
                    If _msgQueueInfos.Count > 0 Then
                        ' Holds the last dequeued message after the loop, so the status label
                        ' shows the newest info line once the drain is done.
                        Dim message As New DateAndMessage
                        With ListBoxInfos
                            .BeginUpdate()
                            While _msgQueueInfos.Count >= 1
                                If .Items.Count >= _RefreshPeriod Then .Items.RemoveAt(0)
                                message = _msgQueueInfos.Dequeue
                                .Items.Add(message.ToString)
                            End While
                            Dim LastIndex As Integer = .Items.Count - 1
                            .SelectedIndex = LastIndex
                            ToolStripStatusLblConts.Text = message.Message
                            .EndUpdate()
                        End With
                    End If
                End SyncLock
            Catch ex As NullReferenceException
                ' When the info list itself fails, the error goes straight to the status label,
                ' since AddErrorInfos would only put it back into the same queue.
                ToolStripStatusLblConts.Text = "Unable to display a message (Controllers): '" & ex.Message & "'"
            End Try

            RefreshInProgress = False
        End If

    End Sub
#End Region

#Region "Menu Strip / File"

    ''' <summary>
    ''' Rebuilds the Presets submenu from scratch each time the mouse enters it, so it reflects the
    ''' current controller's presets and selection. Resolving the controller can add it to _Conts.
    ''' With no controller, or a controller with no presets, a single disabled '(No Preset)' item is
    ''' shown.
    ''' </summary>
    Private Sub RefreshControllerPresets()
        ''\ Clear menu
        With Me.ControllerPresetsToolStripMenuItem.DropDownItems
            .Clear()
            Dim Current As Controllers.Controller = AddCurrentControllerToCollection()
            If Current Is Nothing Then
                '\ Add 'No Presets'
                Dim TSMI As New ToolStripMenuItem("(No Preset)")
                TSMI.Enabled = False
                .Add(TSMI)
            Else
                SyncLock Current.SyncRoot
                    If Current.Presets.Count = 0 Then
                        '\ Add 'No Presets'
                        Dim TSMI As New ToolStripMenuItem("(No Preset)")
                        TSMI.Enabled = False
                        TSMI.Checked = True
                        .Add(TSMI)
                    Else
                        '\ Add current-collection menu, with selected preset
                        For Each Preset As Controllers.Presets.ControllerPreset In Current.Presets
                            Dim tsmiPreset As New ToolStripMenuItem(Preset.Name)
                            AddHandler tsmiPreset.Click, AddressOf OnSelectPreset
                            tsmiPreset.ToolTipText = Preset.Description
                            ' Presets are compared with Equals against PresetSelected to place the
                            ' check mark; the trailing 'No Preset' item carries the mark when
                            ' nothing is selected.
                            If Preset.Equals(Current.Presets.PresetSelected) Then tsmiPreset.Checked = True
                            tsmiPreset.Enabled = True
                            .Add(tsmiPreset)
                        Next

                        .Add(New ToolStripSeparator)
                        '\ Add 'No presets selected/disconnect controller' menu
                        Dim TSMI As New ToolStripMenuItem("No Preset")
                        AddHandler TSMI.Click, AddressOf OnSelectNoPreset
                        If Current.Presets.PresetSelected Is Nothing Then TSMI.Checked = True
                        TSMI.Enabled = True
                        .Add(TSMI)
                    End If
                End SyncLock
            End If
        End With
    End Sub

#End Region

#Region "Controllers"

    ''' <summary>
    ''' Every add or remove in the collection rebuilds the combo box from the full detected device
    ''' list returned by GetAllDevices.
    ''' </summary>
    Private Sub Conts_ItemAdded(ByVal sender As Object, ByVal e As TelveFenNET_DLL.ItemBaseAddedEventArgs) Handles _Conts.ItemBaseAdded
        AddInfos(DirectCast(e.NewItemBase, Controller), "Added")
        RefreshList(_Conts.GetAllDevices)
    End Sub


    Private Sub Conts_ItemRemoved(ByVal sender As Object, ByVal e As TelveFenNET_DLL.ItemBaseRemovedEventArgs) Handles _Conts.ItemBaseRemoved
        AddInfos(DirectCast(e.RemovedItemBase, Controller), "Removed")
        RefreshList(_Conts.GetAllDevices)
    End Sub

    '\ Reports From Thread 'DetectController' (_Conts Object) and ThreadPoolt 'AutoConnectWaitForDetect'
    Private Sub Conts_ItemsDetected(ByVal sender As Object, ByVal e As Controllers.ControllerItemsDetectedEventArgs) Handles _Conts.ItemsDetected
        '\ Means the Program start (True until the first detection is processed).
        Static FirstDetection As Boolean = True

        Dim Controller As Controller
        ' The whole restore runs under the collection lock, so _Conts cannot change between the
        ' lookups below. Called from the detecting thread, RefreshList only posts itself to the UI
        ' thread.
        SyncLock _Conts.SyncRoot
            RefreshList(e.Items)

            '\ Call only at the start
            If FirstDetection Then
                Try
                    ' The flag is cleared before anything can fail, so the restore is attempted
                    ' once per run even if it throws.
                    FirstDetection = False
                    Threading.Thread.Sleep(200)
                    ' Nothing is restored in SafeMode or when no controller name was saved.
                    If Not _SafeMode AndAlso My.Settings.CurrentController_Name.Length > 0 Then

                        Controller = Nothing
                        ' First tries the exact device by plugin name and unique identifier. Its
                        ' detected name may differ from the saved one, so after selecting it the
                        ' controller is renamed to the saved name and _CurrentContName follows the
                        ' new name.
                        If e.Items.Contains(My.Settings.CurrentController_PluginName, My.Settings.CurrentController_UniqueIdentifier) Then
                            '\ Load Controller resquested with 'Complexe Name' (Unique and by Plugin name)
                            AddInfos(Nothing, String.Format("Apply Controller settings ({0}, {1})", My.Settings.CurrentController_PluginName, My.Settings.CurrentController_UniqueIdentifier))
                            ' _CurrentContName is set before SelectController: off the UI thread,
                            ' SelectController only posts itself, while
                            ' AddCurrentControllerToCollection just below reads the name at once.
                            _CurrentContName = e.Items(My.Settings.CurrentController_PluginName, My.Settings.CurrentController_UniqueIdentifier).Name

                            SelectController(e.Items, My.Settings.CurrentController_Name)


                            Controller = AddCurrentControllerToCollection()

                            Try
                                Controller.Name = My.Settings.CurrentController_Name
                            Catch ex As Exception
                                AddErrorInfos(Controller, String.Format("Unable to set name '{0}' to controller.", My.Settings.CurrentController_Name), ex)
                            End Try

                            _CurrentContName = Controller.Name

                        ElseIf e.Items.Contains(My.Settings.CurrentController_Name) Then
                            ' Falls back to the saved display name alone, which matches whichever
                            ' detected device carries that name, whatever its plugin.
                            AddInfos(Nothing, String.Format("Apply Controller settings ({0})", My.Settings.CurrentController_Name))
                            '\ Load Controller resquested with 'Simple Name' (Ambigous and by any Plugin name)
                            _CurrentContName = My.Settings.CurrentController_Name
                            SelectController(e.Items, My.Settings.CurrentController_Name)

                            Controller = AddCurrentControllerToCollection()
                        End If

                        ' The preset is applied only if its saved name exists in this controller,
                        ' and it is reassigned only when it differs from the current selection.
                        ' The connection is then opened only if it was connected at the last
                        ' close. With no saved preset name nothing more is applied, so no
                        ' reconnection happens.
                        If Controller IsNot Nothing Then
                            SyncLock Controller.SyncRoot
                                If My.Settings.CurrentController_Presets_PresetSelected_Name.Length > 0 Then
                                    If Controller.Presets.Contains(My.Settings.CurrentController_Presets_PresetSelected_Name) Then
                                        If Controller.Presets.PresetSelected Is Nothing _
                                            OrElse Not Controller.Presets.PresetSelected.Name = My.Settings.CurrentController_Presets_PresetSelected_Name Then
                                            Controller.Presets.PresetSelected = Controller.Presets.Item(My.Settings.CurrentController_Presets_PresetSelected_Name)
                                        End If

                                        If My.Settings.CurrentController_IsConnected Then _
                                            Controller_Connect(Controller)
                                    Else
                                        AddInfos(Nothing, "Preset '" & My.Settings.CurrentController_Presets_PresetSelected_Name & "' not found. Unable to apply setting")
                                    End If
                                End If
                            End SyncLock
                        Else
                            ' Logged when neither the identifier pair nor the name matched a
                            ' detected device.
                            AddInfos(Nothing, String.Format("Controller '{0}' (Plugin: {1}, UniqueIdentifier: {2}) not found. Unable to apply setting", My.Settings.CurrentController_Name, My.Settings.CurrentController_PluginName, My.Settings.CurrentController_UniqueIdentifier))
                        End If
                    End If

                Catch ex As Exception
                    AddErrorInfos(Nothing, "Unable to apply controller settings", ex)
                End Try
            End If
        End SyncLock
    End Sub

    Private Sub Conts_Message(ByVal sender As Object, ByVal e As Controllers.ControllerCollectionMessageEventArgs) Handles _Conts.Message
        AddInfos(Nothing, e.Message)
    End Sub

    Private Sub Conts_ErrorMessage(ByVal sender As Object, ByVal e As Controllers.ControllerCollectionErrorMessageEventArgs) Handles _Conts.ErrorMessage
        AddErrorInfos(Nothing, e.Message, e.Exception)
    End Sub

    Private Sub Conts_PluginsLoading(ByVal sender As Object, ByVal e As System.EventArgs) Handles _Conts.PluginsLoading
        AddInfos(Nothing, "Search plugins")
    End Sub

    Private Sub Conts_PluginsLoaded(ByVal sender As Object, ByVal e As System.EventArgs) Handles _Conts.PluginsLoaded
        AddInfos(Nothing, "All plugins loaded")
    End Sub

    ''' <summary>
    ''' Turns _CurrentContName into a live Controller. An existing entry in _Conts is returned as
    ''' is; otherwise the name is looked up in the detected devices and a controller is created from
    ''' its plugin name and unique identifier. Returns Nothing for an empty name. It also returns
    ''' Nothing when the name is neither in _Conts nor detected, because the final Item lookup then
    ''' throws and the error is logged.
    ''' </summary>
    Private Function AddCurrentControllerToCollection() As Controller
        ' The name is copied so that the add and the lookup below use the same key.
        Dim ControllerName As String = _CurrentContName
        If _CurrentContName = "" Then Return Nothing
        Dim Temp As Controller
        SyncLock _Conts.SyncRoot
            If _Conts.Contains(ControllerName) Then
                'Exist
                Temp = _Conts.Item(ControllerName)
            Else
                'Doesn't exist
                Dim TempDetCont As DetectedControllerCollection = _Conts.GetAllDevices
                If TempDetCont.Contains(ControllerName) Then
                    Dim detcont As DetectedController = TempDetCont.Item(ControllerName)
                    ' Adding to _Conts raises ItemBaseAdded, whose handler logs 'Added' and
                    ' rebuilds the combo box.
                    _Conts.Add(detcont.PluginName, ControllerName, detcont.UniqueIdentifier)
                End If
                Try
                    Temp = _Conts.Item(ControllerName)
                Catch ex As Exception
                    AddErrorInfos(Nothing, "Unable to add '" & ControllerName & "' ", ex)
                    Temp = Nothing
                End Try
            End If
        End SyncLock
        Return Temp
    End Function

    Private Sub ContOnMessage(ByVal sender As Object, ByVal e As Controllers.ControllerMessageEventArgs) Handles _Conts.ContMessage
        ' Controller messages go to their own queue and list box, each prefixed with the sender's
        ' name by AddContMsg.
        AddContMsg(DirectCast(sender, Controller), e.Message)
    End Sub

    Private Sub ContOnStateChanged(ByVal sender As Object, ByVal e As TelveFenNET_DLL.ItemBaseStateChangedEventArgs) Handles _Conts.ContStateChanged
        ' State changes can arrive off the UI thread; RefreshState posts itself to the UI thread
        ' when needed.
        RefreshState()
    End Sub

    Private Sub ContOnConnected(ByVal sender As Object, ByVal e As System.EventArgs) Handles _Conts.ContConnected
        AddInfos(DirectCast(sender, Controller), "Connected")
        RefreshState()
    End Sub
    Private Sub ContOnConnecting(ByVal sender As Object, ByVal e As System.EventArgs) Handles _Conts.ContConnecting
        AddInfos(DirectCast(sender, Controller), "Connecting in progress")
        RefreshState()
    End Sub
    Private Sub ContOnConnectError(ByVal sender As Object, ByVal e As Controllers.ControllerConnectionErrorEventArgs) Handles _Conts.ContConnectionError
        ' The 'g' format writes the state enum as its member name, and AddErrorInfos writes the
        ' exception chain one line per level.
        AddErrorInfos(DirectCast(sender, Controller), "Connection Error: State-> " & DirectCast(sender, Controller).State.ToString("g"), e.Exception)
        RefreshState()
    End Sub

    Private Sub ContOnDisconnected(ByVal sender As Object, ByVal e As Controllers.ControllerDisconnectedEventArgs) Handles _Conts.ContDisconnected
        ' Checks the auto-connect waiting list to tell an ordinary disconnect from one where
        ' auto-connect waits for the device to be plugged in again.
        SyncLock e.ControllerDisconnected.SyncRoot
            Dim ControllerDisconnected As Controller = e.ControllerDisconnected
            ' Autoconnect
            If _Conts.ControllersWaitingForAutoConnect.ContainsKey(DirectCast(sender, Controller).Name) Then
                AddInfos(ControllerDisconnected, "Disconnected - Waiting for Plug!!!")
            Else
                AddInfos(ControllerDisconnected, "Disconnected")
            End If
        End SyncLock
    End Sub

    Private Sub ContOnDisconnecting(ByVal sender As Object, ByVal e As Controllers.ControllerDisconnectingEventArgs) Handles _Conts.ContDisconnecting
        AddInfos(e.ControllerDisconnecting, "Disconnecting")
    End Sub

    ''' <summary>
    ''' Notes a controller produces are sent to the MIDI output only while a port is open. They are
    ''' always logged in the MIDI Out list, with the sending controller's name when there is one.
    ''' </summary>
    Private Sub ContMidiNoteToOut(ByVal sender As Object, ByVal e As Actionners.Midi.MidiNoteReceivedEventArgs) Handles _Conts.ContMidiNoteToOut
        If _MidiOut.IsConnected Then
            _MidiOut.SendNote(e.newNote)
        End If

        '\ Enveloppe d'affichage de Midi out
        If e.Sender Is Nothing Then
            AddMidiOutMsg(String.Format("{0} [{1:G}]", e.newNote, e.SenderEvent))
        Else
            SyncLock e.Sender.SyncRoot
                AddMidiOutMsg(String.Format("{0} [{1}->{2:G}]", e.newNote, e.Sender.Name, e.SenderEvent))
            End SyncLock
        End If

    End Sub

    Private Sub ContOnPlugStateChanged(ByVal sender As Object, ByVal e As Controllers.ControllerPlugStateChangedEventArgs) Handles _Conts.ContPlugStateChanged
        ' Only the unplug transition is logged, but both transitions refresh the controls.
        Select Case e.NewPlugState
            Case Controllers.PlugStateType.IsUnplug
                AddInfos(e.Controller, "Unplug!")
            Case Controllers.PlugStateType.IsPlug
        End Select
        RefreshState()
    End Sub

#End Region

#Region "Midi"

    ''' <summary>
    ''' After connecting, the port list is rebuilt so the combo box is locked on the open port, then
    ''' the button switches to Disconnect.
    ''' </summary>
    Private Sub MidiInConnected(ByVal sender As Object, ByVal e As Actionners.Midi.MidiConnectedEventArgs) Handles _MidiIn.Connected
        AddMidiInMsg(String.Format("Connected to '{0}'", e.PortName))
        RefreshMidiInList()
        RefreshMidiInState()
    End Sub

    Private Sub MidiInConnectionError(ByVal sender As Object, ByVal e As Actionners.Midi.MidiErrorEventArgs) Handles _MidiIn.ConnectionError
        AddErrorInfos(Nothing, String.Format("MidiIn '{0}' Connection Error", e.PortName), e.Exception)
        AddMidiInMsg(String.Format("'{0}' Connection Error", e.PortName), e.Exception)
        RefreshMidiInList()
        RefreshMidiInState()
    End Sub

    ''' <summary>
    ''' Processing errors are logged in both lists but, unlike connection errors, do not rebuild the
    ''' port list or the buttons.
    ''' </summary>
    Private Sub MidiInError(ByVal sender As Object, ByVal e As Actionners.Midi.MidiErrorEventArgs) Handles _MidiIn.MidiError
        AddErrorInfos(Nothing, String.Format("MidiIn '{0}' Processing Error", e.PortName), e.Exception)
        AddMidiInMsg("Error:" & e.Exception.Message, e.Exception)
    End Sub

    Private Sub MidiInDisconnected(ByVal sender As Object, ByVal e As Actionners.Midi.MidiDisconnectedEventArgs) Handles _MidiIn.Disconnected
        AddMidiInMsg(String.Format("Disconnected to '{0}'", e.PortName))
        RefreshMidiInList()
        RefreshMidiInState()
    End Sub

    ''' <summary>
    ''' Each incoming note is offered to the controllers under the collection lock. A failure there
    ''' is logged in two places, and the note itself is still logged in the MIDI In list afterwards.
    ''' </summary>
    Private Sub MidiInNote(ByVal sender As Object, ByVal e As Actionners.Midi.MidiNoteReceivedEventArgs) Handles _MidiIn.NoteReceived
        Try
            If _Conts IsNot Nothing Then
                SyncLock _Conts.SyncRoot
                    _Conts.SendMidiNoteIn(e.newNote)
                End SyncLock
            End If
        Catch ex As Exception
            AddMidiInMsg("Error on processing Midi Note In", ex)
            AddErrorInfos(Nothing, "Error on processing Midi Note In", ex)
        End Try

        AddMidiInMsg(e.newNote.ToString)
    End Sub

    Private Sub MidiOutConnected(ByVal sender As Object, ByVal e As Actionners.Midi.MidiConnectedEventArgs) Handles _MidiOut.Connected
        AddMidiOutMsg(String.Format("Connected to '{0}'", e.PortName))
        RefreshMidiOutList()
        RefreshMidiOutState()
    End Sub

    Private Sub MidiOutConnectionError(ByVal sender As Object, ByVal e As Actionners.Midi.MidiErrorEventArgs) Handles _MidiOut.ConnectionError
        AddErrorInfos(Nothing, String.Format("MidiOut '{0}' Connection Error", e.PortName), e.Exception)
        AddMidiOutMsg(String.Format("'{0}' Connection Error", e.PortName), e.Exception)
        RefreshMidiOutList()
        RefreshMidiOutState()
    End Sub

    Private Sub MidiOutDisconnected(ByVal sender As Object, ByVal e As Actionners.Midi.MidiDisconnectedEventArgs) Handles _MidiOut.Disconnected
        AddMidiOutMsg(String.Format("Disconnected to '{0}'", e.PortName))
        RefreshMidiOutList()
        RefreshMidiOutState()
    End Sub

#End Region

#Region "Listbox information"

    ''' <summary>
    ''' Queues one line for the Infos list. With a controller the line is prefixed with its name,
    ''' read under the controller's lock, which is taken before the queue lock, in the same order as
    ''' AddContMsg.
    ''' </summary>
    Private Sub AddInfos(ByVal Cont As Controller, ByVal msg As String)
        '\ Assemblage du message
        Dim Hour As DateTime = DateTime.Now
        Dim Str As String
        Str = Hour.ToLongTimeString
        Str &= "." & Strings.Right("000" & Hour.Millisecond.ToString, 3)

        If Cont Is Nothing Then
            SyncLock _msgQueueInfosLock
                _msgQueueInfos.Enqueue(New DateAndMessage(msg))
            End SyncLock
        Else
            SyncLock Cont.SyncRoot
                SyncLock _msgQueueInfosLock
                    _msgQueueInfos.Enqueue(New DateAndMessage(Cont.Name & ": " & msg))
                End SyncLock
            End SyncLock
        End If
    End Sub
    ''' <summary>
    ''' Writes the message, then one extra line for each exception in the InnerException chain. An
    ''' exception wrapping one inner exception adds two lines; no exception adds none.
    ''' </summary>
    Private Sub AddErrorInfos(ByVal Cont As Controller, ByVal msg As String, Optional ByVal ex As Exception = Nothing)
        Dim exception As Exception = ex
        AddInfos(Cont, msg)
        While Not exception Is Nothing
            AddInfos(Nothing, String.Format(" Exeption from {0}: {1}", exception.Source, exception.Message))
            exception = exception.InnerException
        End While
    End Sub
    ''' <summary>
    ''' Cont is used without a Nothing check, so callers must pass a controller; ContOnMessage
    ''' supplies one by casting the event sender.
    ''' </summary>
    Private Sub AddContMsg(ByVal Cont As Controller, ByVal msg As String)
        SyncLock Cont.SyncRoot
            SyncLock _msgQueueContMsgLock
                _msgQueueContMsg.Enqueue(New DateAndMessage(Cont.Name & ": " & msg))
            End SyncLock
        End SyncLock
    End Sub
    ''' <summary>
    ''' Same exception walk as AddErrorInfos, but into the MIDI In queue. The lock is taken per
    ''' line, so lines from another thread can fall between the message and its exception lines.
    ''' </summary>
    Private Sub AddMidiInMsg(ByVal msg As String, Optional ByVal ex As Exception = Nothing)
        Dim exception As Exception = ex
        SyncLock _msgQueueMidiInLock
            _msgQueueMidiIn.Enqueue(New DateAndMessage(msg))
        End SyncLock

        While Not exception Is Nothing
            SyncLock _msgQueueMidiInLock
                _msgQueueMidiIn.Enqueue(New DateAndMessage(String.Format(" Exeption from {0}: {1}", exception.Source, exception.Message)))
            End SyncLock
            exception = exception.InnerException
        End While
    End Sub
    ''' <summary>
    ''' Mirror of AddMidiInMsg for the MIDI Out list and its queue.
    ''' </summary>
    Private Sub AddMidiOutMsg(ByVal msg As String, Optional ByVal ex As Exception = Nothing)
        Dim exception As Exception = ex
        SyncLock _msgQueueMidiOutLock
            _msgQueueMidiOut.Enqueue(New DateAndMessage(msg))
        End SyncLock

        While Not exception Is Nothing
            SyncLock _msgQueueMidiOutLock
                _msgQueueMidiOut.Enqueue(New DateAndMessage(String.Format(" Exeption from {0}: {1}", exception.Source, exception.Message)))
            End SyncLock
            exception = exception.InnerException
        End While
    End Sub
#End Region

#Region "State"

    ''' <summary>
    ''' Delegate used to re-post RefreshList to the UI thread with the same detected collection.
    ''' </summary>
    Private Delegate Sub RefreshListCallBack(ByVal detectedControllerCollection As DetectedControllerCollection)
    ''' <summary>
    ''' Rebinds the controller combo box to a detected collection, decides whether it can be
    ''' changed, and restores the selection. The combo box is disabled while the current controller
    ''' is connecting, connected or waiting for auto-connect, and when the list is empty.
    ''' RefreshState runs only when the selection had to be chosen again.
    ''' </summary>
    Private Sub RefreshList(ByVal detectedControllerCollection As DetectedControllerCollection)
        Static RefreshInProgress As Boolean = False
        Dim ret As Boolean
        If Me.InvokeRequired Then
            Dim d As New RefreshListCallBack(AddressOf RefreshList)
            Try
                If Not IsDisposed Then
                    RefreshInProgress = False
                    Me.BeginInvoke(d, New Object() {detectedControllerCollection})
                End If
            Catch ex As ObjectDisposedException

            End Try
        Else
            If RefreshInProgress Then Exit Sub
            RefreshInProgress = True
            ret = False
            ' Skipped while the drop-down is open; the list is rebuilt by the next call after the
            ' drop-down closes.
            If _NoRefreshList Then
                RefreshInProgress = False
                Exit Sub
            End If

            Dim SelectedCont As DetectedController
            Try
                ' The previous selection is read before rebinding, since assigning DataSource
                ' replaces the items and moves the selection.
                SelectedCont = DirectCast(ComboBox.SelectedItem, DetectedController)
            Catch ex As Exception
                SelectedCont = Nothing
            End Try
            SyncLock _ComboboxLock
                With Me.ComboBox
                    .BeginUpdate()
                    ' Setting DataSource raises SelectedIndexChanged, whose handler overwrites
                    ' _CurrentContName. The saved copy is put back in Finally, so rebinding alone
                    ' never changes the selected controller.
                    Dim TempCurContName As String = _CurrentContName
                    Try
                        .DataSource = detectedControllerCollection
                        .ValueMember = "Name"
                        .DisplayMember = "Name"
                    Catch ex As ArgumentException
                        ' A collection the combo box cannot bind to leaves it disabled; the
                        ' Finally block still runs the state and selection logic.
                        .Enabled = False
                    Finally
                        _CurrentContName = TempCurContName
                        If .Items.Count > 0 Then
                            Dim cont As Controller = Nothing
                            Try
                                ' _Conts holds only controllers that were actually added, so a
                                ' name that was detected but never used throws
                                ' KeyNotFoundException here. Such a name is treated as free to
                                ' change.
                                cont = _Conts(_CurrentContName)
                            Catch ex As System.Collections.Generic.KeyNotFoundException
                                cont = Nothing
                            End Try
                            Try
                                If cont Is Nothing Then
                                    .Enabled = True
                                Else
                                    SyncLock cont.SyncRoot
                                        Select Case cont.State
                                            Case Controllers.Controller.StateType.Connected, Controllers.Controller.StateType.Connecting
                                                .Enabled = False
                                            Case Controllers.Controller.StateType.Disconnected
                                                If _Conts.ControllersWaitingForAutoConnect.ContainsKey(cont.Name) Then
                                                    .Enabled = False
                                                Else
                                                    .Enabled = True
                                                End If
                                            Case Else
                                                .Enabled = True
                                        End Select
                                    End SyncLock
                                End If
                            Catch ex As NullReferenceException
                                .Enabled = True
                            End Try
                        Else
                            .Enabled = False
                        End If
                        ' Three cases. With no previous selection the first item is taken. A
                        ' previous item still in the list is selected again. Otherwise the item
                        ' named _CurrentContName is searched for, and an empty list clears the
                        ' name. For example, items A and B with nothing selected give A, and
                        ' _CurrentContName becomes A.
                        If SelectedCont Is Nothing Then
                            If .Items.Count >= 1 Then
                                .SelectedIndex = 0
                                _CurrentContName = .SelectedValue.ToString
                                ret = True
                            End If
                        ElseIf .Items.Contains(SelectedCont) Then
                            .SelectedItem = SelectedCont
                        Else
                            If .Items.Count >= 1 Then
                                Try
                                    For Each detCont As DetectedController In detectedControllerCollection
                                        If detCont.Name = _CurrentContName Then
                                            .SelectedItem = detCont
                                            Exit For
                                        End If
                                    Next
                                Catch ex As Exception
                                    .SelectedIndex = 0
                                    _CurrentContName = .SelectedValue.ToString
                                Finally

                                End Try
                            Else
                                _CurrentContName = ""
                            End If
                            ret = True
                        End If
                    End Try
                    .EndUpdate()
                    ' RefreshState runs after EndUpdate and only when the selection may have
                    ' moved.
                    If ret Then RefreshState()
                End With
            End SyncLock
            RefreshInProgress = False
        End If
    End Sub

    Private Delegate Sub RefreshStateCallBack()
    ''' <summary>
    ''' Sets the Connect button, the state label and the Controller menu from the selected
    ''' controller's state. With no selection they are hidden or disabled; for a controller in
    ''' _Conts, each of the four states has its own texts.
    ''' </summary>
    Private Sub RefreshState()
        Static RefreshInProgress As Boolean = False
        If Me.InvokeRequired Then
            Dim d As New RefreshStateCallBack(AddressOf RefreshState)
            Try
                If Not IsDisposed Then
                    RefreshInProgress = False
                    Me.BeginInvoke(d)
                End If
            Catch ex As ObjectDisposedException

            End Try
        Else
            If RefreshInProgress Then Exit Sub
            RefreshInProgress = True


            If _CurrentContName = "" Then
                Me.Btn_Connect.Text = "Connect"
                Me.Btn_Connect.Enabled = False
                Me.Btn_Connect.Visible = False
                Me.LblCurrentState.Text = "no controller selected"
                Me.Menu_ControllerToolStripMenuItem.Enabled = False
            Else
                ' Locks _Conts and then the controller, the same order Controller_Connect uses.
                SyncLock _Conts.SyncRoot
                    Dim Current As Controller
                    If _Conts.Contains(_CurrentContName) Then
                        Current = _Conts(_CurrentContName)

                        Me.Btn_Connect.Visible = True
                        Me.Menu_ControllerToolStripMenuItem.Enabled = True
                        SyncLock Current.SyncRoot
                            Select Case Current.State
                                Case Controller.StateType.Connected
                                    Me.Btn_Connect.Text = "Disconnect"
                                    Me.ControllerConnectToolStripMenuItem.Text = "Disconnect"
                                    Me.Btn_Connect.Enabled = True
                                    Me.ControllerConnectToolStripMenuItem.Enabled = True
                                    Me.ControllerOptionsToolStripMenuItem.Enabled = True
                                    Me.LblCurrentState.Text = Current.State.ToString("g")
                                ' While connecting or disconnecting, the button and menu show the
                                ' transition and are disabled, so a second toggle cannot be issued
                                ' in mid-transition.
                                Case Controller.StateType.Connecting
                                    Me.Btn_Connect.Text = Controller.StateType.Connecting.ToString("g")
                                    Me.ControllerConnectToolStripMenuItem.Text = Controller.StateType.Connecting.ToString("g")
                                    Me.Btn_Connect.Enabled = False
                                    Me.ControllerConnectToolStripMenuItem.Enabled = False
                                    Me.ControllerOptionsToolStripMenuItem.Enabled = False
                                    Me.LblCurrentState.Text = Current.State.ToString("g")
                                Case Controller.StateType.Disconnected
                                    ' A disconnected controller waiting for auto-connect turns the
                                    ' button into a cancel action; Controller_Connect takes the
                                    ' same branch and calls CancelAutoConnect.
                                    If _Conts.ControllersWaitingForAutoConnect.ContainsKey(Current.Name) Then
                                        Me.Btn_Connect.Text = "Cancel AutoConnect"
                                        Me.ControllerConnectToolStripMenuItem.Text = "Cancel AutoConnect"
                                        Me.Btn_Connect.Enabled = True
                                        Me.ControllerConnectToolStripMenuItem.Enabled = True
                                        Me.ControllerOptionsToolStripMenuItem.Enabled = True
                                        Me.LblCurrentState.Text = Current.State.ToString("g") & ". Plug your controller!"
                                    Else
                                        Me.Btn_Connect.Text = "Connect"
                                        Me.ControllerConnectToolStripMenuItem.Text = "Connect"
                                        Me.Btn_Connect.Enabled = True
                                        Me.ControllerConnectToolStripMenuItem.Enabled = True
                                        Me.ControllerOptionsToolStripMenuItem.Enabled = True
                                        Me.LblCurrentState.Text = Current.State.ToString("g")
                                    End If
                                Case Controller.StateType.Disconnecting
                                    Me.Btn_Connect.Text = Controller.StateType.Disconnecting.ToString("g")
                                    Me.ControllerConnectToolStripMenuItem.Text = Controller.StateType.Disconnecting.ToString("g")
                                    Me.Btn_Connect.Enabled = False
                                    Me.ControllerConnectToolStripMenuItem.Enabled = False
                                    Me.ControllerOptionsToolStripMenuItem.Enabled = False
                                    Me.LblCurrentState.Text = Current.State.ToString("g")
                            End Select
                            Me.ControllerAutoConnectToolStripMenuItem.Enabled = True
                            ' The check mark mirrors the controller's AutoReconnect flag, which
                            ' Controller_ChangeAutoConnect toggles.
                            Me.ControllerAutoConnectToolStripMenuItem.Checked = Current.AutoReconnect
                        End SyncLock
                    Else
                        ' The name is detected but not yet in _Conts. It is shown as disconnected
                        ' with Connect enabled, because Controller_Connect adds it through
                        ' AddCurrentControllerToCollection.
                        Me.Menu_ControllerToolStripMenuItem.Enabled = True
                        Me.Btn_Connect.Text = "Connect"
                        Me.Btn_Connect.Enabled = True
                        Me.Btn_Connect.Visible = True
                        Me.LblCurrentState.Text = Controller.StateType.Disconnected.ToString("g")
                        Me.ControllerConnectToolStripMenuItem.Text = "Connect"
                        Me.ControllerConnectToolStripMenuItem.Enabled = True
                        Me.ControllerOptionsToolStripMenuItem.Enabled = True
                        Me.ControllerAutoConnectToolStripMenuItem.Checked = True
                    End If
                End SyncLock
            End If
            RefreshInProgress = False
        End If
    End Sub

    Private Delegate Sub SelectControllerCallBack(ByVal DetectedControllers As DetectedControllerCollection, ByVal Name As String)
    ''' <summary>
    ''' Rebinds the list, then selects a controller by Name, the ValueMember set in RefreshList.
    ''' RefreshList takes the same lock again on the same thread, which SyncLock allows. Called from
    ''' a background thread, this only posts itself, so the selection happens later on the UI
    ''' thread.
    ''' </summary>
    Private Sub SelectController(ByVal DetectedControllers As DetectedControllerCollection, ByVal Name As String)
        If Me.InvokeRequired Then
            Dim d As New SelectControllerCallBack(AddressOf SelectController)
            Try
                If Not IsDisposed Then
                    Me.BeginInvoke(d, New Object() {DetectedControllers, Name})
                End If
            Catch ex As ObjectDisposedException

            End Try
        Else
            SyncLock _ComboboxLock
                RefreshList(DetectedControllers)
                Me.ComboBox.SelectedValue = Name
            End SyncLock
        End If
    End Sub
#End Region

#Region "MidiIn State"
    Private Delegate Sub RefreshMidiInListCallBack()
    ''' <summary>
    ''' Rebuilds the MIDI input combo box from the ports listed now. A connected port locks the
    ''' combo box on its name. Otherwise the previous index is kept if it is still in range, else
    ''' the first port is taken; for example, index 3 with only 2 ports left gives index 0.
    ''' </summary>
    Private Sub RefreshMidiInList()
        Static RefreshInProgress As Boolean = False
        If RefreshInProgress Then Exit Sub
        RefreshInProgress = True
        If Me.InvokeRequired Then
            Dim d As New RefreshMidiInListCallBack(AddressOf RefreshMidiInList)

            Try
                If Not IsDisposed Then
                    RefreshInProgress = False
                    Me.BeginInvoke(d)
                End If
            Catch ex As ObjectDisposedException

            End Try
        Else
            ' The index is saved before clearing, because clearing the items resets the selection
            ' to -1.
            Dim OldIndex As Integer = Me.CBxMidiIn.SelectedIndex
            Me.CBxMidiIn.Items.Clear()
            Try
                For Each port As Midi.MidiPortInformation In Midi.MidiIn.ListPorts
                    Me.CBxMidiIn.Items.Add(port.Name)
                Next
            Catch ex As Exception
                ' If the port list cannot be read, the combo box and menu are disabled and the
                ' current name is cleared, so a later save stores an empty name.
                Me.CBxMidiIn.Enabled = False
                Me.MidiInToolStripMenuItem.Enabled = False
                AddErrorInfos(Nothing, "Unable to refresh Midi Port In List", ex)
                _CurrentMidiInName = ""
                RefreshInProgress = False
                Exit Sub
            End Try

            If Me.CBxMidiIn.Items.Count > 0 Then
                If _MidiIn.IsConnected Then
                    Me.CBxMidiIn.Enabled = False
                    Me.CBxMidiIn.SelectedItem = _MidiIn.Name
                    Me.MidiInToolStripMenuItem.Enabled = True
                Else
                    Me.CBxMidiIn.Enabled = True
                    Me.MidiInToolStripMenuItem.Enabled = True
                    If OldIndex = -1 OrElse OldIndex >= Me.CBxMidiIn.Items.Count Then
                        Me.CBxMidiIn.SelectedIndex = 0
                    Else
                        Me.CBxMidiIn.SelectedIndex = OldIndex
                    End If
                End If
                ' _CurrentMidiInName follows the selection, so FormClosing can save it when the
                ' port is not connected.
                _CurrentMidiInName = Me.CBxMidiIn.SelectedItem.ToString
            Else
                Me.CBxMidiIn.Enabled = False
                Me.MidiInToolStripMenuItem.Enabled = False
                ' The placeholder is added as an item but not selected, so the index stays -1 and
                ' RefreshMidiInState disables the Connect button.
                Me.CBxMidiIn.Items.Add("No Midi In Port")
                _CurrentMidiInName = ""
            End If
            RefreshInProgress = False
        End If
    End Sub

    Private Delegate Sub RefreshMidiInStateCallBack()
    ''' <summary>
    ''' Sets the MIDI input button and menu item: Disconnect when the port is open, disabled when
    ''' nothing is selected, and Connect otherwise. The port events and each combo box selection
    ''' change call it again.
    ''' </summary>
    Private Sub RefreshMidiInState()
        Static RefreshInProgress As Boolean = False
        If RefreshInProgress Then Exit Sub
        RefreshInProgress = True
        If Me.InvokeRequired Then
            Dim d As New RefreshMidiInStateCallBack(AddressOf RefreshMidiInState)

            Try
                If Not IsDisposed Then
                    RefreshInProgress = False
                    Me.BeginInvoke(d)
                End If
            Catch ex As ObjectDisposedException

            End Try
        Else
            If _MidiIn.IsConnected Then
                Me.BtnMidiInConnect.Text = "Disconnect"
                Me.BtnMidiInConnect.Enabled = True
                Me.MidiIn_ConnectToolStripMenuItem.Text = "Disconnect"
                Me.MidiIn_ConnectToolStripMenuItem.Enabled = True
            ElseIf Me.CBxMidiIn.SelectedIndex = -1 Then
                Me.BtnMidiInConnect.Text = "Connect/Disconnect"
                Me.BtnMidiInConnect.Enabled = False
                Me.MidiIn_ConnectToolStripMenuItem.Text = "Connect/Disconnect"
                Me.MidiIn_ConnectToolStripMenuItem.Enabled = False
            Else
                Me.BtnMidiInConnect.Text = "Connect"
                Me.BtnMidiInConnect.Enabled = True
                Me.MidiIn_ConnectToolStripMenuItem.Text = "Connect"
                Me.MidiIn_ConnectToolStripMenuItem.Enabled = True
            End If

            RefreshInProgress = False
        End If
    End Sub
#End Region

#Region "MidiOut State"
    Private Delegate Sub RefreshMidiOutListCallBack()
    ''' <summary>
    ''' Same rules as RefreshMidiInList, applied to the MIDI output ports and their combo box.
    ''' </summary>
    Private Sub RefreshMidiOutList()
        Static RefreshInProgress As Boolean = False
        If RefreshInProgress Then Exit Sub
        RefreshInProgress = True
        If Me.InvokeRequired Then
            Dim d As New RefreshMidiOutListCallBack(AddressOf RefreshMidiOutList)

            Try
                If Not IsDisposed Then
                    RefreshInProgress = False
                    Me.BeginInvoke(d)
                End If
            Catch ex As ObjectDisposedException

            End Try
        Else
            Dim OldIndex As Integer = Me.CBxMidiOut.SelectedIndex
            Me.CBxMidiOut.Items.Clear()
            Try
                For Each ports As Midi.MidiPortInformation In Midi.MidiOut.ListPorts
                    Me.CBxMidiOut.Items.Add(ports.Name)
                Next
            Catch ex As Exception
                Me.CBxMidiOut.Enabled = False
                Me.MidiOutToolStripMenuItem.Enabled = False
                AddErrorInfos(Nothing, "Unable to refresh Midi Port Out List", ex)
                _CurrentMidiOutName = ""
                RefreshInProgress = False
                Exit Sub
            End Try

            If Me.CBxMidiOut.Items.Count > 0 Then
                If _MidiOut.IsConnected Then
                    Me.CBxMidiOut.Enabled = False
                    Me.CBxMidiOut.SelectedItem = _MidiOut.Name
                    Me.MidiOutToolStripMenuItem.Enabled = True
                Else
                    Me.CBxMidiOut.Enabled = True
                    Me.MidiOutToolStripMenuItem.Enabled = True
                    If OldIndex = -1 OrElse OldIndex >= Me.CBxMidiOut.Items.Count Then
                        Me.CBxMidiOut.SelectedIndex = 0
                    Else
                        Me.CBxMidiOut.SelectedIndex = OldIndex
                    End If
                End If
                _CurrentMidiOutName = Me.CBxMidiOut.SelectedItem.ToString
            Else
                Me.CBxMidiOut.Enabled = False
                Me.MidiOutToolStripMenuItem.Enabled = False
                Me.CBxMidiOut.Items.Add("No Midi Out Port")
                _CurrentMidiOutName = ""
            End If

            RefreshInProgress = False
        End If

    End Sub

    Private Delegate Sub RefreshMidiOutStateCallBack()
    ''' <summary>
    ''' Same three cases as RefreshMidiInState, for the output port's button and menu item.
    ''' </summary>
    Private Sub RefreshMidiOutState()
        Static RefreshInProgress As Boolean = False
        If RefreshInProgress Then Exit Sub
        RefreshInProgress = True
        If Me.InvokeRequired Then
            Dim d As New RefreshMidiOutStateCallBack(AddressOf RefreshMidiOutState)

            Try
                If Not IsDisposed Then
                    RefreshInProgress = False
                    Me.BeginInvoke(d)
                End If
            Catch ex As ObjectDisposedException

            End Try
        Else
            If _MidiOut.IsConnected Then
                Me.BtnMidiOutConnect.Text = "Disconnect"
                Me.BtnMidiOutConnect.Enabled = True
                Me.MidiOut_ConnectToolStripMenuItem.Text = "Disconnect"
                Me.MidiOut_ConnectToolStripMenuItem.Enabled = True
            ElseIf Me.CBxMidiOut.SelectedIndex = -1 Then
                Me.BtnMidiOutConnect.Text = "Connect/Disconnect"
                Me.BtnMidiOutConnect.Enabled = False
                Me.MidiOut_ConnectToolStripMenuItem.Text = "Connect/Disconnect"
                Me.MidiOut_ConnectToolStripMenuItem.Enabled = False
            Else
                Me.BtnMidiOutConnect.Text = "Connect"
                Me.BtnMidiOutConnect.Enabled = True
                Me.MidiOut_ConnectToolStripMenuItem.Text = "Connect"
                Me.MidiOut_ConnectToolStripMenuItem.Enabled = True
            End If
            RefreshInProgress = False
        End If
    End Sub

#End Region

#Region "Actions"

    ''' <summary>
    ''' Opens the advanced options dialog on the whole collection. The dialog is set up under the
    ''' collection lock, but ShowDialog runs after the lock is released, so the lock is not held
    ''' while the modal dialog is open.
    ''' </summary>
    Private Sub Application_Options()
        Dim Show_Options As New AdvancedOptions
        SyncLock _Conts.SyncRoot
            AddInfos(Nothing, "Show options")
            Show_Options.Text = "Advanced options"
            Show_Options.ShowOptions = AdvancedOptions.ShowOptionsType.Advanced
            Show_Options.ItemBase = _Conts
        End SyncLock
        '\ Lance la fenêtre
        Show_Options.ShowDialog()
        AddInfos(Nothing, "Advanced options closed")
        '\ Dispose
        Show_Options.Dispose()
        Show_Options = Nothing
    End Sub

#Region "Controller Actions"

    ''' <summary>
    ''' Connect and disconnect are a single toggle chosen by state. Connected or Connecting
    ''' disconnects. Disconnected either cancels a pending auto-connect or connects.
    ''' Disconnecting connects. At startup the restored controller is passed in as Cont.
    ''' </summary>
    Private Sub Controller_Connect(Optional ByVal Cont As Controller = Nothing)
        ' An explicit controller comes from the startup restore. Otherwise the selection is
        ' resolved, which adds a detected controller to _Conts on first use.
        Dim Current As Controller
        If Cont Is Nothing Then
            Current = AddCurrentControllerToCollection()
        Else
            Current = Cont
        End If
        If Current Is Nothing Then
            AddErrorInfos(Nothing, "'" & _CurrentContName & "' not found.")
            RefreshState()
            Exit Sub
        End If
        ' Lock order is collection, then controller, matching RefreshState.
        SyncLock _Conts.SyncRoot
            SyncLock Current.SyncRoot
                '\ Check current state
                Select Case Current.State
                    Case Controller.StateType.Connected
                        AddInfos(Current, "Disconnecting Cont[" & Current.Name & "]")
                        ' A failed disconnect is logged and ends the call; Exit Sub releases both
                        ' locks.
                        If Not Current.Disconnect Then
                            AddErrorInfos(Current, "Error on Disconnect Cont[" & Current.Name & "]")
                            Exit Sub
                        End If
                    Case Controller.StateType.Connecting
                        AddInfos(Current, "Disconnecting Cont[" & Current.Name & "]")
                        If Not Current.Disconnect Then
                            AddErrorInfos(Current, "Error on Disconnect Cont[" & Current.Name & "]")
                            Exit Sub
                        End If
                    Case Controller.StateType.Disconnected
                        If _Conts.ControllersWaitingForAutoConnect.ContainsKey(Current.Name) Then
                            AddInfos(Current, "Cancel AutoConnecting[" & Current.Name & "]")
                            _Conts.CancelAutoConnect(Current.Name)
                        Else
                            AddInfos(Current, "Connecting Cont[" & Current.Name & "]")
                            ' ContState keeps its default False when Connect throws. A throwing
                            ' connect therefore logs 'Unable to connect.' with its exception lines
                            ' and then the generic connect error.
                            Dim ContState As Boolean
                            Try
                                ContState = Current.Connect()
                            Catch ex As Exception
                                AddErrorInfos(Current, "Unable to connect.", ex)
                            End Try
                            If Not ContState Then AddErrorInfos(Current, "Error on Connecting Cont[" & Current.Name & "]")
                        End If
                    Case Controller.StateType.Disconnecting
                        AddInfos(Current, "Connecting Cont[" & Current.Name & "]")
                        Dim ContState As Boolean
                        Try
                            ContState = Current.Connect()
                        Catch ex As Exception
                            AddErrorInfos(Current, "Unable to connect.", ex)
                        End Try
                        If Not ContState Then AddErrorInfos(Current, "Error on Connecting Cont[" & Current.Name & "]")
                End Select
            End SyncLock
        End SyncLock
    End Sub

    ''' <summary>
    ''' Shows the selected controller's normal options. Like the other controller dialogs, it
    ''' resolves the selection first and refreshes the controls when nothing is found.
    ''' </summary>
    Private Sub Controller_Options()
        Dim Show_Options As New AdvancedOptions

        Dim Current As Controller = AddCurrentControllerToCollection()
        If Current Is Nothing Then
            AddErrorInfos(Nothing, "Unable to show controller options, '" & _CurrentContName & "' not found.")
            RefreshState()
            Exit Sub
        End If
        ' Only the dialog setup is done under the controller lock; ShowDialog runs outside it, so
        ' the lock is not held while the dialog is open.
        SyncLock Current.SyncRoot
            AddInfos(Current, "Show controller options")
            Show_Options.ShowOptions = AdvancedOptions.ShowOptionsType.Normal
            Show_Options.Text = Current.Name & " Options"
            Show_Options.ItemBase = Current
        End SyncLock

        Show_Options.ShowDialog()
        AddInfos(Current, "controller options closed")
        Show_Options.Dispose()
        Show_Options = Nothing
    End Sub

    ''' <summary>
    ''' Toggles AutoReconnect. Switching it off also cancels a pending auto-connect, so the
    ''' controller leaves the waiting state and RefreshState shows a plain Connect again.
    ''' </summary>
    Private Sub Controller_ChangeAutoConnect()
        Dim Current As Controller = AddCurrentControllerToCollection()
        If Current Is Nothing Then
            AddErrorInfos(Nothing, "Unable to change AutoConnect, '" & _CurrentContName & "' not found.")
            RefreshState()
            Exit Sub
        End If
        SyncLock Current.SyncRoot
            If Current.AutoReconnect Then
                Current.AutoReconnect = False
                If _Conts.ControllersWaitingForAutoConnect.ContainsKey(Current.Name) Then _Conts.CancelAutoConnect(Current.Name)
            Else
                Current.AutoReconnect = True
            End If
            ' IIf returns Object, hence the ToString before concatenation.
            AddInfos(Current, "AutoConnect " & IIf(Current.AutoReconnect, "Enabled", "Disabled").ToString)
        End SyncLock
        RefreshState()
    End Sub

    ''' <summary>
    ''' Same steps as Controller_Options, but opens the dialog in its advanced mode on the
    ''' controller.
    ''' </summary>
    Private Sub Controller_AdvancedOptions()
        Dim Show_Options As New AdvancedOptions

        Dim Current As Controller = AddCurrentControllerToCollection()
        If Current Is Nothing Then
            AddErrorInfos(Nothing, "Unable to show advanced controller options, '" & _CurrentContName & "' not found.")
            RefreshState()
            Exit Sub
        End If
        SyncLock Current.SyncRoot
            AddInfos(Current, "Show advanced controller options")
            Show_Options.Text = "Advanced options"
            Show_Options.ShowOptions = AdvancedOptions.ShowOptionsType.Advanced
            Show_Options.ItemBase = Current
        End SyncLock

        Show_Options.ShowDialog()
        AddInfos(Current, "Advanced controller options closed")
        Show_Options.Dispose()
        Show_Options = Nothing
    End Sub

    ''' <summary>
    ''' Opens the information dialog for the selected controller, with the same resolve and
    ''' not-found handling as the options dialogs.
    ''' </summary>
    Private Sub Controller_Informations()
        Dim Show_Options As New ContInfos
        Dim Current As Controller = AddCurrentControllerToCollection()
        If Current Is Nothing Then
            AddErrorInfos(Nothing, "Unable to show controller informations, '" & _CurrentContName & "' not found.")
            RefreshState()
            Exit Sub
        End If
        SyncLock Current.SyncRoot

            AddInfos(Current, "Show controller informations")
            Show_Options.Text = "Controller Informations"
            Show_Options.Controller = Current
        End SyncLock

        Show_Options.ShowDialog()
        AddInfos(Current, "Controller informations closed")
        Show_Options.Dispose()
        Show_Options = Nothing
    End Sub

#End Region

    ''' <summary>
    ''' Toggles the MIDI output. The button and menu get a disabled transition text here;
    ''' RefreshMidiOutState restores them when the Connected, Disconnected or ConnectionError event
    ''' arrives. Connecting uses the combo box's selected item as the port name. At load this runs
    ''' while the port's lock is already held, which SyncLock permits on the same thread.
    ''' </summary>
    Private Sub MidiOut_Connect()
        SyncLock _MidiOut.SyncRoot
            If _MidiOut.IsConnected Then
                Me.BtnMidiOutConnect.Text = "Disconnecting"
                Me.BtnMidiOutConnect.Enabled = False
                Me.MidiOut_ConnectToolStripMenuItem.Text = "Disconnecting"
                Me.MidiOut_ConnectToolStripMenuItem.Enabled = False
                _MidiOut.Close()
            Else
                Me.BtnMidiOutConnect.Text = "Connecting"
                Me.BtnMidiOutConnect.Enabled = False
                Me.MidiOut_ConnectToolStripMenuItem.Text = "Connecting"
                Me.MidiOut_ConnectToolStripMenuItem.Enabled = False
                _MidiOut.Connect(Me.CBxMidiOut.SelectedItem.ToString)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Mirror of MidiOut_Connect for the MIDI input port and its controls.
    ''' </summary>
    Private Sub MidiIn_Connect()
        SyncLock _MidiIn.SyncRoot
            If _MidiIn.IsConnected Then
                Me.BtnMidiInConnect.Text = "Disconnecting"
                Me.BtnMidiInConnect.Enabled = False
                Me.MidiIn_ConnectToolStripMenuItem.Text = "Disconnecting"
                Me.MidiIn_ConnectToolStripMenuItem.Enabled = False
                _MidiIn.Close()
            Else
                Me.BtnMidiInConnect.Text = "Connecting"
                Me.BtnMidiInConnect.Enabled = False
                Me.MidiIn_ConnectToolStripMenuItem.Text = "Connecting"
                Me.MidiIn_ConnectToolStripMenuItem.Enabled = False
                _MidiIn.Connect(Me.CBxMidiIn.SelectedItem.ToString)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Forwards suspend and resume to the collection under its lock and ignores every other power
    ''' mode. _Conts is set to Nothing during closing, hence the checks.
    ''' </summary>
    Private Sub OnPowerModeChanged(ByVal Sender As Object, ByVal e As Microsoft.Win32.PowerModeChangedEventArgs)
        '\ Resume suspension of PowerMode
        Select Case e.Mode
            Case Microsoft.Win32.PowerModes.Suspend
                AddInfos(Nothing, "Prepare Suspend Mode")
                If _Conts IsNot Nothing Then
                    SyncLock _Conts.SyncRoot
                        _Conts.SetPowerModeSuspend()
                    End SyncLock
                End If
            Case Microsoft.Win32.PowerModes.Resume
                AddInfos(Nothing, "Prepare Resume Mode")
                If _Conts IsNot Nothing Then
                    SyncLock _Conts.SyncRoot
                        _Conts.SetPowerModeResume()
                    End SyncLock
                End If
        End Select
    End Sub

#End Region

#Region "Combobox"

    ''' <summary>
    ''' Stops RefreshList from rebinding while the list is open; DropDownClosed lifts that again.
    ''' </summary>
    Private Sub ComboBox_DropDown(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBox.DropDown
        _NoRefreshList = True
    End Sub

    ''' <summary>
    ''' Copies the combo box value into _CurrentContName under the combo box lock, and refreshes the
    ''' controls only when the name actually changed. A Nothing value clears the selection.
    ''' </summary>
    Private Sub ComboBox_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox.SelectedIndexChanged
        Dim OldContName As String = Nothing
        SyncLock _ComboboxLock
            OldContName = _CurrentContName
            If ComboBox.SelectedValue Is Nothing Then
                _CurrentContName = ""
            Else
                _CurrentContName = ComboBox.SelectedValue.ToString
            End If
        End SyncLock
        If Not _CurrentContName = OldContName Then RefreshState()
    End Sub

    Private Sub ComboBox_DropDownClosed(ByVal sender As Object, ByVal e As EventArgs) Handles ComboBox.DropDownClosed
        _NoRefreshList = False
    End Sub

#End Region

#Region "Connection boutton"

    ''' <summary>
    ''' The main button is the same state-based toggle as the Connect menu item.
    ''' </summary>
    Private Sub Btn_Connect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Btn_Connect.Click
        Controller_Connect()
    End Sub

#End Region

#Region "MidiIn/Out fonctions"

    Private Sub SplitContainerMidi_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles SplitContainerMidi.MouseDoubleClick
        ' Double-clicking the splitter resets it to half the height. CInt rounds halves to even,
        ' so a height of 401 gives 200 and 403 gives 202.
        Me.SplitContainerMidi.SplitterDistance = CInt(Me.SplitContainerMidi.Size.Height / 2)
    End Sub

    Private Sub BtnMidiInConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnMidiInConnect.Click
        MidiIn_Connect()
    End Sub

    ''' <summary>
    ''' Each port selection change re-evaluates the Connect button, which stays disabled while
    ''' nothing is selected.
    ''' </summary>
    Private Sub CBxMidiIn_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CBxMidiIn.SelectedIndexChanged
        RefreshMidiInState()
    End Sub

    Private Sub CBxMidiOut_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CBxMidiOut.SelectedIndexChanged
        RefreshMidiOutState()
    End Sub

    Private Sub BtnMidiOutConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnMidiOutConnect.Click
        MidiOut_Connect()
    End Sub
#End Region

End Class
