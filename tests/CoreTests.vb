Imports System.Threading
Imports System.Xml
Imports Xunit
Imports TelveFenNET_DLL
Imports TelveFenNET_DLL.Actionners
Imports TelveFenNET_DLL.Actionners.Midi
Imports TelveFenNET_DLL.Actionners.Composants
Imports TelveFenNET_DLL.Controllers

Public Class CoreTests

    ''' <summary>
    ''' Collects the NewNote of every Change event the composant raises while the action runs,
    ''' starting from an empty list; the handler is removed afterwards, so later calls on the same
    ''' composant never add to a list already returned.
    ''' </summary>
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
        ' The packed value reads low byte first, as MIDI short messages do: &H91 is status 9
        ' (NoteOn) on channel nibble 1 (Chan2), &H3C is key 60, &H64 is velocity 100.
        Dim note As New MidiNote(&H643C91)
        Assert.Equal(Channel.Chan2, note.Channel)
        Assert.Equal(Func.NoteOn, note.Function)
        Assert.Equal(CByte(60), note.Key)
        Assert.Equal(CByte(100), note.Velocity)
        ' Packing goes the other way: ControlChange (B) on Chan3 (nibble 2) gives &HB2, with
        ' controller 7 and value 5 above it, so &H0507B2.
        Assert.Equal(&H507B2, New MidiNote(Channel.Chan3, Func.ControlChange, 7, 5).GetDataToSend())
        Assert.Throws(Of InvalidOperationException)(Sub() note.SetResult(New Byte() {&H90, 1}))
    End Sub

    <Fact>
    Public Sub ComposantValueChangesSendTheirNotes()
        Dim fader As New Potentiometer("fader", &HD)
        ' One note only: ControlChange on Chan1 (&HB0), controller &H0D from the constructor,
        ' value 100 (&H64), packed as &H640DB0.
        Dim notes = NotesOf(fader, Sub() fader.SetValue(100))
        Assert.Equal(&H640DB0, notes.Single().GetDataToSend())

        Dim btn As New Button("play", &H2C)
        Assert.Equal(Func.NoteOn, NotesOf(btn, Sub() btn.SetMax()).Single().Function)
        Assert.Equal(Func.NoteOff, NotesOf(btn, Sub() btn.SetMin()).Single().Function)

        Dim enc As New Encoder("jog", 1, 2, 3)
        ' The encoder's second and third constructor arguments are the keys of a step up and a
        ' step down; only the last note is checked, so how many notes a step sends is left open.
        Assert.Equal(CByte(2), NotesOf(enc, Sub() enc.SetUp()).Last().Key)
        Assert.Equal(CByte(3), NotesOf(enc, Sub() enc.SetDown()).Last().Key)
    End Sub

    <Fact>
    Public Sub LedFollowsNotesIn()
        Dim led As New Led("led", &H2C)
        ' Velocity 127 on the LED's own key turns it on, velocity 0 on another key leaves it as it
        ' is, and velocity 0 on its own key turns it off.
        led.SendMidiNoteIn(New MidiNote(Channel.Chan1, Func.NoteOn, &H2C, 127))
        Assert.True(led.IsOn)
        led.SendMidiNoteIn(New MidiNote(Channel.Chan1, Func.NoteOn, &H2D, 0))
        Assert.True(led.IsOn)
        led.SendMidiNoteIn(New MidiNote(Channel.Chan1, Func.NoteOn, &H2C, 0))
        Assert.False(led.IsOn)

        ' A note in compared on its velocity, as the TraktorPro loop-length LEDs are.
        led.NotesIn.Clear()
        ' A single rule replaces the defaults: a NoteOn on Chan1 key 9 raises Max when its
        ' velocity differs from 0, so velocity 127 turns the LED on.
        led.NotesIn.Add(New NoteEvent(Composant.EventType.Max, NoteEvent.NoteFuncType.NoteOn, Channel.Chan1, 9, NoteEvent.CompareSourceType.MidiNoteVelocity, NoteEvent.OperationType.AIsDifferentFromB, NoteEvent.CompareSourceType.Value, 0))
        led.SendMidiNoteIn(New MidiNote(Channel.Chan1, Func.NoteOn, 9, 127))
        Assert.True(led.IsOn)
    End Sub

    <Fact>
    Public Sub StartIsSentAgainWhenDisabled()
        Dim btn As New Button("play", &H2C)
        ' The button gets a note out on Start and is put in its start state before
        ' SendStateOnDisabled asks for that state to be raised again on disabling.
        btn.NotesOut.Add(New NoteEvent(Composant.EventType.Start, NoteEvent.NoteFuncType.NoteOn, Channel.Chan1, 5, NoteEvent.CompareSourceType.ComposantValue, NoteEvent.OperationType.AEqualB, NoteEvent.CompareSourceType.MidiNoteVelocity, 0))
        btn.SetStart()
        btn.SendStateOnDisabled = Composant.SendStateType.Start
        Dim events As New List(Of Composant.EventType)
        AddHandler btn.Change, Sub(s, e) events.Add(e.Event)
        btn.Enabled = False
        Assert.Contains(Composant.EventType.Start, events)

        ' And when its parent is disabled.
        Dim root As New ComposantCollection("R")
        root.Add(btn)
        btn.Enabled = True
        events.Clear()
        ' The same Start must come when only the parent is disabled, so the button is enabled
        ' again and the list cleared first.
        root.Enabled = False
        Assert.Contains(Composant.EventType.Start, events)
    End Sub

    <Fact>
    Public Sub ItemTreeKeepsItsChildrenInStepWithTheirParent()
        Dim root As New ComposantCollection("R")
        Dim btn As New Button("play", &H2C)
        root.Add(btn)
        root.Enabled = False

        ' Taken out of its disabled parent, it comes back on, and so do its children, whose root
        ' it now is.
        root.Remove(btn)
        Assert.True(btn.NotesOut.Enabled)
        Assert.Same(btn, btn.NotesOut.RootItemBase)

        root.Enabled = True
        root.Add(btn)
        ' Renaming the button changes the path of every item below it; both the root's lookup and
        ' the button's table of all child items use the new name.
        btn.Name = "cue"
        Assert.Same(btn.NotesOut, root.GetChildItemBase("\\R\cue\Notes Out"))
        Assert.Contains("\\R\cue\Notes Out", btn.GetAllChildsItemBase().Keys)
        ' A name a sibling has is refused, and the item keeps its name and its key.
        Assert.ThrowsAny(Of Exception)(Sub() btn.NotesOut.Name = "Notes In")
        Assert.Same(btn.NotesOut, root.GetChildItemBase(btn.NotesOut.Path))

        btn.Enabled = False
        ' A clone keeps the Enabled value of its source.
        Assert.False(CType(btn.Clone(), Button).Enabled)
    End Sub

    <Fact>
    Public Sub GroupSelectsItsSetsWithinTheirCount()
        Dim grp As New Group("deck")
        For Each name As String In {"A", "B", "C"}
            grp.LinkedComposants.Add(name, NameAndComposant.SelectType.OnMax, Nothing)
        Next
        Dim btn As New Button("shift", 3)
        Dim root As New ComposantCollection("R")
        root.Add(btn)
        root.Add(grp)
        Dim direct As New ActionAndComposant("direct", ActionAndComposant.ActionType.Direct, NameAndComposant.SelectType.OnMax, btn)
        ' The direct action asks for set 10 when the button reaches Max; with only three sets the
        ' value is held at 3, the last set, C.
        direct.DirectValue = 10
        grp.LinkedActionComposants.Add(direct)
        btn.SetMax()
        Assert.Equal(CByte(3), grp.Value)
        Assert.Equal("C", grp.ActiveComposants.Name)

        ' Removing A leaves B and C, so C, still active, becomes set 2; removing C as well leaves
        ' no active set and a value of 0, although B remains.
        grp.LinkedComposants.Remove("A")
        Assert.Equal(CByte(2), grp.Value)
        grp.LinkedComposants.Remove("C")
        Assert.Equal(CByte(0), grp.Value)
        Assert.Null(grp.ActiveComposants)
    End Sub

    <Fact>
    Public Sub ExtTimerFiresItsEventsAndStops()
        Dim timer As New ExtTimer("blink")
        timer.Mode = ExtTimer.TimerType.Repeat
        timer.StartOnMode = ExtTimer.StartOnType.Enabled
        timer.StopOnMode = ExtTimer.StopOnType.Disabled
        timer.TimerEvents.Add(New ExtTimerEvent(Composant.EventType.Max, 20))
        timer.TimerEvents.Add(New ExtTimerEvent(Composant.EventType.Min, 20))
        ' A copy of a timer never started repeats as its source does.
        timer = CType(timer.Clone(), ExtTimer)
        Dim count As Integer = 0
        ' Change comes from the timer's own thread while the test sleeps, so the count goes up
        ' through Interlocked.
        AddHandler timer.Change, Sub(s, e) Interlocked.Increment(count)
        timer.Enabled = False
        timer.Enabled = True
        Thread.Sleep(300)
        Assert.True(count >= 4, "events fired: " & count)
        timer.Enabled = False
        ' The first sleep lets an event already under way finish; the count must then hold still
        ' for another 200 ms, showing StopOnMode Disabled stopped the timer.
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
        ' The collection is written inside a Root element, so the output is one document that
        ' LoadXml can parse.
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

    Private Class Deck
        Inherits Controller
        Public Sub New(ByVal name As String, ByVal id As String)
            MyBase.New("TestPlugin", name, id)
        End Sub
    End Class

    <Fact>
    Public Sub CollectionsReplaceAnItemInItsPlaceAndRemoveOnlyTheirOwn()
        Dim detected As New DetectedControllerCollection()
        detected.Add(New DetectedController("TestPlugin", "A", "1", Controller.StateType.Disconnected, True))
        detected.Add(New DetectedController("TestPlugin", "B", "2", Controller.StateType.Disconnected, True))
        ' Setting the item found by plug-in and id replaces it in its own position, index 0,
        ' instead of appending.
        detected("TestPlugin", "1") = New DetectedController("TestPlugin", "A2", "1", Controller.StateType.Disconnected, True)
        Assert.Equal("A2", detected(0).Name)

        Using conts As New ControllerCollection("Controllers")
            conts.Add(New Deck("A", "1"))
            conts.Add(New Deck("B", "2"))
            conts("TestPlugin", "A", "1") = New Deck("A2", "1")
            Assert.Equal("A2", conts(0).Name)
        End Using

        Dim comps As New ComposantCollection("RealComposants")
        comps.Add(New Button("button_play", &H2C))
        ' Remove of a button that was never added, though a Button like the one held, returns
        ' False.
        Assert.False(comps.Remove(New Button("button_cue", &H2D)))
    End Sub

End Class
