' Exception types for composant errors. Each builds its message from an enum value with
' ToString("g"), which gives the member name, or the number when the value has no named member.
Namespace Actionners
<Serializable()> _
Public Class ComposantNameAlreadyExistException
    Inherits System.Exception

    Public Sub New()
        MyBase.New("Composant already exists.")
    End Sub

    ''' <summary>
    ''' newComposant must not be Nothing, since its Type and Name are read to build the message.
    ''' </summary>
    Public Sub New(ByVal newComposant As Composant)
        MyBase.New("Composant type '" & newComposant.Type.ToString("g") & "' with name '" & _
                   newComposant.Name & "' already exists.")
    End Sub

    Public Sub New(ByVal newComposant As Composant, _
                   ByVal innerException As System.Exception)
        MyBase.New("Composant type '" & newComposant.Type.ToString("g") & "' with name '" & _
                   newComposant.Name & "' already exists.", innerException)
    End Sub

End Class
End Namespace

Namespace Actionners
<Serializable()> _
Public Class NotSupportedEventException
    Inherits Exception

    Public Sub New()
        MyBase.New("Event is not supported.")
    End Sub

    ''' <summary>
    ''' The message names the rejected send state, for example "Event 'Up' is not supported."
    ''' </summary>
    Public Sub New(ByVal EventType As Composant.SendStateType)
        MyBase.New("Event '" & EventType.ToString("g") & "' is not supported.")
    End Sub

    Public Sub New(ByVal EventType As Composant.SendStateType, _
                   ByVal innerException As Exception)
        MyBase.New("Event '" & EventType.ToString("g") & "' is not supported.", innerException)
    End Sub

End Class
End Namespace
