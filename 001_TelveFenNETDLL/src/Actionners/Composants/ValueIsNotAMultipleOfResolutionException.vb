' Exception for a byte value that is not a whole multiple of the value resolution step; its
' message reports both numbers.
Namespace Actionners.Composants
    Public Class ValueIsNotAMultipleOfResolutionException
        Inherits Exception

#Region "Constructors"

        Public Sub New()
            MyBase.New("Value is not a multiple of value resolution")
        End Sub

        ''' <summary>
        ''' For example, value 5 with resolution 2 gives the message "Value (5) is not a multiple of
        ''' value resolution (2)".
        ''' </summary>
        Public Sub New(ByVal value As Byte, ByVal valueResolution As Byte)
            MyBase.New("Value (" & value.ToString("g") & ") is not a multiple of value resolution (" & valueResolution & ")")
        End Sub

        Public Sub New(ByVal value As Byte, ByVal valueResolution As Byte, ByVal innerException As Exception)
            MyBase.New("Value (" & value.ToString("g") & ") is not a multiple of value resolution (" & valueResolution & ")", innerException)
        End Sub

#End Region

    End Class
End Namespace
