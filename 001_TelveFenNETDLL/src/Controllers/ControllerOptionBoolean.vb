Namespace Controllers

''' <summary>
''' Boolean type of ControllerOption object class.
''' </summary>
''' <remarks></remarks>
<Serializable()> _
Public Class ControllerOptionBoolean
    Inherits ControllerOption

    Sub New()
        ' Arguments are value False, default False, and read-only on connect True.
        Me.New("(Boolean option)", False, False, True)
    End Sub

    Sub New(ByVal name As String, ByVal value As Boolean, Optional ByVal defaultValue As Boolean = False, Optional ByVal readOnlyOnConnect As Boolean = True)
        MyBase.New(name, OptionType.Boolean, GuiType.ComboBox, value, defaultValue, readOnlyOnConnect)
    End Sub


    ''' <summary>
    ''' Value of the ControllerOption object.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Xml.Serialization.XmlAttribute()> _
    Public Overloads Property Value() As Boolean
        Get
            ' Parses the stored text with CBool on every read, so the text must read as a Boolean.
            Return CBool(_Value)
        End Get
        Set(ByVal value As Boolean)
            Dim x As Boolean
            Try
                x = value
            Catch ex As Exception
                Throw New Exception("Value out of bounds (Value= 'False' or 'True')")
            End Try
            ' Stored as the Boolean's text form, "True" or "False".
            _Value = x
        End Set
    End Property

    ''' <summary>
    ''' Copy existing ControllerOptionBoolean to a new ControllerOptionBoolean object.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Copy() As ControllerOption
        ' The default is held as Object, so it is converted with CBool as well.
        Dim x As New ControllerOptionBoolean(Me.Name, CBool(Me._Value), CBool(Me._DefaultValue), Me._ReadOnlyOnConnect)
        x.Description = MyBase.Description
        Return x
    End Function

End Class
End Namespace
