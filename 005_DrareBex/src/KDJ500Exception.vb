' Defines KDJ500Exception, a plain Exception subclass whose three usual constructors forward to
' the base class.
Imports System.IO.Ports

#Region " KDJ 500 Declarations & Internal classes "

Public Class KDJ500Exception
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


#End Region
