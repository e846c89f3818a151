' Event data holding the NameAndComposant that was removed. The reference is stored as given at
' construction and exposed through a read-only property.
Namespace Actionners
Public Class NameAndComposantRemovedEventArgs
    Inherits EventArgs

    Private _removedNameAndComposant As NameAndComposant

    Public Sub New(ByVal removedNameAndComposant As NameAndComposant)
        _removedNameAndComposant = removedNameAndComposant
    End Sub

    Public ReadOnly Property RemovedNameAndComposant() As NameAndComposant
        Get
            Return _removedNameAndComposant
        End Get
    End Property

End Class
End Namespace
