' Collection of presets that tracks which one is selected and announces each selection change
' through PresetSelectedChanged. A selection counts only while that preset is still a member, and
' the collection starts disabled.
Namespace Controllers

''' <summary>
''' Preset collection class.
''' </summary>
''' <remarks></remarks>
<Serializable()> _
Public Class ControllerPresetCollection
    Inherits ItemBaseCollection(Of ControllerPreset)

    Private _selected As ControllerPreset = Nothing

    Public Event PresetSelectedChanged As EventHandler(Of ControllerPresetCollectionPresetSelectedChanged)

    Sub New()
        Me.New("(PresetCollection)")
    End Sub

    Sub New(ByVal name As String)
        MyBase.New(name)
        Enabled = False
    End Sub

    ''' <summary>
    ''' Overridden only to mark Enabled as read-only in property grids; get and set pass straight
    ''' through to the base.
    ''' </summary>
    <ComponentModel.ReadOnly(True)> _
    Public Overrides Property Enabled() As Boolean
        Get
            Return MyBase.Enabled
        End Get
        Set(ByVal value As Boolean)
            MyBase.Enabled = value
        End Set
    End Property

    ''' <summary>
    ''' Selected preset.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property PresetSelected() As ControllerPreset
        Get
            ' A preset removed after being selected still sits in _selected, but the getter
            ' reports Nothing because the collection no longer contains it.
            If Contains(_selected) Then
                Return _selected
            End If
            Return Nothing
        End Get
        Set(ByVal value As ControllerPreset)
            If value Is Nothing Then
                _selected = Nothing
                RaiseEvent PresetSelectedChanged(Me, New ControllerPresetCollectionPresetSelectedChanged(Nothing))
            Else
                ' A non-member throws before any event, leaving the previous selection; selecting
                ' the current preset again still raises the event.
                If Contains(value) Then
                    _selected = value
                Else
                    Throw New System.SystemException("Preset '" & value.Name & "' not found.")
                End If
                RaiseEvent PresetSelectedChanged(Me, New ControllerPresetCollectionPresetSelectedChanged(_selected))
            End If
        End Set
    End Property

End Class
End Namespace
