Option Strict On
Option Explicit On
Option Infer Off

Namespace Actionners

#Region "ActionAndComposant"

    ''' <summary>
    ''' ActionAndComposant(s) collection with event to execute action.
    ''' <para>An 'ActionAndComposant' have composant with actions: "First", "Last", "Next" and "Previous"</para>
    '''<seealso cref="ActionAndComposantCollection"/>
    '''<seealso cref="ActionAndComposant"/>
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable()> _
    Public Class ActionAndComposant

        Inherits NameAndComposant

        ''' <summary>
        ''' Type of action that can be send.
        ''' </summary>
        Enum ActionType As Byte
            ''' <summary>
            ''' The remaining values follow implicitly: Last = 2, Next = 3, Previous = 4, Direct =
            ''' 5. None is 0, which is also what Nothing gives for this type, so an unset ActionType
            ''' means no action. Inserting a member shifts every later value.
            ''' </summary>
            None = Byte.MinValue
            First = 1
            Last
            [Next]
            Previous
            Direct
        End Enum

        ''' <summary>
        ''' One event per action type; SendAction raises exactly one of them, or none for
        ''' ActionType.None.
        ''' </summary>
        Public Event First As EventHandler(Of ActionAndComposantChangeEventArgs)
        Public Event Last As EventHandler(Of ActionAndComposantChangeEventArgs)
        Public Event [Next] As EventHandler(Of ActionAndComposantChangeEventArgs)
        Public Event Previous As EventHandler(Of ActionAndComposantChangeEventArgs)
        Public Event Direct As EventHandler(Of ActionAndComposantChangeEventArgs)

#Region "Constructor"

        ''' <summary>
        ''' New <see cref="ActionAndComposant"/> object
        ''' </summary>
        ''' <remarks>Actions and associates composant named "(ActionAndComposant)" is assigned by default.</remarks>
        Public Sub New()
            ' The defaults are the Next action on Down with no composant. The Handles clauses
            ' below receive nothing until a composant is assigned.
            Me.New("(ActionAndComposant)", ActionType.Next, SelectType.OnDown, Nothing)
        End Sub

        ''' <summary>
        ''' New <see cref="ActionAndComposant"/> object
        ''' </summary>
        ''' <param name="name">Name given to the action and composant</param>
        ''' <param name="actionMode">Mode che choose action sended</param>
        ''' <param name="selectMode">Mode that choose the next sended action</param>
        ''' <param name="comp">Composant</param> 
        ''' <remarks></remarks>
        Public Sub New(ByVal name As String, ByVal actionMode As ActionAndComposant.ActionType, ByVal selectMode As NameAndComposant.SelectType, ByVal comp As Composant)
            MyBase.New(name, selectMode, comp)
            ' Overwrites the Next initializer on _action with the caller's choice.
            Me._action = actionMode
        End Sub
#End Region

#Region "Member"
        ' set the value that can be send to the composant when the action is DirectValue
        Private _DirectValue As Integer = Nothing
        ' value that indicate current action
        Private _action As ActionType = ActionType.Next
#End Region

#Region "Property"
        ''' <summary>
        ''' Gets or sets the "_DirectValue" value
        ''' </summary>
        ''' <value></value>
        ''' <returns>_DirectValue field in points</returns>
        ''' <remarks></remarks>
        Public Property DirectValue() As Integer
            Get
                ' Integer Nothing is 0, so the default is 0. The value travels in the event args
                ' of every action, not only Direct.
                Return Me._DirectValue
            End Get
            Set(ByVal value As Integer)
                Me._DirectValue = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the "actionMode" value
        ''' </summary>
        ''' <value></value>
        ''' <returns>actionMode field in points</returns>
        ''' <remarks></remarks>
        Public Property ActionMode() As ActionType
            Get
                Return Me._action
            End Get
            Set(ByVal value As ActionType)
                ' Changing the mode takes effect on the next composant event, since SendAction
                ' reads _action at raise time.
                Me._action = value
            End Set
        End Property


#End Region

#Region "Handles"

        ''' <summary>
        ''' Sends the Action where "composant change" occurs.
        ''' </summary>
        ''' <param name="sender">sender of event</param>
        ''' <param name="e">_SelectMode = SelectType.OnChange, SendAction</param>
        ''' <remarks></remarks>
        Private Sub Composant_OnChange(ByVal sender As Object, ByVal e As ComposantChangeEventArgs) Handles _Composant.Change
            ' Every handler below checks its own select mode against _SelectMode. Since that holds
            ' one value, each composant event raises at most one action.
            If (Me._SelectMode = SelectType.OnChange) Then Me.SendAction(Me.Name, Me._action, e, Me._DirectValue)
        End Sub

        ''' <summary>
        ''' Sends the action when "composant up" occurs.
        ''' </summary>
        ''' <param name="sender">sender of event</param>
        ''' <param name="e">_SelectMode = SelectType.OnUp, SendAction</param>
        ''' <remarks></remarks>
        Private Sub Composant_OnUp(ByVal sender As Object, ByVal e As ComposantChangeEventArgs) Handles _Composant.Up
            If (Me._SelectMode = SelectType.OnUp) Then Me.SendAction(Me.Name, Me._action, e, Me._DirectValue)
        End Sub

        ''' <summary>
        ''' Sends the action when "composant down" occurs.
        ''' </summary>
        ''' <param name="sender">sender of event</param>
        ''' <param name="e">_SelectMode = SelectType.OnDown, SendAction</param>
        ''' <remarks></remarks>
        Private Sub Composant_OnDown(ByVal sender As Object, ByVal e As ComposantChangeEventArgs) Handles _Composant.Down
            If (Me._SelectMode = SelectType.OnDown) Then Me.SendAction(Me.Name, Me._action, e, Me._DirectValue)
        End Sub

        ''' <summary>
        ''' Sends the action when "composant maximum" occurs.
        ''' </summary>
        ''' <param name="sender">sender of event</param>
        ''' <param name="e">_SelectMode = SelectType.OnMax, SendAction</param>
        ''' <remarks></remarks>
        Private Sub Composant_OnMax(ByVal sender As Object, ByVal e As ComposantChangeEventArgs) Handles _Composant.MaxValueEvent
            If (Me._SelectMode = SelectType.OnMax) Then Me.SendAction(Me.Name, Me._action, e, Me._DirectValue)
        End Sub

        ''' <summary>
        ''' Sends the action when "composant minimum" occurs.
        ''' </summary>
        ''' <param name="sender">sender of event</param>
        ''' <param name="e">_SelectMode = SelectType.OnMin, SendAction</param>
        ''' <remarks></remarks>
        Private Sub Composant_OnMin(ByVal sender As Object, ByVal e As ComposantChangeEventArgs) Handles _Composant.MinValueEvent
            If (Me._SelectMode = SelectType.OnMin) Then Me.SendAction(Me.Name, Me._action, e, Me._DirectValue)
        End Sub

        ''' <summary>
        ''' Sends the action when "composant start" occurs.
        ''' </summary>
        ''' <param name="sender">sender of event</param>
        ''' <param name="e">_SelectMode = SelectType.OnStart, SendAction</param>
        ''' <remarks></remarks>
        Private Sub Composant_OnStart(ByVal sender As Object, ByVal e As ComposantChangeEventArgs) Handles _Composant.Start
            If (Me._SelectMode = SelectType.OnStart) Then Me.SendAction(Me.Name, Me._action, e, Me._DirectValue)
        End Sub

        ''' <summary>
        ''' Sends the action when "composant stop" occurs.
        ''' </summary>
        ''' <param name="sender">sender of event</param>
        ''' <param name="e">_SelectMode = SelectType.OnStop, SendAction</param>
        ''' <remarks></remarks>
        Private Sub Composant_OnStop(ByVal sender As Object, ByVal e As ComposantChangeEventArgs) Handles _Composant.[Stop]
            If (Me._SelectMode = SelectType.OnStop) Then Me.SendAction(Me.Name, Me._action, e, Me._DirectValue)
        End Sub


        ''' <summary>
        ''' Sends the action.
        ''' </summary>
        ''' <param name="Name">_actionMode = ActionAndComposant.ActionType.First, "First" event generated.
        ''' <para>_actionMode = ActionAndComposant.ActionType.Last, "Last" Event generated.</para>
        ''' <para>_actionMode = ActionAndComposant.ActionType.Next, "Next" Event generated.</para>
        ''' <para>_actionMode = ActionAndComposant.ActionType.Previous, "Previous" Event generated.</para>
        '''  <para>_actionMode = ActionAndComposant.ActionType.Direct, "Direct" Event generated.</para>.</param>
        ''' <param name="e">ComposantChangeEventArgs</param>
        ''' <param name="DirectValue">return "(Byte)</param>
        ''' <remarks></remarks>
        Private Sub SendAction(ByVal Name As String, ByVal Action As ActionAndComposant.ActionType, ByVal e As ComposantChangeEventArgs, ByVal DirectValue As Integer)
            ' Branches on the _action field, so the action raised is whatever ActionMode holds at
            ' that moment. None, or a value outside the enum, raises nothing.
            Select Case _action
                Case ActionType.First
                    ' Fresh args are built per raise, carrying the name, the action, the
                    ' composant's original args and the current _DirectValue.
                    RaiseEvent First(Me, New ActionAndComposantChangeEventArgs(Name, _action, e, Me._DirectValue))
                Case ActionType.Last
                    RaiseEvent Last(Me, New ActionAndComposantChangeEventArgs(Name, _action, e, Me._DirectValue))
                Case ActionType.Next
                    RaiseEvent [Next](Me, New ActionAndComposantChangeEventArgs(Name, _action, e, Me._DirectValue))
                Case ActionType.Previous
                    RaiseEvent Previous(Me, New ActionAndComposantChangeEventArgs(Name, _action, e, Me._DirectValue))
                Case ActionType.Direct
                    RaiseEvent Direct(Me, New ActionAndComposantChangeEventArgs(Name, _action, e, Me._DirectValue))
                Case ActionType.None
                    Exit Sub
            End Select
        End Sub

#End Region

    End Class

#End Region

End Namespace
