' Serializable exception for an unsupported send state, whose message names the value when one is
' given.
Namespace Actionners.Composants

    <Serializable()> Public Class NotSupportedEventException
        Inherits System.Exception

#Region "Constructors"

        Public Sub New()
            MyBase.New("Event is not supported.")
        End Sub

        ''' <summary>
        ''' The "g" format yields the enum member name, or the number if the value matches no
        ''' member.
        ''' </summary>
        Public Sub New(ByVal EventType As Composant.SendStateType)
            MyBase.New("Event '" & EventType.ToString("g") & "' is not supported.")
        End Sub

        Public Sub New(ByVal EventType As Composant.SendStateType, ByVal innerException As Exception)
            MyBase.New("Event '" & EventType.ToString("g") & "' is not supported.", innerException)
        End Sub

#End Region

    End Class
End Namespace
