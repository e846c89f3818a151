' Describes a single timer step: which composant change to apply, the byte value to use, and how
' many milliseconds the timer waits afterwards. The DefaultValue attributes mirror the field
' initialisers, so XML serialization leaves out unchanged values.
Imports System.Xml.Serialization
Imports System.Xml
Imports System.ComponentModel

Namespace Actionners
<Serializable()> _
Public Class ExtTimerEvent
    Inherits ItemBase

#Region " Declarations "
    Private _EventMode As EventType = EventType.NoEvent
    Private _Value As Byte = 0
    Private _Time As Integer = 1000
#End Region

#Region " Enumerations "
    ''' <summary>
    ''' NoEvent sits at 255, apart from Change through MinValueEvent, which take 0 to 6.
    ''' </summary>
    Public Enum EventType As Byte
        NoEvent = 255
        Change = 0
        Start
        [Stop]
        Up
        Down
        MaxValueEvent
        MinValueEvent
    End Enum

#End Region

#Region " Constructors "
    Public Sub New(ByVal EventMode As EventType, ByVal Time As Integer, Optional ByVal value As Byte = 0)
        MyBase.New()
        _EventMode = EventMode
        _Time = Time
        _Value = value
    End Sub


#End Region

#Region " Properties "
    <XmlAttribute(), DefaultValue(GetType(EventType), "NoEvent")> _
    Public Property EventMode() As EventType
        Get
            Return _EventMode
        End Get
        Set(ByVal value As EventType)
            _EventMode = value
        End Set
    End Property

    <XmlAttribute(), DefaultValue(GetType(Integer), "1000")> _
    Public Property Time() As Integer
        Get
            Return _Time
        End Get
        Set(ByVal value As Integer)
            ' Negative times throw. Zero is accepted and still yields one 5 ms wait in the timer
            ' thread.
            If (value >= 0 And value <= Integer.MaxValue) Then
                _Time = value
            Else
                Throw New Exception("Time must be greater or equal than zero")
            End If
        End Set
    End Property

    <XmlAttribute(), DefaultValue(GetType(Byte), "0")> _
    Public Property Value() As Byte
        Get
            Return _Value
        End Get
        Set(ByVal value As Byte)
            _Value = value
        End Set
    End Property
#End Region
End Class
End Namespace
