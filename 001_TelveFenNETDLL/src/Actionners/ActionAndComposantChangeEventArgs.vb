' Immutable event data that adds an action kind and an optional direct value to a named composant
' change.
Namespace Actionners
Public Class ActionAndComposantChangeEventArgs
    Inherits NameAndComposantChangeEventArgs

    Private _DirectValue As Integer
    Private _action As ActionAndComposant.ActionType

    ''' <summary>
    ''' An omitted directValue is Nothing, which for Integer becomes 0, so DirectValue then reads 0.
    ''' </summary>
    Public Sub New(ByVal name As String, _
                   ByVal action As ActionAndComposant.ActionType, _
                   ByVal e As ComposantChangeEventArgs, _
                   Optional ByVal directValue As Integer = Nothing)
        MyBase.New(name, e)

        _action = action
        _DirectValue = directValue
    End Sub

    Public ReadOnly Property DirectValue() As Integer
        Get
            Return _DirectValue
        End Get
    End Property

    Public ReadOnly Property Action() As ActionAndComposant.ActionType
        Get
            Return _action
        End Get
    End Property

End Class
End Namespace
