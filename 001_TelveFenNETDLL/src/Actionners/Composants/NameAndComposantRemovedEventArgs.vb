' Event data carrying the NameAndComposant that was removed, set once in the constructor and
' returned unchanged by RemovedNameAndComposant.
Namespace Actionners.Composants
    Public Class NameAndComposantRemovedEventArgs
        Inherits EventArgs

#Region "Declarations"
        Private _removedNameAndComposant As NameAndComposant
#End Region

#Region "Constructors"
        Public Sub New(ByVal removedNameAndComposant As NameAndComposant)
            _removedNameAndComposant = removedNameAndComposant
        End Sub
#End Region

        Public ReadOnly Property RemovedNameAndComposant() As NameAndComposant
            Get
                Return _removedNameAndComposant
            End Get
        End Property

    End Class
End Namespace
