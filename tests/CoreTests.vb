Imports System.Threading
Imports System.Xml
Imports Xunit
Imports TelveFenNET_DLL
Imports TelveFenNET_DLL.Actionners.Midi
Imports TelveFenNET_DLL.Actionners.Composants
Imports TelveFenNET_DLL.Controllers

Public Class CoreTests

    Private Shared Function NotesOf(ByVal comp As Composant, ByVal action As Action) As List(Of MidiNote)
        Dim notes As New List(Of MidiNote)
        Dim handler As EventHandler(Of ComposantChangeEventArgs) = Sub(s, e) notes.Add(e.NewNote)
        AddHandler comp.Change, handler
        action()
        RemoveHandler comp.Change, handler
        Return notes
    End Function

    <Fact>
    Public Sub MidiNotePacksAndUnpacks()
        Dim note As New MidiNote(&H643C91)
        Assert.Equal(Channel.Chan2, note.Channel)
        Assert.Equal(Func.NoteOn, note.Function)
        Assert.Equal(CByte(60), note.Key)
        Assert.Equal(CByte(100), note.Velocity)
        Assert.Equal(&H507B2, New MidiNote(Channel.Chan3, Func.ControlChange, 7, 5).GetDataToSend())
        Assert.Throws(Of InvalidOperationException)(Sub() note.SetResult(New Byte() {&H90, 1}))
    End Sub

    <Fact>
    Public Sub ComposantValueChangesSendTheirNotes()
        Dim fader As New Potentiometer("fader", &HD)
        Dim notes = NotesOf(fader, Sub() fader.SetValue(100))
        Assert.Equal(&H640DB0, notes.Single().GetDataToSend())

        Dim btn As New Button("play", &H2C)
        Assert.Equal(Func.NoteOn, NotesOf(btn, Sub() btn.SetMax()).Single().Function)
        Assert.Equal(Func.NoteOff, NotesOf(btn, Sub() btn.SetMin()).Single().Function)

        Dim enc As New Encoder("jog", 1, 2, 3)
        Assert.Equal(CByte(2), NotesOf(enc, Sub() enc.SetUp()).Last().Key)
        Assert.Equal(CByte(3), NotesOf(enc, Sub() enc.SetDown()).Last().Key)
    End Sub

    <Fact>
    Public Sub LedFollowsNotesIn()
        Dim led As New Led("led", &H2C)
        led.SendMidiNoteIn(New MidiNote(Channel.Chan1, Func.NoteOn, &H2C, 127))
        Assert.True(led.IsOn)
        led.SendMidiNoteIn(New MidiNote(Channel.Chan1, Func.NoteOn, &H2D, 0))
        Assert.True(led.IsOn)
        led.SendMidiNoteIn(New MidiNote(Channel.Chan1, Func.NoteOn, &H2C, 0))
        Assert.False(led.IsOn)
    End Sub

    <Fact>
    Public Sub ExtTimerFiresItsEventsAndStops()
        Dim timer As New ExtTimer("blink")
        timer.Mode = ExtTimer.TimerType.Repeat
        timer.StartOnMode = ExtTimer.StartOnType.Enabled
        timer.StopOnMode = ExtTimer.StopOnType.Disabled
        timer.TimerEvents.Add(New ExtTimerEvent(Composant.EventType.Max, 20))
        timer.TimerEvents.Add(New ExtTimerEvent(Composant.EventType.Min, 20))
        Dim count As Integer = 0
        AddHandler timer.Change, Sub(s, e) Interlocked.Increment(count)
        timer.Enabled = False
        timer.Enabled = True
        Thread.Sleep(300)
        Assert.True(count >= 4, "events fired: " & count)
        timer.Enabled = False
        Thread.Sleep(100)
        Dim stoppedAt As Integer = count
        Thread.Sleep(200)
        Assert.Equal(stoppedAt, count)
        timer.Dispose()
    End Sub

    <Fact>
    Public Sub ItemTreeWrittenAsXmlHoldsItsItems()
        Dim comps As New ComposantCollection("RealComposants")
        comps.Add(New Button("button_play", &H2C))
        comps.Add(New Potentiometer("pot_volume", &HB))
        Dim sb As New System.Text.StringBuilder
        Using w As XmlWriter = XmlWriter.Create(sb)
            w.WriteStartElement("Root")
            XMLHelper.Serializer.CollectionsWriteXml(comps, "Composants", w)
            w.WriteEndElement()
        End Using
        Dim doc As New XmlDocument
        doc.LoadXml(sb.ToString())
        Dim xml As String = doc.OuterXml
        Assert.Contains("button_play", xml)
        Assert.Contains("pot_volume", xml)
    End Sub

End Class
