' Turns a linked component's change into a navigation request. When the linked Composant reports
' the event kind chosen as the select mode, the object raises exactly one of five events, picked
' by the action it holds, with the original change arguments and a stored target value. The change
' handler does the gating on the select mode, and SendAction picks the event; None raises nothing.
' Both fields are written under SyncRoot, and Clone copies them together with the linked path.
#Region "Imports"

Imports StaticRessources
Imports Midi
Imports System.Xml.Serialization
Imports TelveFenNET_DLL.Actionners

#End Region

Namespace Actionners.Composants

    <Serializable()> _
    Public Class ActionAndComposant
        Inherits NameAndComposant

#Region "Events"
        ''' <summary>
        ''' Each event shadows a base member of the same name, so a listener hooked through a
        ''' NameAndComposant-typed reference reaches the base event, not these. Only the one
        ''' matching ActionMode fires.
        ''' </summary>
        Public Shadows Event First As EventHandler(Of ActionAndComposantChangeEventArgs)
        Public Shadows Event Last As EventHandler(Of ActionAndComposantChangeEventArgs)
        Public Shadows Event [Next] As EventHandler(Of ActionAndComposantChangeEventArgs)
        Public Shadows Event Previous As EventHandler(Of ActionAndComposantChangeEventArgs)
        Public Shadows Event Direct As EventHandler(Of ActionAndComposantChangeEventArgs)

#End Region

#Region "Fields"
        ''' <summary>
        ''' Carried in the arguments of whichever event is raised, whatever the action, not only
        ''' Direct.
        ''' </summary>
        Private _DirectValue As Integer = 0
        Private _action As ActionType = ActionType.Next

#End Region

#Region "Constructors"
        Public Sub New()
            Me.New("(ActionAndComposant)", ActionType.Next, SelectType.OnMin, Nothing)
        End Sub

        Public Sub New(ByVal name As String, ByVal actionMode As ActionType, ByVal selectMode As SelectType, ByVal comp As Composant)
            MyBase.New(name, selectMode, comp)
            Me._action = actionMode
        End Sub

#End Region

#Region "Properites"

        Public Property DirectValue() As Integer
            Get
                Return Me._DirectValue
            End Get
            Set(ByVal value As Integer)
                SyncLock Me.SyncRoot
                    Me._DirectValue = value
                End SyncLock
            End Set
        End Property

        Public Property ActionMode() As ActionType
            Get
                Return Me._action
            End Get
            Set(ByVal value As ActionType)
                SyncLock Me.SyncRoot
                    Me._action = value
                End SyncLock
            End Set
        End Property

#End Region

#Region "Functions And Subs"
        ''' <summary>
        ''' Stored as a Byte. None (0) makes SendAction raise nothing, which silences the object
        ''' while it stays linked.
        ''' </summary>
        Public Enum ActionType As Byte
            None = 0
            First = 1
            Last = 2
            [Next] = 3
            Previous = 4
            Direct = 5
        End Enum

        ''' <summary>
        ''' Locks this object before the linked component; other code taking both locks should keep
        ''' that order. Only changes whose event kind equals the select mode go on to SendAction.
        ''' </summary>
        Private Sub OnLinkedComposant_OnChange(ByVal sender As Object, ByVal e As ComposantChangeEventArgs) Handles _LinkedComposant.LinkedComposantChange
            SyncLock Me.SyncRoot
                SyncLock Me._LinkedComposant.SyncRoot
                    If e.Event = Me._SelectMode Then
                        Me.SendAction(Me.Name, Me._action, e, Me._DirectValue)
                    End If
                End SyncLock
            End SyncLock
        End Sub

        ''' <summary>
        ''' The raised event and the value it carries come from the _action and _DirectValue fields
        ''' as read under the lock. The name and change arguments are passed through unchanged.
        ''' </summary>
        Private Sub SendAction(ByVal Name As String, ByVal Action As ActionType, ByVal e As ComposantChangeEventArgs, ByVal DirectValue As Integer)
            SyncLock Me.SyncRoot
                Select Case Me._action
                    Case ActionType.First
                        RaiseEvent First(Me, New ActionAndComposantChangeEventArgs(Name, Me._action, e, Me._DirectValue))

                    Case ActionType.Last
                        RaiseEvent Last(Me, New ActionAndComposantChangeEventArgs(Name, Me._action, e, Me._DirectValue))

                    Case ActionType.Next
                        RaiseEvent [Next](Me, New ActionAndComposantChangeEventArgs(Name, Me._action, e, Me._DirectValue))

                    Case ActionType.Previous
                        RaiseEvent Previous(Me, New ActionAndComposantChangeEventArgs(Name, Me._action, e, Me._DirectValue))

                    Case ActionType.Direct
                        RaiseEvent Direct(Me, New ActionAndComposantChangeEventArgs(Name, Me._action, e, Me._DirectValue))

                    Case ActionType.None
                        'not raised

                End Select
            End SyncLock
        End Sub

        ''' <summary>
        ''' Starts from the parameterless constructor, which has no component. The copy gets the
        ''' link as a path rather than a shared component object, plus the select mode, target value
        ''' and action.
        ''' </summary>
        Public Overrides Function Clone() As Object
            Dim result As New ActionAndComposant()
            SyncLock Me.SyncRoot
                Call MyBase.CloneDataTo(result)

                With result
                    ._SelectMode = Me._SelectMode
                    .LinkedComposant.CompPath = Me._LinkedComposant.CompPath
                    ._DirectValue = Me._DirectValue
                    ._action = Me._action
                End With
            End SyncLock
            Return result
        End Function

#End Region

    End Class

End Namespace
