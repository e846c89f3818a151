Imports System.IO
Imports System.Threading
Imports Xunit
Imports TelveFenNET_DLL.Actionners.Midi

''' <summary>
''' The MIDI ports through the winmm stand-in (libwinmm.so beside the tests), with its port files
''' in a folder of their own.
''' </summary>
Public Class MidiTests

    ''' <summary>
    ''' Built once for the class: StubDir makes the folder and points WINMM_STUB_DIR at it, and
    ''' every test finds its port files there.
    ''' </summary>
    Private Shared ReadOnly PortDir As String = StubDir()

    Private Shared Function StubDir() As String
        ' The process id in the folder's name keeps test processes running at the same time from
        ' sharing port files.
        Dim d As String = Path.Combine(Path.GetTempPath(), "winmm-tests-" & Process.GetCurrentProcess().Id)
        Directory.CreateDirectory(d)
        Environment.SetEnvironmentVariable("WINMM_STUB_DIR", d)
        Return d
    End Function

    <Fact>
    Public Sub OutPortSendsNotesToItsPort()
        Dim ports = MidiOut.ListPorts()
        Assert.Contains("Stub MIDI Out 1", ports.Select(Function(p) p.Name))
        Dim out As New MidiOut()
        Dim closed As String = Nothing
        ' Disconnected is expected from Close below, carrying the port's name.
        AddHandler out.Disconnected, Sub(s, e) closed = e.PortName
        out.Connect("Stub MIDI Out 1")
        Assert.True(out.IsConnected)
        out.SendNote(New MidiNote(Channel.Chan1, Func.NoteOn, &H3C, &H64))
        ' The port's file is named after the port with spaces turned to underscores; its last line
        ' holds the status byte first, then key and velocity.
        Assert.Equal("90 3C 64", File.ReadAllLines(Path.Combine(PortDir, "Stub_MIDI_Out_1.out")).Last())
        out.Close()
        Assert.False(out.IsConnected)
        Assert.Equal("Stub MIDI Out 1", closed)
    End Sub

    <Fact>
    Public Sub InPortRaisesTheNotesFedToIt()
        Dim port As New MidiIn()
        Dim received As New ManualResetEvent(False)
        Dim note As MidiNote = Nothing
        AddHandler port.NoteReceived, Sub(s, e)
                                          note = e.NewNote
                                          received.Set()
                                      End Sub
        port.Connect("Stub MIDI In 2")
        Assert.True(port.IsConnected)
        ' A line appended to the in file is delivered as a note: B3 is ControlChange on Chan4,
        ' followed by controller 7 and value &H5A.
        File.AppendAllText(Path.Combine(PortDir, "Stub_MIDI_In_2.in"), "B3 07 5A" & vbLf)
        Assert.True(received.WaitOne(3000))
        port.Close()
        Assert.Equal(Channel.Chan4, note.Channel)
        Assert.Equal(Func.ControlChange, note.Function)
        Assert.Equal(CByte(7), note.ControlNumber)
        Assert.Equal(CByte(&H5A), note.ControllerValue)
    End Sub

    <Fact>
    Public Sub UnknownPortRaisesConnectionErrorAndStaysClosed()
        Dim port As New MidiIn()
        Dim failed As MidiErrorEventArgs = Nothing
        AddHandler port.ConnectionError, Sub(s, e) failed = e
        ' Connecting to an unknown port doesn't throw here; it raises ConnectionError with the
        ' port name and a MidiConnectionErrorException, and leaves the port closed.
        port.Connect("No Such Port")
        Assert.False(port.IsConnected)
        Assert.Equal("No Such Port", failed.PortName)
        Assert.IsType(Of MidiConnectionErrorException)(failed.Exception)
    End Sub

End Class
