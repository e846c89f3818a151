' Event data that adds an action kind and an optional direct integer value to a named component
' change, taking the name and change details from a ComposantChangeEventArgs through the base
' constructor.
Namespace Actionners.Composants
    Public Class ActionAndComposantChangeEventArgs
        Inherits NameAndComposantChangeEventArgs

#Region "Declarations"
        Private _DirectValue As Integer
        Private _action As ActionAndComposant.ActionType
#End Region

#Region "Properties"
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
#End Region

#Region "Constructors"
        ''' <summary>
        ''' directValue is 0 when the caller omits it, so a real zero cannot be told apart from no
        ''' value.
        ''' </summary>
        Public Sub New(ByVal name As String, ByVal action As ActionAndComposant.ActionType, ByVal e As ComposantChangeEventArgs, Optional ByVal directValue As Integer = 0)
            MyBase.New(name, e)
            Me._action = action
            Me._DirectValue = directValue
        End Sub
#End Region

    End Class
End Namespace
