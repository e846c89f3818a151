' Input component modelling an endless encoder. The constructor sets a 0 to 127 range with step 1
' and maximum speed 63, centres the value, clears the stop state and registers four channel 1 note
' events: a shared start/stop key and separate up and down keys. The overridden properties only
' wrap base access in the component lock while declaring serialization defaults. Clone builds a
' default Encoder and copies this instance's data into it.
#Region "Imports"

Imports NoteEventCollection = TelveFenNET_DLL.Actionners.Midi.NoteEventCollection
Imports MidiNote = TelveFenNET_DLL.Actionners.Midi.MidiNote
Imports ValueRange = TelveFenNET_DLL.Geometry.ValueRange
Imports System.Xml.Serialization
Imports System.ComponentModel

#End Region
Namespace Actionners.Composants
    <Serializable()> Public Class Encoder
        Inherits Composant

#Region "Constructors"

        Public Sub New()
            Me.New("Encoder")
        End Sub

        Public Sub New(ByVal name As String, Optional ByVal keyOnStartStop As Byte = 0, Optional ByVal keyOnUp As Byte = 0, Optional ByVal keyOnDown As Byte = 0)
            MyBase.New(name)

            ' Backing fields are set directly, so the property overrides below are not called
            ' during construction.
            _IOMode = IOType.Input
            _Value = 0
            _MinValue = 0
            _MaxValue = 127
            _ValueResolution = 1
            _IsEndless = True
            MaxSpeed = 63

            ' CByte converts the sum before shifting, so it must fit in a byte: (0 + 127) >> 1 =
            ' 63, set with no send state requested.
            MyBase.SetValue(CByte(_MinValue + _MaxValue) >> 1, SendStateType.None, SendStateType.None)
            Me.SetStop(False)

            With _NotesOut
                ' Start maps to NoteOff and Stop to NoteOn on the same key, each comparing
                ' MidiMaxValue equal to MidiNoteVelocity; omitted key arguments default every
                ' event to key 0.
                .Add(New NoteEvent(EventType.Start, NoteEvent.NoteFuncType.NoteOff, Midi.Channel.Chan1, keyOnStartStop, NoteEvent.CompareSourceType.MidiMaxValue, NoteEvent.OperationType.AEqualB, NoteEvent.CompareSourceType.MidiNoteVelocity, 0))
                .Add(New NoteEvent(EventType.Stop, NoteEvent.NoteFuncType.NoteOn, Midi.Channel.Chan1, keyOnStartStop, NoteEvent.CompareSourceType.MidiMaxValue, NoteEvent.OperationType.AEqualB, NoteEvent.CompareSourceType.MidiNoteVelocity, 0))
                .Add(New NoteEvent(EventType.Up, NoteEvent.NoteFuncType.NoteOn, Midi.Channel.Chan1, keyOnUp, NoteEvent.CompareSourceType.MidiMaxValue, NoteEvent.OperationType.AEqualB, NoteEvent.CompareSourceType.MidiNoteVelocity, 0))
                .Add(New NoteEvent(EventType.Down, NoteEvent.NoteFuncType.NoteOn, Midi.Channel.Chan1, keyOnDown, NoteEvent.CompareSourceType.MidiMaxValue, NoteEvent.OperationType.AEqualB, NoteEvent.CompareSourceType.MidiNoteVelocity, 0))
            End With

            ActiveComposants = Nothing

            ' Enabling sends nothing, while disabling sends Stop, matching the Stop default
            ' declared on SendStateOnDisabled.
            _SendStateOnEnabled = SendStateType.None
            _SendStateOnDisabled = SendStateType.Stop

        End Sub

#End Region

#Region "Properties"

        ''' <summary>
        ''' The DefaultValue attributes mirror the constructor's settings, so XmlSerializer omits
        ''' these attributes while they are unchanged.
        ''' </summary>
        <System.ComponentModel.DefaultValue(GetType(Boolean), "True"), XmlAttribute()> _
        Public Overrides Property IsEndless() As Boolean
            Get
                Return MyBase.IsEndless
            End Get
            Set(ByVal value As Boolean)
                SyncLock Me.SyncRoot
                    MyBase.IsEndless = value
                End SyncLock
            End Set
        End Property

        <System.ComponentModel.DefaultValue(GetType(Byte), "63"), XmlAttribute(), System.ComponentModel.Category("Behavior")> _
        Public Overrides Property MaxSpeed() As Byte
            Get
                Return MyBase.MaxSpeed
            End Get
            Set(ByVal value As Byte)
                SyncLock Me.SyncRoot
                    MyBase.MaxSpeed = value
                End SyncLock
            End Set
        End Property

        <System.ComponentModel.DefaultValue(GetType(Composant.SendStateType), "Stop"), XmlAttribute()> _
        Public Overrides Property SendStateOnDisabled() As Composant.SendStateType
            Get
                Return MyBase.SendStateOnDisabled
            End Get
            Set(ByVal Value As Composant.SendStateType)
                SyncLock Me.SyncRoot
                    MyBase.SendStateOnDisabled = Value
                End SyncLock
            End Set
        End Property


#End Region

#Region "Methods for clonable"

        Public Overrides Function Clone() As Object
            ' New Encoder runs the full default constructor, note events included, before
            ' CloneDataTo copies this instance's data into it under this instance's lock.
            Dim output As New Encoder
            SyncLock Me.SyncRoot
                Me.CloneDataTo(output)
                With output
                End With
            End SyncLock
            Return output
        End Function

#End Region

    End Class


End Namespace
