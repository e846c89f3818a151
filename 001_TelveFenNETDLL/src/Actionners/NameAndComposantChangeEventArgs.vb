' Adds a name to a composant change by copying the note and delta from the given arguments, which
' must not be Nothing.
Namespace Actionners
Public Class NameAndComposantChangeEventArgs
    Inherits ComposantChangeEventArgs

    Private _Name As String

    Public Sub New(ByVal name As String, ByVal e As ComposantChangeEventArgs)
        MyBase.New(e.NewNote, e.DeltaValue)

        _Name = name
    End Sub

    Public ReadOnly Property Name() As String
        Get
            Return _Name
        End Get
    End Property

End Class
End Namespace
