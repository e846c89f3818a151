Imports System.Xml.Serialization
Imports System.ComponentModel

Namespace Actionners.Composants

    ''' <summary>
    ''' A name bound to a linked composant; SelectMode tells which event of that composant the
    ''' binding passes on.
    ''' </summary>
    <Serializable()> _
    Public Class NameAndComposant
        Inherits ItemBase

        ''' <summary>
        ''' Each value is the Composant.EventType it selects, so the two compare by value.
        ''' </summary>
        Public Enum SelectType As Integer
            OnChange = Composant.EventType.Change
            OnMin = Composant.EventType.Min
            OnMax = Composant.EventType.Max
            OnStart = Composant.EventType.Start
            OnStop = Composant.EventType.Stop
            OnUp = Composant.EventType.Up
            OnDown = Composant.EventType.Down
        End Enum

        ''' <summary>
        ''' OnMin matches the DefaultValue attribute on SelectMode, so the XML serializer leaves the
        ''' attribute out while the mode is unchanged; changing one default without the other would
        ''' write or read a different mode.
        ''' </summary>
        Friend _SelectMode As SelectType = SelectType.OnMin

        ''' <summary>
        ''' WithEvents lets the Handles clause on OnLinkedComposant_Change bind automatically, and
        ''' assigning a new LinkedComposant here moves that binding to the new object.
        ''' </summary>
        Friend WithEvents _LinkedComposant As LinkedComposant

        Public Event Change As EventHandler(Of NameAndComposantChangeEventArgs)

        Public Sub New()
            ' With no composant, CompPath stays empty and no lookup happens until a path is set.
            Me.New("(NameAndComposant)", SelectType.OnMin, Nothing)
        End Sub

        Public Sub New(ByVal name As String, ByVal selectMode As SelectType, ByVal comp As Composant)
            MyBase.New(name)
            _SelectMode = selectMode
            _LinkedComposant = New LinkedComposant("LinkedComposant")
            ' Parent is set before CompPath, so the lookup started by the CompPath setter runs
            ' from an item already placed under this binding.
            _LinkedComposant.Parent = Me
            ' Only the path is kept, not the reference; the composant is found again by that path
            ' through the tree.
            If comp IsNot Nothing Then _LinkedComposant.CompPath = comp.Path
        End Sub

        <DefaultValue(GetType(SelectType), "OnMin"), XmlAttribute()> _
        Public Property SelectMode() As SelectType
            Get
                Return _SelectMode
            End Get
            Set(ByVal value As SelectType)
                ' The lock keeps a change from interleaving with Clone, which reads _SelectMode
                ' under the same lock.
                SyncLock SyncRoot
                    _SelectMode = value
                End SyncLock
            End Set
        End Property

        <Browsable(False)> _
        Public ReadOnly Property LinkedComposant() As LinkedComposant
            Get
                Return _LinkedComposant
            End Get
        End Property

        ''' <summary>
        ''' Passes on the linked composant's event that SelectMode names, with this binding's Name.
        ''' </summary>
        Private Sub OnLinkedComposant_Change(ByVal sender As Object, ByVal e As ComposantChangeEventArgs) Handles _LinkedComposant.LinkedComposantChange
            ' With SelectMode OnMax, a Change or Min event from the composant is dropped and only
            ' a Max event is passed on, since the enum values equal the event values.
            If e.Event = _SelectMode Then RaiseEvent Change(Me, New NameAndComposantChangeEventArgs(Name, e))
        End Sub

        Public Overrides Function Clone() As Object
            ' Nothing is passed so the constructor sets no path; the clone gets its own
            ' LinkedComposant rather than sharing this one.
            Dim cloned As New NameAndComposant(Name, _SelectMode, Nothing)
            SyncLock SyncRoot
                CloneDataTo(cloned)
                ' Copying through the CompPath setter, not the field, resets the clone's composant
                ' and looks it up again from the clone's own place in the tree.
                cloned.LinkedComposant.CompPath = _LinkedComposant.CompPath
            End SyncLock
            Return cloned
        End Function

    End Class

End Namespace
