Namespace Controllers
''' <summary>
''' Used to wrap the error detected by a plugin.
''' </summary>
''' <remarks></remarks>
Public Class PluginErrorException
    Inherits Exception

    ''' <summary>
    ''' The inner exception may be omitted, in which case it stays Nothing.
    ''' </summary>
    Sub New(ByVal message As String, Optional ByVal innerException As Exception = Nothing)
        MyBase.New(message, innerException)
    End Sub

End Class
End Namespace
