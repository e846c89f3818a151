''' <summary>
''' The exception the library throws; failures of the Windows calls it wraps travel as the
''' inner exception.
''' </summary>
<Serializable()> _
Public Class HIDException
    Inherits Exception

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub
End Class
