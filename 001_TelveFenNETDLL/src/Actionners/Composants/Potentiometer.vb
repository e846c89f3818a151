Namespace Actionners.Composants
''' <summary>
''' A Composant holding a value that mirrors a linked physical pot. With soft takeover on, if the
''' physical pot moves while this control is disabled, its changes still update the value but send
''' no events. Events resume once the pot comes back within SoftTakeOverDeadZone of
''' _LastValueBeforeDisabled.
''' </summary>
<Serializable()> _
Public Class Potentiometer
    Inherits Composant

    ''' <summary>
    ''' Indicate if soft takover activated (transfert midi value only if the new value is at less + or - the "DeadZone" of the current value)
    ''' </summary>
    ''' <remarks></remarks>
    Friend _SoftTakeover As Boolean
    ''' <summary>
    ''' Set the DeadZone of soft takeover
    ''' </summary>
    ''' <remarks></remarks>
    Private _SoftTakeOverDeadZone As Integer = 5

    ''' <summary>
    ''' Last value of physical potentiometer value when locgic controller is disabled
    ''' </summary>
    ''' <remarks></remarks>
    Private _LastValueBeforeDisabled As Byte
    ''' <summary>
    ''' Indicate if the physical pot is moved to up or down or not move while the logic controller is disabled
    ''' </summary>
    ''' <remarks></remarks>
    Private _IsMovedWhileDisabled As IsMovedWhileDisabledType
    ''' <summary>
    ''' Where the physical pot stands relative to the remembered value: MoveUp means above it,
    ''' MoveDown below it. ChangeValue resets it to NoMove once the pot catches up.
    ''' </summary>
    Private Enum IsMovedWhileDisabledType As Byte
        NoMove = 0
        MoveUp = 1
        MoveDown = 2
    End Enum
    ''' <summary>
    ''' Constant : Minimal delay betwwen 2 events received without incoming notes, if less you must check incoming note for validate the event or not.
    ''' </summary>
    ''' <remarks>2000000 = .2 second</remarks>
    Private Const _DelayWithNoMidiNoteAccepted As Integer = 2000000
    ''' <summary>
    ''' Used with IsInput = true. Contains the date of last event received to copare the event received is less than _DelayWithNoMidiNoteAccepted
    ''' </summary>
    ''' <remarks></remarks>
    Private _DateOfLastRealComposantEvent As Date
    ''' <summary>
    ''' Used with IsInput = true. First change event received, all event above are rejected if delay between</summary>
    ''' <remarks></remarks>
    Private _FirstValueReceived As Boolean

#Region "Public methods"

    ''' <summary>
    ''' Handles the EnabledChanged event.
    ''' </summary>
    ''' <param name="e">A System.EventArgs that contains the event data.</param>
    ''' <remarks></remarks>
    Private Sub _Parent_Enabled_Changed(sender As Object, e As EventArgs) Handles _Parent.EnabledChanged, MyBase.EnabledChanged

        ' Runs for both this control's and the parent's EnabledChanged. Only a change to Enabled =
        ' False stores the value to catch up to; enabling stores nothing.
        If Enabled = False Then
            _LastValueBeforeDisabled = _Value
        End If
    End Sub

#End Region

#Region "Constructors"

    Public Sub New()
        MyClass.New("Potentiometer")
    End Sub

    Public Sub New(ByVal name As String, Optional ByVal KeyChange As Byte = 0S, Optional ByVal Parent As ItemBase = Nothing)
        MyBase.New(name)
        If Parent IsNot Nothing Then Me.Parent = Parent

        'Delete in clone
        _DateOfLastRealComposantEvent = #12:00:00 AM#
        ' Until this becomes True, ChangeValue applies every value directly, so the first reading
        ' snaps this control to the physical pot.
        _FirstValueReceived = False


        'Set default values
        _IOMode = IOType.Both
        _Value = 0S
        _MinValue = 0S
        _MaxValue = 127S
        _ValueResolution = 1S
        _IsEndless = False

        'Default note for potentiometer = CC
        With _NotesOut
            ' _NotesOut and _NotesIn get the same Change condition: control change number
            ' KeyChange on channel 0, with the control value compared to the note's velocity.
            .Add(New NoteEvent(EventType.Change, NoteEvent.NoteFuncType.ControlChange, Midi.Channel.Chan1, KeyChange, NoteEvent.CompareSourceType.ComposantValue, NoteEvent.OperationType.AEqualB, NoteEvent.CompareSourceType.MidiNoteVelocity))
        End With
        With _NotesIn
            .Add(New NoteEvent(EventType.Change, NoteEvent.NoteFuncType.ControlChange, Midi.Channel.Chan1, KeyChange, NoteEvent.CompareSourceType.ComposantValue, NoteEvent.OperationType.AEqualB, NoteEvent.CompareSourceType.MidiNoteVelocity))
        End With

        'Set the value after note created (set middle pot on no actionners)
        MyBase.SetValue((_MinValue + _MaxValue) >> 1, SendStateType.None, SendStateType.None)

        Me.ActiveComposants = Nothing

        'Soft Takover
        _SoftTakeover = True

        ' Taken after the value was set to the midpoint, so it starts at (0 + 127) >> 1 = 63.
        _LastValueBeforeDisabled = _Value
        _IsMovedWhileDisabled = IsMovedWhileDisabledType.NoMove
        ' Set 10 seconds ahead, which replaces the midnight value set above. Now minus this stays
        ' below _DelayWithNoMidiNoteAccepted, so incoming notes are ignored for about the first 10
        ' seconds.
        _DateOfLastRealComposantEvent = DateAdd(DateInterval.Second, 10, Date.Now)

    End Sub

#End Region

#Region "Soft Takeover"

    ''' <summary>
    ''' Enable SoftTakeOver (transfert midi value only if the new value is at less + or - the "DeadZone" of the current value)
    ''' </summary>
    ''' <value>Set to True / False</value>
    ''' <returns>True / False</returns>
    ''' <remarks></remarks>
    <System.ComponentModel.DefaultValue(GetType(Boolean), "True")> _
    <System.ComponentModel.Category("Behavior")> _
    <System.Xml.Serialization.XmlAttribute()> _
    Public Property SoftTakeover() As Boolean
        Get
            Return _SoftTakeover
        End Get
        Set(ByVal value As Boolean)
            _SoftTakeover = value
        End Set
    End Property

    ''' <summary>
    ''' Set the DeadZone of soft takeover
    ''' </summary>
    ''' <value>Set 0 to 127</value>
    ''' <returns>0 to 127</returns>
    ''' <remarks></remarks>
    <System.Xml.Serialization.XmlAttribute()> _
    <System.ComponentModel.Category("Behavior")> _
    <System.ComponentModel.DefaultValue(GetType(Integer), "5")> _
    Public Property SoftTakeOverDeadZone() As Integer
        Get
            Return _SoftTakeOverDeadZone
        End Get
        Set(ByVal value As Integer)
            ' Stored as given with no range check. Only the limits computed in ChangeValue are
            ' clamped to MinValue and MaxValue.
            _SoftTakeOverDeadZone = value
        End Set
    End Property

#End Region

#Region "Redefinition of function for SoftTakeover"

    ''' <summary>
    ''' Change value (IO Input or Both) with/without softTakeOver
    ''' </summary>
    ''' <param name="NewValue">New value (or realtive value)</param>
    ''' <param name="NewValueIsRelative">True if newvalue is relative</param>
    ''' <param name="EventsToSend">Envent to send (All, None, Change, Max, Min, Up, Down, Start, Stop), if parameter not present, the default value is ALL</param>
    ''' <param name="ForcedEvents">Indicate if the event must be sent again even if the new value as already been sent.</param>
    ''' <remarks></remarks>
    Protected Overrides Sub ChangeValue(ByVal NewValue As Integer, Optional ByVal NewValueIsRelative As Boolean = False, _
                                        Optional ByVal EventsToSend As SendStateType = SendStateType.All, Optional ByVal ForcedEvents As SendStateType = SendStateType.None)

        Dim TempNewvalue As Integer

        ' Convert newvalue in integer on absolute value
        If NewValueIsRelative Then
            ' The relative value is added only to compute the limits. The base call still receives
            ' NewValue and NewValueIsRelative unchanged.
            TempNewvalue = (_Value + NewValue)
        Else
            TempNewvalue = NewValue
        End If

        ' Before any value was received, every change passes through so the control snaps to the
        ' physical pot.
        If _FirstValueReceived Then
            If _SoftTakeover Then

                Dim upperLimit As Integer = _Value
                Dim downLimit As Integer = _Value

                'Calculation upper limit to accept midi change
                Try
                    ' Example: new value 60 with dead zone 5 gives limits 55 and 65. Near the ends
                    ' the limits are clamped, so 125 gives an upper limit of 127. If the sum
                    ' overflows Integer, the Catch falls back to the bound.
                    upperLimit = (TempNewvalue + _SoftTakeOverDeadZone)
                    If upperLimit > _MaxValue Then
                        upperLimit = _MaxValue
                    End If
                Catch ex As Exception
                    upperLimit = _MaxValue
                End Try

                'Calculation lower limit to accept midi change
                Try
                    downLimit = (TempNewvalue - _SoftTakeOverDeadZone)
                    If downLimit < _MinValue Then
                        downLimit = _MinValue
                    End If
                Catch ex As Exception
                    downLimit = _MinValue
                End Try

                ' Held changes still reach the base with no events, so _Value keeps tracking the
                ' pot while nothing is sent. Only the takeover branches pass ForcedEvents; NoMove
                ' sends EventsToSend without forced events.
                Select Case _IsMovedWhileDisabled
                    Case IsMovedWhileDisabledType.NoMove
                        MyBase.ChangeValue(NewValue, NewValueIsRelative, EventsToSend, SendStateType.None)
                    Case IsMovedWhileDisabledType.MoveUp
                        ' The pot was above, so take over once the new value is within the dead
                        ' zone above the remembered value. Example with remembered 40 and dead
                        ' zone 5: 44 gives 39 <= 40 and takes over, while 50 gives 45 and is held.
                        If downLimit <= _LastValueBeforeDisabled Then
                            MyBase.ChangeValue(NewValue, NewValueIsRelative, EventsToSend, ForcedEvents)
                            _IsMovedWhileDisabled = IsMovedWhileDisabledType.NoMove
                        Else
                            MyBase.ChangeValue(NewValue, NewValueIsRelative, SendStateType.None, SendStateType.None)
                        End If
                    Case IsMovedWhileDisabledType.MoveDown
                        ' The pot was below, so take over once new value + dead zone reaches the
                        ' remembered value. Example with remembered 40 and dead zone 5: 36 takes
                        ' over, while 30 is held.
                        If upperLimit >= _LastValueBeforeDisabled Then
                            MyBase.ChangeValue(NewValue, NewValueIsRelative, EventsToSend, ForcedEvents)
                            _IsMovedWhileDisabled = IsMovedWhileDisabledType.NoMove
                        Else
                            MyBase.ChangeValue(NewValue, NewValueIsRelative, SendStateType.None, SendStateType.None)
                        End If
                End Select
            Else
                MyBase.ChangeValue(NewValue, NewValueIsRelative, EventsToSend, ForcedEvents)
            End If
        Else
            'If it's the first Change Event. Force the potentiometer value to physical pot value
            MyBase.ChangeValue(NewValue, NewValueIsRelative, EventsToSend, ForcedEvents)
        End If

    End Sub

#End Region

#Region "SynchroPhysicalPot"

    ''' <summary>
    ''' Catch the Physical potentiometer event
    ''' </summary>
    ''' <param name="sender">Source of the event.</param>
    ''' <param name="e">A ComposantChangeEventArgs that contains the event data.</param>
    ''' <remarks>Link potentiometer Change event to MIDINote with soft take over.
    ''' Allow only changes an output = input and input = output</remarks>
    Private Sub _LinkedComposant_Change(ByVal sender As Object, ByVal e As ComposantChangeEventArgs) Handles _LinkedComposant.LinkedComposantChange

        ' While enabled, each physical move is timestamped. _Parent_ReceivedMidiNoteIn then skips
        ' incoming notes until 0.2 second has passed since the last move.
        If Enabled = True Then
            'Enabled : Memory the last change event from lin pot control = physique potentiometer
            _DateOfLastRealComposantEvent = Date.Now
        Else
            'Disabled : (non class internal event) Physique pot has moved since last value memorized for logic pot _LastValueBeforeDisabled
            _FirstValueReceived = True
            ' sender must be a Composant or the cast throws. The direction is measured against
            ' _LastValueBeforeDisabled, not the current _Value.
            If CType(sender, Composant).Value > _LastValueBeforeDisabled Then
                _IsMovedWhileDisabled = IsMovedWhileDisabledType.MoveUp
            ElseIf CType(sender, Composant).Value < _LastValueBeforeDisabled Then
                _IsMovedWhileDisabled = IsMovedWhileDisabledType.MoveDown
            Else
                _IsMovedWhileDisabled = IsMovedWhileDisabledType.NoMove
            End If

        End If

    End Sub

    ''' <summary>
    ''' Catch the Incomming note from midi to send it to the linked (Potentiometer) composant when composant reveive a note (software input)
    ''' </summary>
    ''' <param name="sender">Source of the event.</param>
    ''' <param name="e">A ComposantReceivedMidiNoteEventArgs that contains the event data.</param>
    ''' <remarks></remarks>
    Private Sub _Parent_ReceivedMidiNoteIn(ByVal sender As Object, ByVal e As ComposantReceivedMidiNoteEventArgs) Handles Me.ReceivedMidiNoteIn

        ' Only controls in input mode react to incoming notes.
        If IsInput = True Then

            Dim TestNoteResult As NoteEvent.TestNoteType

            'Receive a long time without note (probably MidiSynchro freeze)
            Dim _date As Date = _DateOfLastRealComposantEvent

            ' Ticks are 100 ns, so 2,000,000 ticks is 0.2 second. Notes are handled only when the
            ' physical pot has not moved for longer than that.
            If Date.Now.Ticks - _date.Ticks > _DelayWithNoMidiNoteAccepted Then
                ' Only ConditionAreFalse acts: the value is set from the note's velocity without
                ' sending events.
                For Each NoteCondition As NoteEvent In _NotesIn.FindAll(EventType.Change)

                    'Test if the midi note have to send this composant action
                    TestNoteResult = NoteCondition.Compare(Me, e.NewNote, 0)

                    Select Case TestNoteResult

                        Case NoteEvent.TestNoteType.ConditionAreTrue
                            'Do nothing

                        Case NoteEvent.TestNoteType.ConditionAreFalse
                            ' Set before the call, so ChangeValue applies soft takeover instead of
                            ' the first-value pass-through.
                            _FirstValueReceived = True
                            ' Send ActionToComposants with the new note
                            ChangeValue(CType(e.NewNote.Velocity, Integer), , SendStateType.None)

                        Case NoteEvent.TestNoteType.MidiNoteIsDifferent
                            'Nothing else to do.

                    End Select

                Next

                ' The Min, Max, Up, Down, Start and Stop conditions follow the same pattern, each
                ' calling its own action on ConditionAreFalse.
                For Each NoteCondition As NoteEvent In _NotesIn.FindAll(EventType.Min)

                    TestNoteResult = NoteCondition.Compare(Me, e.NewNote, 0)

                    Select Case TestNoteResult

                        Case NoteEvent.TestNoteType.ConditionAreTrue
                            'Do nothing

                        Case NoteEvent.TestNoteType.ConditionAreFalse
                            _FirstValueReceived = True
                            ' Send ActionToComposants with the new note
                            SetMin(SendStateType.None)

                        Case NoteEvent.TestNoteType.MidiNoteIsDifferent
                            'Nothing else to do.

                    End Select

                Next
                For Each NoteCondition As NoteEvent In _NotesIn.FindAll(EventType.Max)

                    TestNoteResult = NoteCondition.Compare(Me, e.NewNote, 0)

                    Select Case TestNoteResult

                        Case NoteEvent.TestNoteType.ConditionAreTrue
                            'Do nothing

                        Case NoteEvent.TestNoteType.ConditionAreFalse
                            _FirstValueReceived = True
                            ' Send ActionToComposants with the new note
                            SetMax(SendStateType.None)

                        Case NoteEvent.TestNoteType.MidiNoteIsDifferent
                            'Nothing else to do.

                    End Select

                Next

                For Each NoteCondition As NoteEvent In _NotesIn.FindAll(EventType.Up)

                    TestNoteResult = NoteCondition.Compare(Me, e.NewNote, 0)

                    Select Case TestNoteResult

                        Case NoteEvent.TestNoteType.ConditionAreTrue
                            'Do nothing

                        Case NoteEvent.TestNoteType.ConditionAreFalse
                            _FirstValueReceived = True
                            ' Send ActionToComposants with the new note
                            SetUp()

                        Case NoteEvent.TestNoteType.MidiNoteIsDifferent
                            'Nothing else to do.

                    End Select

                Next
                For Each NoteCondition As NoteEvent In _NotesIn.FindAll(EventType.Down)

                    TestNoteResult = NoteCondition.Compare(Me, e.NewNote, 0)

                    Select Case TestNoteResult

                        Case NoteEvent.TestNoteType.ConditionAreTrue
                            'Do nothing

                        Case NoteEvent.TestNoteType.ConditionAreFalse
                            _FirstValueReceived = True
                            ' Send ActionToComposants with the new note
                            SetDown()

                        Case NoteEvent.TestNoteType.MidiNoteIsDifferent
                            'Nothing else to do.

                    End Select

                Next
                For Each NoteCondition As NoteEvent In _NotesIn.FindAll(EventType.Start)

                    TestNoteResult = NoteCondition.Compare(Me, e.NewNote, 0)

                    Select Case TestNoteResult

                        Case NoteEvent.TestNoteType.ConditionAreTrue
                            'Do nothing

                        Case NoteEvent.TestNoteType.ConditionAreFalse
                            _FirstValueReceived = True
                            ' Send ActionToComposants with the new note
                            SetStart()

                        Case NoteEvent.TestNoteType.MidiNoteIsDifferent
                            'Nothing else to do.

                    End Select

                Next
                For Each NoteCondition As NoteEvent In _NotesIn.FindAll(EventType.Stop)

                    TestNoteResult = NoteCondition.Compare(Me, e.NewNote, 0)

                    Select Case TestNoteResult

                        Case NoteEvent.TestNoteType.ConditionAreTrue
                            'Do nothing

                        Case NoteEvent.TestNoteType.ConditionAreFalse
                            _FirstValueReceived = True
                            ' Send ActionToComposants with the new note
                            SetStop()

                        Case NoteEvent.TestNoteType.MidiNoteIsDifferent
                            'Nothing else to do.

                    End Select

                Next

                'Si je suis activé il faut memoriser sa position
                If _LinkedComposant IsNot Nothing Then

                    ' Runs for every note past the delay, matched or not. It records where the
                    ' physical pot stands against the new value, so the pot must catch up to it.
                    ' Example: value 100 with the pot at 20 gives MoveDown, and with dead zone 5
                    ' the pot takes over again at 95.
                    If _Value > _LinkedComposant.Composant.Value Then
                        _IsMovedWhileDisabled = IsMovedWhileDisabledType.MoveDown
                    ElseIf _Value < _LinkedComposant.Composant.Value Then
                        _IsMovedWhileDisabled = IsMovedWhileDisabledType.MoveUp
                    Else
                        _IsMovedWhileDisabled = IsMovedWhileDisabledType.NoMove
                    End If

                    _LastValueBeforeDisabled = _Value
                End If

            End If
        End If

    End Sub

#End Region

    Public Overrides Function Clone() As Object
        Dim p As New Potentiometer
        SyncLock Me.SyncRoot
            Me.CloneDataTo(p)
            p._SoftTakeover = Me._SoftTakeover
            p._SoftTakeOverDeadZone = Me._SoftTakeOverDeadZone
        End SyncLock
        Return (p)
    End Function

End Class
End Namespace
