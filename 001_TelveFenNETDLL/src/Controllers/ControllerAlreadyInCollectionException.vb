' Exception for adding a controller that is already in a collection; both constructors quote the
' name-and-serial text, one reading it from an IController's NameAndSerialNumber.
Namespace Controllers
Public Class ControllerAlreadyInCollectionException
    Inherits Exception

    Sub New(ByVal iController As IController, Optional ByVal innerException As Exception = Nothing)
        MyBase.New("'" & iController.NameAndSerialNumber & "' is already is this collection.", innerException)
    End Sub

    Sub New(ByVal nameAndSerialNumber As String, Optional ByVal innerException As Exception = Nothing)
        MyBase.New("'" & nameAndSerialNumber & "' is already is this collection.", innerException)
    End Sub

End Class
End Namespace
