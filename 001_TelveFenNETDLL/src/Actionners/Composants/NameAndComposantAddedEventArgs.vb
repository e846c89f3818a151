' Event data that passes a newly added NameAndComposant to handlers; the reference is stored as
' given and exposed read-only through NewNameAndComposant.
Namespace Actionners.Composants
    Public Class NameAndComposantAddedEventArgs
        Inherits EventArgs

#Region "Declarations"
        Private _newNameAndComposant As NameAndComposant
#End Region

#Region "Properties"

        Public ReadOnly Property NewNameAndComposant() As NameAndComposant
            Get
                Return _newNameAndComposant
            End Get
        End Property

#End Region

#Region "Constructors"
        Public Sub New(ByVal newNameAndComposant As NameAndComposant)
            Me._newNameAndComposant = newNameAndComposant
        End Sub
#End Region

    End Class
End Namespace
