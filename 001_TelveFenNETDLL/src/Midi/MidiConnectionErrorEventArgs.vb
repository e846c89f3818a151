Namespace Midi

    ''' <summary>
    ''' MidiConnectionError Event arguments
    ''' </summary>
    ''' <remarks></remarks>
Public Class MidiConnectionErrorEventArgs
    Inherits EventArgs


    Private _ex As Exception


    ''' <summary>
    ''' Without an exception, the Exception property returns Nothing, so handlers must check it.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal ex As Exception)
        _ex = ex
    End Sub


    Public ReadOnly Property Exception() As Exception
        Get
            Return (_ex)
        End Get
    End Property

End Class
End Namespace
