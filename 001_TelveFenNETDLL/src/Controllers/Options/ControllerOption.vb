' Base option type for controller settings. Each option keeps its value as a string, together with
' a kind, a suggested editor control, a default and connection flags. Typed subclasses read the
' Friend fields directly and convert the string on read and write. The constructor stores
' value.ToString and, when no default is given, uses the original value object as the default.
' Copy feeds the current fields back through that constructor to build a separate option.
Imports System.ComponentModel
Imports System.Xml.Serialization

Namespace Controllers.Options
    <Serializable()> _
    Public Class ControllerOption
        Inherits ItemBase

        Public Enum OptionType As Byte
            Unknown
            [Boolean]
            [String]
            [Integer]
        End Enum
        Public Enum GuiType As Byte
            Unknown
            TextBox_String
            TextBox_Num
            [ComboBox]
            UpDownBox
        End Enum

        Friend _Type As OptionType = Options.ControllerOption.OptionType.Unknown
        Friend _GUI As GuiType = GuiType.Unknown
        Friend _Value As String
        Friend _DefaultValue As Object = Nothing
        Friend _ReadOnlyOnConnect As Boolean = True
        Friend _DemandOnConnect As Boolean = False

        ''' <summary>
        ''' Nothing passed for the two Byte enums becomes their zero member, so the type and GUI
        ''' both come out Unknown and Value stays Nothing.
        ''' </summary>
        Public Sub New()
            Me.New("(Options)", Nothing, Nothing, Nothing)
        End Sub
        Public Sub New(ByVal name As String, ByVal type As OptionType, ByVal gui As GuiType, ByVal value As Object, Optional ByVal defaultValue As Object = Nothing, Optional ByVal readOnlyOnConnect As Boolean = True)
            MyBase.Name = name
            Me._Type = type
            Me._GUI = gui
            If value IsNot Nothing Then
                Me._Value = value.ToString
            End If
            Me._DefaultValue = defaultValue
            ' For example, New("Rate", OptionType.String, GuiType.TextBox_String, 8080) stores
            ' Value "8080" and DefaultValue the boxed Integer 8080, because no default was passed.
            If Me._DefaultValue Is Nothing Then
                Me._DefaultValue = value
            End If
            Me._ReadOnlyOnConnect = readOnlyOnConnect
            MyBase.Enabled = True

        End Sub

        <Browsable(False)> _
        Public ReadOnly Property Type As OptionType
            Get
                Return Me._Type
            End Get
        End Property
        <Browsable(False)> _
        Public ReadOnly Property Gui As GuiType
            Get
                Return Me._GUI
            End Get
        End Property
        <XmlAttribute()> _
        Public Overridable Property Value As String
            Get
                Return Me._Value
            End Get
            Set(val As String)
                Me._Value = val
            End Set
        End Property
        ''' <summary>
        ''' Excluded from XML serialization, so descriptions are not saved with the option. Copy
        ''' carries the description over explicitly instead.
        ''' </summary>
        <XmlIgnore>
        <ComponentModel.ReadOnly(True)>
        Public Overrides Property Description As String
            Get
                Return MyBase.Description
            End Get
            Set(ByVal value As String)
                SyncLock SyncRoot
                    MyBase.Description = value
                End SyncLock
            End Set
        End Property
        <Browsable(False)> _
        Public ReadOnly Property ReadOnlyOnConnect As Boolean
            Get
                Return Me._ReadOnlyOnConnect
            End Get
        End Property
        <Browsable(False)> _
        Public ReadOnly Property DemandOnConnect As Boolean
            Get
                Return Me._DemandOnConnect
            End Get
        End Property

        <Browsable(False)> _
        Public ReadOnly Property DefaulValue As Object
            Get
                Return Me._DefaultValue
            End Get
        End Property


        Public Overridable Function Copy() As ControllerOption
            ' Passing the string value and the stored default through the constructor gives a new
            ' option that shares no value field with this one. Subclasses override Copy to keep
            ' their own type.
            Dim ret As New ControllerOption(Name, Me._Type, Me._GUI, Me._Value, Me._DefaultValue, Me._ReadOnlyOnConnect)
            ret.Description = MyBase.Description()
            Return ret
        End Function
    End Class

End Namespace
