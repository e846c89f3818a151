Namespace Actionners.Composants

#Region "ActionAndComposantCollection"

    ''' <summary>
    ''' ActionAndComposant collection with event to execute action.
    ''' <para>An 'ActionAndComposant' have composant with actions: "First", "Last", "Next" and "Previous"</para>
    ''' <seealso cref="ActionAndComposantCollection"/>
    ''' <seealso cref="ActionAndComposant"/>
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable()> _
    Public Class ActionAndComposantCollection : Inherits ItemBaseCollection(Of ActionAndComposant)

#Region "Event"
        Public Event First As EventHandler(Of ActionAndComposantChangeEventArgs)
        Public Event Last As EventHandler(Of ActionAndComposantChangeEventArgs)
        Public Event [Next] As EventHandler(Of ActionAndComposantChangeEventArgs)
        Public Event Previous As EventHandler(Of ActionAndComposantChangeEventArgs)
        Public Event Direct As EventHandler(Of ActionAndComposantChangeEventArgs)
#End Region

#Region "constructor"
        ''' <summary>
        ''' New <see cref="ActionAndComposantCollection"/> object
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()
            MyBase.New("(ActionAndComposantCollection)")
        End Sub

#End Region

#Region "function"
        ''' <summary>
        ''' Add new <see cref="ActionAndComposant"/>.
        ''' </summary>
        ''' <param name="name">Name given to the action and composant.</param>
        ''' <param name="actionMode">Mode che choose action sended.</param>
        ''' <param name="selectMode">Mode that choose the next sended action.</param>
        ''' <param name="comp">Composant</param>
        ''' <remarks></remarks>
        Public Overloads Sub Add(ByVal name As String, ByVal actionMode As ActionAndComposant.ActionType, ByVal selectMode As NameAndComposant.SelectType, ByVal comp As Composant)
            ' The entry is built before the duplicate check. On a duplicate name it is discarded
            ' and a plain Exception is thrown.
            Dim AC As New ActionAndComposant(name, actionMode, selectMode, comp)
            If (MyBase.Contains(name)) Then
                Throw New Exception("Name '" & name & "' already exists.")
            Else
                ' Routes through the overload below so the event relays get bound; adding through
                ' MyBase.Add directly would skip them.
                Me.Add(AC)
            End If
        End Sub

        ''' <summary>
        ''' Add the new <see cref="ActionAndComposant"/> in the collection.
        ''' </summary>
        ''' <param name="actionAndComposant">a new <see cref="ActionAndComposant"></see> to be added</param>
        ''' <remarks>
        ''' if the <see cref="ActionAndComposant"></see> exists yet, exception is generate.
        ''' </remarks>
        Public Overloads Sub Add(ByVal actionAndComposant As ActionAndComposant)
            ' Rejecting an entry already in the collection keeps its handlers from being bound
            ' twice, which would relay every action twice.
            If Me.Contains(actionAndComposant) Then
                Throw New Exception("This 'ActionAndComposant' already exists.")
            Else
                ' Base insertion comes first, so if it throws, no handlers are left attached to an
                ' entry that is not in the collection.
                MyBase.Add(actionAndComposant)
                ' Bind First event of the Action
                AddHandler actionAndComposant.First, AddressOf Action_OnFirst
                ' Bind Last event of the Action
                AddHandler actionAndComposant.Last, AddressOf Action_OnLast
                ' Bind Next event of the Action
                AddHandler actionAndComposant.Next, AddressOf Action_OnNext
                ' Bind Previous event of the Action
                AddHandler actionAndComposant.Previous, AddressOf Action_OnPrevious
                ' Bind Direct event of the Action
                AddHandler actionAndComposant.Direct, AddressOf Action_OnDirect
            End If
        End Sub

        ''' <summary>
        ''' Removes the <see cref="ActionAndComposant"></see>
        ''' </summary>
        ''' <param name="name">Name of <see cref="ActionAndComposant"/>.</param>
        ''' <remarks></remarks>
        Public Overloads Function Remove(ByVal name As String) As Boolean
            If MyBase.Contains(name) Then
                Dim Item As ActionAndComposant = Me(name)
                ' Handlers are unbound only after the base removal succeeds, keeping binding and
                ' membership in step.
                If MyBase.Remove(Item) Then
                    ' Unbind First event of the Action
                    RemoveHandler Item.First, AddressOf Action_OnFirst
                    ' Unbind Last event of the Action
                    RemoveHandler Item.Last, AddressOf Action_OnLast
                    ' Unbind Next event of the Action
                    RemoveHandler Item.Next, AddressOf Action_OnNext
                    ' Unbind Previous event of the Action
                    RemoveHandler Item.Previous, AddressOf Action_OnPrevious
                    ' Unbind Direct event of the Action
                    RemoveHandler Item.Direct, AddressOf Action_OnDirect
                    Return True
                Else
                    ' When the base removal fails, the handlers stay bound and False is returned.
                    Return False
                End If
            Else
                ' An unknown name returns False rather than throwing, unlike Add on a duplicate.
                Return False
            End If
        End Function

#End Region

        Public Overrides Function Clone() As Object
            Dim cloned As New ActionAndComposantCollection()
            SyncLock SyncRoot
                MyBase.CloneDataTo(cloned)
                For Each item As ActionAndComposant In Me
                    cloned.Add(CType(item.Clone, ActionAndComposant))
                Next
            End SyncLock
            Return cloned
        End Function

#Region "Handles"
        ''' <summary>
        ''' Relays the "First" event of an action.
        ''' </summary>
        ''' <param name="sender">sender of event</param>
        ''' <param name="e">actionAndComposantChangeEventArgs</param>
        ''' <remarks></remarks>
        Private Sub Action_OnFirst(ByVal sender As Object, ByVal e As ActionAndComposantChangeEventArgs)
            ' The sender is passed through unchanged, so subscribers receive the originating
            ' ActionAndComposant, not the collection.
            RaiseEvent First(sender, e)
        End Sub

        ''' <summary>
        ''' Relays the "Last" event of an action.
        ''' </summary>
        ''' <param name="sender">sender of event</param>
        ''' <param name="e">actionAndComposantChangeEventArgs</param>
        ''' <remarks></remarks>
        Private Sub Action_OnLast(ByVal sender As Object, ByVal e As ActionAndComposantChangeEventArgs)
            RaiseEvent Last(sender, e)
        End Sub
        ''' <summary>
        ''' Relays the "Next" event of an action.
        ''' </summary>
        ''' <param name="sender">sender of event</param>
        ''' <param name="e">actionAndComposantChangeEventArgs</param>
        ''' <remarks></remarks>
        Private Sub Action_OnNext(ByVal sender As Object, ByVal e As ActionAndComposantChangeEventArgs)
            RaiseEvent [Next](sender, e)
        End Sub
        ''' <summary>
        ''' Relays the "Previous" event of an action.
        ''' </summary>
        ''' <param name="sender">sender of event</param>
        ''' <param name="e">actionAndComposantChangeEventArgs</param>
        ''' <remarks></remarks>
        Private Sub Action_OnPrevious(ByVal sender As Object, ByVal e As ActionAndComposantChangeEventArgs)
            RaiseEvent Previous(sender, e)
        End Sub
        ''' <summary>
        ''' Relays the "Direct" event of an action.
        ''' </summary>
        ''' <param name="sender">sender of event</param>
        ''' <param name="e">actionAndComposantChangeEventArgs</param>
        ''' <remarks></remarks>
        Private Sub Action_OnDirect(ByVal sender As Object, ByVal e As ActionAndComposantChangeEventArgs)
            RaiseEvent Direct(sender, e)
        End Sub
#End Region

    End Class
#End Region

End Namespace
