Imports TelveFenNET_DLL.Controllers

''' <summary>
''' Controller > Informations: shows what Controller.GetInformations gives, one block per key.
''' </summary>
Public Class ContInfos

    ''' <summary>
    ''' Nothing until a controller is assigned; the setter treats Nothing as a request to clear the
    ''' text box.
    ''' </summary>
    Private _Controller As Controller = Nothing

    Public Property Controller() As Controller
        Get
            Return _Controller
        End Get
        Set(ByVal value As Controller)
            ' Each key is written in brackets on its own line, followed by its value. Assigning
            ' Nothing leaves the builder empty, so the text box is emptied.
            _Controller = value
            Dim Infos As New System.Text.StringBuilder
            If _Controller IsNot Nothing Then
                ' Holding SyncRoot while GetInformations is enumerated makes other code that locks
                ' the same object wait until the read is done.
                SyncLock _Controller.SyncRoot
                    For Each Info As KeyValuePair(Of String, String) In _Controller.GetInformations
                        Infos.AppendLine("[" & Info.Key & "]")
                        Infos.AppendLine(Info.Value)
                    Next
                End SyncLock
            End If
            TextBoxInformations.Text = Infos.ToString
        End Set
    End Property

End Class
