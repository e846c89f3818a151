' NoteEvent ties an event mode of the component it sits under to a MIDI message pattern and to a
' comparison between two value sources. ToMidiNote turns these settings and the component's
' current values into an outgoing note. Compare checks an incoming note against the same settings
' and reports whether channel, function and key match and, if they do, whether the A-to-B
' comparison holds. Both methods lock the event's SyncRoot before the component's. When a property
' changes or the item moves, the event re-registers with its controller's note-in list if it lives
' under the controller's virtual components path. NoteEventCollection holds these items, filters
' them by event mode and clones them deeply.
Imports System.Xml.Serialization
Imports TelveFenNET_DLL.Actionners.Midi
Imports System.ComponentModel

Namespace Actionners
    ''' <summary>Represent a signal event on a component (from MIDI or other actionners)</summary>
    <Serializable()> _
    <TypeConverterAttribute(GetType(ExpandableObjectConverter))> _
    Public Class NoteEvent
      Inherits ItemBase

      ''' <summary>That define the key order & used in the XML Serialization</summary>
      Public Sub New()
        ' XmlSerializer needs a public parameterless constructor. The other constructor chains
        ' here so the base item always starts with the same name.
        MyBase.New("(NoteEvent)")
      End Sub

      ''' <summary>Create all properties</summary>
      Public Sub New(ByVal eventMode As Composants.Composant.EventType, ByVal noteFunc As NoteFuncType, Optional ByVal channel As Midi.Channel = Midi.Channel.Chan1, Optional ByVal keyOrControlNumber As Byte = 0, Optional ByVal compareSourceA As CompareSourceType = CompareSourceType.ComposantValue, Optional ByVal operation As OperationType = OperationType.AEqualB, Optional ByVal compareSourceB As CompareSourceType = CompareSourceType.MidiNoteVelocity, Optional ByVal value As Byte = 0)
        ' The fields are set directly, not through the properties, so OnPropertiesChanged does not
        ' run while the object is being built.
        Me.New()
        _Event = eventMode
        _NoteFunc = noteFunc
        _Chan = channel
        _Key = keyOrControlNumber
        _CompareSourceA = compareSourceA
        _Operation = operation
        _CompareSourceB = compareSourceB
        _Value = value
      End Sub

      ''' <summary>
      ''' The name is hidden from the property grid and left out of the XML. Only the settings below
      ''' are persisted.
      ''' </summary>
      <Browsable(False)> _
      <Xml.Serialization.XmlIgnore()> _
      Public Overrides Property Name() As String
        Get
          Return MyBase.Name
        End Get
        Set(ByVal value As String)
          MyBase.Name = value
        End Set
      End Property

      ''' <summary>Defines if the event is On, On Press, On Release... of a component</summary>
      <Xml.Serialization.XmlAttribute()> _
      <DefaultValueAttribute(GetType(Composants.Composant.EventType), "None")> _
      Public Property EventMode() As Composants.Composant.EventType
        Get
          Return _Event
        End Get
        Set(ByVal Value As Composants.Composant.EventType)
          ' Each setter acts only on a real change. This keeps OnPropertiesChanged from removing
          ' and re-adding the controller's note-in entry when the same value is assigned again.
          If _Event <> Value Then
            _Event = Value
            OnPropertiesChanged()
          End If
        End Set
      End Property
      ''' <summary>What data to compare to "MidiNote.Note"</summary>
      <Xml.Serialization.XmlAttribute()> _
      <System.ComponentModel.DefaultValueAttribute(GetType(CompareSourceType), "ComposantValue")> _
      Public Property CompareSourceA() As CompareSourceType
        Get
          Return _CompareSourceA
        End Get
        Set(ByVal Value As CompareSourceType)
          If _CompareSourceA <> Value Then
            _CompareSourceA = Value
            OnPropertiesChanged()
          End If
        End Set
      End Property
      ''' <summary>What data to compare to "MidiNote.Value"</summary>
      <Xml.Serialization.XmlAttribute()> _
      <System.ComponentModel.DefaultValueAttribute(GetType(CompareSourceType), "MidiNoteVelocity")> _
      Public Property CompareSourceB() As CompareSourceType
        Get
          Return _CompareSourceB
        End Get
        Set(ByVal Value As CompareSourceType)
          If _CompareSourceB <> Value Then
            _CompareSourceB = Value
            OnPropertiesChanged()
          End If
        End Set
      End Property
      ''' <summary>What type of operation comparer to apply to the data</summary>
      <Xml.Serialization.XmlAttribute()> _
      <System.ComponentModel.DefaultValueAttribute(GetType(OperationType), "AEqualB")> _
      Public Property Operation() As OperationType
        Get
          Return _Operation
        End Get
        Set(ByVal Value As OperationType)
          If _Operation <> Value Then
            _Operation = Value
            OnPropertiesChanged()
          End If
        End Set
      End Property
      ''' <summary>The Midi command associated with this note (for a Note Off or Note On Event to happen)</summary>
      <Xml.Serialization.XmlAttribute()> _
      <System.ComponentModel.DefaultValueAttribute(GetType(NoteFuncType), "NoMidiNote")> _
      Public Property NoteFunc() As NoteFuncType
        Get
          Return _NoteFunc
        End Get
        Set(ByVal Value As NoteFuncType)
          If _NoteFunc <> Value Then
            _NoteFunc = Value
            OnPropertiesChanged()
          End If
        End Set
      End Property
      ''' <summary>The midi channel associated to NoteFunc (for a Note Off or Note On Event to happen)</summary>
      <Xml.Serialization.XmlAttribute()> _
      <DefaultValueAttribute(GetType(Midi.Channel), "Chan1")> _
      Public Property Channel() As Midi.Channel
        Get
          Return _Chan
        End Get
        Set(ByVal Value As Midi.Channel)
          If _Chan <> Value Then
            _Chan = Value
            OnPropertiesChanged()
          End If
        End Set
      End Property
      ''' <summary>Value if one "comparesourcetype = value"</summary>
      <Xml.Serialization.XmlAttribute()> _
      <DefaultValueAttribute(GetType(Byte), "0")> _
      Public Property Value() As Byte
        Get
          Return _Value
        End Get
        Set(ByVal Value As Byte)
          If _Value <> Value Then
            _Value = Value
            OnPropertiesChanged()
          End If
        End Set
      End Property

      ''' <summary>Key or control number of the midi note</summary>
      <Xml.Serialization.XmlAttribute()> _
      <DefaultValueAttribute(GetType(Byte), "0")> _
      Public Property KeyOrControlNumber() As Byte
        Get
          Return _Key
        End Get
        Set(ByVal Value As Byte)
          If _Key <> Value Then
            _Key = Value
            OnPropertiesChanged()
          End If
        End Set
      End Property

      ''' <summary>
      ''' Only ToMidiNote reads the A speed mode. It uses it to raise or lower the built velocity by
      ''' the speed argument.
      ''' </summary>
      <Xml.Serialization.XmlAttribute()> _
      <System.ComponentModel.DefaultValueAttribute(GetType(SpeedUseType), "None")> _
       Public Property SpeedUseModeSourceA() As SpeedUseType
        Get
          Return _SpeedUseModeSourceA
        End Get
        Set(ByVal Value As SpeedUseType)
          If _SpeedUseModeSourceA <> Value Then
            _SpeedUseModeSourceA = Value
            OnPropertiesChanged()
          End If
        End Set
      End Property

      <Xml.Serialization.XmlAttribute()> _
      <System.ComponentModel.DefaultValueAttribute(GetType(SpeedUseType), "None")> _
      Public Property SpeedUseModeSourceB() As SpeedUseType
        Get
          Return _SpeedUseModeSourceB
        End Get
        Set(ByVal Value As SpeedUseType)
          If _SpeedUseModeSourceB <> Value Then
            _SpeedUseModeSourceB = Value
            OnPropertiesChanged()
          End If
        End Set
      End Property

      ''' <summary>Build a midi note from this event</summary>
      ''' <returns>Midi note or nothing if no midi note is defined</returns>
      Public Function ToMidiNote(ByVal Comp As Composants.Composant, Optional ByVal DeltaValue As Byte = 0, Optional ByVal speed As Byte = 0) As Midi.MidiNote
        ' The note starts with function and velocity 0. Channel and key come from the settings,
        ' and the selects below fill in the rest.
        Dim s As Midi.MidiNote = New Midi.MidiNote(_Chan, 0, _Key, 0)

        ' The event's lock is taken before the component's, the same order Compare uses. Compare
        ' calls this method while already holding both locks, and Monitor locks are reentrant.
        SyncLock SyncRoot
          SyncLock Comp.SyncRoot
            ' NoMidiNote clears the note, so the method returns Nothing before any component value
            ' is read.
            Select Case _NoteFunc
              Case NoteFuncType.NoteOn
                s.Function = midi.Func.NoteOn
              Case NoteFuncType.NoteOff
                s.Function = midi.Func.NoteOff
              Case NoteFuncType.ControlChange
                s.Function = midi.Func.ControlChange
              Case NoteFuncType.NoMidiNote
                s = Nothing
            End Select


            If s Is Nothing Then
              ToMidiNote = Nothing
              Exit Function
            End If

            ' Only source A sets the velocity of a built note. Source B and the operation take
            ' part only in Compare.
            Select Case _CompareSourceA
              Case CompareSourceType.ComposantMaxValue
                s.Velocity = Comp.MaxValue
              Case CompareSourceType.ComposantMiddleValue
                s.Velocity = (Comp.MaxValue + Comp.MinValue) / 2
              Case CompareSourceType.ComposantMinValue
                s.Velocity = Comp.MinValue
              Case CompareSourceType.ComposantValue
                s.Velocity = Comp.Value
              Case CompareSourceType.ComposantDeltaValue
                s.Velocity = DeltaValue
              Case CompareSourceType.MidiMaxValue
                s.Velocity = 127
              Case CompareSourceType.MidiMiddleValue
                ' 127 / 2 is the floating value 63.5. It is converted when stored into Velocity.
                s.Velocity = 127 / 2
              Case CompareSourceType.MidiMinValue
                s.Velocity = 0
              ' There is no incoming note here whose velocity could be read, so no note can be
              ' built. Compare builds its own test note for such events.
              Case CompareSourceType.MidiNoteVelocity
                'NA -> Not possible
                ToMidiNote = Nothing
                Exit Function
              Case CompareSourceType.Value
                s.Velocity = _Value
            End Select

            ' The speed is applied after the velocity source is chosen. It is clamped into the
            ' MIDI range 0 to 127.
            Select Case _SpeedUseModeSourceA
              Case NoteEvent.SpeedUseType.AddSpeed
                ' The test is done in Integer, so a sum or difference outside the byte range is
                ' caught before it is stored. For example, velocity 100 with speed 20 gives 120,
                ' and with speed 40 it gives 140, which clamps to 127.
                If (CInt(s.Velocity) + speed) < 127 Then
                  s.Velocity = s.Velocity + speed
                Else
                  s.Velocity = 127
                End If
              Case NoteEvent.SpeedUseType.SoustractSpeed
                ' For example, velocity 30 with speed 40 gives -10, which fails the test and
                ' stores 0. A result of exactly 0 also takes the Else branch and stores 0.
                If (CInt(s.Velocity) - speed) > 0 Then
                  s.Velocity = s.Velocity - speed
                Else
                  s.Velocity = 0
                End If
              Case NoteEvent.SpeedUseType.None
                'Nothing 
            End Select

            ToMidiNote = s

          End SyncLock
        End SyncLock

      End Function

      ''' <summary>
      ''' The text describes the event for display. With default settings it reads "Ev: None
      ''' [ComposantValue=MidiNoteVelocity]".
      ''' </summary>
      Public Overrides Function ToString() As String
        Dim res As String = ""

        SyncLock SyncRoot
          ' The "g" format writes the enum member's name. An undefined numeric value comes out as
          ' its number instead.
          res += "Ev: " + _Event.ToString("g")
          res += " [" + _CompareSourceA.ToString("g")
          Select Case _Operation
            Case OperationType.AEqualB
              res += "="
            Case OperationType.AGreaterOrEqualThanB
              res += ">="
            Case OperationType.AGreaterThanB
              res += ">"
            Case OperationType.ALessOrEqualThanB
              res += "<="
            Case OperationType.ALessThanB
              res += "<"
            Case OperationType.AIsDifferentFromB
              res += "<>"
            Case Else
              res += "(?)" + _Operation.ToString("g")
          End Select
          ' The empty string adds nothing. Source B directly follows the operator symbol.
          res += "" + _CompareSourceB.ToString("g") + "]"

          ' NoMidiNote adds no MIDI part. Note On and Note Off print a "Key:" label, while Control
          ' Change prints the controller number without a label.
          Select Case _NoteFunc
            Case NoteFuncType.NoMidiNote
            Case NoteFuncType.NoteOn
              res += " NOn "
              res += " Key: " + _Key.ToString
              res += " " + _Chan.ToString("g")
            Case NoteFuncType.NoteOff
              res += " NOff "
              res += " Key: " + _Key.ToString
              res += " " + _Chan.ToString("g")
            Case NoteFuncType.ControlChange
              res += " CC "
              res += _Key.ToString
              res += " " + _Chan.ToString("g")
          End Select

          ToString = res
        End SyncLock
      End Function

      ''' <summary>Compare a note with this event to find if it match ...</summary>
      ''' <param name="Note">Midi note to compare (with "ControllerNote" in Note.Note)</param>
      ''' <param name="Comp">Controller object</param>
      ''' <returns>What type of comparaison result is obtained</returns>
      Public Function Compare(ByVal Comp As Composants.Composant, ByVal Note As Midi.MidiNote, Optional ByVal DeltaValue As Integer = 0) As TestNoteType
        ' Both values are Bytes, so every source is converted to 0 to 255 before the operators
        ' below compare them.
        Dim value1 As Byte
        Dim value2 As Byte

        SyncLock SyncRoot
          SyncLock Comp.SyncRoot
            ' Only the channel, function and key of this test note are used. The velocity is
            ' worked out again below from both sources, and DeltaValue is not passed here, so it
            ' plays no part in the test note.
            Dim testValue As Midi.MidiNote = ToMidiNote(Comp)
            ' ToMidiNote returns Nothing when source A is the incoming velocity. In that case the
            ' pattern note is built here with the same channel, key and function mapping, so such
            ' events can still match.
            If testValue Is Nothing AndAlso _CompareSourceA = CompareSourceType.MidiNoteVelocity AndAlso _NoteFunc <> NoteFuncType.NoMidiNote Then
              testValue = New Midi.MidiNote(_Chan, 0, _Key, 0)
              Select Case _NoteFunc
                Case NoteFuncType.NoteOn
                  testValue.Function = Midi.Func.NoteOn
                Case NoteFuncType.NoteOff
                  testValue.Function = Midi.Func.NoteOff
                Case NoteFuncType.ControlChange
                  testValue.Function = Midi.Func.ControlChange
              End Select
            End If
            ' If the event has no MIDI note or no note is given, the result is "different" rather
            ' than "false". Callers can then tell "not this event" from "condition failed".
            If testValue Is Nothing Or Note Is Nothing Then
              Compare = TestNoteType.MidiNoteIsDifferent
              Exit Function
            End If
            ' The sources are evaluated only when channel, function and key all equal the incoming
            ' note's. Velocity plays no part in matching.
            If testValue.Channel = Note.Channel And testValue.Function = Note.Function And testValue.Key = Note.Key Then

              'Define source A
              Select Case _CompareSourceA
                Case NoteEvent.CompareSourceType.ComposantMaxValue
                  value1 = Comp.MaxValue
                Case NoteEvent.CompareSourceType.ComposantMiddleValue
                  ' For example, MinValue 0 and MaxValue 127 give 63.5. Storing that into a Byte
                  ' rounds half to even, so value1 becomes 64. MinValue 10 and MaxValue 20 give
                  ' 15.
                  value1 = (Comp.MaxValue + Comp.MinValue) / 2
                Case NoteEvent.CompareSourceType.ComposantMinValue
                  value1 = Comp.MinValue
                Case NoteEvent.CompareSourceType.ComposantValue
                  value1 = Comp.Value
                Case NoteEvent.CompareSourceType.ComposantDeltaValue
                  value1 = DeltaValue
                Case NoteEvent.CompareSourceType.MidiMaxValue
                  value1 = 127
                Case NoteEvent.CompareSourceType.MidiMiddleValue
                  ' 63.5 rounds half to even when stored into the Byte, so this middle value is
                  ' 64.
                  value1 = 127 / 2
                Case NoteEvent.CompareSourceType.MidiMinValue
                  value1 = 0
                Case NoteEvent.CompareSourceType.MidiNoteVelocity
                  ' Only Compare can use the incoming note's velocity as a source. This is where
                  ' MidiNoteVelocity differs from ToMidiNote.
                  value1 = Note.Velocity
                Case NoteEvent.CompareSourceType.Value
                  value1 = _Value
              End Select

              'Define source B
              Select Case _CompareSourceB
                Case NoteEvent.CompareSourceType.ComposantMaxValue
                  value2 = Comp.MaxValue
                Case NoteEvent.CompareSourceType.ComposantMiddleValue
                  value2 = (Comp.MaxValue + Comp.MinValue) / 2
                Case NoteEvent.CompareSourceType.ComposantMinValue
                  value2 = Comp.MinValue
                Case NoteEvent.CompareSourceType.ComposantValue
                  value2 = Comp.Value
                Case NoteEvent.CompareSourceType.ComposantDeltaValue
                  value2 = DeltaValue
                Case NoteEvent.CompareSourceType.MidiMaxValue
                  value2 = 127
                Case NoteEvent.CompareSourceType.MidiMiddleValue
                  value2 = 127 / 2
                Case NoteEvent.CompareSourceType.MidiMinValue
                  value2 = 0
                Case NoteEvent.CompareSourceType.MidiNoteVelocity
                  value2 = Note.Velocity
                Case NoteEvent.CompareSourceType.Value
                  value2 = _Value
              End Select

              'Compare A to B
              Select Case _Operation
                Case NoteEvent.OperationType.AEqualB
                  If value1 = value2 Then
                    Compare = NoteEvent.TestNoteType.ConditionAreTrue
                    Exit Function
                  End If
                Case NoteEvent.OperationType.AGreaterOrEqualThanB
                  If value1 >= value2 Then
                    Compare = NoteEvent.TestNoteType.ConditionAreTrue
                    Exit Function
                  End If
                Case NoteEvent.OperationType.AGreaterThanB
                  If value1 > value2 Then
                    Compare = NoteEvent.TestNoteType.ConditionAreTrue
                    Exit Function
                  End If
                Case NoteEvent.OperationType.ALessOrEqualThanB
                  If value1 <= value2 Then
                    Compare = NoteEvent.TestNoteType.ConditionAreTrue
                    Exit Function
                  End If
                Case NoteEvent.OperationType.ALessThanB
                  If value1 < value2 Then
                    Compare = NoteEvent.TestNoteType.ConditionAreTrue
                    Exit Function
                  End If
                Case NoteEvent.OperationType.AIsDifferentFromB
                  If value1 <> value2 Then
                    Compare = NoteEvent.TestNoteType.ConditionAreTrue
                    Exit Function
                  End If

                ' An operation value outside the enum counts as a failed condition, not as a
                ' different note.
                Case Else
                  Compare = NoteEvent.TestNoteType.ConditionAreFalse
                  Exit Function

              End Select

              ' This is reached when the chosen operation's test was false.
              Compare = NoteEvent.TestNoteType.ConditionAreFalse
              Exit Function

            End If

            ' This is reached only when the channel, function or key differs from the event's
            ' pattern.
            Compare = NoteEvent.TestNoteType.MidiNoteIsDifferent
          End SyncLock
        End SyncLock

      End Function

#Region "Clone & MemberwiseClone"

      ''' <summary>
      ''' The fields are copied directly, so the copy's setters and OnPropertiesChanged do not run.
      ''' The component, controller and registration flags are not copied. The copy fills them in
      ''' only through its own ParentAndPathChanged handling.
      ''' </summary>
      Public Overrides Function Clone() As Object
        Dim newNote As ItemBase = New NoteEvent

        SyncLock SyncRoot
          MyBase.CloneDataTo(newNote)

          ' The cast is needed because newNote is typed as ItemBase, while the private fields
          ' belong to NoteEvent.
          With CType(newNote, NoteEvent)
            ._Event = _Event
            ._NoteFunc = _NoteFunc
            ._Chan = _Chan
            ._Key = _Key
            ._Value = _Value
            ._CompareSourceA = _CompareSourceA
            ._CompareSourceB = _CompareSourceB
            ._Operation = _Operation
            ._SpeedUseModeSourceA = _SpeedUseModeSourceA
            ._SpeedUseModeSourceB = _SpeedUseModeSourceB
          End With
        End SyncLock

        Clone = newNote
      End Function
#End Region

      ''' <summary>Source of data to compare</summary>
      Public Enum CompareSourceType
        ''' <summary>
        ''' Numbering starts at 1, so a zero value of this enum matches no member and no case in the
        ''' selects.
        ''' </summary>
        ComposantValue = 1
        ComposantMinValue
        ComposantMiddleValue
        ComposantMaxValue
        ComposantDeltaValue
        MidiNoteVelocity
        MidiMinValue
        MidiMiddleValue
        MidiMaxValue
        Value
      End Enum
      ''' <summary>operations place</summary>
      Public Enum OperationType
        AEqualB
        AGreaterThanB
        AGreaterOrEqualThanB
        ALessThanB
        ALessOrEqualThanB
        AIsDifferentFromB
      End Enum
      ''' <summary>Midi note Note or Midi note Function</summary>
      Public Enum NoteFuncType As Byte
        ''' <summary>
        ''' The non-zero values are the high nibbles of the MIDI status bytes: 8 for Note Off, 9 for
        ''' Note On and B for Control Change.
        ''' </summary>
        NoMidiNote = 0
        NoteOn = &H9
        NoteOff = &H8
        ControlChange = &HB
      End Enum

      ''' <summary>Result type for a test compare</summary>
      Public Enum TestNoteType
        ''' <summary>
        ''' The numbers give callers a fixed order: true, false, then a note that does not match at
        ''' all.
        ''' </summary>
        ConditionAreTrue = 0
        ConditionAreFalse = 1
        MidiNoteIsDifferent = 2
      End Enum

      ''' <summary>
      ''' None leaves the velocity unchanged. The other two add or subtract the speed argument of
      ''' ToMidiNote, clamped to 0 to 127.
      ''' </summary>
      Public Enum SpeedUseType
        None
        AddSpeed
        SoustractSpeed
      End Enum

      Private WithEvents _Parent As ItemBase

      ''' <summary>Event that occurs on the component ("OnClick" for example)</summary>
      Private _Event As Composants.Composant.EventType = Composants.Composant.EventType.None

      ''' <summary>Data that will be compared to the note "comparesourceB"</summary>
      Private _NoteFunc As NoteFuncType = NoteFuncType.NoMidiNote

      ''' <summary>Note Midi Chan</summary>
      Private _Chan As Midi.Channel = Midi.Channel.Chan1

      ''' <summary>If Midi Note... Note</summary>
      Private _Key As Byte = 0

      ''' <summary>Used if comp.value is it's source</summary>
      Private _Value As Byte = 0

      ''' <summary>First data source to compare</summary>
      Private _CompareSourceA As CompareSourceType = CompareSourceType.ComposantValue

      ''' <summary>Second data source to compare</summary>
      Private _CompareSourceB As CompareSourceType = CompareSourceType.MidiNoteVelocity

      ''' <summary>Operation type associated with this compare</summary>
      Private _Operation As OperationType = OperationType.AEqualB

      ''' <summary>
      ''' This A mode is the one ToMidiNote applies. Both modes are persisted and cloned.
      ''' </summary>
      Private _SpeedUseModeSourceA As SpeedUseType = SpeedUseType.None

      Private _SpeedUseModeSourceB As SpeedUseType = SpeedUseType.None

      ''' <summary>
      ''' These are cached from the parent chain on every parent or path change. OnPropertiesChanged
      ''' uses them to refresh the controller's registration.
      ''' </summary>
      Private _Composant As Composants.Composant = Nothing
      Private _Controller As TelveFenNET_DLL.Controllers.Controller = Nothing

      ''' <summary>
      ''' Both flags are true only while this event is registered with the controller as a virtual
      ''' component's note-in.
      ''' </summary>
      Private _IsNoteIn As Boolean = False

      Private _IsVirtualComposant As Boolean = False

      ''' <summary>
      ''' The old registration is removed first, and then the cached component and controller are
      ''' recomputed. The event registers again only if it is still in its component's NotesIn and
      ''' its path lies under the controller's virtual components path.
      ''' </summary>
      Private Sub OnParentAndPathChanged(ByVal sender As Object, ByVal e As ItemBaseParentAndPathChangedEventArgs) Handles Me.ParentAndPathChanged
        SyncLock SyncRoot
          ' A Static local in an instance method keeps its value per instance between calls. It
          ' stores the path used at registration, so the entry can still be removed after Path has
          ' changed.
          Static fileName As String = Path

          _Parent = e.NewParent

          ' The previous component and controller are kept, because the old entry must be removed
          ' from the controller that held it, not from the new one.
          Dim oldComp As Composants.Composant = _Composant
          Dim oldControler As Controllers.Controller = _Controller

          ' The nearest ancestor of type Composant becomes the owner. If there is none, the field
          ' becomes Nothing and no registration happens.
          _Composant = GetFirstParentWithType(GetType(Composants.Composant))
          If _Parent Is Nothing Then
            _Controller = Nothing
          Else
            _Controller = _Parent.Controller
          End If

          ' Removal happens only if the event had been registered as a virtual note-in under both
          ' an old component and an old controller.
          If Not oldComp Is Nothing AndAlso Not oldControler Is Nothing And _IsNoteIn And _IsVirtualComposant Then
            oldControler.RemoveNotesIn(fileName)
          End If

          ' The flags are reset before they are recomputed, so a move out of the virtual path
          ' leaves the event unregistered.
          _IsNoteIn = False
          _IsVirtualComposant = False

          If Not _Composant Is Nothing Then
            If _Composant.NotesIn.Contains(Me) Then
              If Not _Controller Is Nothing Then
                ' Only events stored under the controller's virtual components subtree are
                ' registered as note-ins.
                If Path.StartsWith(_Controller.VirtualComposants.Path) Then
                  _IsNoteIn = True
                  _IsVirtualComposant = True
                  ' The registration path is remembered so the next call can remove the entry
                  ' under this exact key.
                  fileName = Path
                  _Controller.AddNotesIn(_Composant, Me)
                End If
              End If
            Else
              ' Clearing this flag stops OnPropertiesChanged from re-registering the event.
              ' Both flags were already cleared above.
              _IsNoteIn = False
            End If
          End If
        End SyncLock
      End Sub
      ''' <summary>If a property changes, update the "NotesIn" of the controller if it's a virtual composant</summary>
      Private Sub OnPropertiesChanged()
        ' This does nothing unless the event is currently registered. The controller's entry is
        ' replaced so it reflects the new property values.
        If Me._IsNoteIn Then
          If Not _Composant Is Nothing Then
            If _Composant.NotesIn.Contains(Me) Then
              If Not _Controller Is Nothing Then
                ' The entry is removed by the current Path and then added again with this event
                ' and its component.
                _Controller.RemoveNotesIn(Path)
                _Controller.AddNotesIn(_Composant, Me)
              End If
            End If
          End If
        End If
      End Sub
    End Class

    ''' <summary>
    ''' NoteEventCollection holds the NoteEvents of one owner. It can filter them by component event
    ''' mode and clone them along with their items.
    ''' </summary>
    <Serializable()> _
<TypeConverterAttribute(GetType(ExpandableObjectConverter))> _
   Public Class NoteEventCollection
      Inherits ItemBaseCollection(Of NoteEvent)

      Public Sub New()
        MyClass.New("(NoteEventCollection)")
      End Sub
      Public Sub New(ByVal name As String)
        MyBase.New(name)
        ' AutoName is turned on for each collection built through either constructor.
        MyBase.AutoName = True
      End Sub

      ''' <summary>
      ''' A new list is returned, so callers can change it without touching the collection. The
      ''' collection's lock is held for the whole scan, and each item's lock is held while its mode
      ''' is read.
      ''' </summary>
      Public Overloads Function FindAll(ByVal ev As Composants.Composant.EventType) As IList(Of NoteEvent)
        Dim lst As List(Of NoteEvent) = New List(Of NoteEvent)

        SyncLock SyncRoot
          For Each n As NoteEvent In Me
            SyncLock n.SyncRoot
              If n.EventMode = ev Then lst.Add(n)
            End SyncLock
          Next
          FindAll = lst
        End SyncLock
      End Function
      ''' <summary>
      ''' The method returns on the first event whose mode matches, and it returns False for an
      ''' empty collection.
      ''' </summary>
      Public Overloads Function ContainsEventType(ByVal ev As Composants.Composant.EventType) As Boolean
        SyncLock SyncRoot
          For Each n As NoteEvent In Me
            SyncLock n.SyncRoot
              If n.EventMode = ev Then Return True
            End SyncLock
          Next
          Return False
        End SyncLock
      End Function

#Region "Clone & MemberwiseClone"

      Public Overrides Function Clone() As Object
        Dim newCln As New NoteEventCollection

        SyncLock SyncRoot
          MyBase.CloneDataTo(newCln)

          For Each n As NoteEvent In Me
            ' Each item is cloned, so the new collection shares no NoteEvent instances with the
            ' source.
            newCln.Add(n.Clone())
          Next
        End SyncLock

        Clone = newCln
      End Function

#End Region
    End Class

End Namespace
