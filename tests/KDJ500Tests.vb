Imports System.IO
Imports System.Threading
Imports TelveFenNET_DLL.Controllers
Imports TelveFenNET_DLL.Actionners.Midi
Imports TelveFenNET_DLL.Actionners.Composants
Imports Xunit

''' <summary>
''' The KDJ500 plug-in as the programs load it (a ControllerCollection reading the plug-in from
''' the output folder), over the FTD2XX stand-in of stubs/ftd2xx: frames the host writes are read
''' back from [dir]/out, frames of the device are appended to [dir]/in.
''' </summary>
Public Class KDJ500Tests
    Implements IDisposable

    Private Const Plugin As String = "KDJ500s"
    Private Const Serial As String = "KDJ00001"
    ' One folder for the whole run: the stand-in reads FTD2XX_STUB_DIR on every call, from its
    ' own threads too, so the variable is set to the same value each time.
    Private Shared ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "kdj500-" & Process.GetCurrentProcess().Id.ToString())
    Private ReadOnly _conts As ControllerCollection
    Private ReadOnly _notes As New List(Of MidiNote)
    Private ReadOnly _messages As New List(Of String)

    Public Sub New()
        Directory.CreateDirectory(_dir)
        File.Delete(Path.Combine(_dir, "unplugged"))
        File.Delete(Path.Combine(_dir, "out"))
        File.WriteAllText(Path.Combine(_dir, "in"), "")
        Environment.SetEnvironmentVariable("FTD2XX_STUB_DIR", _dir)
        ' The plug-in is opened from the program's folder, whatever the current folder is.
        Environment.CurrentDirectory = Path.GetTempPath()
        _conts = New ControllerCollection("Controllers")
        AddHandler _conts.ContMidiNoteToOut, Sub(s, e)
                                                 SyncLock _notes
                                                     _notes.Add(e.NewNote)
                                                 End SyncLock
                                             End Sub
        AddHandler _conts.ContMessage, Sub(s, e)
                                           SyncLock _messages
                                               _messages.Add(e.Message)
                                           End SyncLock
                                       End Sub
        WaitFor(Function() _conts.Plugins.Contains(Plugin))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _conts.Dispose()
    End Sub

    Private Shared Sub WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal timeoutMs As Integer = 10000)
        Dim sw = Diagnostics.Stopwatch.StartNew()
        While Not condition() AndAlso sw.ElapsedMilliseconds < timeoutMs
            Thread.Sleep(20)
        End While
        Assert.True(condition(), "timed out")
    End Sub

    Private Function OutLines() As String()
        Dim outFile = Path.Combine(_dir, "out")
        Return If(File.Exists(outFile), File.ReadAllLines(outFile), New String() {})
    End Function

    Private Sub Feed(ByVal hexLine As String)
        File.AppendAllText(Path.Combine(_dir, "in"), hexLine & vbLf)
    End Sub

    Private Function Connected() As Controller
        _conts.Add(_conts.GetAllDevices().First(Function(d) d.PluginName = Plugin))
        Dim cont = _conts(Plugin, Serial)
        Assert.True(cont.Connect())
        Return cont
    End Function

    ''' <summary>Feeds one device frame and returns the notes the controller sends out for it.</summary>
    Private Function NotesOut(ByVal frame As String) As List(Of String)
        SyncLock _notes
            _notes.Clear()
        End SyncLock
        Feed(frame)
        WaitFor(Function() _notes.Count > 0)
        Thread.Sleep(200)
        SyncLock _notes
            Return _notes.Select(Function(n) String.Format("{0} {1} {2} {3}", n.Function, n.Channel, n.Key, n.Velocity)).ToList()
        End SyncLock
    End Function

    Private Shared Function VirtualLed(ByVal items As IEnumerable, ByVal name As String) As Led
        For Each item In items
            If TypeOf item Is Led AndAlso CType(item, Led).Name = name Then Return CType(item, Led)
            If TypeOf item Is IEnumerable Then
                Dim found = VirtualLed(CType(item, IEnumerable), name)
                If found IsNot Nothing Then Return found
            End If
        Next
        Return Nothing
    End Function

    <Fact>
    Public Sub Device_is_detected_and_listed()
        Dim found = _conts.GetAllDevices().Where(Function(d) d.PluginName = Plugin).ToList()
        Assert.Single(found)
        Assert.Equal(Serial, found(0).UniqueIdentifier)
        Assert.True(found(0).IsPlugged)
    End Sub

    <Fact>
    Public Sub Connect_writes_the_init_frames()
        Dim cont = Connected()
        Assert.Equal(Controller.StateType.Connected, cont.State)
        ' Set mode slave, get mode, firmware requests, encoder settings, buttons and the last pot.
        For Each frame In {"32 01", "31 00", "11 00", "17 00", "13 00", "15 00", "67 04 0F A0 00 40 01", "66 00", "49 00", "47 0C"}
            WaitFor(Function() OutLines().Any(Function(l) l.StartsWith(frame)))
        Next
        ' A product name that fills the frame up to its CRC.
        Feed("10 4B 44 4A 35 30 30")
        WaitFor(Function() _messages.Contains("KDJ_Firmware_Product: KDJ500"))
    End Sub

    ''' <summary>
    ''' Default preset TraktorPro 2, deck A: play is note 16 (Btn_Play_Pause), a jog step up is
    ''' CC 36 at 63 (Enc_PitchBend of TraktorProDefaultPreset), the crossfader is CC 13 with its
    ''' value.
    ''' </summary>
    <Theory>
    <InlineData("51 03 00 00 00 00 00", "NoteOn Chan1 16 127")>
    <InlineData("61 01 00 01 00 00 00", "ControlChange Chan1 36 63")>
    <InlineData("70 00 00 40 00 00 00", "ControlChange Chan1 13 64")>
    Public Sub Device_input_comes_out_as_the_preset_note(ByVal frame As String, ByVal expected As String)
        Connected()
        Assert.Equal({expected}, NotesOut(frame))
    End Sub

    ''' <summary>The Advanced Options panel, once its selection is cleared, lets the controller go.</summary>
    <Fact>
    Public Sub Device_input_goes_on_after_the_options_panel_is_cleared()
        Dim cont = Connected()
        Dim panel As Object = Activator.CreateInstance(GetType(TelveFenNET.UC_Composant))
        panel.ItemBase = cont
        panel.ItemBase = Nothing
        Assert.Equal({"NoteOn Chan1 16 127"}, NotesOut("51 03 00 00 00 00 00"))
        Assert.DoesNotContain("Warning-> Error on Processing FTD2XX Message", _messages)
        panel.Dispose()
    End Sub

    <Fact>
    Public Sub Midi_note_in_switches_the_mapped_led()
        Connected()
        Thread.Sleep(1500)
        ' led_play_A is bit 10 of the LED state in a 45 (set LEDs) frame: bit 2 of byte 1.
        Dim playLedOn = Function(l As String) l.StartsWith("45 ") AndAlso (Convert.ToByte(l.Substring(3, 2), 16) And &H4) <> 0
        Dim before = OutLines().Length
        Assert.False(playLedOn(OutLines().Last(Function(l) l.StartsWith("45 "))))
        _conts.SendMidiNoteIn(New MidiNote(Channel.Chan1, Func.NoteOn, 16, 127))
        WaitFor(Function() OutLines().Skip(before).Any(playLedOn))
    End Sub

    <Fact>
    Public Sub Frame_with_a_bad_crc_is_dropped_and_logged()
        Dim cont = Connected()
        Feed("51 03 00 00 00 00 00 00")
        WaitFor(Function() _messages.Contains("Warning-> CRC Error!"))
        Assert.Equal(0, cont.RealComposants("button_play_A").Value)
    End Sub

    <Fact>
    Public Sub Unplugged_controller_reconnects_when_back()
        Dim cont = Connected()
        cont.AutoReconnect = True
        File.WriteAllText(Path.Combine(_dir, "unplugged"), "")
        WaitFor(Function() cont.State <> Controller.StateType.Connected)
        File.Delete(Path.Combine(_dir, "unplugged"))
        WaitFor(Function() cont.State = Controller.StateType.Connected, 20000)
    End Sub

    <Fact>
    Public Sub Changing_the_preset_changes_the_mapping()
        Dim cont = Connected()
        cont.Presets.PresetSelected = cont.Presets("Traktor 3.4 (Default)")
        ' The base preset keeps the encoder's own notes: 98 on start and stop, 97 up.
        Assert.Equal({"NoteOff Chan1 98 127", "NoteOn Chan1 97 127", "NoteOn Chan1 98 127"}, NotesOut("61 01 00 01 00 00 00"))
    End Sub

    <Fact>
    Public Sub Second_controller_of_the_same_name_gets_a_unique_name()
        _conts.Add(Plugin, Serial)
        _conts.Add(Plugin, "KDJ00002")
        Assert.Equal({"KDJ500", "KDJ500 (2)"}, _conts.Select(Function(c) c.Name).ToArray())
    End Sub

    <Fact>
    Public Sub GetAllDevices_marks_a_controller_of_the_collection_as_plugged()
        _conts.Add(Plugin, Serial)
        Dim found = _conts.GetAllDevices().Where(Function(d) d.UniqueIdentifier = Serial).ToList()
        Assert.Single(found)
        Assert.True(found(0).IsPlugged)
    End Sub

    <Fact>
    Public Sub SendMidiNoteIn_reaches_a_disconnected_controller_only_while_it_waits()
        Dim note As New MidiNote(Channel.Chan1, Func.NoteOn, 16, 127)
        Dim cont = Connected()
        cont.Disconnect()
        _conts.SendMidiNoteIn(note)
        Assert.False(VirtualLed(cont.VirtualComposants, "Led_Play_A").IsOn)
        cont.Connect()
        cont.AutoReconnect = True
        File.WriteAllText(Path.Combine(_dir, "unplugged"), "")
        WaitFor(Function() cont.State = Controller.StateType.Disconnected)
        _conts.SendMidiNoteIn(note)
        Assert.True(VirtualLed(cont.VirtualComposants, "Led_Play_A").IsOn)
    End Sub

End Class
