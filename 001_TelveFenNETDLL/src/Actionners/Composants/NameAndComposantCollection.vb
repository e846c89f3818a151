' Holds NameAndComposant bindings looked up by name and passes each binding's Change event on
' through the collection's own Change event. Both Add overloads end in the item overload, which
' attaches the forwarding handler, and Remove by name detaches it. A binding raises Change only in
' OnChange mode, so bindings in any other mode never reach listeners here.
Imports System
Imports System.Xml.Serialization

Namespace Actionners.Composants

    ''' <summary>
    ''' Collects the Change events of every binding it holds and re-raises them, so a listener
    ''' subscribes in one place.
    ''' </summary>
    <Serializable()> _
    Public Class NameAndComposantCollection : Inherits ItemBaseCollection(Of NameAndComposant)

        Public Event Change As EventHandler(Of NameAndComposantChangeEventArgs)

        Public Sub New()
            MyBase.New("(NameAndComposantCollection)")
        End Sub

        ''' <summary>
        ''' The binding is built first, but a name already present throws before anything is added,
        ''' so the collection is left unchanged.
        ''' </summary>
        Public Overloads Sub Add(ByVal name As String, ByVal selectMode As NameAndComposant.SelectType, ByVal comp As Composant)
            Dim c As New NameAndComposant(name, selectMode, comp)
            If MyBase.Contains(name) Then
                Throw New Exception("Name '" & name & "' already exists.")
            Else
                ' Routed through the item overload below so that the Change handler gets attached.
                Me.Add(c)
            End If
        End Sub

        Public Overloads Sub Add(ByVal nameAndComposant As NameAndComposant)
            If Me.Contains(nameAndComposant) Then
                Throw New Exception("This 'NameAndComposant' already exists.")
            Else
                MyBase.Add(nameAndComposant)

                ' The handler is attached only after the base add, so a rejected duplicate never
                ' gets a subscription.
                AddHandler nameAndComposant.Change, AddressOf Me.Composant_OnChange
            End If
        End Sub

        Public Overloads Function Remove(ByVal name As String) As Boolean
            If MyBase.Contains(name) Then
                Dim nameAndComposant As NameAndComposant = Me.Item(name)
                If MyBase.Remove(nameAndComposant.Name) Then
                    ' The handler is detached only when the base removal reports success.
                    ' Otherwise the item keeps forwarding.
                    RemoveHandler nameAndComposant.Change, AddressOf Me.Composant_OnChange
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        End Function

        Public Overrides Function Clone() As Object
            Dim cloned As New NameAndComposantCollection()
            SyncLock SyncRoot
                MyBase.CloneDataTo(cloned)
                For Each item As NameAndComposant In Me
                    ' Each copy is added through this class's Add, so the cloned collection
                    ' forwards Change events from the added copies.
                    cloned.Add(CType(item.Clone, NameAndComposant))
                Next
            End SyncLock
            Return cloned
        End Function

#Region "events"

        Private Sub Composant_OnChange(ByVal sender As Object, ByVal e As NameAndComposantChangeEventArgs)
            ' The sender stays the binding that raised the event, not the collection.
            RaiseEvent Change(sender, e)
        End Sub

#End Region

    End Class

End Namespace
