' Event data holding the NameAndComposant that was added; the reference is stored as given and
' exposed read-only.
Namespace Actionners
Public Class NameAndComposantAddedEventArgs
    Inherits EventArgs

    Private _newNameAndComposant As NameAndComposant

    Public Sub New(ByVal newNameAndComposant As NameAndComposant)
        _newNameAndComposant = newNameAndComposant
    End Sub

    Public ReadOnly Property NewNameAndComposant() As NameAndComposant
        Get
            Return _newNameAndComposant
        End Get
    End Property

End Class
End Namespace
