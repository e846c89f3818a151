Namespace Controllers

''' <summary>
''' Preset object class.
''' </summary>
''' <remarks></remarks>
<Serializable()> _
Public Class ControllerPreset
    Inherits ItemBase

    ''' <summary>
    ''' Stays Nothing with the parameterless constructor; only the named constructors create the
    ''' collection.
    ''' </summary>
    Private _comps As Actionners.ComposantCollection = Nothing
    Private _InternelPreset As Boolean = False

    Sub New()
        MyBase.New("(ControllerPreset)")
    End Sub

    Sub New(ByVal name As String)
        Me.New(name, False)
    End Sub

    ''' <param name="internalPreset">True if the preset manage in internal (controller manage only) of the controller.</param>
    Sub New(ByVal name As String, ByVal internalPreset As Boolean)
        MyBase.New(name)
        _comps = New Actionners.ComposantCollection("VirtualComposants")
        ' The new collection's parent is this preset.
        _comps.Parent = Me
        _InternelPreset = internalPreset
    End Sub

    ''' <summary>
    ''' True if the preset manage in internal (controller manage only) of the controller.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <ComponentModel.ReadOnly(True)> _
    Public Property IsInternalPreset() As Boolean
        Get
            Return _InternelPreset
        End Get
        Protected Set(ByVal value As Boolean)
            _InternelPreset = value
        End Set
    End Property

    ''' <summary>
    ''' Initialize virtualComposantss created by this object only.
    ''' </summary>
    ''' <param name="parent"></param>
    ''' <remarks></remarks>
    Public Overridable Sub InitVirtualComposants(ByVal parent As Controller)
        ' The base version only empties the controller's VirtualComposants. parent must not be
        ' Nothing.
        parent.VirtualComposants.Clear()
    End Sub

End Class
End Namespace
