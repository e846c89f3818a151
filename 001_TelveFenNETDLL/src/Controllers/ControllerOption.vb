Namespace Controllers

''' <summary>
''' Controller option object class.
''' </summary>
''' <remarks></remarks>
<Serializable()> _
Public Class ControllerOption
    Inherits ItemBase

    Public Enum OptionType As Byte
        Unknown = 0
        [Boolean]
        [String]
        [Integer]
    End Enum

    Public Enum GuiType As Byte
        Unknown = 0
        TextBox_String
        TextBox_Num
        ComboBox
        UpDownBox
    End Enum

    ''' <summary>
    ''' Type and GUI stay Unknown until a constructor sets them; typed subclasses pass fixed kinds.
    ''' </summary>
    Friend _Type As OptionType = OptionType.Unknown
    Friend _GUI As GuiType = GuiType.Unknown
    ''' <summary>
    ''' The value is always held as text, and typed subclasses convert it back on each read.
    ''' </summary>
    Friend _Value As String
    Friend _DefaultValue As Object = Nothing
    Friend _ReadOnlyOnConnect As Boolean = True
    Friend _DemandOnConnect As Boolean = False

    Sub New()
        ' Zero for type and gui selects the Unknown member of both enums.
        Me.New("(Options)", 0, 0, Nothing, Nothing, True)
    End Sub

    Sub New(ByVal name As String, ByVal type As OptionType, ByVal gui As GuiType, ByVal value As Object, Optional ByVal defaultValue As Object = Nothing, Optional ByVal readOnlyOnConnect As Boolean = True)
        SetName(name)
        _Type = type
        _GUI = gui
        ' A Nothing value stays Nothing instead of failing on ToString.
        _Value = If(value Is Nothing, Nothing, value.ToString)

        Me._DefaultValue = defaultValue
        ' With no default given, the initial value becomes the default. It is kept as the original
        ' object, not as its text.
        If Me._DefaultValue Is Nothing Then
            Me._DefaultValue = value
        End If

        _ReadOnlyOnConnect = readOnlyOnConnect
        MyBase.Enabled = True
    End Sub

    ''' <summary>
    ''' Get the types of options allowed.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <ComponentModel.Browsable(False)> _
    Public ReadOnly Property Type() As OptionType
        Get
            Return _Type
        End Get
    End Property

    ''' <summary>
    ''' Get the gui to use.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <ComponentModel.Browsable(False)> _
    Public ReadOnly Property Gui() As GuiType
        Get
            Return _GUI
        End Get
    End Property

    ''' <summary>
    ''' Value of option.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Xml.Serialization.XmlAttribute()> _
    Public Overridable Property Value() As String
        Get
            Return _Value
        End Get
        Set(ByVal value As String)
            _Value = value
        End Set
    End Property

    ''' <summary>
    ''' Description hiden for this object.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <ComponentModel.ReadOnly(True), Xml.Serialization.XmlIgnore()> _
    Public Overrides Property Description() As String
        Get
            Return MyBase.Description
        End Get
        Set(ByVal value As String)
            MyBase.Description = value
        End Set
    End Property

    ''' <summary>
    ''' Force option value to be only readable when connected to the controller.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <ComponentModel.Browsable(False)> _
    Public ReadOnly Property ReadOnlyOnConnect() As Boolean
        Get
            Return _ReadOnlyOnConnect
        End Get
    End Property

    ''' <summary>
    ''' Force the option to get value before connecting. Important for Midi chan for exemple.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <ComponentModel.Browsable(False)> _
    Public ReadOnly Property DemandOnConnect() As Boolean
        Get
            Return _DemandOnConnect
        End Get
    End Property

    ''' <summary>
    ''' Default value.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <ComponentModel.Browsable(False)> _
    Public ReadOnly Property DefaulValue() As Object
        Get
            Return _DefaultValue
        End Get
    End Property

    ''' <summary>
    ''' Copy existing option to a new object.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function Copy() As ControllerOption
        ' Description is set after construction because the constructor does not take it. The copy
        ' is a separate object with the same name, kinds, value and default.
        Dim x As New ControllerOption(Me.Name, _Type, _GUI, _Value, _DefaultValue, _ReadOnlyOnConnect)
        x.Description = MyBase.Description
        Return x
    End Function

End Class
End Namespace
