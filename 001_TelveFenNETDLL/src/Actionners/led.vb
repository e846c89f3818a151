Option Strict On
Option Explicit On
Option Infer Off
Imports TelveFenNET_DLL.Midi.Types
Namespace Actionners
''' <summary>
''' A actionner <see cref="Led"/> is a visual experience proposed to the user.
''' <para>A 'Led' can display a animation sequence</para>
''' <para>A 'Led' can be used as a direct UI visualisation of animation and connectors.</para>
''' <example>A animation can pass animation value from a 'Knob' or a 'Slider'
''' to a 'Led'.
''' </example>
''' <seealso cref="Led"/>
''' </summary>
''' <remarks></remarks>
<System.Serializable()> _
Public Class Led : Inherits Composant

    ''' <summary>Constructor without parameter. 
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        ' The parameterless form gives the name "Led", keyOnMaxMin 0 (Nothing for a Byte) and no
        ' parent.
        Me.New("Led")
    End Sub
    ''' <summary>Constructor with one item.
    ''' <para>It's possible to initiatialize the name</para>
    ''' </summary>
    ''' <param name="name">Name of the 'Led'.</param>
    ''' <param name="keyOnMaxMin"></param>
    ''' <param name="parent">Optional parent ItemBase</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal name As String, Optional ByVal keyOnMaxMin As Byte = Nothing, Optional ByVal parent As ItemBase = Nothing)
        MyBase.New(ComposantType.Led, name, parent)
        ' A Led only outputs state to the controller; incoming notes reach it through
        ' _Parent_ReceivedMidiNoteIn, which exits unless IsOutput is true.
        Me._IOMode = Composant.IOType.Output
        Me._Value = 0
        Me._MinValue = 0
        ' The range 0 to 127 is the 7-bit MIDI data range, so off is 0 and on is 127.
        Me._MaxValue = 127
        ' Resolution equals the maximum, 127. This must stay equal to the DefaultValue on
        ' ValueResolution below, or XML round-trips of the default will differ.
        Me._ValueResolution = Me._MaxValue
        Me._IsEndless = False
        Dim Q As NoteEventCollection
        ' Outgoing notes for Min and Max compare the component value with the note velocity for
        ' equality, so off pairs with velocity 0 and on with velocity 127.
        Q = Me._NotesOut ' Note Envoyées
        Q.Add(New NoteEvent(NoteEvent.EventType.Min, Nothing, Nothing, Nothing, _
         Actionners.NoteEvent.CompareSourceType.ComposantValue, Actionners.NoteEvent.OperationType.AEqualB, _
         Actionners.NoteEvent.CompareSourceType.MidiNoteVelocity, Nothing))
        Q.Add(New NoteEvent(NoteEvent.EventType.Max, Nothing, Nothing, Nothing, _
         Actionners.NoteEvent.CompareSourceType.ComposantValue, Actionners.NoteEvent.OperationType.AEqualB, _
         Actionners.NoteEvent.CompareSourceType.MidiNoteVelocity, Nothing))
        Q = Nothing
        Dim MyItem As NoteEventCollection
        MyItem = Me._NotesIn ' Note reçues
        ' Both incoming notes use the same key, keyOnMaxMin. Min fires when the middle value is
        ' greater than the velocity, and Max when it is less or equal. The two tests are
        ' complementary, so one key switches the Led both ways: velocity at or above the middle
        ' turns it on, below turns it off.
        MyItem.Add(New NoteEvent(NoteEvent.EventType.Min, NoteEvent.NoteFuncType.KeyOnOff, Nothing, keyOnMaxMin, _
         Actionners.NoteEvent.CompareSourceType.MidiMiddleValue, Actionners.NoteEvent.OperationType.AGreaterThanB, _
         Actionners.NoteEvent.CompareSourceType.MidiNoteVelocity, Nothing))
        MyItem.Add(New NoteEvent(NoteEvent.EventType.Max, NoteEvent.NoteFuncType.KeyOnOff, Nothing, keyOnMaxMin, _
         Actionners.NoteEvent.CompareSourceType.MidiMiddleValue, Actionners.NoteEvent.OperationType.ALessOrEqualThanB, _
         Actionners.NoteEvent.CompareSourceType.MidiNoteVelocity, Nothing))
        MyItem = Nothing
        Me._StrComposantsOnMin = "IsOff"
        Me._StrComposantsOnMax = "IsOn"
        ' The "IsOff" and "IsOn" collections are looked up by these names, so the strings must
        ' match what was added.
        MyBase.Add(New ComposantCollection(Me._StrComposantsOnMin))
        MyBase.Add(New ComposantCollection(Me._StrComposantsOnMax))
        ' Start with the "IsOff" collection active, consistent with _Value starting at _MinValue.
        Me.ActiveComposants = Me.Item(Me._StrComposantsOnMin)
        ' The flags combine with Or: state is pushed on enable and on controller connection, and
        ' nothing is sent on disable.
        Me._SendStateOnEnabled = SendStateType.Min Or SendStateType.Max
        Me._SendStateOnDisabled = SendStateType.None
        Me._SendStateOnControllerConnection = SendStateType.Min Or SendStateType.Max
    End Sub

    ''' <summary>
    ''' WithEvents makes assigning a timer hook its MinValueEvent and MaxValueEvent handlers below,
    ''' and unhook the previous timer's.
    ''' </summary>
    Friend WithEvents _TimerOnON As Composant = Nothing
    Friend WithEvents _TimerOnOFF As Composant = Nothing
#Region "Property"
    ''' <summary>The private(Friend) variable 'Composant.BlinkStateOnON' contain always 'True'.
    ''' <para>This behavior is symetric than another variable 'Composant.BlinkStateOnOFF' hold always 'False'.</para>
    ''' <para>if the 'Composant.TimerOnON'(Timer) exist BlinkStateOnON hold the alternance of  value, 'True' or 'False' 
    ''' </para>
    ''' <example>
    ''' <code>  If case When the 'Composant.TimerOnON'(Timer) is 'Nothing' then BlinkStateOnON = True</code>
    ''' <code>  If case When the 'Composant.TimerOnOFF'(Timer) is 'Not Nothing' 
    ''' then BlinkStateOnON alternate between 'True' and 'False' and  BlinkStateOnOFF hold always 'False'
    ''' </code>
    ''' </example>
    ''' </summary>
    ''' 
    Friend _BlinkStateOnON As Boolean = True
    ''' <summary>
    ''' With no timer attached these stay True and False, so IsOn reduces to "value is not the
    ''' minimum" and IsOff to its opposite.
    ''' </summary>
    Friend _BlinkStateOnOFF As Boolean = False

    ''' <summary>
    ''' Read the variable <see cref="Led._BlinkStateOnON"/>.
    ''' </summary>
    ''' <value></value>
    ''' <returns>Return, if no 'Timer', the Boolean value <c>True</c> if Composant is <c>1</c>(Output) and <c>0</c>(Input) otherwise
    ''' if 'Timer' exist alternate value between <c>True</c> or <c>False</c>
    ''' </returns>
    ''' <remarks>The Writing of value is not possible is the 'Led' is active.
    ''' </remarks>
    ReadOnly Property IsOn() As Boolean
        Get
            ' Any value other than _MinValue counts as on, not only 127; the blink state then
            ' decides what is reported.
            If _Value <> _MinValue Then Return _BlinkStateOnON Else Return _BlinkStateOnOFF
        End Get
    End Property
    ''' <summary>
    ''' Read the variable <see cref="Led._BlinkStateOnOFF"/>. 
    ''' </summary>
    ''' <value></value>
    ''' <returns>Return, if no 'Timer', the Boolean value <c>True</c> if Composant is <c>1</c>(Output) and <c>0</c>(Input) otherwise
    ''' if 'Timer' exist alternate value between <c>True</c> or <c>False</c> in inversed order that the <see cref=" _BlinkStateOnON"/></returns>
    ''' <remarks>
    ''' </remarks>
    ReadOnly Property IsOff() As Boolean
        Get
            ' The same two fields as IsOn, swapped, so without timers IsOff is always the exact
            ' opposite of IsOn.
            If _Value <> _MinValue Then Return _BlinkStateOnOFF Else Return _BlinkStateOnON
        End Get
    End Property

#End Region

    Public Sub SetOn(Optional ByVal [withEvents] As Boolean = True)
        ' IIf evaluates both branches and returns Object, hence the CType. withEvents False moves
        ' to the maximum without sending any state.
        MyBase.SetMax(CType(IIf([withEvents], SendStateType.All, SendStateType.None), Composant.SendStateType))
    End Sub
    Public Sub SetOff(Optional ByVal [withEvents] As Boolean = True)
        MyBase.SetMin(CType(IIf([withEvents], SendStateType.All, SendStateType.None), Composant.SendStateType))
    End Sub

    ''' <summary>Event VirtualMin when Min 
    ''' </summary>
    Private Sub SendVirtualMinEvent(ByVal DeltaValue As Int32, Optional ByVal [withEvents] As Boolean = True)
        ' Raises Min without changing the value, so blinking never disturbs the stored on/off
        ' value.
        If [withEvents] Then SendMinEvent(Me, Nothing, DeltaValue, 1)
    End Sub

    ''' <summary>Event VirtualMax when Max
    ''' </summary>
    Private Sub SendVirtualMaxEvent(ByVal DeltaValue As Int32, Optional ByVal [withEvents] As Boolean = True)
        If [withEvents] Then SendMaxEvent(Me, Nothing, DeltaValue, 1)
    End Sub
#Region "Property overrided"

    ''' <inheritdoc cref="Composant.ValueResolution"/>
    ''' <returns>
    ''' """127""" for Led 
    ''' </returns>
    <Xml.Serialization.XmlAttribute(), ComponentModel.DefaultValue(GetType(Byte), "127")> Overrides Property ValueResolution() As Byte
        Get
            ' The override exists only to carry the Led default for XmlSerializer, which omits a
            ' value equal to DefaultValue. If "127" drifts from the constructor, an omitted value
            ' reloads as the constructor's value.
            Return MyBase.ValueResolution
        End Get
        Set(ByVal value As Byte)
            MyBase.ValueResolution = value
        End Set
    End Property

    ''' <inheritdoc cref="Composant.SendStateOnEnabled"/>
    ''' <returns>
    ''' SendStateType.Min || SendStateType.Max
    ''' </returns>
    <Xml.Serialization.XmlAttribute(), ComponentModel.DefaultValue(GetType(Composant.SendStateType), "Min, Max")> Overrides Property SendStateOnEnabled() As Composant.SendStateType
        Get
            ' The default "Min, Max" must match the constructor value for the same serialization
            ' reason.
            Return MyBase.SendStateOnEnabled
        End Get
        Set(ByVal value As Composant.SendStateType)
            MyBase.SendStateOnEnabled = value
        End Set
    End Property
    ''' <inheritdoc cref="Composant.SendStateOnDisabled"/>
    ''' <returns>
    ''' SendStateType.None
    ''' </returns>
    <Xml.Serialization.XmlAttribute(), ComponentModel.DefaultValue(GetType(Composant.SendStateType), "None")> _
    Overrides Property SendStateOnDisabled() As Composant.SendStateType
        Get
            ' The default "None" must match the constructor value for the same serialization
            ' reason.
            Return MyBase.SendStateOnDisabled
        End Get
        Set(ByVal value As Composant.SendStateType)
            MyBase.SendStateOnDisabled = value
        End Set
    End Property
    ''' <inheritdoc cref="Composant.SendStateOnControllerConnection"/>
    ''' <returns>
    ''' SendStateType.Min || SendStateType.Max
    ''' </returns>
    <Xml.Serialization.XmlAttribute(), ComponentModel.DefaultValue(GetType(Composant.SendStateType), _
    "Min, Max")> Overrides Property SendStateOnControllerConnection() As Composant.SendStateType
        Get
            ' The default "Min, Max" must match the constructor value for the same serialization
            ' reason.
            Return MyBase.SendStateOnControllerConnection
        End Get
        Set(ByVal value As Composant.SendStateType)
            MyBase.SendStateOnControllerConnection = value
        End Set
    End Property

    ''' <summary>Timer that makes the 'Led' blink while it is on.
    ''' <para>Setting <c>Nothing</c> resets <see cref="Led._BlinkStateOnON"/> to <c>True</c>.</para>
    ''' </summary>
    <Xml.Serialization.XmlIgnore()> Public Property TimerToBlinkOnOn() As ExtTimer
        Get
            ' Stored as Composant so WithEvents can bind its events, and cast back on read.
            Return CType(CObj(Me._TimerOnON), ExtTimer)
        End Get
        Set(ByVal value As ExtTimer)
            ' Removing the timer restores a steady "on" reading. Assigning a different timer keeps
            ' the current blink state until that timer fires.
            If value Is Nothing Then Me._BlinkStateOnON = True
            Me._TimerOnON = value
        End Set
    End Property

    ''' <summary>Timer that makes the 'Led' blink while it is off.
    ''' <para>Setting <c>Nothing</c> resets <see cref="Led._BlinkStateOnOFF"/> to <c>False</c>.</para>
    ''' </summary>
    <Xml.Serialization.XmlIgnore()> Public Property TimerToBlinkOnOff() As ExtTimer
        Get
            Return CType(CObj(Me._TimerOnOFF), ExtTimer)
        End Get
        Set(ByVal value As ExtTimer)
            ' Removing the timer restores a steady "off" reading, so IsOff is True again while the
            ' value is the minimum.
            If value Is Nothing Then Me._BlinkStateOnOFF = False
            Me._TimerOnOFF = value
        End Set
    End Property
#End Region

#Region "Function private"
    ''' <summary>Read, test and trigger function in the EventArgs of the event
    ''' <see cref="Composants.ReceivedMidiNoteOn"/> 
    ''' send from <see cref="Controllers.ControllerBase.ExecuteMidiNoteEvent"/>
    ''' </summary>
    ''' <param name="sender">The 'Composants' assigned to 'Led' send the event.</param>
    ''' <param name="e">The <see cref="Composants.ReceivedMidiNoteOn"/> class inherited of ItemBaseEventArgs with value
    ''' of current midi note received and generate by <see cref="Controllers.ControllerBase.ExecuteMidiNoteEvent"/></param>
    ''' <remarks>
    ''' Generate a call to the functions <see cref="Composant.SetMin"/>
    ''' and <see cref="Composant.SetMax"/> depending on the conditions tested
    ''' in the <see cref="Composant.NotesIn"/> midi note 'Change', 'Min' or 'Max'
    ''' </remarks>
    Private Sub _Parent_ReceivedMidiNoteIn(ByVal sender As Object, ByVal e As ItemBaseReceivedMidiNoteEventArgs) Handles _Parent.ReceivedMidiNoteIn
        ' Nothing below runs unless IsOutput is true.
        If Not IsOutput Then Exit Sub
        Dim RetCompare As Actionners.NoteEvent.TestNoteType
        ' Change notes are processed first, then Min, then Max. When several match, the last SetOn
        ' or SetOff wins, so a matching Max note takes precedence.
        For Each CurrentNote As Actionners.NoteEvent In Me._NotesIn.FindAll(NoteEvent.EventType.Change)
            RetCompare = CurrentNote.Compare(Me, e.NewNote, 0)
            Select Case RetCompare
                Case NoteEvent.TestNoteType.ConditionAreTrue
                    Me.SetOn(True)
                Case NoteEvent.TestNoteType.ConditionAreFalse
                    Me.SetOff(True)
                ' A different note does not concern this Led and is ignored.
                Case NoteEvent.TestNoteType.MidiNoteIsDifferent
            End Select
        Next
        For Each CurrentNote As Actionners.NoteEvent In Me._NotesIn.FindAll(NoteEvent.EventType.Min)
            RetCompare = CurrentNote.Compare(Me, e.NewNote, 0)
            Select Case RetCompare
                Case NoteEvent.TestNoteType.ConditionAreTrue
                    Me.SetOff(True)
                Case NoteEvent.TestNoteType.ConditionAreFalse
                Case NoteEvent.TestNoteType.MidiNoteIsDifferent
            End Select

        Next
        For Each CurrentNote As Actionners.NoteEvent In Me._NotesIn.FindAll(NoteEvent.EventType.Max)
            RetCompare = CurrentNote.Compare(Me, e.NewNote, 0)
            Select Case RetCompare
                Case NoteEvent.TestNoteType.ConditionAreTrue
                    Me.SetOn(True)
                Case NoteEvent.TestNoteType.ConditionAreFalse
                Case NoteEvent.TestNoteType.MidiNoteIsDifferent
            End Select
        Next


    End Sub
    ''' <summary> The private event <see cref="Composant.Min"/>
    ''' call a event <see cref="Composant.OnMin"/> 
    ''' and apply action if it's requested to 'Led'.
    ''' </summary>
    ''' <param name="sender">One of the <see cref="Composant.Item"/> send by the
    ''' event <see cref="Composant.Min"/></param>
    ''' <param name="e">The composant new value</param>
    Private Sub TimerOnON_MinValueEvent(ByVal sender As System.Object, ByVal e As ComposantChangeEventArgs) Handles _TimerOnON.MinValueEvent
        ' Blinking while on applies only when the value is exactly _MaxValue; intermediate values
        ' keep the last blink state. The state flips even when disabled; only the event is
        ' suppressed.
        If Me.Value = Me._MaxValue Then
            Me._BlinkStateOnON = False
            If Me.Enabled Then Me.SendVirtualMinEvent(e.DeltaValue, True)
        End If
    End Sub
    ''' <summary> The private event <see cref="Composant.Max"/>
    ''' call a event <see cref="Composant.OnMax"/> 
    ''' and apply action if it's requested to 'Led'.
    ''' </summary>
    ''' <param name="sender">One of the <see cref="Composant.Item"/> send by the
    ''' event <see cref="Composant.Max"/></param>
    ''' <param name="e">The composant new value</param>
    Private Sub TimerOnON_MaxValueEvent(ByVal sender As System.Object, ByVal e As ComposantChangeEventArgs) Handles _TimerOnON.MaxValueEvent
        ' This is the half-cycle that restores the lit state, under the same _MaxValue-only and
        ' Enabled rules.
        If Me.Value = Me._MaxValue Then
            Me._BlinkStateOnON = True
            If Me.Enabled Then Me.SendVirtualMaxEvent(e.DeltaValue, True)
        End If
    End Sub


    ''' <summary> The private event <see cref="Composant.Min"/>
    ''' call a event <see cref="Composant.OnMin"/> 
    ''' and apply action if it's requested to 'Led'.
    ''' </summary>
    ''' <param name="sender">One of the <see cref="Composant.Item"/> send by the
    ''' event <see cref="Composant.Min"/></param>
    ''' <param name="e">The composant new value</param>
    Private Sub TimerOnOFF_MinValueEvent(ByVal sender As System.Object, ByVal e As ComposantChangeEventArgs) Handles _TimerOnOFF.MinValueEvent
        ' The off-timer acts only while the value is exactly _MinValue, so it never disturbs the
        ' on-state blink.
        If Me.Value = Me._MinValue Then
            Me._BlinkStateOnOFF = False
            If Me.Enabled Then Me.SendVirtualMinEvent(e.DeltaValue, True)
        End If
    End Sub
    ''' <summary> The private event <see cref="Composant.Max"/>
    ''' call a event <see cref="Composant.OnMax"/> 
    ''' and apply action if it's requested to 'Led'.
    ''' </summary>
    ''' <param name="sender">One of the <see cref="Composant.Item"/> send by the
    ''' event <see cref="Composant.Max"/></param>
    ''' <param name="e">The composant new value</param>
    Private Sub TimerOnOFF_MaxValueEvent(ByVal sender As System.Object, ByVal e As ComposantChangeEventArgs) Handles _TimerOnOFF.MaxValueEvent
        If Me.Value = Me._MinValue Then
            Me._BlinkStateOnOFF = True
            If Me.Enabled Then Me.SendVirtualMaxEvent(e.DeltaValue, True)
        End If
    End Sub
#End Region
#Region "Dispose"
    ''' <summary>Disposed of <see cref="Composant"/> object. Unbinds all events associated with 
    ''' This object should be called-up when the object is no longer needed.  
    ''' It allows the properly empty out all properties of the object, unbinds all events and properly destroys the object 
    ''' if you have unbound events uses as AddHandler with WithEvents by the following commands :
    ''' </summary>
    ''' <param name="disposing"></param>
    ''' <remarks>A "Stop" event is triggered and thus can be captured by a called function.</remarks>
    ''' <example>
    ''' <code>RemoveHandler MyClassInstance.Event, AddressOf MyProcedure</code>
    ''' <code>MyClassInstance.RemoveAllEvents()</code>
    ''' </example>
    Dim disposedValue As Boolean = False        ' To detect redundant calls
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The flag keeps base cleanup to one run, including the case where MyBase.Dispose() below
        ' calls back into this override.
        If Not Me.disposedValue Then
            If disposing Then
                Me._TimerOnON = Nothing
                Me._TimerOnOFF = Nothing
            End If
            MyBase.Dispose(disposing)
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ''' <summary>
    ''' This code added by Visual Basic to correctly implement the disposable pattern.
    ''' </summary>
    Overrides Sub Dispose()
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        ' Finalization is suppressed after cleanup, so a finalizer cannot repeat it.
        GC.SuppressFinalize(Me)
        MyBase.Dispose()
    End Sub
#End Region
#End Region
End Class
End Namespace
