' Defines an endless input composant whose value runs from 0 to 127 and starts at the midpoint. It
' is wired with four outgoing note events: start, stop, up and down. The constructor fills the
' base fields directly and registers the events. The property overrides only attach XML and
' designer defaults that match what the constructor sets, so serialized output leaves out
' unchanged values.
Imports System.ComponentModel

Namespace Actionners
<Serializable()> _
Public Class Encoder
    Inherits Composant

    ''' <summary>
    ''' All three keys default to 0, and the encoder has no parent.
    ''' </summary>
    Public Sub New()
        Me.New("Encoder", 0, 0, 0, Nothing)
    End Sub

    ''' <summary>
    ''' Constructor with specification of events.
    ''' </summary>
    Public Sub New(ByVal name As String, _
                   Optional ByVal keyOnStartStop As Byte = Nothing, _
                   Optional ByVal keyOnUp As Byte = Nothing, _
                   Optional ByVal keyOnDown As Byte = Nothing, _
                   Optional ByVal parent As ItemBase = Nothing _
                   )
        MyBase.New(ComposantType.Encoder, name, parent)

        _IOMode = IOType.Input

        _Value = 0
        _MinValue = 0
        _MaxValue = 127
        _ValueResolution = 1
        _IsEndless = True
        _MaxSpeed = 63

        ' Start and Stop share keyOnStartStop; Start uses the Toggle function and the other three
        ' use Normal. All four use the same comparison, MidiMaxValue AEqualB MidiNoteVelocity,
        ' with a final 0.
        Dim c As NoteEventCollection = _NotesOut

        c.Add(New NoteEvent(NoteEvent.EventType.Start, _
                            NoteEvent.NoteFuncType.Toggle, _
                            Nothing, _
                            keyOnStartStop, _
                            NoteEvent.CompareSourceType.MidiMaxValue, _
                            NoteEvent.OperationType.AEqualB, _
                            NoteEvent.CompareSourceType.MidiNoteVelocity, _
                            0))
        c.Add(New NoteEvent(NoteEvent.EventType.Stop, _
                            NoteEvent.NoteFuncType.Normal, _
                            Nothing, _
                            keyOnStartStop, _
                            NoteEvent.CompareSourceType.MidiMaxValue, _
                            NoteEvent.OperationType.AEqualB, _
                            NoteEvent.CompareSourceType.MidiNoteVelocity, _
                            0))
        c.Add(New NoteEvent(NoteEvent.EventType.Up, _
                            NoteEvent.NoteFuncType.Normal, _
                            Nothing, _
                            keyOnUp, _
                            NoteEvent.CompareSourceType.MidiMaxValue, _
                            NoteEvent.OperationType.AEqualB, _
                            NoteEvent.CompareSourceType.MidiNoteVelocity, _
                            0))
        c.Add(New NoteEvent(NoteEvent.EventType.Down, _
                            NoteEvent.NoteFuncType.Normal, _
                            Nothing, _
                            keyOnDown, _
                            NoteEvent.CompareSourceType.MidiMaxValue, _
                            NoteEvent.OperationType.AEqualB, _
                            NoteEvent.CompareSourceType.MidiNoteVelocity, _
                            0))

        c = Nothing
        ' Worked example: 0 + 127 converted to Byte is 127, and shifting right by one gives 63.
        ' The encoder therefore starts centred, without sending any state.
        MyBase.SetValue(CByte(_MinValue + _MaxValue) >> 1, SendStateType.None, SendStateType.None)
        ActiveComposants = Nothing

        ' Enabling sends no state, while disabling sends Stop; the SendStateOnDisabled override
        ' declares Stop as its default to match.
        _SendStateOnEnabled = SendStateType.None
        _SendStateOnDisabled = SendStateType.Stop
    End Sub

    ''' <summary>
    ''' The default True matches the constructor, so XML serialization writes this attribute only
    ''' when IsEndless has been turned off.
    ''' </summary>
    <Xml.Serialization.XmlAttribute(), DefaultValue(GetType(Boolean), "True")> _
    Public Overrides Property IsEndless() As Boolean
        Get
            Return MyBase.IsEndless
        End Get
        Set(ByVal value As Boolean)
            MyBase.IsEndless = value
        End Set
    End Property

    ''' <summary>
    ''' Declares 63 as the default to match the constructor, so only other values are written as an
    ''' XML attribute.
    ''' </summary>
    <Xml.Serialization.XmlAttribute(), DefaultValue(GetType(Byte), "63"), [Category]("Behavior")> _
    Public Overrides Property MaxSpeed() As Byte
        Get
            Return MyBase.MaxSpeed
        End Get
        Set(ByVal value As Byte)
            MyBase.MaxSpeed = value
        End Set
    End Property

    <Xml.Serialization.XmlAttribute(), DefaultValue(GetType(SendStateType), "Stop")> _
    Public Overrides Property SendStateOnDisabled() As SendStateType
        Get
            Return MyBase.SendStateOnDisabled
        End Get
        Set(ByVal value As SendStateType)
            MyBase.SendStateOnDisabled = value
        End Set
    End Property
End Class
End Namespace
