' Extends component change data with a name, rebuilding the base fields from an existing
' ComposantChangeEventArgs.
Namespace Actionners.Composants
    Public Class NameAndComposantChangeEventArgs
        Inherits ComposantChangeEventArgs

#Region "Declarations"
        Private _Name As String
#End Region

#Region "Properties"

        Public ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property

#End Region

#Region "Constructors"
        ''' <summary>
        ''' e must not be Nothing, since its Event, NewNote and DeltaValue are read before the name
        ''' is stored.
        ''' </summary>
        Public Sub New(ByVal name As String, ByVal e As ComposantChangeEventArgs)

            'Appel du MyBase.New cree une nouvelle instance au lieu d'utiliser celle voulu
            MyBase.New(e.Event, e.NewNote, e.DeltaValue)

            _Name = name

        End Sub
#End Region

    End Class
End Namespace
