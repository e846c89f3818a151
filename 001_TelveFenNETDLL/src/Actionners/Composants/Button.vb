Imports System.Xml.Serialization
Imports System.ComponentModel
Imports TelveFenNET_DLL.Actionners.Midi
Imports TelveFenNET_DLL.Actionners.Composants.DataItemBase

Namespace Actionners.Composants
    ''' <summary>
    ''' Represents a digital value
    ''' </summary>
    <Serializable()> _
    Public Class Button
        Inherits Composant

        ''' <summary>
        ''' Defines the Press, the Bistable Release to Press or the Bistable Press to Release mode
        ''' </summary>
        Public Enum PressReleaseType As Byte
            ''' <summary>
            ''' Press/Release mode
            ''' </summary>
            PressRelease = 0

            ''' <summary>
            ''' Either bistable Release to Press mode
            ''' </summary>
            Bistable_ChangeOnPress = 1

            ''' <summary>
            ''' Or bistable Press to Release mode
            ''' </summary>
            Bistable_ChangeOnRelease = 2
        End Enum

        Private _PressReleaseMode As PressReleaseType

        ''' <summary>
        ''' Constructor of a Button value
        ''' </summary>
        Public Sub New()
            Me.New("(Button)", 0)
        End Sub

        ''' <summary>
        ''' Constructor of a Button value
        ''' </summary>
        ''' <param name="name">Name of the button</param>
        Public Sub New(ByVal name As String)
            Me.New(name, 0)
        End Sub

        ''' <summary>
        ''' Constructor of a Button value
        ''' </summary>
        ''' <param name="name">Name of the button</param>
        ''' <param name="keyOnMaxMin">Key for Max and Min state.
        ''' Min as velocity 0 and Max as velocity,
        ''' or Min as release and Max as press</param>
        Public Sub New(ByVal name As String, ByVal keyOnMaxMin As Byte)
            MyBase.New(name)

            _PressReleaseMode = PressReleaseType.PressRelease

            _IOMode = IOType.Input

            _Value = 0
            _MinValue = 0
            _MaxValue = 127
            ' The resolution equals the max of 127, which matches the DefaultValue of 127 on
            ' ValueResolution, so the XML serializer leaves the attribute out when it is
            ' unchanged.
            _ValueResolution = _MaxValue
            _IsEndless = False

            ' NoteOff, and NoteOn with velocity 0 (the MIDI min value), map to the Min state;
            ' NoteOn with velocity 127 maps to the Max state. Both use channel 0 and the given
            ' key.
            With _NotesOut
                'to Min state
                .Add(New NoteEvent(EventType.Min, NoteEvent.NoteFuncType.NoteOff, Midi.Channel.Chan1, keyOnMaxMin, NoteEvent.CompareSourceType.MidiMinValue, NoteEvent.OperationType.AEqualB, NoteEvent.CompareSourceType.MidiNoteVelocity, 0))
                'to Max state
                .Add(New NoteEvent(EventType.Max, NoteEvent.NoteFuncType.NoteOn, Midi.Channel.Chan1, keyOnMaxMin, NoteEvent.CompareSourceType.MidiMaxValue, NoteEvent.OperationType.AEqualB, NoteEvent.CompareSourceType.MidiNoteVelocity, 0))
            End With

            _StrComposantsOnMin = "OnReleased"
            _StrComposantsOnMax = "OnPressed"

            Me.Add(New ComposantCollection(_StrComposantsOnMin))
            Me.Add(New ComposantCollection(_StrComposantsOnMax))
            ' The released collection is active first, to match the starting value of 0.
            Me.ActiveComposants = Me(_StrComposantsOnMin)

            _SendStateOnEnabled = SendStateType.None
            _SendStateOnDisabled = SendStateType.None

            _PressReleaseMode = PressReleaseType.PressRelease
        End Sub

        ''' <summary>
        ''' The resolution of a value
        ''' </summary>
        <DefaultValue(GetType(Byte), "127")> _
        <XmlAttribute()> _
        Public Overloads Overrides Property ValueResolution() As Byte
            Get
                Return MyBase.ValueResolution
            End Get
            Set(ByVal Value As Byte)
                SyncLock Me.SyncRoot
                    MyBase.ValueResolution = Value
                End SyncLock
            End Set
        End Property

        ''' <summary>
        ''' Get if the button is pressed
        ''' </summary>
        Public ReadOnly Property IsPressed() As Boolean
            Get
                ' Any nonzero value counts as pressed, not only _MaxValue.
                Return (Not (_Value = 0))
            End Get
        End Property

        ''' <summary>
        ''' The press/release mode of the button
        ''' </summary>
        <XmlAttribute()> _
        <DefaultValue(GetType(Button.PressReleaseType), "PressRelease")> _
        Public Overloads Property PressReleaseMode() As PressReleaseType
            Get
                Return _PressReleaseMode
            End Get
            Set(ByVal Value As PressReleaseType)
                SyncLock Me.SyncRoot
                    _PressReleaseMode = Value
                End SyncLock
            End Set
        End Property

        ''' <summary>
        ''' Set the button to press.
        ''' </summary>
        ''' <param name="withEvents">True to send normal events
        ''' or false if no event must be send.</param>
        Public Sub SetPress(Optional ByVal [withEvents] As Boolean = True)
            SyncLock Me.SyncRoot
                ' With withEvents False the value still changes, but no state events are sent.
                Me.SetMax(IIf([withEvents], SendStateType.All, SendStateType.None))
            End SyncLock
        End Sub

        ''' <summary>
        ''' Set the button to release.
        ''' </summary>
        ''' <param name="withEvents">True to send normals events
        ''' or false if no event must be send.</param>
        Public Sub SetRelease(Optional ByVal [withEvents] As Boolean = True)
            SyncLock Me.SyncRoot
                Me.SetMin(IIf([withEvents], SendStateType.All, SendStateType.None))
            End SyncLock
        End Sub

        ''' <summary>
        ''' Change the value and set a default behavior
        ''' </summary>
        Protected Overrides Sub ChangeValue(ByVal NewValue As Integer, Optional ByVal NewValueIsRelative As Boolean = False, Optional ByVal EventsToSend As SendStateType = SendStateType.All, Optional ByVal ForcedEvents As SendStateType = SendStateType.None)
            SyncLock Me.SyncRoot
                Select Case _PressReleaseMode
                    Case PressReleaseType.PressRelease
                        ' Momentary mode passes the value straight through, so the value follows
                        ' the key.
                        MyBase.ChangeValue(NewValue, NewValueIsRelative, EventsToSend, ForcedEvents)

                    ' Toggle on press: only a value equal to _MaxValue (a press) acts, and a
                    ' release is ignored. Each press flips between min and max, so the state holds
                    ' between presses.
                    Case PressReleaseType.Bistable_ChangeOnPress
                        If (NewValue = _MaxValue) Then
                            ' If _Value is neither min nor max, nothing happens, so a button left
                            ' in between cannot toggle.
                            If (_Value = _MinValue) Then
                                If (_IsEndless) Then
                                    ' In endless mode the step is relative: +127 from 0 reaches
                                    ' max.
                                    MyBase.ChangeValue(_MaxValue, True, EventsToSend, ForcedEvents)
                                Else
                                    MyBase.ChangeValue(_MaxValue, False, EventsToSend, ForcedEvents)
                                End If
                            ElseIf (_Value = _MaxValue) Then
                                If (_IsEndless) Then
                                    ' A relative step of -127 from max brings the value back to 0.
                                    MyBase.ChangeValue(-_MaxValue, True, EventsToSend, ForcedEvents)
                                Else
                                    MyBase.ChangeValue(_MinValue, False, EventsToSend, ForcedEvents)
                                End If
                            End If
                        End If

                    ' Toggle on release: only a value equal to _MinValue (a release, velocity 0)
                    ' acts, and a press is ignored. The flip logic is the same as in the press
                    ' case.
                    Case PressReleaseType.Bistable_ChangeOnRelease
                        If (NewValue = _MinValue) Then
                            If (_Value = _MinValue) Then
                                If (_IsEndless) Then
                                    MyBase.ChangeValue(_MaxValue, True, EventsToSend, ForcedEvents)
                                Else
                                    MyBase.ChangeValue(_MaxValue, False, EventsToSend, ForcedEvents)
                                End If
                            ElseIf (_Value = _MaxValue) Then
                                If (_IsEndless) Then
                                    MyBase.ChangeValue(-_MaxValue, True, EventsToSend, ForcedEvents)
                                Else
                                    MyBase.ChangeValue(_MinValue, False, EventsToSend, ForcedEvents)
                                End If
                            End If
                        End If

                End Select
            End SyncLock
        End Sub

        ''' <summary>
        ''' Make a copy of this Button
        ''' </summary>
        Public Overrides Function Clone() As Object
            ' The default constructor builds the key-0 note events and both collections before
            ' CloneDataTo copies the data over them.
            Dim b As New Button
            SyncLock Me.SyncRoot
                Me.CloneDataTo(b)
                With b
                    ' _PressReleaseMode is private to Button, so CloneDataTo cannot copy it and it
                    ' is set here.
                    ._PressReleaseMode = Me._PressReleaseMode
                End With
            End SyncLock
            Return (b)
        End Function

    End Class

End Namespace
