' Under the lock, the base setup runs first; then, only when a Controller exists, each deck's
' composants are set up and group links are pointed at per-deck button paths.
Imports TelveFenNET_DLL.Actionners.Composants
Namespace Presets
Partial Friend Class TraktorPro2DefaultPreset
    Inherits TraktorProDefaultPreset

    Public Overrides Sub InitVirtualComposants()
        SyncLock SyncRoot
            MyBase.InitVirtualComposants()
            If Controller IsNot Nothing Then
                ' InitComp runs for every deck before the second loop reads any button path.
                For Each d As Decks In [Enum].GetValues(GetType(Decks))
                    InitComp(d)
                Next
                For Each d As Decks In [Enum].GetValues(GetType(Decks))
                    Dim dp As DecksPair
                    Select Case d
                        ' Decks A and C share group AC, and B and D share BD; for example, deck C
                        ' sets "Deck_C" in _Grp_Deck(DecksPair.AC).
                        Case Decks.A, Decks.C
                            dp = DecksPair.AC
                        Case Decks.B, Decks.D
                            dp = DecksPair.BD
                    End Select
                    _Grp_Deck(dp).LinkedComposants("Deck_" & d.ToString("g")).LinkedComposant.CompPath = _Btn_Switch_Deck(d).Path
                    _Grp_Loop_Mode_Select(d).LinkedActionComposants("Btn_Loop_Active_" & d.ToString("g")).LinkedComposant.CompPath = _Btn_Loop_Active(d).Path
                Next
            End If
        End SyncLock
    End Sub
End Class
End Namespace
