' Holds a named, lockable collection of controller presets and tracks which one is selected.
' Setting PresetSelected raises PresetSelectedChanged. Reading it returns a preset only while that
' preset is still a member. A new collection starts disabled, and writes to Enabled go through the
' base SyncRoot lock. Clone builds a fresh collection, copies the base data into it, then adds a
' clone of each preset, all under the same lock.
Imports System.ComponentModel
Namespace Controllers.Presets
<Serializable()> Public Class ControllerPresetCollection
    Inherits ItemBaseCollection(Of ControllerPreset)

#Region " Local Variables"
    ''' <summary>
    ''' The last selected preset. The getter checks Contains, so a preset removed after selection
    ''' reads back as Nothing even though this field still references it.
    ''' </summary>
    Private _selected As ControllerPreset = Nothing

    Public Event PresetSelectedChanged As EventHandler(Of ControllerPresetCollectionPresetSelectedChanged)

#End Region

#Region " Constructors "
    Public Sub New()
        Me.New("(PresetCollection)")
    End Sub

    Public Sub New(ByVal name As String)
        MyBase.New(name)

        ' Both constructors pass through here, so every new collection starts disabled.
        Me.Enabled = False
    End Sub

#End Region

#Region " Properties "
    <[ReadOnly](True)> _
    Public Overrides Property Enabled() As Boolean
        Get
            Return MyBase.Enabled
        End Get
        Set(ByVal value As Boolean)
            SyncLock MyBase.SyncRoot
                MyBase.Enabled = value
            End SyncLock
        End Set
    End Property

    Public Property PresetSelected() As ControllerPreset
        Get
            If Contains(_selected) Then Return _selected
            Return Nothing
        End Get
        Set(ByVal value As ControllerPreset)
            ' Clearing the selection needs no lock or membership check, and it still raises the
            ' event, with Nothing as the payload.
            If value Is Nothing Then
                _selected = Nothing
                RaiseEvent PresetSelectedChanged(Me, New ControllerPresetCollectionPresetSelectedChanged(Nothing))
            Else
                SyncLock MyBase.SyncRoot
                    If Contains(value) Then
                        _selected = value
                    Else
                        ' A preset that is not in this collection causes a throw before any event
                        ' is raised, so the previous selection stays in place.
                        Throw New SystemException("Preset '" & value.Name & "' not found.")
                    End If
                End SyncLock

                'fait le raise en dehors du syncblock
                RaiseEvent PresetSelectedChanged(Me, New ControllerPresetCollectionPresetSelectedChanged(_selected))
            End If
        End Set
    End Property


#End Region

#Region " Methodes "

    Public Overrides Function Clone() As Object
        ' The clone is built by the parameterless constructor, so it starts disabled before
        ' CloneDataTo runs, and _selected is not assigned on it here.
        Dim theClone As New ControllerPresetCollection
        Dim preset As ControllerPreset

        SyncLock MyBase.SyncRoot
            MyBase.CloneDataTo(theClone)

            ' Holding SyncRoot during enumeration keeps the loop from running at the same time as
            ' other code that takes the same lock.
            For Each preset In Me
                theClone.Add(CType(preset.Clone, ControllerPreset))
            Next
        End SyncLock

        Return theClone
    End Function

#End Region

End Class
End Namespace
