' Boolean option edited with a combo box. The typed Value reads the base string with CBool and
' writes CStr of the new value, for example "True".
Imports System.Xml.Serialization

Namespace Controllers.Options
    <Serializable()> _
    Public Class ControllerOptionBoolean
        Inherits ControllerOption

        Public Sub New()
            Me.New("(Boolean option)", False, False, True)
        End Sub
        ''' <summary>
        ''' defaultValue reaches the base as a boxed Boolean, never Nothing, so the fallback to
        ''' value does not apply. For example, New("Auto", True) keeps the default False.
        ''' </summary>
        Public Sub New(ByVal name As String, ByVal value As Boolean, Optional ByVal defaultValue As Boolean = False, Optional ByVal readOnlyOnConnect As Boolean = True)
            MyBase.New(name, ControllerOption.OptionType.Boolean, ControllerOption.GuiType.ComboBox, value, defaultValue, readOnlyOnConnect)
        End Sub

        <XmlAttribute()> _
        Public Overloads Property Value As Boolean
            Get
                Return CBool(Me._Value)
            End Get
            Set(val As Boolean)
                Dim tmp As Boolean
                Try
                    tmp = val
                Catch ex As Exception
                    Throw New Exception("Value out of bounds (Value= 'False' or 'True')")
                End Try
                Me._Value = CStr(tmp)
            End Set
        End Property

        Public Overrides Function Copy() As ControllerOption
            ' Converts both the value string and the stored default back to Boolean and rebuilds
            ' the option through the constructor.
            Dim ret As New ControllerOptionBoolean(Name, CBool(Me._Value), CBool(Me._DefaultValue), Me._ReadOnlyOnConnect)
            ret.Description = MyBase.Description
            Return ret
        End Function
    End Class

End Namespace
