' Declares two exception types that separate connection failures from plugin failures; each passes
' its message and optional inner exception to Exception, and ControllerPluginCollection.Add throws
' the plugin one.
Namespace Controllers
    Public Class ControllerConnectionErrorException
        Inherits Exception
        Public Sub New(ByVal message As String, Optional ByVal innerException As Exception = Nothing)
            MyBase.New(message, innerException)
        End Sub
    End Class
    Public Class ControllerPluginException
        Inherits Exception
        Public Sub New(ByVal message As String, Optional ByVal innerException As Exception = Nothing)
            MyBase.New(message, innerException)
        End Sub
    End Class
End Namespace
