' Runs a console front end that waits for controller plugins to load, has the user pick a MIDI
' input port, a MIDI output port, a detected controller and one of its presets, then connects them
' and idles until Ctrl+C. Events from the controller collection and the two MIDI ports become text
' lines on a shared queue, and a thread-pool timer drains that queue to the console every 100 ms.
' Because of this, output raised on many threads is written by a single callback. Notes received
' on MIDI in are forwarded to the controllers, and notes the controllers emit are sent to MIDI
' out. Choices are pre-filled from My.Settings and written back by OnCancelKeyPress, which also
' closes and disposes everything in a fixed order.
Imports System.Threading
Imports TelveFenNET_DLL.Controllers
Imports TelveFenNET_DLL.Controllers.Presets
Imports TelveFenNET_DLL
Imports TelveFenNET_DLL.Actionners.Midi

Module CommandLine

    ''' <summary>
    ''' Created in Main only after the timer starts. Its PluginsLoaded event sets _PluginsIsloaded,
    ''' which Main polls before going on. Shutdown sets it to Nothing, and MidiInNote and
    ''' OnPowerModeChanged test for that.
    ''' </summary>
    Private WithEvents _conts As ControllerCollection

    ''' <summary>
    ''' Both ports exist from module start, so their events are wired even if no port is ever
    ''' chosen. OnCancelKeyPress disposes them and sets them to Nothing.
    ''' </summary>
    Private WithEvents _MidiOut As New MidiOut()
        Private WithEvents _MidiIn As New MidiIn()

    ''' <summary>
    ''' Drives RefreshInfos. It is kept in a field so shutdown can fire it one last time and then
    ''' dispose it.
    ''' </summary>
    Private _timer As Timer
    ''' <summary>
    ''' The Add helpers fill it from event threads and RefreshInfos empties it. Every access except
    ''' RefreshInfos's first Count test is made under SyncLock on the queue itself.
    ''' </summary>
    Private _msgQueue As New Queue(Of DateAndMessage)
    ''' <summary>
    ''' Set by the PluginsLoaded handler on another thread and read by the sleep loop in Main.
    ''' </summary>
    Private _PluginsIsloaded As Boolean
    Private _SelectItemBase As SelectItemBase
    ''' <summary>
    ''' Becomes True only when the controller's Connect returned True. It decides whether
    ''' OnCancelKeyPress writes the choices back to My.Settings.
    ''' </summary>
    Private _SaveSetting As Boolean = False

    ''' <summary>
    ''' Used to fetch the controller from _conts and to filter log lines: AddInfos and AddContMsg
    ''' drop lines from any other controller.
    ''' </summary>
    Private _CurrentContName As String = ""
    ''' <summary>
    ''' An empty string means no preset, which Main turns into PresetSelected = Nothing.
    ''' </summary>
    Private _CurrentContPreset As String = ""
    ''' <summary>
    ''' Stays empty when no input port was chosen or found. Main connects the port only when this is
    ''' non-empty.
    ''' </summary>
    Private _CurrentMidiIn As String = ""
    Private _CurrentMidiOut As String = ""
    ''' <summary>
    ''' Base text for the window title. Connection events append the controller's state to it, and
    ''' Main replaces it with the Ctrl+C hint after setup.
    ''' </summary>
    Private _CurrentConsoleTitle As String = String.Format("TelveFen.NET V{0} Command line, Copyright (C) 2008 CYDERA", My.Application.Info.Version)

    ''' <summary>
    ''' Runs the whole interactive setup on the main thread, then parks that thread in a sleep loop;
    ''' from then on all work happens on event and timer threads. Each selection loop builds a fresh
    ''' SelectItemBase and calls Select. The loop repeats only on ExternalRefreshRequested, so the
    ''' list is rebuilt from current ports or devices. Cancelled at any step calls OnCancelKeyPress
    ''' and returns.
    ''' </summary>
    Public Sub Main()
        Console.Title = _CurrentConsoleTitle
        Dim myAssemblyInfoString As String = ""
        myAssemblyInfoString &= " - Release "
            myAssemblyInfoString &= "[AnyCPU] "
        myAssemblyInfoString &= " for Microsoft Windows "
        Console.WriteLine("TelveFen.NET V" & My.Application.Info.Version.ToString & ", Command line " & myAssemblyInfoString)
        Console.WriteLine("TelveFen.NET V" & My.Application.Info.Version.ToString & " comes with ABSOLUTELY NO WARRANTY")
        Console.WriteLine("This is free software, and you are welcome")
        Console.WriteLine("to redistribute it under certain conditions")
        Console.WriteLine("http://www.gnu.org/licenses/old-licenses/gpl-2.0.html for details.")
        Console.WriteLine("Start...")

        ' Started before the collection is created so that messages raised while plugins load are
        ' printed. The first tick comes after 500 ms, then one every 100 ms. RefreshInfos never
        ' reads the state argument True.
        _timer = New Timer(AddressOf RefreshInfos, True, 500, 100)
        _conts = New ControllerCollection()

        ' Plugins load asynchronously, so this polls every 100 ms until the PluginsLoaded handler
        ' sets the flag.
        While Not _PluginsIsloaded
            Thread.Sleep(100)
        End While
        ' The 200 ms pauses give the 100 ms timer at least one tick to print queued plugin
        ' messages before Main writes its own lines.
        Thread.Sleep(200)
        If _conts.Plugins.Count = 0 Then
            Thread.Sleep(200)
            Console.WriteLine("No plugin found!")
            Console.WriteLine("Unable to continue without plugin.")
            ' With no plugin the shutdown path runs directly. _SaveSetting is still False, so the
            ' saved settings are left untouched.
            OnCancelKeyPress(Nothing, Nothing)
            Exit Sub
        End If

        ' Repeats device detection until at least one controller is found or the user quits. An
        ' empty line retries, while "q", "Q" or end of input quits.
        While True
            Console.WriteLine("Search Devices...")
            Dim myDetectedCol As DetectedControllerCollection
            myDetectedCol = _conts.GetAllDevices

            If myDetectedCol.Count = 0 Then
                Console.WriteLine("No Controller found!")
                Console.Write("Connect your controller and Press 'Enter' or 'Q' to Quit:")
                Dim myRead As String = Console.ReadLine
                ' ReadLine returns Nothing when standard input is closed or exhausted; that case
                ' is treated like Q so the loop cannot spin forever.
                If myRead Is Nothing OrElse myRead.ToLower = "q" Then
                    OnCancelKeyPress(Nothing, Nothing)
                    Exit Sub
                End If
            Else
                Console.WriteLine(myDetectedCol.Count.ToString & " Device(s) found.")
                Console.WriteLine("")

                'Select Midi PortIn
                If True Then
                    While True
                        ' With ExternalRefresh set, a result of ExternalRefreshRequested hits the
                        ' empty Case below and the While runs again, rebuilding the list from a
                        ' fresh ListPorts.
                        _SelectItemBase = New SelectItemBase(MidiIn.ListPorts, True, "No Midi Port In")
                        _SelectItemBase.ExternalRefresh = True
                        ' The default index is offset by one, with position 0 reserved for the
                        ' no-port choice. For example, a saved port at ListPorts position 2 gives
                        ' DefaultIndex 3. No saved name, or one no longer listed, gives 0.
                        If My.Settings.MidiIn_Name.Length > 0 AndAlso (MidiIn.ListPorts.Contains(My.Settings.MidiIn_Name)) Then
                            _SelectItemBase.DefaultIndex = MidiIn.ListPorts.IndexOf(My.Settings.MidiIn_Name) + 1
                        Else
                            _SelectItemBase.DefaultIndex = 0
                        End If
                        Dim result As SelectedItemBase = _SelectItemBase.Select
                        ' VB Select Case does not fall through, so ExternalRefreshRequested does
                        ' nothing and the loop repeats. Any result not listed ends the loop and
                        ' leaves _CurrentMidiIn as it was.
                        Select Case result.Error
                            Case SelectErrorType.None
                                _CurrentMidiIn = result.itemBase.Name
                                Exit While
                            Case SelectErrorType.Cancelled
                                OnCancelKeyPress(Nothing, Nothing)
                                Exit Sub
                            ' Setup continues with _CurrentMidiIn still empty, so no input port is
                            ' connected later.
                            Case SelectErrorType.NoItemInCollection
                                Console.WriteLine("No Midi In Port Found!")
                                Exit While
                            Case SelectErrorType.ExternalRefreshRequested
                            Case Else
                                Exit While
                        End Select
                    End While
                End If
                'Select Midi PortOut
                If True Then
                    Console.WriteLine("")
                    While True
                        ' Same pattern as the input port, using MidiOut.ListPorts and the
                        ' MidiOut_Name setting.
                        _SelectItemBase = New SelectItemBase(MidiOut.ListPorts, True, "No Midi Port Out")
                        _SelectItemBase.ExternalRefresh = True
                        If My.Settings.MidiOut_Name.Length > 0 AndAlso (MidiOut.ListPorts.Contains(My.Settings.MidiOut_Name)) Then
                            _SelectItemBase.DefaultIndex = MidiOut.ListPorts.IndexOf(My.Settings.MidiOut_Name) + 1
                        Else
                            _SelectItemBase.DefaultIndex = 0
                        End If
                        Dim result As SelectedItemBase = _SelectItemBase.Select
                        Select Case result.Error
                            Case SelectErrorType.None
                                _CurrentMidiOut = result.itemBase.Name
                                Exit While
                            Case SelectErrorType.Cancelled
                                OnCancelKeyPress(Nothing, Nothing)
                                Exit Sub
                            Case SelectErrorType.NoItemInCollection
                                Console.WriteLine("No Midi Out Port Found!")
                                Exit While
                            Case SelectErrorType.ExternalRefreshRequested
                            Case Else
                                Exit While
                        End Select
                    End While
                End If
                ' Select Controller
                Dim selectedCont As SelectedItemBase = Nothing
                If True Then
                    Console.WriteLine("")
                    While True
                        ' The list is rebuilt from GetAllDevices on each pass, so devices plugged
                        ' in since the last pass appear.
                        _SelectItemBase = New SelectItemBase(_conts.GetAllDevices, False, "No Selection")
                        ' Matching by plugin name plus unique identifier is tried first, then by
                        ' name alone, else the first device is preselected. For example, if the
                        ' saved plugin and identifier are gone but the saved name is at index 0,
                        ' DefaultIndex becomes 1.
                        If _conts.GetAllDevices.Contains(My.Settings.CurrentController_PluginName, My.Settings.CurrentController_UniqueIdentifier) Then
                            _SelectItemBase.DefaultIndex = _conts.GetAllDevices.IndexOf(My.Settings.CurrentController_PluginName, My.Settings.CurrentController_UniqueIdentifier) + 1 ' +1 car 0 -> No selection
                        ElseIf _conts.GetAllDevices.Contains(My.Settings.CurrentController_Name) Then
                            _SelectItemBase.DefaultIndex = _conts.GetAllDevices.IndexOf(My.Settings.CurrentController_Name) + 1 ' +1 car 0 -> No selection
                        Else
                            _SelectItemBase.DefaultIndex = 1 ' +1 car 0 -> No selection
                        End If

                        selectedCont = _SelectItemBase.Select
                        Select Case selectedCont.Error
                            Case SelectErrorType.None
                                _CurrentContName = selectedCont.itemBase.Name
                                Exit While
                            Case SelectErrorType.Cancelled
                                OnCancelKeyPress(Nothing, Nothing)
                                Exit Sub
                            ' Unlike the MIDI loops, an empty device list here waits for the user
                            ' and then retries the selection instead of going on.
                            Case SelectErrorType.NoItemInCollection
                                Console.WriteLine("No Controller found!")
                                Console.Write("Connect your controller and Press 'Enter' or 'Q' to Quit:")
                                Dim myRead As String = Console.ReadLine
                                If myRead Is Nothing OrElse myRead.ToLower = "q" Then
                                    OnCancelKeyPress(Nothing, Nothing)
                                    Exit Sub
                                End If
                            Case SelectErrorType.ExternalRefreshRequested
                            Case Else
                                Exit While
                        End Select
                    End While
                End If

                Console.WriteLine("")
                Try
                    ' Turns the detected device into a live controller inside the collection. If
                    ' that throws, the program shuts down before any connection is made.
                    _conts.Add(CType(selectedCont.itemBase, DetectedController))
                Catch ex As Exception
                    AddErrorInfos(Nothing, String.Format("Unable to create controller '{0}'", _CurrentContName), ex)
                    OnCancelKeyPress(Nothing, Nothing)
                    Exit Sub
                End Try

                Thread.Sleep(500)
                Console.WriteLine("")
                ' The controller is fetched back by the name the selection returned, so the added
                ' controller must be findable under the detected item's name.
                Dim myCont As Controller = _conts(_CurrentContName)
                Dim presetCancelled As Boolean = False
                ' Select Preset
                If True Then
                    While True
                        ' The lock covers only building the list and reading Presets. It is
                        ' released before Select, which blocks on user input, and taken again to
                        ' handle the result, so other threads using the controller are not held up
                        ' while the user chooses.
                        SyncLock myCont.SyncRoot
                            _SelectItemBase = New SelectItemBase(myCont.Presets, True, "No Presets")
                            ' Default order of preference: the saved preset name, then the preset
                            ' the controller already has selected, then the first preset, else
                            ' NoDeFaultIndex when there are none. For example, with the saved name
                            ' missing and the controller's selected preset at index 4,
                            ' DefaultIndex is 5.
                            If My.Settings.CurrentController_Presets_PresetSelected_Name.Length > 0 AndAlso (myCont.Presets.Contains(My.Settings.CurrentController_Presets_PresetSelected_Name)) Then
                                _SelectItemBase.DefaultIndex = myCont.Presets.IndexOf(My.Settings.CurrentController_Presets_PresetSelected_Name) + 1
                            ElseIf myCont.Presets.PresetSelected IsNot Nothing Then 'Situation photocopier (mettre à jour les nouveaux changements)
                                _SelectItemBase.DefaultIndex = myCont.Presets.IndexOf(myCont.Presets.PresetSelected) + 1
                            Else
                                If myCont.Presets.Count > 0 Then _SelectItemBase.DefaultIndex = 1 Else _SelectItemBase.DefaultIndex = SelectItemBase.NoDeFaultIndex
                            End If
                        End SyncLock
                        Dim result As SelectedItemBase = _SelectItemBase.Select
                        SyncLock myCont.SyncRoot
                            Select Case result.Error
                                Case SelectErrorType.Cancelled
                                    presetCancelled = True
                                    Exit While
                                ' Having no preset is a valid outcome: both an empty list and an
                                ' explicit no-selection leave _CurrentContPreset empty.
                                Case SelectErrorType.NoItemInCollection, SelectErrorType.NoItemSelected
                                    _CurrentContPreset = ""
                                    Exit While
                                Case SelectErrorType.None
                                    _CurrentContPreset = CType(result.itemBase, ControllerPreset).Name
                                    Exit While
                                Case SelectErrorType.ExternalRefreshRequested
                                Case Else
                                    Exit While
                            End Select
                        End SyncLock
                    End While
                End If
                If presetCancelled Then
                    OnCancelKeyPress(Nothing, Nothing)
                    Exit Sub
                End If
                Console.WriteLine("")

                Dim success As Boolean = False
                ' Ports are connected before the controller, so the MIDI path is in place when the
                ' controller comes up. A connection error on either port raises an event whose
                ' handler runs the shutdown path.
                If _CurrentMidiOut <> "" Then
                    _MidiOut.Connect(_CurrentMidiOut)
                End If

                If _CurrentMidiIn <> "" Then
                    _MidiIn.Connect(_CurrentMidiIn)
                End If

                ' The locks are taken in the order collection, then controller. The preset is
                ' applied before Connect so the controller connects with the chosen preset.
                SyncLock _conts.SyncRoot
                    SyncLock myCont.SyncRoot
                        If _CurrentContName <> "" Then
                            If _CurrentContPreset = "" Then
                                myCont.Presets.PresetSelected = Nothing
                            Else
                                myCont.Presets.PresetSelected = myCont.Presets(_CurrentContPreset)
                            End If

                            Try
                                ' Connect's return value, not merely the absence of an exception,
                                ' sets success. An exception leaves it False.
                                success = myCont.Connect
                            Catch ex As Exception
                                AddErrorInfos(myCont, "Unable to connect.", ex)
                            End Try
                        End If
                    End SyncLock
                End SyncLock

                ' After a failed connect the choices are not saved, so the settings from the
                ' previous run survive.
                _SaveSetting = success

                _CurrentConsoleTitle = String.Format("[Ctrl+C to Quit] TelveFen.NET V{0} CL", My.Application.Info.Version)
                Console.Title = _CurrentConsoleTitle
                Dim myTextAfterOpen As System.IO.TextReader = Console.In

                ' The Ctrl+C handler is attached only here. Before this point, cancellation goes
                ' through the explicit OnCancelKeyPress calls above.
                AddHandler Console.CancelKeyPress, AddressOf OnCancelKeyPress
                AddHandler Microsoft.Win32.SystemEvents.PowerModeChanged, AddressOf OnPowerModeChanged

                ' The main thread only sleeps here. OnCancelKeyPress does the cleanup on the
                ' Ctrl+C thread, and because args.Cancel is never set, the process ends once that
                ' handler returns.
                While True ' CtrlC interrupt for quit
                    Thread.Sleep(500)
                End While
            End If
        End While
        OnCancelKeyPress(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Shared shutdown path for Ctrl+C, cancelled setup and MIDI connection errors; args is Nothing
    ''' except on Ctrl+C. The steps run in this order: remove the power handler, save settings if
    ''' allowed, close ports, disconnect and dispose controllers, dispose ports and collection, then
    ''' flush and stop the timer.
    ''' </summary>
    Public Sub OnCancelKeyPress(ByVal sender As Object, ByVal args As ConsoleCancelEventArgs)
        Console.WriteLine("Prepare for Exit...")
        ' The static flag lets the body run only once. A second call, such as a second Ctrl+C or a
        ' MIDI error raised during shutdown, prints Force Exit and returns at once.
        Static StateCancel As Boolean = False
        If StateCancel Then
            Console.WriteLine("Force Exit...")
            Exit Sub
        End If
        StateCancel = True

        RemoveHandler Microsoft.Win32.SystemEvents.PowerModeChanged, AddressOf OnPowerModeChanged

        ' Each value is written as empty when its object is not connected or not found, so the
        ' next run starts with no default for it.
        If _SaveSetting Then
            Console.WriteLine("Save settings...")
            Try
                ' Save MidiOut
                If _MidiOut IsNot Nothing Then
                    Console.WriteLine("    Midi Out Settings")
                    If _MidiOut.IsConnected Then
                        My.Settings.MidiOut_Name = _MidiOut.Name
                    Else
                        My.Settings.MidiOut_Name = ""
                    End If
                    Console.WriteLine("    Midi Out Setting Saved")
                Else
                    Console.WriteLine("    No Midi Out Setting to Save")
                End If
                ' Save Midiin
                If _MidiIn IsNot Nothing Then
                    Console.WriteLine("    Midi In Setting")
                    If _MidiIn.IsConnected Then
                        My.Settings.MidiIn_Name = _MidiIn.Name
                    Else
                        My.Settings.MidiIn_Name = ""
                    End If
                    Console.WriteLine("    Midi In Setting Saved")
                Else
                    Console.WriteLine("    No Midi In Setting to Save")
                End If

                ' save Controller
                If _conts IsNot Nothing Then
                    ' When the collection does not hold the current name, only the name is kept
                    ' and the plugin, identifier and preset are cleared. The next run can then
                    ' match by name alone, which is the second branch in Main's controller
                    ' selection.
                    If _conts.Contains(_CurrentContName) Then
                        Console.WriteLine("    Controller(" & _CurrentContName & ") Setting")
                        Dim myCont As Controller = _conts(_CurrentContName)
                        If myCont IsNot Nothing Then
                            Console.WriteLine("        Controller(" & _CurrentContName & ") Saving")

                            My.Settings.CurrentController_Name = myCont.Name
                            My.Settings.CurrentController_PluginName = myCont.PluginName
                            My.Settings.CurrentController_UniqueIdentifier = myCont.UniqueIdentifier

                            Console.WriteLine("        Controller(" & _CurrentContName & ") Saved")

                            If myCont.Presets.PresetSelected Is Nothing Then
                                Console.WriteLine("        No Preset to Save")
                                My.Settings.CurrentController_Presets_PresetSelected_Name = ""
                            Else
                                Console.WriteLine("        Preset (" & myCont.Presets.PresetSelected.Name & ") Saving")
                                My.Settings.CurrentController_Presets_PresetSelected_Name = myCont.Presets.PresetSelected.Name
                                Console.WriteLine("        Preset (" & myCont.Presets.PresetSelected.Name & ") Saved")
                            End If
                        Else
                            My.Settings.CurrentController_Name = ""
                            My.Settings.CurrentController_PluginName = ""
                            My.Settings.CurrentController_UniqueIdentifier = ""
                            My.Settings.CurrentController_Presets_PresetSelected_Name = ""
                        End If
                        Console.WriteLine("    Controller(" & _CurrentContName & ") Setting Saved")
                    Else
                        Console.WriteLine("    Controller(" & _CurrentContName & ") Setting")
                        My.Settings.CurrentController_Name = _CurrentContName
                        My.Settings.CurrentController_PluginName = ""
                        My.Settings.CurrentController_UniqueIdentifier = ""
                        Console.WriteLine("        No Preset to Save")
                        My.Settings.CurrentController_Presets_PresetSelected_Name = ""
                        Console.WriteLine("    Controller(" & _CurrentContName & ") Setting Saved")
                    End If
                Else
                    Console.WriteLine("    No Controller Setting to Save (Nothing)")
                End If

                ' All settings are written in one Save. Any failure above is reported and shutdown
                ' continues.
                My.Settings.Save()
            Catch ex As Exception
                Console.WriteLine("Error on Save Settings: " & ex.Message)
            End Try
        End If

        ' Ports are closed before the controllers are disconnected. Each stage has its own Try, so
        ' a failure in one stage does not skip the next.
        Try
            ' Disconning Midi Port
            If _MidiOut IsNot Nothing AndAlso _MidiOut.IsConnected Then
                Console.WriteLine("Disconnecting Midi Out")
                _MidiOut.Close()
                Console.WriteLine("Midi Out Disconnected")
            End If
            If _MidiIn IsNot Nothing AndAlso _MidiIn.IsConnected Then
                Console.WriteLine("Disconnecting Midi In")
                _MidiIn.Close()
                Console.WriteLine("Midi In Disconnected")
            End If
        Catch ex As Exception
            Console.WriteLine("Error on Disconnecting Midis: " & ex.Message)
        End Try

        Try
            ' Disconnect all Cont
            If _conts IsNot Nothing AndAlso _conts.Count > 0 Then
                Console.WriteLine("Disconnecting All Controller")
                _conts.DisconnectDisposeAllDevice()
                Console.WriteLine("All Controller Disconnected")
            End If
        Catch ex As Exception
            Console.WriteLine("Error on Disconnecting Controller: " & ex.Message)
        End Try

        ' Dispose runs whether or not the ports were connected. The fields are then cleared so
        ' later null tests see them as gone.
        Console.WriteLine("Dispose Midis")
        _MidiOut.Dispose()
        _MidiIn.Dispose()
        Console.WriteLine("Midis Disposed")
        _MidiOut = Nothing
        _MidiIn = Nothing

        Console.WriteLine("Controllers Disposing")
        _conts.Dispose()
        Console.WriteLine("Controllers Disposed")

        ' Change(0, Infinite) fires RefreshInfos once more right away and stops the period, so the
        ' shutdown lines queued above get printed. The one-second sleep lets that run finish
        ' before Dispose.
        _timer.Change(0, Timeout.Infinite)
        Thread.Sleep(1000)
        _timer.Dispose()
        _timer = Nothing
        _conts = Nothing

        Console.WriteLine("Exit!")
    End Sub

#Region " Manage Controllers"

#Region " _Conts Controller "
    ''' <summary>
    ''' Collection events are only turned into queue lines. AddInfos keeps them only for the current
    ''' controller.
    ''' </summary>
    Private Sub Conts_ItemAdded(ByVal sender As Object, ByVal e As ItemBaseAddedEventArgs) Handles _conts.ItemBaseAdded
        AddInfos(CType(e.NewItemBase, Controller), "Added")
    End Sub
    Private Sub Conts_ItemRemoved(ByVal sender As Object, ByVal e As ItemBaseRemovedEventArgs) Handles _conts.ItemBaseRemoved
        AddInfos(CType(e.RemovedItemBase, Controller), "Removed")
    End Sub

    Private Sub Conts_ItemsDetected(ByVal sender As Object, ByVal e As ControllerItemsDetectedEventArgs) Handles _conts.ItemsDetected

    End Sub

    Private Sub Conts_Message(ByVal sender As Object, ByVal e As ControllerCollectionMessageEventArgs) Handles _conts.Message
        AddInfos(Nothing, e.Message)
    End Sub

    Private Sub Conts_ErrorMessage(ByVal sender As Object, ByVal e As ControllerCollectionErrorMessageEventArgs) Handles _conts.ErrorMessage
        AddErrorInfos(Nothing, e.Message, e.Exception)
    End Sub

    Private Sub Conts_PluginsLoading(ByVal sender As Object, ByVal e As System.EventArgs) Handles _conts.PluginsLoading
        AddInfos(Nothing, "Search plugins")
    End Sub

    ''' <summary>
    ''' Setting the flag releases the wait loop at the start of Main.
    ''' </summary>
    Private Sub Conts_PluginsLoaded(ByVal sender As Object, ByVal e As System.EventArgs) Handles _conts.PluginsLoaded
        AddInfos(Nothing, "All plugins loaded")
        _PluginsIsloaded = True
    End Sub
#End Region

#Region " Cont Events Controller"
    ''' <summary>
    ''' AddContMsg drops messages from any controller other than the current one.
    ''' </summary>
    Private Sub ContOnMessage(ByVal sender As Object, ByVal e As ControllerMessageEventArgs) Handles _conts.ContMessage
        AddContMsg(CType(sender, Controller), e.Message)
    End Sub

    Private Sub ContOnStateChanged(ByVal sender As Object, ByVal e As ItemBaseStateChangedEventArgs) Handles _conts.ContStateChanged

    End Sub

    ''' <summary>
    ''' Title changes are made directly on the event thread rather than through the queue, so they
    ''' are not delayed by the timer.
    ''' </summary>
    Private Sub ContOnConnected(ByVal sender As Object, ByVal e As EventArgs) Handles _conts.ContConnected
        AddInfos(CType(sender, Controller), "Connected")
        Console.Title = _CurrentConsoleTitle & String.Format(" - {0}: Connected", CType(sender, Controller).Name)
    End Sub

    Private Sub ContOnConnecting(ByVal sender As Object, ByVal e As EventArgs) Handles _conts.ContConnecting
        AddInfos(CType(sender, Controller), "Connecting in progress")
        Console.Title = _CurrentConsoleTitle & String.Format(" - {0}: Connecting", CType(sender, Controller).Name)
    End Sub

    Private Sub ContOnConnectError(ByVal sender As Object, ByVal e As ControllerConnectionErrorEventArgs) Handles _conts.ContConnectionError
        AddErrorInfos(CType(sender, Controller), "Connection Error: State-> " & CType(sender, Controller).State.ToString("g"), e.Exception)
    End Sub

    ''' <summary>
    ''' A name found in ControllersWaitingForAutoConnect marks a disconnect after which the
    ''' collection waits for the device to be plugged in again. The message and title reflect that
    ''' wait.
    ''' </summary>
    Private Sub ContOnDisconnected(ByVal sender As Object, ByVal e As EventArgs) Handles _conts.ContDisconnected
        If _conts.ControllersWaitingForAutoConnect.ContainsKey(CType(sender, Controller).Name) Then
            AddInfos(CType(sender, Controller), "Disconnected - Waiting for Plug!!!")
            Console.Title = _CurrentConsoleTitle & String.Format(" - {0}: Disconnected - Waiting for Plug!!!", CType(sender, Controller).Name)
        Else
            AddInfos(CType(sender, Controller), "Disconnected")
            Console.Title = _CurrentConsoleTitle & String.Format(" - {0}: Disconnected", CType(sender, Controller).Name)
        End If
    End Sub

    Private Sub ContOnDisconnecting(ByVal sender As Object, ByVal e As EventArgs) Handles _conts.ContDisconnecting
        AddInfos(CType(sender, Controller), "Disconnecting")
        Console.Title = _CurrentConsoleTitle & String.Format(" {0}: Disconnecting", CType(sender, Controller).Name)
    End Sub

    ''' <summary>
    ''' The note goes out only if the output port is connected, but it is logged either way. The
    ''' sender's lock is held only while reading its Name for the log text.
    ''' </summary>
    Private Sub ContMidiNoteToOut(ByVal sender As Object, ByVal e As MidiNoteReceivedEventArgs) Handles _conts.ContMidiNoteToOut
        If _MidiOut.IsConnected Then _MidiOut.SendNote(e.newNote)
        If e.Sender Is Nothing Then
            AddMidiOutMsg(String.Format("{0} [{1:G}]", e.newNote, e.SenderEvent))
        Else
            SyncLock e.Sender.SyncRoot
                AddMidiOutMsg(String.Format("{0} [{1}->{2:G}]", e.newNote, e.Sender.Name, e.SenderEvent))
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Only the two plug states print anything; other values of NewPlugState are ignored.
    ''' </summary>
    Private Sub ContOnPlugStateChanged(ByVal sender As Object, ByVal e As ControllerPlugStateChangedEventArgs) Handles _conts.ContPlugStateChanged
        Select Case e.NewPlugState
            Case PlugStateType.IsPlug
                AddInfos(CType(sender, Controller), "Is Plug!")
            Case PlugStateType.IsUnplug
                AddInfos(CType(sender, Controller), "Is Unplug!")
        End Select
    End Sub

#End Region

#End Region

#Region "Manage Midi"

#Region "Midiin Events"
    Private Sub MidiInConnected(ByVal sender As Object, ByVal e As MidiConnectedEventArgs) Handles _MidiIn.Connected
        AddMidiInMsg(String.Format("MidiIn: Connected to '{0}'", e.PortName))
    End Sub

    ''' <summary>
    ''' A connection error on either port ends the program through the shared shutdown path, here on
    ''' the MIDI event thread.
    ''' </summary>
    Private Sub MidiInConnectionError(ByVal sender As Object, ByVal e As MidiErrorEventArgs) Handles _MidiIn.ConnectionError
        AddErrorInfos(Nothing, String.Format("MidiIn: '{0}' Connection Error", CType(sender, MidiIn).Name), e.Exception)
        OnCancelKeyPress(sender, Nothing)
    End Sub

    Private Sub MidiInError(ByVal sender As Object, ByVal e As MidiErrorEventArgs) Handles _MidiIn.MidiError
        AddErrorInfos(Nothing, String.Format("MidiIn: '{0}' Processing Error", e.PortName), e.Exception)
    End Sub


    Private Sub MidiInDisconnected(ByVal sender As Object, ByVal e As MidiDisconnectedEventArgs) Handles _MidiIn.Disconnected
        AddMidiInMsg(String.Format("MidiIn: Disconnected to '{0}'", e.PortName))
    End Sub

    ''' <summary>
    ''' Each incoming note is handed to the collection under its lock, the same lock Main holds
    ''' while connecting. Forwarding therefore does not overlap that step, and it is skipped once
    ''' shutdown has cleared _conts.
    ''' </summary>
    Private Sub MidiInNote(ByVal sender As Object, ByVal e As MidiNoteReceivedEventArgs) Handles _MidiIn.NoteReceived
        If _conts IsNot Nothing Then
            SyncLock _conts.SyncRoot
                _conts.SendMidiNoteIn(e.newNote)
            End SyncLock
        End If
        AddMidiInMsg("MidiIn: " & e.newNote.ToString)

    End Sub
#End Region

#Region "MidiOut Events"
    Private Sub MidiOutConnected(ByVal sender As Object, ByVal e As MidiConnectedEventArgs) Handles _MidiOut.Connected
        AddMidiOutMsg(String.Format("MidiOut: Connected to '{0}'", e.PortName))
    End Sub

    Private Sub MidiOutConnectionError(ByVal sender As Object, ByVal e As MidiErrorEventArgs) Handles _MidiOut.ConnectionError
        AddErrorInfos(Nothing, String.Format("MidiOut: '{0}' Connection Error", e.PortName), e.Exception)
        OnCancelKeyPress(sender, Nothing)
    End Sub
    Private Sub MidiOutDisconnected(ByVal sender As Object, ByVal e As MidiDisconnectedEventArgs) Handles _MidiOut.Disconnected
        AddMidiOutMsg(String.Format("MidiOut: Disconnected to '{0}'", e.PortName))
    End Sub

#End Region

#End Region

#Region "Manage Console"

    ''' <summary>
    ''' A Nothing controller queues the message as is. A message about the current controller is
    ''' prefixed with its name and a colon. Messages about any other controller are dropped.
    ''' </summary>
    Private Sub AddInfos(ByVal Cont As Controller, ByVal msg As String)
        Dim myDat As Date = DateTime.Now
        Dim myStr As String = myDat.ToLongTimeString
        myStr &= "." & Right("000" & myDat.Millisecond, 3)

        SyncLock _msgQueue
            If Cont Is Nothing Then
                _msgQueue.Enqueue(New DateAndMessage(msg))
            ElseIf Cont.Name = _CurrentContName Then
                _msgQueue.Enqueue(New DateAndMessage(Cont.Name & ": " & msg))
            End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' Queues the main message, then one line for each exception down the InnerException chain. For
    ''' example, an exception with one inner exception adds three lines in total. The exception
    ''' lines pass Nothing as the controller, so they are queued even when the main line was
    ''' filtered out.
    ''' </summary>
    Private Sub AddErrorInfos(ByVal Cont As Controller, ByVal msg As String, Optional ByVal ex As Exception = Nothing)
        Dim myExp As Exception = ex
        AddInfos(Cont, msg)
        While myExp IsNot Nothing
            AddInfos(Nothing, " Exeption from " & myExp.Source & ": " & myExp.Message)
            myExp = myExp.InnerException
        End While
    End Sub
    ''' <summary>
    ''' Applies the same name filter as AddInfos but has no Nothing case, so Cont must be set.
    ''' </summary>
    Private Sub AddContMsg(ByVal Cont As Controller, ByVal msg As String)
        If Cont.Name = _CurrentContName Then
            SyncLock _msgQueue
                _msgQueue.Enqueue(New DateAndMessage(Cont.Name & ": " & msg))
            End SyncLock
        End If
    End Sub
    ''' <summary>
    ''' Unlike the controller helpers, the MIDI helpers queue every message without filtering.
    ''' </summary>
    Private Sub AddMidiInMsg(ByVal msg As String)
        SyncLock _msgQueue
            _msgQueue.Enqueue(New DateAndMessage(msg))
        End SyncLock
    End Sub
    Private Sub AddMidiOutMsg(ByVal msg As String)
        SyncLock _msgQueue
            _msgQueue.Enqueue(New DateAndMessage(msg))
        End SyncLock
    End Sub

    ''' <summary>
    ''' The static flag, swapped with Interlocked.Exchange, keeps timer ticks from overlapping: if
    ''' an earlier tick is still printing, the new one returns at once. The Count read outside the
    ''' lock is only a quick test. Each dequeue rechecks inside the lock, and writing happens
    ''' outside the lock so producers are not blocked while the console is written.
    ''' </summary>
    Private Sub RefreshInfos(ByVal stateInfo As Object)
        Static state As Integer = 0
        If Interlocked.Exchange(state, 1) = 1 Then Exit Sub
        If _msgQueue.Count > 0 Then
            While True
                Dim myMsg As DateAndMessage
                SyncLock _msgQueue
                    If _msgQueue.Count < 1 Then Exit While
                    myMsg = _msgQueue.Dequeue
                End SyncLock
                Console.WriteLine(myMsg.ToString)
            End While
        End If
        Interlocked.Exchange(state, 0)
    End Sub
#End Region

#Region "PowerMode"
    ''' <summary>
    ''' Suspend and resume are forwarded to the collection; other modes are ignored. The handler is
    ''' attached only after connection and removed first in OnCancelKeyPress, so it never runs on a
    ''' disposed collection.
    ''' </summary>
    Private Sub OnPowerModeChanged(ByVal Sender As Object, ByVal e As Microsoft.Win32.PowerModeChangedEventArgs)
        Select Case e.Mode
            Case Microsoft.Win32.PowerModes.Suspend
                AddInfos(Nothing, "Prepare Suspend Mode")
                If _conts IsNot Nothing Then
                    _conts.SetPowerModeSuspend()
                End If
            Case Microsoft.Win32.PowerModes.Resume
                AddInfos(Nothing, "Prepare Resume Mode")
                If _conts IsNot Nothing Then
                    _conts.SetPowerModeResume()
                End If
        End Select
    End Sub
#End Region

End Module
