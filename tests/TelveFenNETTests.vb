Imports System.IO
Imports System.Threading
Imports Xunit

' These tests open windows: they need an X display (run them under xvfb-run).
' The tests project has no reference to System.Windows.Forms, so the forms are used late-bound.
<CollectionDefinition("TelveFenNET window", DisableParallelization:=True)>
Public Class TelveFenNETWindowCollection
End Class

''' <summary>
''' The TelveFenNET program started as its Main starts it (My.Application.Run with a command
''' line), on a thread of its own, over the winmm stand-in and its default ports.
''' </summary>
<Collection("TelveFenNET window")>
Public Class TelveFenNETWindowTests
    Implements IDisposable

    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "telvefennet-" & Guid.NewGuid().ToString("N"))
    Private _thread As Thread

    Public Sub New()
        Directory.CreateDirectory(_dir)
        Environment.SetEnvironmentVariable("WINMM_STUB_DIR", _dir)
        Environment.SetEnvironmentVariable("FTD2XX_STUB_DIR", _dir)
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
        ' Each test starts from the default settings (no saved port matches a stand-in port).
        Settings().Reset()
    End Sub

    ''' <summary>
    ''' The forms aren't referenced, so the program's settings object is reached by reflection,
    ''' through the Default property of its My.MySettings type.
    ''' </summary>
    Private Shared Function Settings() As Object
        Return GetType(TelveFenNET.SelectCont).Assembly.GetType("TelveFenNET.My.MySettings").GetProperty("Default").GetValue(Nothing)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_dir, True)
    End Sub

    ''' <summary>
    ''' Polls every 20 ms until the condition holds or the time runs out, then asserts it once more,
    ''' so a timeout fails with "timed out".
    ''' </summary>
    Private Shared Sub WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal timeoutMs As Integer = 10000)
        Dim sw = Diagnostics.Stopwatch.StartNew()
        While Not condition() AndAlso sw.ElapsedMilliseconds < timeoutMs
            Thread.Sleep(20)
        End While
        Assert.True(condition(), "timed out")
    End Sub

    ''' <summary>Starts the program and returns its main window once loaded.</summary>
    Private Function Start(ByVal ParamArray args As String()) As Object
        Dim program As Reflection.Assembly = GetType(TelveFenNET.SelectCont).Assembly
        ' The entry point is invoked with the arguments wrapped in one Object array, since Main
        ' takes a single String array.
        _thread = New Thread(Sub() program.EntryPoint.Invoke(Nothing, New Object() {args}))
        ' Windows Forms needs a single-threaded apartment on its UI thread.
        _thread.SetApartmentState(ApartmentState.STA)
        ' A background thread won't hold the test process open if the program never ends.
        _thread.IsBackground = True
        _thread.Start()
        ' System.Windows.Forms.Application is found through the assembly of SelectCont's base
        ' type, as the tests can't name it.
        Dim formsType As Type = GetType(TelveFenNET.SelectCont).BaseType.Assembly.GetType("System.Windows.Forms.Application")
        Dim window As Object = Nothing
        WaitFor(Function()
                    ' The window is picked from OpenForms by its exact type and counts only once
                    ' it is visible.
                    For Each f As Object In CType(formsType.GetProperty("OpenForms").GetValue(Nothing), IEnumerable)
                        If f.GetType() Is GetType(TelveFenNET.SelectCont) Then window = f
                    Next
                    Return window IsNot Nothing AndAlso CBool(window.Visible)
                End Function)
        ' Load has run; the log timer shows "Application Started!" once it has drained the queue.
        WaitFor(Function() Items(window, "ListBoxInfos").Exists(Function(s) s.EndsWith("Application Started!")))
        Return window
    End Function

    Private Sub Close(ByVal window As Object)
        ' The window is closed on its UI thread, after which Main should return and the thread
        ' end; Join waits up to 20 seconds for that.
        OnUi(window, Function() window.Close())
        Assert.True(_thread.Join(20000), "the program did not end")
    End Sub

    Private Shared Function OnUi(ByVal window As Object, ByVal f As Func(Of Object)) As Object
        ' Control.Invoke runs the function on the window's UI thread and returns its result; every
        ' read and click of a control goes through here.
        Return window.Invoke(f)
    End Function

    Private Shared Function Ctl(ByVal window As Object, ByVal name As String) As Object
        ' Searches the whole control tree by name and takes the first match, so a missing name
        ' throws.
        Return window.Controls.Find(name, True)(0)
    End Function

    Private Shared Function Items(ByVal window As Object, ByVal name As String) As List(Of String)
        ' The item texts are copied on the UI thread, so the returned list can be read from the
        ' test thread.
        Return CType(OnUi(window, Function()
                                      Dim l As New List(Of String)
                                      For Each i As Object In Ctl(window, name).Items
                                          l.Add(i.ToString)
                                      Next
                                      Return l
                                  End Function), List(Of String))
    End Function

    Private Shared Function Prop(ByVal window As Object, ByVal name As String, ByVal member As String) As Object
        Return OnUi(window, Function() CallByName(Ctl(window, name), member, CallType.Get))
    End Function

    Private Shared Sub Click(ByVal window As Object, ByVal name As String)
        OnUi(window, Function() Ctl(window, name).PerformClick())
    End Sub

    <Fact>
    Public Sub StartListsTheMidiPortsOfTheDriver()
        Dim window As Object = Start()
        Try
            Assert.Equal(New String() {"Stub MIDI In 1", "Stub MIDI In 2"}, Items(window, "CBxMidiIn"))
            Assert.Equal(New String() {"Stub MIDI Out 1", "Stub MIDI Out 2"}, Items(window, "CBxMidiOut"))
        Finally
            Close(window)
        End Try
    End Sub

    <Fact>
    Public Sub MidiInAndOutConnectShowNotesAndDisconnect()
        Dim window As Object = Start()
        Try
            Click(window, "BtnMidiInConnect")
            Click(window, "BtnMidiOutConnect")
            ' Each Connect button shows Disconnect once its port is open; this is polled rather
            ' than read once.
            WaitFor(Function() CStr(Prop(window, "BtnMidiInConnect", "Text")) = "Disconnect" AndAlso CStr(Prop(window, "BtnMidiOutConnect", "Text")) = "Disconnect")
            ' The in port's list is locked while connected.
            Assert.False(CBool(Prop(window, "CBxMidiIn", "Enabled")))
            ' A note played on the in port shows in the Midi In log.
            Dim logged As Integer = Items(window, "ListBoxMidiIn").Count
            File.AppendAllText(Path.Combine(_dir, "Stub_MIDI_In_1.in"), "90 3C 64" & vbLf)
            WaitFor(Function() Items(window, "ListBoxMidiIn").Count > logged)
            Click(window, "BtnMidiInConnect")
            Click(window, "BtnMidiOutConnect")
            WaitFor(Function() CStr(Prop(window, "BtnMidiInConnect", "Text")) = "Connect" AndAlso CStr(Prop(window, "BtnMidiOutConnect", "Text")) = "Connect")
            Assert.True(CBool(Prop(window, "CBxMidiIn", "Enabled")))
        Finally
            Close(window)
        End Try
    End Sub

    <Fact>
    Public Sub SettingsSavedOnCloseAreRestoredExceptInSafeMode()
        Dim window As Object = Start()
        ' SelectedIndex is set through CallByName with Let, late-bound on the UI thread; index 1
        ' is Stub MIDI Out 2.
        OnUi(window, Function() CallByName(Ctl(window, "CBxMidiOut"), "SelectedIndex", CallType.Let, 1))
        Click(window, "BtnMidiOutConnect")
        WaitFor(Function() CStr(Prop(window, "BtnMidiOutConnect", "Text")) = "Disconnect")
        ' Closing the program is what saves the chosen, connected port.
        Close(window)
        ' Read the saved file again, as a new process would.
        Settings().Reload()

        window = Start()
        Try
            Assert.Equal("Stub MIDI Out 2", CStr(Prop(window, "CBxMidiOut", "SelectedItem")))
            ' The restored port is connected again at start, so the button turns to Disconnect.
            WaitFor(Function() CStr(Prop(window, "BtnMidiOutConnect", "Text")) = "Disconnect")
        Finally
            Close(window)
        End Try

        window = Start("/safemode")
        Try
            Assert.True(Items(window, "ListBoxInfos").Exists(Function(s) s.EndsWith("SafeMode: On!")))
            ' In safe mode the saved choice is not used: the first port is selected and left
            ' unconnected.
            Assert.Equal("Stub MIDI Out 1", CStr(Prop(window, "CBxMidiOut", "SelectedItem")))
            Assert.Equal("Connect", CStr(Prop(window, "BtnMidiOutConnect", "Text")))
        Finally
            Close(window)
        End Try
    End Sub

    ''' <summary>The KDJ500 plug-in (TelveFenNET_Plugin_DrareBex_KDJ500.dll) over the FTD2XX stand-in.</summary>
    Private Function StartWithTheKDJ500() As Object
        Dim window As Object = Start()
        WaitFor(Function() Items(window, "ComboBox").Count > 0 AndAlso CBool(Prop(window, "Btn_Connect", "Enabled")))
        Return window
    End Function

    <Fact>
    Public Sub ControllerIsListedConnectsAndDisconnects()
        Dim window As Object = StartWithTheKDJ500()
        Try
            Assert.Equal("KDJ500", CStr(Prop(window, "ComboBox", "Text")))
            Click(window, "Btn_Connect")
            WaitFor(Function() CStr(Prop(window, "LblCurrentState", "Text")) = "Connected")
            ' The init frames reached the device (32 01: set the slave mode).
            Assert.Contains("32 01", File.ReadAllText(Path.Combine(_dir, "out")))
            Click(window, "Btn_Connect")
            ' A second click on the same button disconnects.
            WaitFor(Function() CStr(Prop(window, "LblCurrentState", "Text")) = "Disconnected")
        Finally
            Close(window)
        End Try
    End Sub

    ''' <summary>
    ''' Mono raises no SystemEvents.PowerModeChanged on Linux, so the test calls the window's
    ''' handler from its own thread, as SystemEvents would.
    ''' </summary>
    <Fact>
    Public Sub PowerSuspendAndResumeReachTheController()
        Dim window As Object = StartWithTheKDJ500()
        Try
            Click(window, "Btn_Connect")
            WaitFor(Function() CStr(Prop(window, "LblCurrentState", "Text")) = "Connected")
            ' OnPowerModeChanged is private, so it is found by reflection and called with a null
            ' sender.
            Dim onPowerModeChanged As Reflection.MethodInfo = GetType(TelveFenNET.SelectCont).GetMethod("OnPowerModeChanged", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            ' Suspend is expected to disconnect the controller and Resume to connect it again.
            onPowerModeChanged.Invoke(window, New Object() {Nothing, New Microsoft.Win32.PowerModeChangedEventArgs(Microsoft.Win32.PowerModes.Suspend)})
            WaitFor(Function() CStr(Prop(window, "LblCurrentState", "Text")) = "Disconnected")
            onPowerModeChanged.Invoke(window, New Object() {Nothing, New Microsoft.Win32.PowerModeChangedEventArgs(Microsoft.Win32.PowerModes.Resume)})
            WaitFor(Function() CStr(Prop(window, "LblCurrentState", "Text")) = "Connected")
        Finally
            Close(window)
        End Try
    End Sub

End Class

''' <summary>Controller > Informations shows what the controller's GetInformations gives.</summary>
<Collection("TelveFenNET window")>
Public Class TelveFenNETContInfosTests

    ''' <summary>
    ''' A Controller that adds a Deck topic to what the base GetInformations gives.
    ''' </summary>
    Private Class Deck
        Inherits TelveFenNET_DLL.Controllers.Controller
        Public Sub New()
            MyBase.New("TestPlugin", "Deck A", "ID-42")
        End Sub
        Public Overrides Function GetInformations() As Dictionary(Of String, String)
            ' The test expects the base entry built from the id given to MyBase.New to show beside
            ' the added topic.
            Dim infos As Dictionary(Of String, String) = MyBase.GetInformations()
            infos.Add("Deck", "Firmware Version=1.2")
            Return infos
        End Function
    End Class

    <Fact>
    Public Sub ShowsEveryTopicOfGetInformations()
        ' The dialog is never shown; setting Controller alone fills TextBoxInformations.
        Dim dialog As Object = New TelveFenNET.ContInfos()
        Try
            dialog.Controller = New Deck()
            Dim text As String = CStr(dialog.Controls.Find("TextBoxInformations", True)(0).Text)
            Assert.Contains("Unique Identifier=ID-42", text)
            ' A topic shows as its key in brackets, with its value on the next line.
            Assert.Contains("[Deck]" & Environment.NewLine & "Firmware Version=1.2", text)
        Finally
            dialog.Dispose()
        End Try
    End Sub

End Class
