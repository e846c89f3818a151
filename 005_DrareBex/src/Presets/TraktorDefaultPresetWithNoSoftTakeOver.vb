' A preset that turns soft takeover off for potentiometers reachable from the controller's virtual
' components. After the base setup, and only with a controller attached, InitComposantCollection
' and InitComposant recurse into each other. Each composant in a collection is visited, and each
' collection that composant enumerates is walked in turn. Potentiometers get soft takeover
' disabled and their incoming mappings cleared; other types are only descended into.
Imports TelveFenNET_DLL.Actionners.Composants
Imports TelveFenNET_DLL.Actionners
Imports TelveFenNET_DLL.Actionners.Midi
Imports TelveFenNET_DLL.Controllers

Namespace Presets

    <Serializable()> _
    Friend Class TraktorDefaultPresetWithNoSoftTakeOver
        Inherits TraktorBasePreset

        Public Sub New(ByVal name As String, ByVal realComposants As ComposantCollection)
            MyBase.New(name, realComposants)
        End Sub


        Public Overloads Overrides Sub InitVirtualComposants()
            SyncLock SyncRoot
                MyBase.InitVirtualComposants()

                If Controller IsNot Nothing Then
                    InitComposantCollection(Controller.VirtualComposants)
                End If
            End SyncLock
        End Sub


        Private Sub InitComposant(ByVal Comp As Composant)
            ' GetType().Equals needs an exact type match, so subclasses of Potentiometer are not
            ' changed.
            If Comp.GetType().Equals(GetType(Potentiometer)) Then
                Dim p As Potentiometer = CType(Comp, Potentiometer)
                With p
                    .SoftTakeover = False
                    With .NotesIn
                        .Clear()
                    End With
                End With
            End If

            Dim CompCol As ComposantCollection
            ' A composant is enumerated as child collections, which lets the walk reach nested
            ' components at any depth.
            For Each CompCol In Comp
                InitComposantCollection(CompCol)
            Next


            If Comp.GetType().Equals(GetType(Group)) Then
            End If

        End Sub

        Private Sub InitComposantCollection(ByVal CompCol As ComposantCollection)
            Dim Comp As Composant
            For Each Comp In CompCol
                InitComposant(Comp)
            Next Comp
        End Sub

    End Class
End Namespace
