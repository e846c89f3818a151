' Event-argument and exception types used by the FTD2XX wrapper: an error report carrying a
' severity, its text and an optional exception; a received message; and FTD2XXException, which the
' wrapper throws when a driver call fails. The argument objects are read-only after construction.
Imports System.IO.Ports

Namespace FTD2XX

#Region " Declarations & Internal classes "


    Public Class FTD2XXErrorMessageEventArgs
        Inherits EventArgs

#Region "Variables"

        Private _newMessage As String
        Private _Level As FTD2XX.ErrorLevel
        Private _ex As Exception
#End Region


#Region "EventArgs"

        ''' <summary>
        ''' ex defaults to Nothing; the wrapper passes Nothing for status-only reports and the
        ''' caught exception for callback or unexpected failures.
        ''' </summary>
        Public Sub New(ByVal Level As FTD2XX.ErrorLevel, ByVal newMessage As String, Optional ByVal ex As Exception = Nothing)
            _newMessage = newMessage
            _Level = Level
            _ex = ex
        End Sub

        Public ReadOnly Property NewMessage() As String
            Get
                Return _newMessage
            End Get
        End Property

        Public ReadOnly Property Level() As FTD2XX.ErrorLevel
            Get
                Return _Level
            End Get
        End Property

        Public ReadOnly Property Exception() As Exception
            Get
                Return _ex
            End Get
        End Property

#End Region

    End Class

    Public Class FTD2XXMessageEventArgs
        Inherits EventArgs

#Region "Variables"

        Private _newMessage As Byte()

#End Region


#Region "EventArgs"

        Public Sub New(ByVal newMessage As Byte())
            ' Stores the caller's array without copying; the worker reuses that same array for its
            ' next read.
            _newMessage = newMessage
        End Sub

        Public ReadOnly Property NewMessage() As Byte()
            Get
                Return _newMessage
            End Get
        End Property




#End Region

    End Class
    Public Class FTD2XXException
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

End Namespace
