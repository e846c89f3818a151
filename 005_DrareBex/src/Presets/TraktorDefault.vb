' A named preset that adds nothing to TraktorBasePreset; its constructor only passes the name and
' real components on to the base.
Imports TelveFenNET_DLL.Actionners.Composants
Imports TelveFenNET_DLL.Actionners

Namespace Presets

    <Serializable()> _
    Friend Class TraktorDefault
        Inherits TraktorBasePreset

        Public Sub New(ByVal name As String, ByVal realComposants As ComposantCollection)
            MyBase.New(name, realComposants)
        End Sub


    End Class
End Namespace
