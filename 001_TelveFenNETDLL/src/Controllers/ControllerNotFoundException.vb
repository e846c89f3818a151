' Exception for a controller lookup that fails; the message quotes the name-and-serial text, given
' directly or read from an IController's NameAndSerialNumber.
Namespace Controllers
Public Class ControllerNotFoundException
    Inherits Exception

    Sub New(ByVal iCont As IController, Optional ByVal innerException As Exception = Nothing)
        MyBase.New("Controller '" & iCont.NameAndSerialNumber & "' not found.", innerException)
    End Sub

    Sub New(ByVal nameAndSerialNumber As String, Optional ByVal innerException As Exception = Nothing)
        MyBase.New("Controller '" & nameAndSerialNumber & "' not found.", innerException)
    End Sub

End Class
End Namespace
