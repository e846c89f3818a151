' Models a two-state MIDI output light whose value sits at 0 (off) or 127 (on). Incoming notes go
' through SendMidiNoteIn, which tests them against the NotesIn rules and calls SetOn or SetOff;
' these hand the change to the base SetMax and SetMin. Two linked timer components add blinking.
' Their Min/Max ticks flip a phase flag for the lit or unlit state and send virtual Min/Max change
' events without touching the value. IsOn reports those phase flags, and Clone and Dispose keep
' each Led's timer links owned by that Led.
#Region "Imports"

Imports StaticRessources
Imports TelveFenNET_DLL.Actionners
Imports System.Xml.Serialization
Imports System.ComponentModel

#End Region

Namespace Actionners.Composants

    <Serializable()> _
    Public Class Led
        Inherits Composant

#Region "Events"
        ''' <summary>
        ''' Its LinkedComposantChange drives OnTimerOnON_Change. Replacing the field rebinds that
        ''' handler, and Nothing leaves the lit state steady.
        ''' </summary>
        Private WithEvents _TimerOnON As LinkedComposant = Nothing
        Private WithEvents _TimerOnOFF As LinkedComposant = Nothing
#End Region

#Region "Fields"
        ''' <summary>
        ''' Blink phase while lit: True shows the light on. It stays True as long as no on-timer
        ''' ticks.
        ''' </summary>
        Private _BlinkStateOnON As Boolean = True
        ''' <summary>
        ''' Blink phase while unlit: False keeps the light dark, and attaching an off-timer starts
        ''' it at True.
        ''' </summary>
        Private _BlinkStateOnOFF As Boolean = False

#End Region

#Region "Constructors"
        Public Sub New()
            Me.New("Led")
        End Sub

        ''' <summary>
        ''' keyOnMaxMin is the note number the incoming rules listen to on channel 1.
        ''' </summary>
        Public Sub New(ByVal name As String, Optional ByVal keyOnMaxMin As Byte = 0)
            MyBase.New(name)
            Me._IOMode = Composant.IOType.Output
            Me._Value = 0
            Me._MinValue = 0
            Me._MaxValue = 127
            ' Resolution equals the 0–127 range, matching the DefaultValue of 127 on
            ' ValueResolution, so a default Led writes no attribute for it.
            Me._ValueResolution = Me._MaxValue
            Me._IsEndless = False

            ' Outgoing Min and Max events on note 0, channel 1, comparing the component value
            ' with the note velocity.
            With Me._NotesOut
                Call .Add(New NoteEvent(EventType.Min, NoteEvent.NoteFuncType.NoMidiNote, Midi.Channel.Chan1, 0, NoteEvent.CompareSourceType.ComposantValue, NoteEvent.OperationType.AEqualB, NoteEvent.CompareSourceType.MidiNoteVelocity, 0))
                Call .Add(New NoteEvent(EventType.Max, NoteEvent.NoteFuncType.NoMidiNote, Midi.Channel.Chan1, 0, NoteEvent.CompareSourceType.ComposantValue, NoteEvent.OperationType.AEqualB, NoteEvent.CompareSourceType.MidiNoteVelocity, 0))
            End With

            With Me._NotesIn
                ' For a matching note-on, the Min rule holds when the middle value exceeds the
                ' velocity and the Max rule when it does not. The two comparisons are
                ' complementary, so exactly one of them is true.
                Call .Add(New NoteEvent(EventType.Min, NoteEvent.NoteFuncType.NoteOn, Midi.Channel.Chan1, keyOnMaxMin, NoteEvent.CompareSourceType.MidiMiddleValue, NoteEvent.OperationType.AGreaterThanB, NoteEvent.CompareSourceType.MidiNoteVelocity, 0))
                Call .Add(New NoteEvent(EventType.Max, NoteEvent.NoteFuncType.NoteOn, Midi.Channel.Chan1, keyOnMaxMin, NoteEvent.CompareSourceType.MidiMiddleValue, NoteEvent.OperationType.ALessOrEqualThanB, NoteEvent.CompareSourceType.MidiNoteVelocity, 0))
            End With

            ' These state names double as the keys of the child collections added below.
            Me._StrComposantsOnMin = "IsOff"
            Me._StrComposantsOnMax = "IsOn"

            MyBase.Add(New ComposantCollection(Me._StrComposantsOnMin))
            MyBase.Add(New ComposantCollection(Me._StrComposantsOnMax))
            ' The value starts at the minimum, so the IsOff collection is the active one at first.
            Me.ActiveComposants = Me.Item(Me._StrComposantsOnMin)
            ' These three defaults must match the DefaultValue attributes on the overrides below.
            ' Otherwise a value equal to the attribute but not to the constructor is left out when
            ' written and comes back as the constructor's.
            Me._SendStateOnEnabled = (Composant.SendStateType.Min Or Composant.SendStateType.Max)
            Me._SendStateOnDisabled = Composant.SendStateType.None

            Me._SendStateOnControllerConnection = (Composant.SendStateType.Min Or Composant.SendStateType.Max)


            ' Both timer links exist from construction, parented to this Led, so Clone can fill
            ' them by path.
            Me._TimerOnON = New LinkedComposant("TimerOnON")
            Me._TimerOnON.Parent = Me
            Me._TimerOnOFF = New LinkedComposant("TimerOnOFF")
            Me._TimerOnOFF.Parent = Me

        End Sub

#End Region

#Region "Properties"

        ''' <summary>
        ''' Reports the visible state rather than the raw value. Off the minimum it follows the
        ''' on-phase, otherwise the off-phase. For example, value 127 with an on-timer whose last
        ''' tick was Min gives False.
        ''' </summary>
        Public Shadows ReadOnly Property IsOn() As Boolean
            Get
                SyncLock Me.SyncRoot
                    If Me._Value <> Me._MinValue Then
                        Return Me._BlinkStateOnON
                    Else
                        Return Me._BlinkStateOnOFF
                    End If
                End SyncLock
            End Get
        End Property

        Public Shadows ReadOnly Property IsOff() As Boolean
            Get
                SyncLock Me.SyncRoot
                    If Me._Value <> Me._MinValue Then
                        Return Me._BlinkStateOnOFF
                    Else
                        Return Me._BlinkStateOnON
                    End If
                End SyncLock
            End Get
        End Property

        <Category("Linked Composant")> _
        <XmlAttribute()> _
        Public Property TimerToBlinkOnOn() As LinkedComposant
            Get
                Return Me._TimerOnON
            End Get
            Set(ByVal value As LinkedComposant)
                ' Nothing resets the phase to True for a steady light. A timer resets the phase to True and is
                ' reparented to this Led before the WithEvents field rebinds to it.
                SyncLock Me.SyncRoot
                    If value Is Nothing Then
                        Me._BlinkStateOnON = True
                        Me._TimerOnON = Nothing
                    Else
                        Me._BlinkStateOnON = True
                        value.Parent = Me
                        Me._TimerOnON = value
                    End If
                End SyncLock
            End Set
        End Property

        <Category("Linked Composant")> _
        <XmlAttribute()> _
        Public Property TimerToBlinkOnOff() As LinkedComposant
            Get
                Return Me._TimerOnOFF
            End Get
            Set(ByVal value As LinkedComposant)
                ' Unlike the on-side setter, removing the timer sets the phase to False (steady
                ' dark), while attaching one starts it at True.
                SyncLock Me.SyncRoot
                    If value Is Nothing Then
                        Me._BlinkStateOnOFF = False
                        Me._TimerOnOFF = Nothing
                    Else
                        Me._BlinkStateOnOFF = True
                        value.Parent = Me
                        Me._TimerOnOFF = value
                    End If
                End SyncLock
            End Set
        End Property
#End Region

#Region "Public   Methods"
        Public Shadows Sub SetOn(Optional ByVal [withEvents] As Boolean = True)
            SyncLock Me.SyncRoot
                ' IIf yields an Object that is converted back to SendStateType. With withEvents
                ' False, None is passed to the base SetMax instead of All.
                Call MyBase.SetMax(IIf([withEvents], SendStateType.All, SendStateType.None))
            End SyncLock
        End Sub

        Public Shadows Sub SetOff(Optional ByVal [withEvents] As Boolean = True)
            SyncLock Me.SyncRoot
                Call MyBase.SetMin(IIf([withEvents], SendStateType.All, SendStateType.None))
            End SyncLock
        End Sub

        ''' <summary>
        ''' Raises a Min change through the base with no note and the timer's delta, leaving _Value
        ''' untouched; with withEvents False nothing is sent.
        ''' </summary>
        Private Sub SendVirtualMinEvent(ByVal DeltaValue As Integer, Optional ByVal [withEvents] As Boolean = True)
            SyncLock Me.SyncRoot
                If [withEvents] Then
                    Call MyBase.SendChangeEvent(EventType.Min, Nothing, DeltaValue, 1)
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' Max counterpart of SendVirtualMinEvent, also leaving _Value untouched.
        ''' </summary>
        Private Sub SendVirtualMaxEvent(ByVal DeltaValue As Integer, Optional ByVal [withEvents] As Boolean = True)
            SyncLock Me.SyncRoot
                If [withEvents] Then
                    Call MyBase.SendChangeEvent(EventType.Max, Nothing, DeltaValue, 1)
                End If
            End SyncLock
        End Sub

#Region "Composant Override"
        ''' <summary>
        ''' Overridden to attach the 127 default used for serialization. The value itself is stored
        ''' by the base, under this Led's lock.
        ''' </summary>
        <XmlAttribute()> _
        <System.ComponentModel.DefaultValueAttribute(GetType(Byte), "127")> _
        Public Overrides Property ValueResolution() As Byte
            Get
                Return MyBase.ValueResolution
            End Get
            Set(ByVal value As Byte)
                SyncLock Me.SyncRoot
                    MyBase.ValueResolution = value
                End SyncLock
            End Set
        End Property

        ''' <summary>
        ''' Base handling runs first, then the rules are checked only for an output Led, locking
        ''' this object before the rule list. There are three passes: Change rules switch on or off
        ''' by their result, Min rules switch off when true, and Max rules switch on when true.
        ''' Because the passes run in that order, a note that satisfies both a Min and a Max rule
        ''' leaves the Led on. The constructor's rules contain no Change entries, so that pass finds
        ''' nothing unless rules are added.
        ''' </summary>
        Public Overrides Sub SendMidiNoteIn(ByVal NewNote As Midi.MidiNote)
            SyncLock Me.SyncRoot
                Call MyBase.SendMidiNoteIn(NewNote)

                SyncLock Me._NotesIn.SyncRoot
                    If Me.IsOutput Then
                        For Each N As NoteEvent In Me._NotesIn.FindAll(EventType.Change)
                            Select Case N.Compare(Me, NewNote, 0)
                                Case NoteEvent.TestNoteType.ConditionAreTrue
                                    Call Me.SetOn()

                                Case NoteEvent.TestNoteType.ConditionAreFalse
                                    Call Me.SetOff()

                                Case NoteEvent.TestNoteType.MidiNoteIsDifferent

                            End Select
                        Next

                        For Each N As NoteEvent In Me._NotesIn.FindAll(EventType.Min)
                            Select Case N.Compare(Me, NewNote, 0)
                                Case NoteEvent.TestNoteType.ConditionAreTrue
                                    Call Me.SetOff()

                                Case NoteEvent.TestNoteType.ConditionAreFalse
                                    'Ne depasse pas le Max: on ne change rien

                                Case NoteEvent.TestNoteType.MidiNoteIsDifferent

                            End Select
                        Next

                        For Each N As NoteEvent In Me._NotesIn.FindAll(EventType.Max)
                            Select Case N.Compare(Me, NewNote, 0)
                                Case NoteEvent.TestNoteType.ConditionAreTrue
                                    Call Me.SetOn()

                                Case NoteEvent.TestNoteType.ConditionAreFalse
                                    'atteint pas le Min: on ne change rien

                                Case NoteEvent.TestNoteType.MidiNoteIsDifferent

                            End Select
                        Next
                    End If
                End SyncLock
            End SyncLock
        End Sub

        ''' <summary>
        ''' Defaults mirror the constructor: Min and Max states go out when enabled, and no state is
        ''' sent when disabled.
        ''' </summary>
        <XmlAttribute()> _
        <System.ComponentModel.DefaultValueAttribute(GetType(Composant.SendStateType), "Min, Max")> _
        Public Overrides Property SendStateOnEnabled() As Composant.SendStateType
            Get
                Return MyBase.SendStateOnEnabled
            End Get
            Set(ByVal value As Composant.SendStateType)
                MyBase.SendStateOnEnabled = value
            End Set
        End Property

        <XmlAttribute()> _
        <System.ComponentModel.DefaultValueAttribute(GetType(Composant.SendStateType), "None")> _
        Public Overrides Property SendStateOnDisabled() As Composant.SendStateType
            Get
                Return MyBase.SendStateOnDisabled
            End Get
            Set(ByVal value As Composant.SendStateType)
                MyBase.SendStateOnDisabled = value
            End Set
        End Property

        ''' <summary>
        ''' Same Min and Max default as on enabling, again matching the constructor.
        ''' </summary>
        <XmlAttribute()> _
        <System.ComponentModel.DefaultValueAttribute(GetType(Composant.SendStateType), "Min, Max")> _
        Public Overrides Property SendStateOnControllerConnection() As Composant.SendStateType
            Get
                Return MyBase.SendStateOnControllerConnection
            End Get
            Set(ByVal value As Composant.SendStateType)
                MyBase.SendStateOnControllerConnection = value
            End Set
        End Property
#End Region

#End Region

#Region "Events   Methods"
        ''' <summary>
        ''' Min ticks of the on-timer dim a lit Led and Max ticks relight it. Ticks are ignored
        ''' unless the value is at the maximum, and a disabled Led still flips its phase but sends
        ''' no event. For example, at value 127 a Min tick with delta 5 sets the phase False and
        ''' sends a virtual Min event carrying 5.
        ''' </summary>
        Private Sub OnTimerOnON_Change(ByVal sender As Object, ByVal e As ComposantChangeEventArgs) Handles _TimerOnON.LinkedComposantChange
            If e.Event = EventType.Min Then
                SyncLock Me.SyncRoot
                    If Me.Value = Me._MaxValue Then
                        Me._BlinkStateOnON = False
                        If MyBase.Enabled Then
                            Call Me.SendVirtualMinEvent(e.DeltaValue, True)
                        End If
                    End If
                End SyncLock
            ElseIf e.Event = EventType.Max Then
                SyncLock Me.SyncRoot
                    If Me.Value = Me._MaxValue Then
                        Me._BlinkStateOnON = True
                        If MyBase.Enabled Then
                            Call Me.SendVirtualMaxEvent(e.DeltaValue, True)
                        End If
                    End If
                End SyncLock
            End If
        End Sub

        ''' <summary>
        ''' Mirror of the on-timer handler for the unlit state, acting only while the value is at
        ''' the minimum; here the lock covers the whole check.
        ''' </summary>
        Private Sub OnTimerOnOFF_Change(ByVal sender As Object, ByVal e As ComposantChangeEventArgs) Handles _TimerOnOFF.LinkedComposantChange
            SyncLock Me.SyncRoot
                If e.Event = EventType.Min Then
                    If Me.Value = Me._MinValue Then
                        Me._BlinkStateOnOFF = False
                        If MyBase.Enabled Then
                            Call Me.SendVirtualMinEvent(e.DeltaValue, True)
                        End If
                    End If
                ElseIf e.Event = EventType.Max Then
                    If Me.Value = Me._MinValue Then
                        Me._BlinkStateOnOFF = True
                        If MyBase.Enabled Then
                            Call Me.SendVirtualMaxEvent(e.DeltaValue, True)
                        End If
                    End If
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' Keeps the cached _Parent in step with the base's parent change notification.
        ''' </summary>
        Private Sub OnItemBase_ParentAndPathChanged(ByVal sender As Object, ByVal e As ItemBaseParentAndPathChangedEventArgs) Handles MyBase.ParentAndPathChanged
            SyncLock Me.SyncRoot
                Me._Parent = e.NewParent
            End SyncLock
        End Sub

#End Region

#Region "Function & Sub"

#Region "IDisposable Support"

        ''' <summary>
        ''' Lets Dispose(Boolean) run its teardown and the base call only once.
        ''' </summary>
        Private disposedValue As Boolean = False        ' Pour détecter les appels redondants

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    ' The timer links are owned by this Led and are disposed with it. Setting the
                    ' WithEvents fields to Nothing also detaches their handlers.
                    If Me._TimerOnON IsNot Nothing Then Me._TimerOnON.Dispose()
                    If Me._TimerOnOFF IsNot Nothing Then Me._TimerOnOFF.Dispose()
                    Me._TimerOnON = Nothing
                    Me._TimerOnOFF = Nothing
                    Me._Parent = Nothing
                End If
                MyBase.Dispose(disposing)
            End If
            Me.disposedValue = True
        End Sub

        ''' <summary>
        ''' The disposedValue flag keeps any later pass through the overridden Dispose(Boolean) from
        ''' repeating the teardown.
        ''' </summary>
        Public Overrides Sub Dispose()
            Me.Dispose(True)
            GC.SuppressFinalize(Me)
            MyBase.Dispose()
        End Sub
#End Region

#Region "ICloneable"
        ''' <summary>
        ''' Built from the parameterless constructor, so the copy starts with fresh timer links
        ''' parented to itself. A missing timer is cleared through the property, which also resets
        ''' the phase.
        ''' </summary>
        Public Overrides Function Clone() As Object
            Dim result As New Led()
            SyncLock Me.SyncRoot
                Call MyBase.CloneDataTo(result)

                With result
                    ' The copy keeps its own links, parented to it, pointed at the same paths.
                    If Me._TimerOnON Is Nothing Then .TimerToBlinkOnOn = Nothing Else ._TimerOnON.CompPath = Me._TimerOnON.CompPath
                    If Me._TimerOnOFF Is Nothing Then .TimerToBlinkOnOff = Nothing Else ._TimerOnOFF.CompPath = Me._TimerOnOFF.CompPath

                    ' Copied after the timers because the TimerToBlink setters reset these phases.
                    ._BlinkStateOnON = Me._BlinkStateOnON
                    ._BlinkStateOnOFF = Me._BlinkStateOnOFF
                End With
            End SyncLock
            Return result
        End Function
#End Region

#End Region

    End Class

End Namespace
