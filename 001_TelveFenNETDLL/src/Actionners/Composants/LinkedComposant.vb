Imports System.Xml.Serialization
Imports System.ComponentModel

Namespace Actionners.Composants

    ''' <summary>
    ''' The composant that its parent follows, found by its full path in the item tree. The Change
    ''' events of that composant come out as LinkedComposantChange.
    ''' </summary>
    <Serializable()> _
    Public Class LinkedComposant
        Inherits ItemBase

        Private _CompPath As String = ""
        Private WithEvents _Composant As Composant = Nothing

        Public Event LinkedComposantChange As EventHandler(Of ComposantChangeEventArgs)

        Public Sub New()
            Me.New("LinkedComposant")
        End Sub

        Public Sub New(ByVal name As String)
            MyBase.New(name)
        End Sub

        ''' <summary>
        ''' The path of the linked composant. It is looked up at once, and again when this item moves
        ''' in the tree, until the composant is found.
        ''' </summary>
        <XmlAttribute(), DefaultValue("")> _
        Public Property CompPath() As String
            Get
                Return _CompPath
            End Get
            Set(ByVal value As String)
                SyncLock SyncRoot
                    _CompPath = value
                    _Composant = Nothing
                    FindComposant()
                End SyncLock
            End Set
        End Property

        <XmlIgnore(), Browsable(False)> _
        Public ReadOnly Property Composant() As Composant
            Get
                SyncLock SyncRoot
                    FindComposant()
                    Return _Composant
                End SyncLock
            End Get
        End Property

        Private Sub FindComposant()
            If _Composant Is Nothing AndAlso Len(_CompPath) <> 0 Then
                _Composant = TryCast(RootItemBase.GetChildItemBase(_CompPath), Composant)
            End If
        End Sub

        Private Sub OnParentAndPathChanged(ByVal sender As Object, ByVal e As ItemBaseParentAndPathChangedEventArgs) Handles Me.ParentAndPathChanged
            SyncLock SyncRoot
                FindComposant()
            End SyncLock
        End Sub

        Private Sub OnComposant_Change(ByVal sender As Object, ByVal e As ComposantChangeEventArgs) Handles _Composant.Change
            RaiseEvent LinkedComposantChange(Me, e)
        End Sub

        Public Overrides Function Clone() As Object
            Dim cloned As New LinkedComposant(Name)
            SyncLock SyncRoot
                CloneDataTo(cloned)
                cloned._CompPath = _CompPath
            End SyncLock
            Return cloned
        End Function

    End Class

End Namespace
