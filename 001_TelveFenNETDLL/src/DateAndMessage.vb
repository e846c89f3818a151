''' <summary>
''' Pairs a message with the local time captured when the constructor runs. ToString prints the long
''' time, a dot, the milliseconds padded to three digits (7 becomes 007), a space, then the message.
''' </summary>
Public Structure DateAndMessage

#Region " Local Variables "

    Private _Dte As Date
    Private _Message As String

#End Region

#Region " Constructors "

    Public Sub New(ByVal message As String)
        _Dte = Date.Now
        _Message = message
    End Sub

#End Region

#Region " Properties "

    Public ReadOnly Property [Date]() As Date
        Get
            Return _Dte
        End Get
    End Property

    Public ReadOnly Property Message() As String
        Get
            Return _Message
        End Get
    End Property

#End Region

    Public Overloads Function ToString() As String
        Return _Dte.ToLongTimeString & "." & Right("000" & _Dte.Millisecond, 3) & " " & _Message
    End Function

End Structure
