' Models a named preset that owns its own composant collection and records whether it is internal.
' The one- and two-argument constructors both end in the two-argument one, which builds the
' collection and sets the internal flag. The parameterless constructor calls the base directly
' with a placeholder name, so it builds no collection. InitVirtualComposants works on the attached
' Controller rather than on the preset's own collection, and it runs under the shared SyncRoot
' lock.
Imports System.ComponentModel
Imports TelveFenNET_DLL.Actionners
Imports TelveFenNET_DLL.Actionners.Composants
Imports TelveFenNET_DLL.Actionners.Composants.Handlers
Imports TelveFenNET_DLL.Actionners.Composants.Converter
Imports TelveFenNET_DLL.Actionners.Actions
Imports TelveFenNET_DLL.Controllers.Presets

Namespace Controllers.Presets
<Serializable()> Public Class ControllerPreset
    Inherits ItemBase

#Region " Local Variables"
    ''' <summary>
    ''' Holds the preset's composants. Only the two-argument constructor assigns it, so it stays
    ''' Nothing after the parameterless constructor.
    ''' </summary>
    Private _comps As ComposantCollection = Nothing
#End Region

#Region " Constructors "

    Public Sub New()
        MyBase.New("(ControllerPreset)")
    End Sub

    Public Sub New(ByVal name As String)
        Me.New(name, False)
    End Sub

    Public Sub New(ByVal name As String, ByVal internalPreset As Boolean)
        MyBase.New(name)

        ' The collection's Parent is set to this preset right after creation, linking the
        ' collection back to its owner.
        _comps = New ComposantCollection("VirtualComposants")
        _comps.Parent = Me

        ' Overwrites the False default of the backing field with the caller's choice.
        _InternelPreset = internalPreset

    End Sub

#End Region

#Region " Properties "

    ''' <summary>
    ''' The ReadOnly attribute makes property grids show this as read-only, and the protected setter
    ''' means only this class and its subclasses can change it.
    ''' </summary>
    <[ReadOnly](True)> _
    Public Property IsInternalPreset() As Boolean
        Get
            Return _InternelPreset
        End Get
        Protected Set(ByVal value As Boolean)
            _InternelPreset = value
        End Set
    End Property
    Private _InternelPreset As Boolean = False

#End Region

#Region " Methodes "
    ''' <summary>
    ''' Clears the controller's virtual composants
    ''' </summary>
    ''' <remarks></remarks>
    Public Overridable Sub InitVirtualComposants()
        SyncLock Me.SyncRoot
            ' When no Controller is attached, nothing is cleared and the call does nothing.
            If Not Controller Is Nothing Then Me.Controller.VirtualComposants.Clear()
        End SyncLock
    End Sub

#End Region

End Class
End Namespace
