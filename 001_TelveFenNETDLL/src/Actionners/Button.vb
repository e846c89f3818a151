Imports TelveFenNET_DLL.Midi.Types
Imports TelveFenNET_DLL.Actionners.Types

Namespace Actionners
    ''' <summary>An actionner of type Button that can be pressed (evt on Note_Off).<br />
    ''' Propriety ::<br />
    ''' - Value::0&nbsp;&nbsp;MinValue::0&nbsp;&nbsp;MaxValue::127<br />
    ''' <br />
    ''' Default NotesOut ::<br />
    ''' - Evt on Release (min value): <b>Note_Off</b> | CourseName | KeyMin | Channel 1<br />
    ''' - Evt on Press (max value): <b>Note_On</b> | CourseName | KeyMax | Channel 1</summary>
    <Serializable()> _
    Public Class Button
        Inherits Composant


#Region " Declarations "

        Private _PressReleaseMode As PressReleaseType = PressReleaseType.PressRelease

#End Region

#Region " Constructors "

        ''' <summary><b>Button : Return a new instance of Button class</b></summary>
        Public Sub New()
            Me.New("Button", 0, Nothing)
        End Sub

        ''' <summary><b>Button : Return a new instance of Button class</b></summary>
        ''' <param name="name">The object Name of the class</param>
        Public Sub New(ByVal name As String)
            Me.New(name, 0, Nothing)
        End Sub

        ''' <summary><b>Button : Return a new instance of Button class</b></summary>
        ''' <param name="name">The object Name.</param>
        ''' <param name="keyOnMaxMin">The key of the button</param>
        Public Sub New(ByVal name As String, ByVal keyOnMaxMin As Byte)
            Me.New(name, keyOnMaxMin, Nothing)
        End Sub

        ''' <summary><b>New : Return a new instance of Button class</b></summary>
        ''' <param name="name">The object Name.</param>
        ''' <param name="parent">The parent of this composant (set it to <b>Nothing or skip it</b> to set a global composant).</param>
        Public Sub New(ByVal name As String, ByVal keyOnMaxMin As Byte, ByVal parent As ItemBase)
            MyBase.New(ComposantType.Button, name, parent)
            'Status
            Me._IOMode = IOType.Input
            'Propriety
            Me._Value = 0
            Me._MinValue = 0 : Me._MaxValue = 127
            ' The resolution equals the full range, one step per MIDI value (127).
            Me._ValueResolution = Me._MaxValue
            Me._IsEndless = False
            'Default NotesOut
            With Me._NotesOut
                ' Release sends Note_Off on the given key when the velocity equals MinValue.
                .Add(New NoteEvent(NoteEvent.EventType.Min, NoteEvent.NoteFuncType.NOFF, 0, keyOnMaxMin, NoteEvent.CompareSourceType.MidiMinValue, NoteEvent.OperationType.AEqualB, NoteEvent.CompareSourceType.MidiNoteVelocity, 0))
                ' Press sends Note_On on the same key when the velocity equals MaxValue.
                .Add(New NoteEvent(NoteEvent.EventType.Max, NoteEvent.NoteFuncType.NON, 0, keyOnMaxMin, NoteEvent.CompareSourceType.MidiMaxValue, NoteEvent.OperationType.AEqualB, NoteEvent.CompareSourceType.MidiNoteVelocity, 0))
            End With
            'Manage released then pressed component collection
            Me._StrComposantsOnMin = "OnReleased" : Me._StrComposantsOnMax = "OnPressed"
            Me.Add(New ComposantCollection(Me._StrComposantsOnMin))
            Me.Add(New ComposantCollection(Me._StrComposantsOnMax))
            ' The button starts released (Value 0), so the OnReleased collection is active first.
            Me.ActiveComposants = Me.Item(Me._StrComposantsOnMin)
            '
            Me._SendStateOnEnabled = SendStateType.None : Me._SendStateOnDisabled = SendStateType.None
            Me._PressReleaseMode = PressReleaseType.PressRelease

        End Sub
#End Region

#Region " Public Functions "
        ''' <summary>
        ''' The default 127 matches the constructor, so XML serialization omits the attribute when
        ''' it is unchanged.
        ''' </summary>
        <Xml.Serialization.XmlAttribute(), System.ComponentModel.DefaultValue(GetType(Byte), "127")> Public Overrides Property ValueResolution() As Byte
            Get
                Return MyBase.ValueResolution
            End Get
            Set(ByVal Value As Byte)
                MyBase.ValueResolution = Value
            End Set
        End Property

        Public ReadOnly Property IsPressed() As Boolean
            Get
                ' Any non-zero value counts as pressed, not only MaxValue.
                Return (Me._Value <> 0)
            End Get
        End Property

        ''' <summary>
        ''' The default matches the field initializer, so the XML attribute is written only for the
        ''' bistable modes.
        ''' </summary>
        <Xml.Serialization.XmlAttribute(), System.ComponentModel.DefaultValue(GetType(PressReleaseType), "PressRelease")> Public Property PressReleaseMode() As PressReleaseType
            Get
                Return Me._PressReleaseMode
            End Get
            Set(ByVal value As PressReleaseType)
                Me._PressReleaseMode = value
            End Set
        End Property


        Public Sub SetPress(Optional ByVal [withEvents] As Boolean = True)
            ' When withEvents is False the value changes without sending any state.
            Me.SetMax(IIf([withEvents], SendStateType.All, SendStateType.None))
        End Sub

        Public Sub SetRelease(Optional ByVal [withEvents] As Boolean = True)
            Me.SetMin(IIf([withEvents], SendStateType.All, SendStateType.None))
        End Sub
#End Region

#Region " Private/Protected Functions "
        Protected Overrides Sub ChangeValue(ByVal NewValue As Integer, Optional ByVal NewValueIsRelative As Boolean = False, Optional ByVal EventsToSend As SendStateType = SendStateType.All, Optional ByVal ForcedEvents As SendStateType = SendStateType.None)
            Select Case Me._PressReleaseMode
                ' The value passes through unchanged, relative flag included, so the button
                ' follows the physical press and release.
                Case PressReleaseType.PressRelease       'Default mode : click the button : [value = max]  >>  release button : [value = min] 
                    MyBase.ChangeValue(NewValue, NewValueIsRelative, EventsToSend, ForcedEvents)
                Case PressReleaseType.Bistable_ChangeOnPress      'Click the button : first = [max], second click = [min]
                    ' In toggle-on-press mode only a press (NewValue equal to MaxValue) changes
                    ' state; a release is ignored, and so is the incoming NewValueIsRelative. If
                    ' the current value is neither MinValue nor MaxValue, nothing changes.
                    If NewValue = Me._MaxValue Then
                        If Me._Value = Me._MinValue Then
                            ' An endless button moves by a relative step instead of an absolute
                            ' value. With Min 0 and Max 127, +127 takes 0 to 127.
                            If Me._IsEndless Then : MyBase.ChangeValue(Me._MaxValue, True, EventsToSend, ForcedEvents)
                            Else : MyBase.ChangeValue(Me._MaxValue, False, EventsToSend, ForcedEvents) : End If
                        ElseIf Me._Value = Me._MaxValue Then
                            ' Relative step back down: with Max 127, -127 takes 127 to 0.
                            If Me._IsEndless Then : MyBase.ChangeValue(-Me._MaxValue, True, EventsToSend, ForcedEvents)
                            Else : MyBase.ChangeValue(Me._MinValue, False, EventsToSend, ForcedEvents) : End If
                        End If
                    End If
                Case PressReleaseType.Bistable_ChangeOnRelease    'Click the button : first = release [min], second click = [max]
                    ' In toggle-on-release mode only a release (NewValue equal to MinValue)
                    ' toggles; presses are ignored.
                    If NewValue = Me._MinValue Then
                        If Me._Value = Me._MinValue Then
                            If Me._IsEndless Then : MyBase.ChangeValue(Me._MaxValue, True, EventsToSend, ForcedEvents)
                            Else : MyBase.ChangeValue(Me._MaxValue, False, EventsToSend, ForcedEvents) : End If
                        ElseIf Me._Value = Me._MaxValue Then
                            If Me._IsEndless Then : MyBase.ChangeValue(-Me._MaxValue, True, EventsToSend, ForcedEvents)
                            Else : MyBase.ChangeValue(Me._MinValue, False, EventsToSend, ForcedEvents) : End If
                        End If
                    End If
            End Select
        End Sub
#End Region

    End Class

End Namespace
