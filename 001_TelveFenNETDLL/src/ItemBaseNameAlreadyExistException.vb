''' <summary>
''' Exception for an item name that is already taken. It keeps the rejected name in NewName and
''' builds its message from it, for example: Item 'Pump' already exists.
''' </summary>
<Serializable()> Public Class ItemBaseNameAlreadyExistException
    Inherits Exception

#Region " Local Variables & Classes "

    Private _newName As String = ""

#End Region

    Public Sub New(ByVal newName As String)
        MyBase.New(String.Format("Item '{0}' already exists.", newName))
        _newName = newName
    End Sub

#Region " Properties "

    Public ReadOnly Property NewName() As String
        Get
            Return _newName
        End Get
    End Property

#End Region

End Class
