' Integer-valued controller option edited with an up-down box. The value is kept as text in the
' base class and turned back into an Integer with CInt on read. Writes through Value are checked
' against an inclusive MinValue to MaxValue range, and Copy carries that range over to the new
' option.
Namespace Controllers

''' <summary>
''' Interger type of ControllerOption object class.
''' </summary>
''' <remarks></remarks>
<Serializable()> _
Public Class ControllerOptionInteger
    Inherits ControllerOption

    ''' <summary>
    ''' Bounds start at the full Integer range, so until MinValue or MaxValue is set, every Integer
    ''' passes the Value check.
    ''' </summary>
    Private _MinValue As Integer = Integer.MinValue
    Private _MaxValue As Integer = Integer.MaxValue

    Sub New()
        Me.New("(Integer option)", 0, 0, True)
    End Sub

    ''' <summary>
    ''' The initial value goes straight to the base constructor without a range check, and changing
    ''' MinValue or MaxValue later does not recheck the stored value either.
    ''' </summary>
    Sub New(ByVal name As String, ByVal value As Integer, Optional ByVal defaultValue As Integer = 0, Optional ByVal readOnlyOnConnect As Boolean = True)
        MyBase.New(name, OptionType.Integer, GuiType.UpDownBox, value, defaultValue, readOnlyOnConnect)
    End Sub

    ''' <summary>
    ''' Value of the ControllerOption object.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Xml.Serialization.XmlAttribute()> _
    Public Overloads Property Value() As Integer
        Get
            Return CInt(_Value)
        End Get
        Set(ByVal value As Integer)
            Dim x As Integer
            Try
                x = value
            Catch ex As Exception
                Throw New Exception("Value is not an integer (Min=" & Me._MinValue.ToString & " Max=" & Me._MaxValue.ToString & ")")
            End Try
            ' Both bounds are inclusive: with MinValue 0 and MaxValue 127, 127 is stored as the
            ' text "127", while 128 throws and leaves the old value in place.
            If value <= Me._MaxValue AndAlso value >= Me._MinValue Then
                _Value = value
            Else
                Throw New Exception("Value out of bounds (Min=" & Me._MinValue.ToString & " Max=" & Me._MaxValue.ToString & ")")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Minimun value allowed for this option.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Xml.Serialization.XmlAttribute(), System.ComponentModel.ReadOnly(True)> _
    Public Property MinValue() As Integer
        Get
            Return _MinValue
        End Get
        Set(ByVal value As Integer)
            _MinValue = value
        End Set
    End Property

    ''' <summary>
    ''' Maximun value allowed for this option.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.ComponentModel.ReadOnly(True), Xml.Serialization.XmlAttribute()> _
    Public Property MaxValue() As Integer
        Get
            Return _MaxValue
        End Get
        Set(ByVal value As Integer)
            _MaxValue = value
        End Set
    End Property

    ''' <summary>
    ''' Copy existing ControllerOptionInteger to a new ControllerOptionInteger object.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Copy() As ControllerOption
        ' The constructor takes no description or bounds, so they are set on the new object
        ' afterwards; without that the copy would accept any Integer.
        Dim x As New ControllerOptionInteger(Me.Name, CInt(Me._Value), CInt(Me._DefaultValue), Me._ReadOnlyOnConnect)
        x.Description = MyBase.Description
        x.MinValue = Me._MinValue
        x.MaxValue = Me._MaxValue
        Return x
    End Function

End Class
End Namespace
