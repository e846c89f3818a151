' Integer option edited with an up-down box and limited to an inclusive range that defaults to the
' full Integer span. Reading Value converts the stored string with CInt, and writing checks the
' bounds under SyncRoot first. The constructor does not check the bounds, and changing MinValue or
' MaxValue does not recheck the stored value. This is why Copy can set the bounds after building
' the copy.
Imports System.Xml.Serialization

Namespace Controllers.Options
    <Serializable()> _
    Public Class ControllerOptionInteger
        Inherits ControllerOption

        Private _MinValue As Integer = Integer.MinValue
        Private _MaxValue As Integer = Integer.MaxValue

        Public Sub New()
            Me.New("(Integer option)", 0, 0, True)
        End Sub
        ''' <summary>
        ''' As with the Boolean option, defaultValue always arrives as an Integer, never Nothing, so
        ''' omitting it gives a default of 0 rather than the value.
        ''' </summary>
        Public Sub New(ByVal name As String, ByVal value As Integer, Optional ByVal defaultValue As Integer = 0, Optional ByVal readOnlyOnConnect As Boolean = True)
            MyBase.New(name, ControllerOption.OptionType.Integer, ControllerOption.GuiType.UpDownBox, value, defaultValue, readOnlyOnConnect)
        End Sub

        <XmlAttribute()> _
        Public Overloads Property Value As Integer
            Get
                Return CInt(Me._Value)
            End Get
            Set(val As Integer)
                SyncLock SyncRoot
                    Dim tmp As Integer
                    Try
                        tmp = val
                    Catch ex As Exception
                        Throw New Exception("Value is not an integer (Min=" & Me._MinValue.ToString & " Max=" & Me._MaxValue.ToString & ")")
                    End Try
                    ' Both ends are inclusive. With MinValue 1 and MaxValue 10, setting 10 stores
                    ' "10", while 11 or 0 throws and leaves the old value in place.
                    If val <= Me._MaxValue AndAlso val >= Me._MinValue Then
                        Me._Value = CStr(tmp)
                    Else
                        Throw New Exception("Value out of bounds (Min=" & Me._MinValue.ToString & " Max=" & Me._MaxValue.ToString & ")")
                    End If
                End SyncLock
            End Set
        End Property
        <XmlAttribute(), ComponentModel.ReadOnly(True)> _
        Public Property MinValue As Integer
            Get
                Return Me._MinValue
            End Get
            Set(val As Integer)
                Me._MinValue = val
            End Set
        End Property
        <XmlAttribute(), ComponentModel.ReadOnly(True)> _
        Public Property MaxValue As Integer
            Get
                Return Me._MaxValue
            End Get
            Set(val As Integer)
                Me._MaxValue = val
            End Set
        End Property

        Public Overrides Function Copy() As ControllerOption
            Dim ret As New ControllerOptionInteger(Name, CInt(Me._Value), CInt(Me._DefaultValue), Me._ReadOnlyOnConnect)
            ret.Description = MyBase.Description
            ret.MinValue = Me._MinValue
            ret.MaxValue = Me._MaxValue
            Return ret
        End Function

    End Class

End Namespace
