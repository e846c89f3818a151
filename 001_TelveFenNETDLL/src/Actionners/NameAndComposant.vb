' Binds a name to one Composant and relays only the kind of that component's events chosen by
' SelectMode. Because _Composant is declared WithEvents, assigning it through the constructor, the
' Composant property or ComposantPath moves all seven Handles subscriptions to the new component.
' Each handler compares the mode and, on a match, raises the event again with this binding as
' sender and the binding's name wrapped around the original arguments. For XML, the component is
' stored as its path and is resolved back through the parent's root item when that attribute is
' set.
Imports System
Imports System.Xml.Serialization
Imports System.ComponentModel


Namespace Actionners

    <Serializable()> _
    Public Class NameAndComposant : Inherits ItemBase

        ''' <summary>
        ''' OnStop takes the next implicit value, 6, so the stored Byte ranges from 0 to 6.
        ''' </summary>
        Public Enum SelectType As Byte
            OnChange = 0
            OnMax = 1
            OnMin = 2
            OnUp = 3
            OnDown = 4
            OnStart = 5
            OnStop
        End Enum

        ''' <summary>
        ''' Starts as OnMin, which matches the DefaultValue on SelectMode, so an unchanged mode is
        ''' left out of the XML.
        ''' </summary>
        Friend _SelectMode As SelectType = SelectType.OnMin

        ''' <summary>
        ''' May be Nothing. While it is, none of the handlers below can fire.
        ''' </summary>
        Friend WithEvents _Composant As Composant = Nothing

        Public Event MaxValueEvent As EventHandler(Of NameAndComposantChangeEventArgs)
        Public Event MinValueEvent As EventHandler(Of NameAndComposantChangeEventArgs)

        Public Event Start As EventHandler(Of NameAndComposantChangeEventArgs)
        Public Event Change As EventHandler(Of NameAndComposantChangeEventArgs)
        Public Event Up As EventHandler(Of NameAndComposantChangeEventArgs)
        Public Event Down As EventHandler(Of NameAndComposantChangeEventArgs)
        Public Event [Stop] As EventHandler(Of NameAndComposantChangeEventArgs)

        Public Sub New()
            MyBase.New("(NameAndComposant)")
        End Sub

        Public Sub New(ByVal name As String, ByVal selectMode As SelectType, ByVal comp As Composant)
            MyBase.New(name)
            Me._SelectMode = selectMode
            Me._Composant = comp
        End Sub

        <DefaultValue(GetType(SelectType), "OnMin")> _
        <XmlAttribute()> _
        Public Property SelectMode() As SelectType
            Get
                Return Me._SelectMode
            End Get
            Set(ByVal value As SelectType)
                Me._SelectMode = value
            End Set
        End Property

        ''' <summary>
        ''' Not serialized directly. ComposantPath carries the reference instead.
        ''' </summary>
        <XmlIgnore(), Browsable(False)> _
        Public Property Composant() As Composant
            Get
                Return Me._Composant
            End Get
            Set(ByVal value As Composant)
                Me._Composant = value
            End Set
        End Property

        <XmlAttribute(), DefaultValue("")> _
        Public Property ComposantPath() As String
            Get
                ' The empty string matches DefaultValue(""), so a binding with no component writes
                ' no attribute.
                If Me._Composant Is Nothing Then Return ""
                Return Me._Composant.Path
            End Get
            Set(ByVal value As String)
                ' Parent must already be set when this runs, because the lookup starts from
                ' Parent.RootItemBase. A path that resolves to an item that is not a Composant
                ' fails the DirectCast with InvalidCastException.
                Dim item As ItemBase = Me.Parent.RootItemBase.FindItemBaseParent(value)
                If item Is Nothing Then
                    Throw New Exception("'" & value & "' not found.")
                Else
                    Me._Composant = DirectCast(item, Composant)
                End If
            End Set
        End Property
#Region "events"

        ''' <summary>
        ''' Example: with SelectMode OnUp, a Change from the component is dropped here and only Up
        ''' fires, from Composant_OnUp. A collection listening to Change therefore never hears from
        ''' this binding.
        ''' </summary>
        Private Sub Composant_OnChange(ByVal sender As Object, ByVal e As ComposantChangeEventArgs) Handles _Composant.Change
            If Me._SelectMode = SelectType.OnChange Then RaiseEvent Change(Me, New NameAndComposantChangeEventArgs(Me.Name, e))
        End Sub

        Private Sub Composant_OnUp(ByVal sender As Object, ByVal e As ComposantChangeEventArgs) Handles _Composant.Up
            If Me._SelectMode = SelectType.OnUp Then RaiseEvent Up(Me, New NameAndComposantChangeEventArgs(Me.Name, e))
        End Sub

        Private Sub Composant_OnDown(ByVal sender As Object, ByVal e As ComposantChangeEventArgs) Handles _Composant.Down
            If Me._SelectMode = SelectType.OnDown Then RaiseEvent Down(Me, New NameAndComposantChangeEventArgs(Me.Name, e))
        End Sub

        Private Sub Composant_OnMax(ByVal sender As Object, ByVal e As ComposantChangeEventArgs) Handles _Composant.MaxValueEvent
            If Me._SelectMode = SelectType.OnMax Then RaiseEvent MaxValueEvent(Me, New NameAndComposantChangeEventArgs(Me.Name, e))
        End Sub

        Private Sub Composant_OnMin(ByVal sender As Object, ByVal e As ComposantChangeEventArgs) Handles _Composant.MinValueEvent
            If Me._SelectMode = SelectType.OnMin Then RaiseEvent MinValueEvent(Me, New NameAndComposantChangeEventArgs(Me.Name, e))
        End Sub

        Private Sub Composant_OnStart(ByVal sender As Object, ByVal e As ComposantChangeEventArgs) Handles _Composant.Start
            If Me._SelectMode = SelectType.OnStart Then RaiseEvent Start(Me, New NameAndComposantChangeEventArgs(Me.Name, e))
        End Sub

        Private Sub Composant_OnStop(ByVal sender As Object, ByVal e As ComposantChangeEventArgs) Handles _Composant.Stop
            ' Stop is written in brackets because it is a reserved word in Visual Basic.
            If Me._SelectMode = SelectType.OnStop Then RaiseEvent [Stop](Me, New NameAndComposantChangeEventArgs(Me.Name, e))
        End Sub

#End Region

    End Class

End Namespace
