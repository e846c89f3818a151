' Group is a Composant that holds one ComposantCollection per linked name and selects which of
' them is active; its Value is the 1-based position of the active collection, and 0 means none.
' Adding or removing entries in LinkedComposants creates or drops the matching collection, and
' events from those entries pick a collection by name. Events from LinkedActionComposants and
' matching incoming MIDI notes move the selection by position. Every selection goes through one of
' the two SetActiveComposant overloads, which set Value and ActiveComposants together.
Imports System.Xml

Namespace Actionners
<Serializable()> Public Class Group
    Inherits Composant

    '#Region "Members"
    Private WithEvents _NameAndComposantCollection As NameAndComposantCollection
    Private WithEvents _ActionAndComposantCollection As ActionAndComposantCollection
    ''' <summary>
    ''' Measured in Date ticks of 100 ns, so 20,000,000 ticks is 2 seconds.
    ''' </summary>
    Private Const _DelayWithNoMidiNoteAccepted As Integer = 20000000
    ''' <summary>
    ''' Incoming MIDI notes are acted on only once more than _DelayWithNoMidiNoteAccepted has passed
    ''' since this date.
    ''' </summary>
    Private _DateOfLastRealComposantEvent As Date = Date.MinValue
    ''' <summary>
    ''' Set to True whenever an incoming note triggers an action.
    ''' </summary>
    Private _FirstValueReceived As Boolean = False
    '#End Region

    '#Region "Constructors"
    Public Sub New()
        Me.New("Group", Nothing)
    End Sub

    Public Sub New(ByVal name As String, Optional ByVal parent As ItemBase = Nothing)
        MyBase.New(Composant.ComposantType.Group, name, parent)
        _NameAndComposantCollection = New NameAndComposantCollection
        _NameAndComposantCollection.Parent = Me
        _NameAndComposantCollection.Name = "(LinkedComposants)"
        _ActionAndComposantCollection = New ActionAndComposantCollection
        _ActionAndComposantCollection.Parent = Me
        _ActionAndComposantCollection.Name = "(LinkedActionComposants)"
        ' IOMode Both makes the group accept MIDI input, which _Parent_ReceivedMidiNoteIn checks.
        ' MinValue 0 stands for "no active collection", and MaxValue is derived from Count rather
        ' than stored.
        Me._IOMode = Composant.IOType.Both
        Me._Value = 0
        Me._MinValue = 0
        Me._MaxValue = 0
        Me._ValueResolution = 1
        Me._IsEndless = False
        Me.ActiveComposants = Nothing
        ' The date is set 10 seconds ahead, so notes are ignored for roughly the first 12 seconds
        ' after construction (10 s plus the 2 s delay).
        _DateOfLastRealComposantEvent = DateAdd(DateInterval.Second, 10, Date.Now)
    End Sub
    '#End Region

    '#Region "Properties"
    <Xml.Serialization.XmlIgnore()> _
    Public Overrides Property MaxValue() As Byte
        Get
            ' The range grows and shrinks with the number of collections. With three collections,
            ' Value can be 0 to 3.
            Return Me.Count()
        End Get
        Set(ByVal value As Byte)
            ' Throwing keeps the range tied to membership, so callers cannot move it out of step
            ' with Count.
            Throw New NotSupportedException("Unable to set MaxValue of Groups.")
        End Set
    End Property

    <Xml.Serialization.XmlIgnore()> _
    Public Overrides Property MinValue() As Byte
        Get
            Return MyBase.MinValue
        End Get
        Set(ByVal value As Byte)
            Throw New NotSupportedException("Unable to set MinValue of Groups.")
        End Set
    End Property

    <Xml.Serialization.XmlIgnore()> _
    Public Overrides Property ValueResolution() As Byte
        Get
            Return MyBase.ValueResolution
        End Get
        Set(ByVal value As Byte)
            Throw New NotSupportedException("Unable to set ValueResolution of Groups.")
        End Set
    End Property

    Protected Overrides Sub ChangeValue(ByVal newValue As Integer, Optional ByVal newValueIsRelative As Boolean = False, Optional ByVal eventsToSend As SendStateType = SendStateType.All, Optional ByVal forcedEvents As SendStateType = SendStateType.None)
        MyBase.ChangeValue(newValue, newValueIsRelative, eventsToSend, forcedEvents)
        ' Re-selects the collection at the new Value and clamps it to 0..Count. For example, a
        ' velocity of 100 with three collections ends at 3 if the base has not already clamped it.
        SetActiveComposant(CInt(Me.Value))
    End Sub

    <Xml.Serialization.XmlArray()> _
    Public ReadOnly Property LinkedComposants() As NameAndComposantCollection
        Get
            Return Me._NameAndComposantCollection
        End Get
    End Property

    <Xml.Serialization.XmlArray()> _
    Public ReadOnly Property LinkedActionComposants() As ActionAndComposantCollection
        Get
            Return Me._ActionAndComposantCollection
        End Get
    End Property

    <Xml.Serialization.XmlIgnore()> _
    Public Property LinkedComposant() As Composant
        Get
            ' Always Nothing, and the setter throws. A group links to many composants through
            ' LinkedComposants instead.
            Return Nothing
        End Get
        Set(ByVal value As Composant)
            Throw New Exception("This property is not enable for Composant 'Group'")
        End Set
    End Property
    '#End Region

    '#Region "Methods"

    Private Function GetGroup(ByVal name As String) As ComposantCollection
        ' Linear search in collection order that returns the first collection with the given name,
        ' or Nothing if none matches.
        Dim cc As ComposantCollection = Nothing
        For Each cc In Me
            If cc.Name = name Then Return cc
        Next
        Return Nothing
    End Function

    '#Region "Change value from Midi Events"
    Private Sub _Parent_ReceivedMidiNoteIn(ByVal sender As Object, ByVal e As ItemBaseReceivedMidiNoteEventArgs) Handles _Parent.ReceivedMidiNoteIn
        If Not Me.IsInput Then Return
        Dim RES As NoteEvent.TestNoteType
        ' Evaluated once per note, so every loop below sees the same answer.
        Dim CONDITIONS_ARE_TRUE As Boolean = (Date.Now.Ticks - _DateOfLastRealComposantEvent.Ticks > _DelayWithNoMidiNoteAccepted)
        If Not CONDITIONS_ARE_TRUE Then Return

        ' The seven loops run in a fixed order: Change, Min, Max, Up, Down, Start, Stop. A note
        ' that matches several events applies each of them in that order. In every loop, only a
        ' ConditionAreFalse result from Compare triggers the action.
        For Each CNE As NoteEvent In _NotesIn.FindAll(NoteEvent.EventType.Change)
            RES = CNE.Compare(Me, e.NewNote, 0)
            Select Case RES
                Case NoteEvent.TestNoteType.ConditionAreTrue    'The chanel number are equal, now we look at the note number
                Case NoteEvent.TestNoteType.ConditionAreFalse   'Notes number are equal
                    If CONDITIONS_ARE_TRUE Then
                        Me._FirstValueReceived = True
                        ' Passes SendStateType.None to the base call, but the override then calls
                        ' SetActiveComposant, which re-sends the value with SendStateType.All.
                        Me.ChangeValue(CInt(e.NewNote.Velocity), False, Composant.SendStateType.None, Composant.SendStateType.None)
                    End If
                Case NoteEvent.TestNoteType.MidiNoteIsDifferent 'The chanel are differents
            End Select
        Next
        For Each min As NoteEvent In _NotesIn.FindAll(NoteEvent.EventType.Min)
            RES = min.Compare(Me, e.NewNote, 0)
            Select Case RES
                Case NoteEvent.TestNoteType.ConditionAreTrue    'The chanel number are equal, now we look at the note number
                Case NoteEvent.TestNoteType.ConditionAreFalse   'Notes number are equal
                    If CONDITIONS_ARE_TRUE Then
                        Me._FirstValueReceived = True
                        Me.SetMin(Composant.SendStateType.None)
                    End If
                Case NoteEvent.TestNoteType.MidiNoteIsDifferent 'The chanel are differents
            End Select
        Next
        For Each max As NoteEvent In _NotesIn.FindAll(NoteEvent.EventType.Max)
            RES = max.Compare(Me, e.NewNote, 0)
            Select Case RES
                Case NoteEvent.TestNoteType.ConditionAreTrue    'The chanel number are equal, now we look at the note number
                Case NoteEvent.TestNoteType.ConditionAreFalse   'Notes number are equal
                    If CONDITIONS_ARE_TRUE Then
                        Me._FirstValueReceived = True
                        Me.SetMax(Composant.SendStateType.None)
                    End If
                Case NoteEvent.TestNoteType.MidiNoteIsDifferent 'The chanel are differents
            End Select
        Next
        For Each up As NoteEvent In _NotesIn.FindAll(NoteEvent.EventType.Up)
            RES = up.Compare(Me, e.NewNote, 0)
            Select Case RES
                Case NoteEvent.TestNoteType.ConditionAreTrue    'The chanel number are equal, now we look at the note number
                Case NoteEvent.TestNoteType.ConditionAreFalse   'Notes number are equal
                    If CONDITIONS_ARE_TRUE Then
                        Me._FirstValueReceived = True
                        ' Up and Down pass SendStateType.All, unlike Change, Min and Max.
                        Me.SetUp(Composant.SendStateType.All)
                    End If
                Case NoteEvent.TestNoteType.MidiNoteIsDifferent 'The chanel are differents
            End Select
        Next
        For Each down As NoteEvent In _NotesIn.FindAll(NoteEvent.EventType.Down)
            RES = down.Compare(Me, e.NewNote, 0)
            Select Case RES
                Case NoteEvent.TestNoteType.ConditionAreTrue    'The chanel number are equal, now we look at the note number
                Case NoteEvent.TestNoteType.ConditionAreFalse   'Notes number are equal
                    If CONDITIONS_ARE_TRUE Then
                        Me._FirstValueReceived = True
                        Me.SetDown(Composant.SendStateType.All)
                    End If
                Case NoteEvent.TestNoteType.MidiNoteIsDifferent 'The chanel are differents
            End Select
        Next
        For Each start As NoteEvent In _NotesIn.FindAll(NoteEvent.EventType.Start)
            RES = start.Compare(Me, e.NewNote, 0)
            Select Case RES
                Case NoteEvent.TestNoteType.ConditionAreTrue    'The chanel number are equal, now we look at the note number
                Case NoteEvent.TestNoteType.ConditionAreFalse   'Notes number are equal
                    If CONDITIONS_ARE_TRUE Then
                        Me._FirstValueReceived = True
                        Me.SetStart()
                    End If
                Case NoteEvent.TestNoteType.MidiNoteIsDifferent 'The chanel are differents
            End Select
        Next
        For Each [stop] As NoteEvent In _NotesIn.FindAll(NoteEvent.EventType.Stop)
            RES = [stop].Compare(Me, e.NewNote, 0)
            Select Case RES
                Case NoteEvent.TestNoteType.ConditionAreTrue    'The chanel number are equal, now we look at the note number
                Case NoteEvent.TestNoteType.ConditionAreFalse   'Notes number are equal
                    If CONDITIONS_ARE_TRUE Then
                        Me._FirstValueReceived = True
                        Me.SetStop()
                    End If
                Case NoteEvent.TestNoteType.MidiNoteIsDifferent 'The chanel are differents
            End Select
        Next
    End Sub
    '#End Region

    '#Region "Change value from LinkedComposants Events"
    Private Sub _NameAndComposant_Added(ByVal sender As Object, ByVal e As ItemBaseAddedEventArgs) Handles _NameAndComposantCollection.ItemBaseAdded
        ' Reuses an existing collection with the same name, so duplicate names share one
        ' collection and are not added twice.
        Dim cc As ComposantCollection = Me.GetGroup(e.NewItemBase.Name)
        If cc Is Nothing Then
            cc = New ComposantCollection(e.NewItemBase.Name)
            MyBase.Add(cc)
        End If
        ' The first collection added becomes active. Later ones are added disabled and leave the
        ' current selection unchanged.
        If Me.ActiveComposants Is Nothing Then
            Me.SetActiveComposant(cc.Name)
        Else
            cc.Enabled = False
        End If
    End Sub

    Private Sub _NameAndComposant_Removed(ByVal sender As Object, ByVal e As ItemBaseRemovedEventArgs) Handles _NameAndComposantCollection.ItemBaseRemoved
        Dim cc As ComposantCollection = Me.GetGroup(e.RemovedItemBase.Name)
        If Not cc Is Nothing Then
            ' The removed collection's 1-based position is taken before removal, in the same
            ' numbering as Value.
            Dim removedPosition As Integer = Me.IndexOf(cc) + 1
            Me.Remove(cc)
            ' If the active collection was removed, it is disabled and the selection falls back to
            ' none (Value becomes MinValue).
            If Me.ActiveComposants Is cc Then
                cc.Enabled = False
                Me.SetActiveComposant(0)
            ElseIf removedPosition < CInt(Me.Value) Then
                Me.SetActiveComposant(CInt(Me.Value) - 1)
            End If
        End If
    End Sub

#Region "Set value NAC by Name"
    Private Sub _NameAndComposant_Change(ByVal sender As Object, ByVal e As NameAndComposantChangeEventArgs) Handles _NameAndComposantCollection.Change
        ' Each handler in this region ignores events while the group is disabled, and otherwise
        ' activates the collection whose name is carried by the event.
        If Me.Enabled Then SetActiveComposant(e.Name)
    End Sub

    Private Sub _NameAndComposant_Down(ByVal sender As Object, ByVal e As NameAndComposantChangeEventArgs) Handles _NameAndComposantCollection.Down
        If Me.Enabled Then SetActiveComposant(e.Name)
    End Sub

    Private Sub _NameAndComposant_MaxValueEvent(ByVal sender As Object, ByVal e As NameAndComposantChangeEventArgs) Handles _NameAndComposantCollection.MaxValueEvent
        If Me.Enabled Then SetActiveComposant(e.Name)
    End Sub

    Private Sub _NameAndComposant_MinValueEvent(ByVal sender As Object, ByVal e As NameAndComposantChangeEventArgs) Handles _NameAndComposantCollection.MinValueEvent
        If Me.Enabled Then SetActiveComposant(e.Name)
    End Sub

    Private Sub _NameAndComposant_Start(ByVal sender As Object, ByVal e As NameAndComposantChangeEventArgs) Handles _NameAndComposantCollection.Start
        If Me.Enabled Then SetActiveComposant(e.Name)
    End Sub

    Private Sub _NameAndComposant_Stop(ByVal sender As Object, ByVal e As NameAndComposantChangeEventArgs) Handles _NameAndComposantCollection.Stop
        If Me.Enabled Then SetActiveComposant(e.Name)
    End Sub

    Private Sub _NameAndComposant_Up(ByVal sender As Object, ByVal e As NameAndComposantChangeEventArgs) Handles _NameAndComposantCollection.Up
        If Me.Enabled Then SetActiveComposant(e.Name)
    End Sub
    '#End Region
#End Region

#Region "Set the active ComposantCollection"
    ''' <summary>
    ''' Uses MyBase.ChangeValue rather than Me.ChangeValue, because the override would call
    ''' SetActiveComposant again and loop. An empty name clears the selection.
    ''' </summary>
    Private Sub SetActiveComposant(ByVal name As String)
        If name = "" Then
            MyBase.ChangeValue(Me.MinValue, , Composant.SendStateType.All)
            Me.ActiveComposants = Nothing
        Else
            Dim cc As ComposantCollection = GetGroup(name)
            ' IndexOf is 0-based, so the first collection gives Value 1.
            MyBase.ChangeValue((Me.IndexOf(cc) + 1), , Composant.SendStateType.All)
            Me.ActiveComposants = cc
        End If
    End Sub

    Private Sub SetActiveComposant(ByVal index As Integer)
        ' Clamps the index to 0..Count before use. With Count 3, an index of 5 becomes 3 and an
        ' index of -1 becomes 0.
        If index > Me.Count Then index = Me.Count
        If index < 0 Then index = 0
        If index = 0 Then
            MyBase.ChangeValue(Me.MinValue, , Composant.SendStateType.All)
            Me.ActiveComposants = Nothing
        Else
            ' Index is 1-based, so index - 1 is the position in the collection.
            Dim cc As ComposantCollection = Me(index - 1)
            MyBase.ChangeValue(index, , Composant.SendStateType.All)
            Me.ActiveComposants = cc
        End If
    End Sub
#End Region

#Region "IDisposable Support"
    ''' <summary>
    ''' Guards against clearing the linked collections twice.
    ''' </summary>
    Private disposedValue As Boolean = False ' To detect redundant calls

    ' IDisposable
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' The linked collections are cleared and released only on an explicit Dispose.
                ' Setting disposedValue to True and calling the base Dispose happen on every call.
                Me._NameAndComposantCollection.Clear()
                Me._NameAndComposantCollection = Nothing
                Me._ActionAndComposantCollection.Clear()
                Me._ActionAndComposantCollection = Nothing
            End If
        End If
        Me.disposedValue = True
        MyBase.Dispose(disposing)
    End Sub

    Public Overrides Sub Dispose()
        Me.Dispose(True)
        ' The finalizer is suppressed because Dispose(True) has already released everything.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    Public Overrides Sub WriteXml(ByVal writer As System.Xml.XmlWriter)
        MyBase.WriteXml(writer)
        ' Writes the base element content first, then the LinkedComposants entries under
        ' "LinkedComposants". LinkedActionComposants is not written by this method.
        TelveFenNET_DLL.XMLHelper.Serializer.CollectionsWriteXml(Me.LinkedComposants, "LinkedComposants", writer)
    End Sub
    '#End Region

#Region "CaC Events"
    Private Sub _ActionAndComposantCollection_First(ByVal sender As Object, ByVal e As ActionAndComposantChangeEventArgs) Handles _ActionAndComposantCollection.First
        ' Every handler in this region uses Count as a Boolean, so it does nothing when the group
        ' has no collections. MinValue + 1 is 1, which selects the first collection.
        If Me.Count Then Me.SetActiveComposant(Me.MinValue + 1)
    End Sub

    Private Sub _ActionAndComposantCollection_Last(ByVal sender As Object, ByVal e As ActionAndComposantChangeEventArgs) Handles _ActionAndComposantCollection.Last
        ' MaxValue equals Count, which selects the last collection.
        If Me.Count Then Me.SetActiveComposant(CInt(Me.MaxValue))
    End Sub

    Private Sub _ActionAndComposantCollection_Next(ByVal sender As Object, ByVal e As ActionAndComposantChangeEventArgs) Handles _ActionAndComposantCollection.Next
        If Me.Count Then
            ' Advances one position. At the last collection, the selection wraps to the first only
            ' when IsEndless is set, and otherwise stays where it is. IsEndless starts False in
            ' the constructor.
            If Me.Value < Me.Count Then
                Me.SetActiveComposant(Me.Value + 1)
            ElseIf Me.IsEndless Then
                Me.SetActiveComposant(Me.MinValue + 1)
            End If
        End If
    End Sub

    Private Sub _ActionAndComposantCollection_Previous(ByVal sender As Object, ByVal e As ActionAndComposantChangeEventArgs) Handles _ActionAndComposantCollection.Previous
        If Me.Count Then
            ' From Value 1, stepping back gives 0, which leaves no collection active. Only from 0
            ' with IsEndless set does the selection wrap to Count.
            If Me.Value > Me.MinValue Then
                Me.SetActiveComposant(Me.Value - 1)
            ElseIf Me.IsEndless Then
                Me.SetActiveComposant(CInt(Me.MaxValue))
            End If
        End If
    End Sub

    Private Sub _ActionAndComposantCollection_Direct(ByVal sender As Object, ByVal e As ActionAndComposantChangeEventArgs) Handles _ActionAndComposantCollection.Direct
        ' DirectValue is clamped by SetActiveComposant, so out-of-range values land on 0 or Count.
        If Me.Count Then Me.SetActiveComposant(e.DirectValue)
    End Sub
#End Region

End Class
End Namespace
