Namespace Actionners
''' <summary>
''' Exception for a byte value that is not a multiple of its resolution; the constructors differ
''' only in how much the message tells.
''' </summary>
Public Class ValueIsNotAMultipleOfResolutionException
    Inherits Exception

    Public Sub New()
        ' No numbers here, so the message cannot say which value failed.
        MyBase.New("Value is not a multiple of value resolution")
    End Sub

    ''' <summary>
    ''' Example: value 5, resolution 2 gives "Value (5) is not a multiple of value resolution (2)".
    ''' </summary>
    Public Sub New(ByVal value As Byte, ByVal valueResolution As Byte)
        ' Both bytes print as plain decimal numbers.
        MyBase.New("Value (" & value.ToString("g") & _
                   ") is not a multiple of value resolution (" & _
                   valueResolution & ")")
    End Sub

    Public Sub New(ByVal value As Byte, _
                   ByVal valueResolution As Byte, _
                   ByVal innerException As System.Exception)
        ' Same message as above, keeping innerException as the cause.
        MyBase.New("Value (" & value.ToString("g") & _
                   ") is not a multiple of value resolution (" & _
                   valueResolution & ")", innerException)
    End Sub

End Class
End Namespace
